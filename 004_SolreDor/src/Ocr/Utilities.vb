' Turns GdPicture OCR results into pixel rectangles and draws them as coloured regions on a
' GdViewer. The Get...BoundingBoxes functions each read one level of an OCR result (block,
' paragraph, text line, word, anchor word or character) by index and return a Rectangle array.
' MarkRegions takes those arrays and converts each rectangle to inches with the page resolutions,
' through AddRegions or AddAnchorRegions. It then outlines the anchor search area. Drawing anchor
' words also writes MiningProps.AnchorTop and AnchorLeft, so the shared MiningProps state changes
' whenever anchors are marked.
Imports GdPicture14
Imports SoftekBarcodeNet
Imports System.Drawing

Namespace Ocr
Class Utilities

    ''' <summary>
    ''' Outline and fill colours for each OCR level; BlockColor and CharacterColor share the same
    ''' green.
    ''' </summary>
    Shared ReadOnly BlockColor As Color = Color.Green
    Shared ReadOnly ParagraphColor As Color = Color.Cyan
    Shared ReadOnly AnchorWordsColor As Color = Color.Red
    Shared ReadOnly WordColor As Color = Color.Blue
    Shared ReadOnly CharacterColor As Color = Color.Green

    ''' <summary>
    ''' Draws paragraphs, anchor words, words and characters in that order, skipping any array
    ''' passed as Nothing, so callers choose levels by passing Nothing for the rest. Every array
    ''' must be in pixels of the page described by the two resolutions, given as pixels per inch.
    ''' The return value is the viewer's region id of the anchor area outline, not a count of
    ''' regions drawn.
    ''' </summary>
    Public Shared Function MarkRegions(ByVal gdViewer As GdPicture14.GdViewer, strAnchorWord As String,
                                ByVal paragraphs As Rectangle(),
                                ByVal AnchorWords As Rectangle(),
                                ByVal words As Rectangle(),
                                ByVal characters As Rectangle(),
                                ByVal horizontalResolution As Single,
                                ByVal verticalResolution As Single) As Integer

        If Not paragraphs Is Nothing Then
            AddRegions(gdViewer, paragraphs, ParagraphColor, horizontalResolution, verticalResolution)
        End If

        If Not AnchorWords Is Nothing Then
            AddAnchorRegions(gdViewer, AnchorWords, AnchorWordsColor, horizontalResolution, verticalResolution)
        End If

        If Not words Is Nothing Then
            AddRegions(gdViewer, words, WordColor, horizontalResolution, verticalResolution)
        End If

        If Not characters Is Nothing Then
            AddRegions(gdViewer, characters, CharacterColor, horizontalResolution, verticalResolution)
        End If

        ' The anchor area goes through AddRegion rather than AddRegionInches, so
        ' MiningProps.AnchorROI is used as given, without the division by resolution applied
        ' above. It is drawn last, as a grey-bordered frame that cannot be edited.
        Dim nShowAnchorDefinitionArea As Integer = gdViewer.AddRegion("AnchorROI", MiningProps.AnchorROI.X, MiningProps.AnchorROI.Y, MiningProps.AnchorROI.Width, MiningProps.AnchorROI.Height, ForegroundMixMode.ForegroundMixModeMaskPen, Color.LightGray)
        gdViewer.SetRegionEditable(nShowAnchorDefinitionArea, False)
        gdViewer.SetRegionBorderWidth(nShowAnchorDefinitionArea, 1)
        gdViewer.SetRegionBorderColor(nShowAnchorDefinitionArea, Color.Gray)
        Return nShowAnchorDefinitionArea

    End Function

    ''' <summary>
    ''' Each OCR box comes as left, top, right and bottom edges and becomes a Rectangle with right
    ''' minus left as width and bottom minus top as height, e.g. left 100 and right 160 give width
    ''' 60. A count of zero leaves the loop unrun and returns an empty array, not Nothing. The
    ''' paragraph, text line and word functions below follow the same pattern.
    ''' </summary>
    Public Shared Function GetBlocksBoundingBoxes(ByVal ocrResultId As String, ByVal gdPictureOcr As GdPictureOCR) As Rectangle()
        Dim rectangles As New Generic.List(Of Rectangle)

        For i As Integer = 0 To gdPictureOcr.GetBlockCount(ocrResultId) - 1
            rectangles.Add(New Rectangle(gdPictureOcr.GetBlockLeft(ocrResultId, i),
                                         gdPictureOcr.GetBlockTop(ocrResultId, i),
                                         gdPictureOcr.GetBlockRight(ocrResultId, i) - gdPictureOcr.GetBlockLeft(ocrResultId, i),
                                         gdPictureOcr.GetBlockBottom(ocrResultId, i) - gdPictureOcr.GetBlockTop(ocrResultId, i)))
        Next i

        Return rectangles.ToArray()
    End Function

    Public Shared Function GetParagraphsBoundingBoxes(ByVal ocrResultId As String, ByVal gdPictureOcr As GdPictureOCR) As Rectangle()
        Dim rectangles As New Generic.List(Of Rectangle)

        For i As Integer = 0 To gdPictureOcr.GetParagraphCount(ocrResultId) - 1
            rectangles.Add(New Rectangle(gdPictureOcr.GetParagraphLeft(ocrResultId, i),
                                         gdPictureOcr.GetParagraphTop(ocrResultId, i),
                                         gdPictureOcr.GetParagraphRight(ocrResultId, i) - gdPictureOcr.GetParagraphLeft(ocrResultId, i),
                                         gdPictureOcr.GetParagraphBottom(ocrResultId, i) - gdPictureOcr.GetParagraphTop(ocrResultId, i)))
        Next i

        Return rectangles.ToArray()
    End Function

    ''' <summary>
    ''' Same edge-to-size conversion at text line level, one rectangle per line in the order the OCR
    ''' result indexes them.
    ''' </summary>
    Public Shared Function GetTextLinesBoundingBoxes(ByVal ocrResultId As String, ByVal gdPictureOcr As GdPictureOCR) As Rectangle()
        Dim rectangles As New Generic.List(Of Rectangle)

        For i As Integer = 0 To gdPictureOcr.GetTextLineCount(ocrResultId) - 1
            rectangles.Add(New Rectangle(gdPictureOcr.GetTextLineLeft(ocrResultId, i),
                                         gdPictureOcr.GetTextLineTop(ocrResultId, i),
                                         gdPictureOcr.GetTextLineRight(ocrResultId, i) - gdPictureOcr.GetTextLineLeft(ocrResultId, i),
                                         gdPictureOcr.GetTextLineBottom(ocrResultId, i) - gdPictureOcr.GetTextLineTop(ocrResultId, i)))
        Next i

        Return rectangles.ToArray()
    End Function

    ''' <summary>
    ''' Keeps only words longer than three characters whose confidence exceeds 90: "the" is dropped,
    ''' "Total" at confidence 95 is kept, and any word at exactly 90 is dropped. And does not
    ''' short-circuit, so both the value and the confidence are read for every word.
    ''' </summary>
    Public Shared Function GetWordsBoundingBoxes(ByVal ocrResultId As String, ByVal gdPictureOcr As GdPictureOCR) As Rectangle()
        Dim rectangles As New Generic.List(Of Rectangle)

        For i As Integer = 0 To gdPictureOcr.GetWordCount(ocrResultId) - 1

            If gdPictureOcr.GetWordValue(ocrResultId, i).Length > 3 And gdPictureOcr.GetWordConfidence(ocrResultId, i) > 90 Then
                rectangles.Add(New Rectangle(gdPictureOcr.GetWordLeft(ocrResultId, i),
                                             gdPictureOcr.GetWordTop(ocrResultId, i),
                                             gdPictureOcr.GetWordRight(ocrResultId, i) - gdPictureOcr.GetWordLeft(ocrResultId, i),
                                             gdPictureOcr.GetWordBottom(ocrResultId, i) - gdPictureOcr.GetWordTop(ocrResultId, i)))
            End If
        Next i

        Return rectangles.ToArray()
    End Function

    ''' <summary>
    ''' Matches each OCR word to strAnchorWord ignoring case by lower-casing both, so "Invoice"
    ''' matches "INVOICE". Only whole-word equality counts, not a substring. Any exception,
    ''' including a Nothing strAnchorWord failing on ToLower, returns Nothing instead of an array,
    ''' which MarkRegions then skips.
    ''' </summary>
    Public Shared Function GetAnchorWordsBoundingBoxes(ByVal ocrResultId As String, strAnchorWord As String, ByVal gdPictureOcr As GdPictureOCR) As Rectangle()

        Try
            Dim rectangles As New Generic.List(Of Rectangle)

            For i As Integer = 0 To gdPictureOcr.GetWordCount(ocrResultId) - 1

                If gdPictureOcr.GetWordValue(ocrResultId, i).ToLower = strAnchorWord.ToLower Then
                    rectangles.Add(New Rectangle(gdPictureOcr.GetWordLeft(ocrResultId, i),
                                             gdPictureOcr.GetWordTop(ocrResultId, i),
                                             gdPictureOcr.GetWordRight(ocrResultId, i) - gdPictureOcr.GetWordLeft(ocrResultId, i),
                                             gdPictureOcr.GetWordBottom(ocrResultId, i) - gdPictureOcr.GetWordTop(ocrResultId, i)))
                End If
            Next i

            Return rectangles.ToArray()

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Walks block, paragraph, text line, word and character in nesting order. Child counts are
    ''' asked per parent, but paragraph, line, word and character ids are indexed across the whole
    ''' result, so the running counters carry over between parents. For example, if block 0 holds
    ''' two paragraphs, the first paragraph of block 1 is queried as id 2. The counters match the
    ''' global ids only when each parent's child count matches the items that follow it in that
    ''' numbering.
    ''' </summary>
    Public Shared Function GetCharactersBoundingBoxes(ByVal ocrResultId As String, ByVal gdPictureOcr As GdPictureOCR) As Rectangle()
        Dim rectangles As New Generic.List(Of Rectangle)
        Dim blockCount As Integer = gdPictureOcr.GetBlockCount(ocrResultId)
        Dim currentParagraphId As Integer = 0
        Dim currentTextLineId As Integer = 0
        Dim currentWordId As Integer = 0
        Dim currentCharacterId As Integer = 0

        For blockId As Integer = 0 To blockCount - 1
            Dim paragraphCount As Integer = gdPictureOcr.GetBlockParagraphCount(ocrResultId, blockId)
            For paragraphId As Integer = 0 To paragraphCount - 1
                Dim textLineCount As Integer = gdPictureOcr.GetParagraphTextLineCount(ocrResultId, currentParagraphId)
                For textLineId As Integer = 0 To textLineCount - 1
                    Dim wordCount As Integer = gdPictureOcr.GetTextLineWordCount(ocrResultId, currentTextLineId)
                    For wordId As Integer = 0 To wordCount - 1
                        Dim characterCount As Integer = gdPictureOcr.GetWordCharacterCount(ocrResultId, currentWordId)
                        For characterId As Integer = 0 To characterCount - 1
                            rectangles.Add(New Rectangle(gdPictureOcr.GetCharacterLeft(ocrResultId, currentCharacterId),
                                                         gdPictureOcr.GetCharacterTop(ocrResultId, currentCharacterId),
                                                         gdPictureOcr.GetCharacterRight(ocrResultId, currentCharacterId) - gdPictureOcr.GetCharacterLeft(ocrResultId, currentCharacterId),
                                                         gdPictureOcr.GetCharacterBottom(ocrResultId, currentCharacterId) - gdPictureOcr.GetCharacterTop(ocrResultId, currentCharacterId)))
                            currentCharacterId += 1
                        Next characterId
                        currentWordId += 1
                    Next wordId
                    currentTextLineId += 1
                Next textLineId
                currentParagraphId += 1
            Next paragraphId
        Next blockId

        Return rectangles.ToArray()
    End Function

    ''' <summary>
    ''' Reads characters by their global index in a single loop rather than through the hierarchy,
    ''' and drops each one whose value is "~".
    ''' </summary>
    Public Shared Function GetCharactersBoundingBoxesSimplified(ByVal ocrResultId As String, ByVal gdPictureOcr As GdPictureOCR) As Rectangle()
        '=> We remove special unprintable characters which are not part of the original document
        Dim rectangles As New Generic.List(Of Rectangle)

        For i As Integer = 0 To gdPictureOcr.GetCharacterCount(ocrResultId) - 1
            If gdPictureOcr.GetCharacterValue(ocrResultId, i) <> "~"c Then
                rectangles.Add(New Rectangle(gdPictureOcr.GetCharacterLeft(ocrResultId, i),
                                             gdPictureOcr.GetCharacterTop(ocrResultId, i),
                                             gdPictureOcr.GetCharacterRight(ocrResultId, i) - gdPictureOcr.GetCharacterLeft(ocrResultId, i),
                                             gdPictureOcr.GetCharacterBottom(ocrResultId, i) - gdPictureOcr.GetCharacterTop(ocrResultId, i)))
            End If
        Next i

        Return rectangles.ToArray()
    End Function

    ''' <summary>
    ''' Converts each pixel rectangle to inches by dividing by the resolution, e.g. Left 300 at 300
    ''' dpi becomes 1 inch, and adds it as a region with a one-pixel border. With the default imode
    ''' of 0 the mix mode is the cast value -1 and the regions cannot be edited. A positive imode
    ''' switches to merge-pen, editable regions named after MiningProps.AnchorString.
    ''' </summary>
    Private Shared Sub AddRegions(ByVal gdViewer As GdPicture14.GdViewer, ByVal rectangles As Rectangle(), ByVal color As Color, ByVal horizontalResolution As Single, ByVal verticalResolution As Single, Optional imode As Integer = 0)
        Dim foregroundMask As Integer = -1
        Dim editable As Boolean = False
        If imode > 0 Then
            foregroundMask = GdPicture14.ForegroundMixMode.ForegroundMixModeMergePen
            editable = True
        End If

        For Each rect As Rectangle In rectangles
            Dim id As Integer = gdViewer.AddRegionInches("", rect.Left / horizontalResolution, rect.Top / verticalResolution, (rect.Right - rect.Left) / horizontalResolution, (rect.Bottom - rect.Top) / verticalResolution, CType(foregroundMask, GdPicture14.ForegroundMixMode), color)
            gdViewer.SetRegionEditable(id, editable)
            gdViewer.SetRegionBorderWidth(id, 1)
            gdViewer.SetRegionBorderColor(id, color)

            ' AnchorTop and AnchorLeft are read back in pixels from the viewer and overwritten on
            ' each pass, so after the loop they hold the last rectangle's position.
            If imode > 0 Then
                gdViewer.SetRegionName(id, MiningProps.AnchorString)
                MiningProps.AnchorTop = gdViewer.GetRegionTopPixels(id)
                MiningProps.AnchorLeft = gdViewer.GetRegionLeftPixels(id)
            End If

        Next rect
    End Sub

    ''' <summary>
    ''' Always draws merge-pen regions that cannot be edited, each named after
    ''' MiningProps.AnchorString. An empty array adds nothing and leaves MiningProps untouched.
    ''' </summary>
    Private Shared Sub AddAnchorRegions(ByVal gdViewer As GdPicture14.GdViewer, ByVal rectangles As Rectangle(), ByVal color As Color, ByVal horizontalResolution As Single, ByVal verticalResolution As Single)
        Dim foregroundMask As Integer = -1
        Dim editable As Boolean = True
        foregroundMask = GdPicture14.ForegroundMixMode.ForegroundMixModeMergePen
        editable = False

        For Each rect As Rectangle In rectangles
            Dim id As Integer = gdViewer.AddRegionInches("", rect.Left / horizontalResolution, rect.Top / verticalResolution, (rect.Right - rect.Left) / horizontalResolution, (rect.Bottom - rect.Top) / verticalResolution, CType(foregroundMask, GdPicture14.ForegroundMixMode), color)
            gdViewer.SetRegionEditable(id, editable)
            gdViewer.SetRegionBorderWidth(id, 1)
            gdViewer.SetRegionBorderColor(id, color)

            gdViewer.SetRegionName(id, MiningProps.AnchorString)
            ' Unlike AddRegions, the anchor position is taken from the rectangle's own pixel edges
            ' rather than read back from the viewer, and each later matching word overwrites the
            ' earlier ones.
            MiningProps.AnchorTop = rect.Top
            MiningProps.AnchorLeft = rect.Left

        Next rect
    End Sub

End Class
End Namespace
