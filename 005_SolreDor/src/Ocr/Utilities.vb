' Turns GdPicture OCR results into arrays of pixel rectangles and draws them as coloured regions
' on a GdViewer. Callers first run the Get...BoundingBoxes functions against an OCR result id,
' then pass the arrays and the image resolution to MarkRegions. Each rectangle is divided by that
' resolution, so the viewer receives inch coordinates. Drawing anchor regions writes the anchor
' position into the shared MiningProps state. MarkRegions ends by adding the AnchorROI region from
' MiningProps and returning its handle.
Imports GdPicture14

Namespace Ocr
Class Utilities

    ''' <summary>
    ''' Each colour passed to AddRegions or AddAnchorRegions is used for both the region fill and
    ''' its border.
    ''' </summary>
    Private Shared ReadOnly BlockColor As Color = Color.Green
    Private Shared ReadOnly ParagraphColor As Color = Color.Cyan
    Private Shared ReadOnly AnchorWordsColor As Color = Color.Red
    Private Shared ReadOnly WordColor As Color = Color.Blue
    Private Shared ReadOnly CharacterColor As Color = Color.Green

    ''' <summary>
    ''' Any array that is Nothing is skipped, so callers can request any subset, and an empty array
    ''' draws nothing. Regions are added in this order: paragraphs, anchor words, words, characters,
    ''' and the AnchorROI last. The return value is the viewer's handle of the AnchorROI region.
    ''' </summary>
    Public Shared Function MarkRegions(gdViewer As GdViewer, strAnchorWord As String, paragraphs As System.Drawing.Rectangle(), AnchorWords As System.Drawing.Rectangle(), words As Rectangle(), characters As Rectangle(), horizontalResolution As Single, verticalResolution As Single) As Integer
        If paragraphs IsNot Nothing Then
            AddRegions(gdViewer, paragraphs, ParagraphColor, horizontalResolution, verticalResolution)
        End If
        ' GetAnchorWordsBoundingBoxes returns Nothing after an exception. This branch is then
        ' skipped and the MiningProps anchor position keeps its earlier value.
        If AnchorWords IsNot Nothing Then
            AddAnchorRegions(gdViewer, AnchorWords, AnchorWordsColor, horizontalResolution, verticalResolution)
        End If

        If words IsNot Nothing Then
            AddRegions(gdViewer, words, WordColor, horizontalResolution, verticalResolution)
        End If
        If characters IsNot Nothing Then
            AddRegions(gdViewer, characters, CharacterColor, horizontalResolution, verticalResolution)
        End If

        'Add the ROI's to the viewer (always on top)
        Dim lRegionROI As Integer = gdViewer.AddRegion("AnchorROI", MiningProps.AnchorROI.X, _
                                                       MiningProps.AnchorROI.Y, _
                                                       MiningProps.AnchorROI.Width, _
                                                       MiningProps.AnchorROI.Height, _
                                             ForegroundMixMode.ForegroundMixModeMASKPEN, _
                                             Color.LightGray)
        ' The ROI is added with the MiningProps.AnchorROI values through AddRegion rather than
        ' AddRegionInches. Unlike the OCR boxes, those values are not divided by the resolution.
        gdViewer.SetRegionEditable(lRegionROI, False)
        gdViewer.SetRegionBorderWidth(lRegionROI, 1)
        gdViewer.SetRegionBorderColor(lRegionROI, Color.Gray)
        Return lRegionROI

    End Function

    ''' <summary>
    ''' Reads each block's edges and builds a Rectangle whose width is right minus left and whose
    ''' height is bottom minus top. For example, left 10, top 20, right 110, bottom 45 gives a 100
    ''' by 25 box at (10, 20). Zero blocks yields an empty array, not Nothing.
    ''' </summary>
    Public Shared Function GetBlocksBoundingBoxes(ocrResultId As String, gdPictureOcr As GdPictureOCR) As Rectangle()
        Dim rectangles As List(Of Rectangle) = New List(Of Rectangle)()

        For i As Integer = 0 To gdPictureOcr.GetBlockCount(ocrResultId) - 1
            rectangles.Add(
                New Rectangle(
                gdPictureOcr.GetBlockLeft(ocrResultId, i),
                gdPictureOcr.GetBlockTop(ocrResultId, i),
                gdPictureOcr.GetBlockRight(ocrResultId, i) - gdPictureOcr.GetBlockLeft(ocrResultId, i),
                gdPictureOcr.GetBlockBottom(ocrResultId, i) - gdPictureOcr.GetBlockTop(ocrResultId, i))
            )
        Next

        Return rectangles.ToArray()
    End Function

    ''' <summary>
    ''' Applies the same edge-to-size conversion as GetBlocksBoundingBoxes to every paragraph, in
    ''' index order.
    ''' </summary>
    Public Shared Function GetParagraphsBoundingBoxes(ocrResultId As String, gdPictureOcr As GdPictureOCR) As Rectangle()
        Dim rectangles As List(Of Rectangle) = New List(Of Rectangle)()

        For i As Integer = 0 To gdPictureOcr.GetParagraphCount(ocrResultId) - 1
            rectangles.Add(
                New Rectangle(
                gdPictureOcr.GetParagraphLeft(ocrResultId, i),
                gdPictureOcr.GetParagraphTop(ocrResultId, i),
                gdPictureOcr.GetParagraphRight(ocrResultId, i) - gdPictureOcr.GetParagraphLeft(ocrResultId, i),
                gdPictureOcr.GetParagraphBottom(ocrResultId, i) - gdPictureOcr.GetParagraphTop(ocrResultId, i))
                )
        Next

        Return rectangles.ToArray()
    End Function

    ''' <summary>
    ''' Applies the same edge-to-size conversion to every text line, in index order.
    ''' </summary>
    Public Shared Function GetTextLinesBoundingBoxes(ocrResultId As String, gdPictureOcr As GdPictureOCR) As Rectangle()
        Dim rectangles As List(Of Rectangle) = New List(Of Rectangle)()

        For i As Integer = 0 To gdPictureOcr.GetTextLineCount(ocrResultId) - 1
            rectangles.Add(
               New Rectangle(
                gdPictureOcr.GetTextLineLeft(ocrResultId, i),
                gdPictureOcr.GetTextLineTop(ocrResultId, i),
                gdPictureOcr.GetTextLineRight(ocrResultId, i) - gdPictureOcr.GetTextLineLeft(ocrResultId, i),
                gdPictureOcr.GetTextLineBottom(ocrResultId, i) - gdPictureOcr.GetTextLineTop(ocrResultId, i))
               )
        Next

        Return rectangles.ToArray()
    End Function

    ''' <summary>
    ''' Only words longer than three characters with confidence above 90 are kept. So "data" at 95
    ''' is kept, while "the" at 99 and "data" at exactly 90 are dropped.
    ''' </summary>
    Public Shared Function GetWordsBoundingBoxes(ocrResultId As String, gdPictureOcr As GdPictureOCR) As Rectangle()
        Dim rectangles As List(Of Rectangle) = New List(Of Rectangle)()

        For i As Integer = 0 To gdPictureOcr.GetWordCount(ocrResultId) - 1
            ' And does not short-circuit, so the confidence is read even for words the length test
            ' already rejects.
            If gdPictureOcr.GetWordValue(ocrResultId, i).Length > 3 And gdPictureOcr.GetWordConfidence(ocrResultId, i) > 90 Then
                rectangles.Add(
                    New Rectangle(
                    gdPictureOcr.GetWordLeft(ocrResultId, i),
                    gdPictureOcr.GetWordTop(ocrResultId, i),
                    gdPictureOcr.GetWordRight(ocrResultId, i) - gdPictureOcr.GetWordLeft(ocrResultId, i),
                    gdPictureOcr.GetWordBottom(ocrResultId, i) - gdPictureOcr.GetWordTop(ocrResultId, i))
                )
            End If
        Next

        Return rectangles.ToArray()
    End Function

    ''' <summary>
    ''' Compares each word with strAnchorWord after lowering both, so "Total" matches "TOTAL" and
    ''' "total". Every match is returned, not just the first. Any exception, such as strAnchorWord
    ''' being Nothing, makes the function return Nothing instead of an array.
    ''' </summary>
    Public Shared Function GetAnchorWordsBoundingBoxes(ocrResultId As String, strAnchorWord As String, gdPictureOcr As GdPictureOCR) As Rectangle()
        Try
            Dim rectangles As List(Of Rectangle) = New List(Of Rectangle)()

            For i As Integer = 0 To gdPictureOcr.GetWordCount(ocrResultId) - 1
                If gdPictureOcr.GetWordValue(ocrResultId, i).ToLower = strAnchorWord.ToLower Then
                    rectangles.Add(
                        New Rectangle(
                        gdPictureOcr.GetWordLeft(ocrResultId, i),
                        gdPictureOcr.GetWordTop(ocrResultId, i),
                        gdPictureOcr.GetWordRight(ocrResultId, i) - gdPictureOcr.GetWordLeft(ocrResultId, i),
                        gdPictureOcr.GetWordBottom(ocrResultId, i) - gdPictureOcr.GetWordTop(ocrResultId, i))
                    )
                End If
            Next

            Return rectangles.ToArray()

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Walks the hierarchy of blocks, paragraphs, lines and words only to reach every character in
    ''' reading order. The count at each level is nested, but the paragraph, line, word and
    ''' character indices are flat positions over the whole result.
    ''' </summary>
    Public Shared Function GetCharactersBoundingBoxes(ocrResultId As String, gdPictureOcr As GdPictureOCR) As Rectangle()
        Dim rectangles As List(Of Rectangle) = New List(Of Rectangle)()

        ' These counters are never reset inside the loops, so each level continues from the global
        ' index where the previous parent stopped. With two blocks of one paragraph each, the
        ' second block reads paragraph 1, not paragraph 0 again.
        Dim blocksCount As Integer = gdPictureOcr.GetBlockCount(ocrResultId)
        Dim paragraphIndex As Integer = 0
        Dim textLineIndex As Integer = 0
        Dim wordIndex As Integer = 0
        Dim characterIndex As Integer = 0

        For blockIndex As Integer = 0 To blocksCount - 1
            For j As Integer = 0 To gdPictureOcr.GetBlockParagraphCount(ocrResultId, blockIndex) - 1
                For k As Integer = 0 To gdPictureOcr.GetParagraphTextLineCount(ocrResultId, paragraphIndex) - 1
                    For L As Integer = 0 To gdPictureOcr.GetTextLineWordCount(ocrResultId, textLineIndex) - 1
                        For m As Integer = 0 To gdPictureOcr.GetWordCharacterCount(ocrResultId, wordIndex) - 1
                            rectangles.Add(
                                New Rectangle(
                                gdPictureOcr.GetCharacterLeft(ocrResultId, characterIndex),
                                gdPictureOcr.GetCharacterTop(ocrResultId, characterIndex),
                                gdPictureOcr.GetCharacterRight(ocrResultId, characterIndex) - gdPictureOcr.GetCharacterLeft(ocrResultId, characterIndex),
                                gdPictureOcr.GetCharacterBottom(ocrResultId, characterIndex) - gdPictureOcr.GetCharacterTop(ocrResultId, characterIndex))
                            )
                            ' Advancing after each character makes the next call address the
                            ' following global character; without it, the same box would be read
                            ' repeatedly.
                            characterIndex = characterIndex + 1
                        Next
                        wordIndex = wordIndex + 1
                    Next
                    textLineIndex = textLineIndex + 1
                Next
                ' Incremented once per paragraph, so the line count for the next paragraph is
                ' looked up at the correct global paragraph index.
                paragraphIndex = paragraphIndex + 1
            Next
        Next

        Return rectangles.ToArray()

    End Function

    ''' <summary>
    ''' Reads the flat character list directly instead of walking the hierarchy, and leaves out
    ''' every character whose value is "~".
    ''' </summary>
    Public Shared Function GetCharactersBoundingBoxesSimplified(ocrResultId As String, gdPictureOcr As GdPictureOCR) As Rectangle()
        Dim rectangles As List(Of Rectangle) = New List(Of Rectangle)()
        For i As Integer = 0 To gdPictureOcr.GetCharacterCount(ocrResultId) - 1
            If gdPictureOcr.GetCharacterValue(ocrResultId, i) <> "~"c Then
                rectangles.Add(
                    New Rectangle(
                    gdPictureOcr.GetCharacterLeft(ocrResultId, i),
                    gdPictureOcr.GetCharacterTop(ocrResultId, i),
                    gdPictureOcr.GetCharacterRight(ocrResultId, i) - gdPictureOcr.GetCharacterLeft(ocrResultId, i),
                    gdPictureOcr.GetCharacterBottom(ocrResultId, i) - gdPictureOcr.GetCharacterTop(ocrResultId, i))
                )
            End If
        Next
        Return rectangles.ToArray()
    End Function

    ''' <summary>
    ''' Converts each pixel rectangle to inches by dividing by the resolution; for example, left 600
    ''' at 300 dpi becomes 2 inches, and a 150-pixel width becomes 0.5 inch. With the default imode
    ''' of 0, regions use mode -1 and are not editable. A positive imode selects mode 15, makes
    ''' regions editable, names them with MiningProps.AnchorString and stores their position in
    ''' MiningProps.
    ''' </summary>
    Private Shared Sub AddRegions(gdViewer As GdViewer, rectangles As Rectangle(), color As Color, horizontalResolution As Single, verticalResolution As Single, Optional imode As Integer = 0)
        Dim mode As Integer = -1
        Dim editable As Boolean = False

        If imode > 0 Then
            mode = 15
            editable = True
        End If

        ' Width and height are recomputed as Right minus Left and Bottom minus Top, which equal
        ' the Rectangle's own Width and Height.
        For Each bbox As Rectangle In rectangles
            Dim lRegion As Integer = 0
            lRegion = gdViewer.AddRegionInches("", bbox.Left / horizontalResolution, bbox.Top / verticalResolution,
                                     (bbox.Right - bbox.Left) / horizontalResolution,
                                     (bbox.Bottom - bbox.Top) / verticalResolution,
                                     CType(mode, ForegroundMixMode), color)
            gdViewer.SetRegionEditable(lRegion, editable)
            gdViewer.SetRegionBorderWidth(lRegion, 1)
            gdViewer.SetRegionBorderColor(lRegion, color)
            ' The position is read back from the viewer in pixels rather than taken from bbox.
            ' Because each pass overwrites it, the last region drawn is the one MiningProps keeps.
            If imode > 0 Then
                gdViewer.SetRegionName(lRegion, MiningProps.AnchorString)
                MiningProps.AnchorTop = gdViewer.GetRegionTopPixels(lRegion)
                MiningProps.AnchorLeft = gdViewer.GetRegionLeftPixels(lRegion)
            End If

        Next
    End Sub

    ''' <summary>
    ''' Applies the same inch conversion as AddRegions, but the values assigned below replace the
    ''' initial ones. As a result, every region here uses mode 15, is not editable and carries
    ''' MiningProps.AnchorString as its name.
    ''' </summary>
    Private Shared Sub AddAnchorRegions(gdViewer As GdViewer, rectangles As Rectangle(), color As Color, horizontalResolution As Single, verticalResolution As Single)
        Dim mode As Integer = -1
        Dim editable As Boolean = True

        mode = 15
        editable = False

        For Each bbox As Rectangle In rectangles
            Dim lRegion As Integer = 0
            lRegion = gdViewer.AddRegionInches("", bbox.Left / horizontalResolution, bbox.Top / verticalResolution,
                                     (bbox.Right - bbox.Left) / horizontalResolution,
                                     (bbox.Bottom - bbox.Top) / verticalResolution,
                                     CType(mode, ForegroundMixMode), color)
            gdViewer.SetRegionEditable(lRegion, editable)
            gdViewer.SetRegionBorderWidth(lRegion, 1)
            gdViewer.SetRegionBorderColor(lRegion, color)
            gdViewer.SetRegionName(lRegion, MiningProps.AnchorString)
            ' Stores the OCR pixel coordinates of bbox itself, unlike AddRegions, which asks the
            ' viewer. Each match overwrites the previous one, so matches with tops 100 and then
            ' 400 leave AnchorTop at 400.
            MiningProps.AnchorTop = bbox.Top
            MiningProps.AnchorLeft = bbox.Left
        Next
    End Sub

End Class
End Namespace
