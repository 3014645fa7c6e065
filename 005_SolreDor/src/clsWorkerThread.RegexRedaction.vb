' Counts pages in image and PDF files, reorders the worker's parallel barcode arrays by position,
' finds regex matches in PDF page text, swaps matched patterns in a document and marks regions on
' PDF pages. Page counting keeps the loaded image in the shared m_CurrentImage handle, and the
' barcode sort works on the shared Bar* arrays, so both change class state that other code reads.
' PDFImageGetRegexHitCount passes page text to GetRegexHits, which adds one ListView row per
' match. PDFFindinPDF fills caller-supplied arrays with the found text and its masked form.
' PDFImageAddRedactRegion expects coordinates in inches from the page's top-left corner.
Imports System.Text.RegularExpressions
Imports System.IO

Partial Public Class clsWorkerThread

    ''' <summary>
    ''' Returns the page count of a TIFF, JPEG or PDF file. It returns 0 when the extension is not
    ''' one of these or the image fails to load, and -1 when an exception is raised. The extension
    ''' is lower-cased first, so ".TIF" and ".tif" are treated the same.
    ''' </summary>
    Private Function threadGetPageCount(ByVal inFile As String) As Integer
        Try
            Dim intPageCount = 0
            Dim ext As String = System.IO.Path.GetExtension(inFile).ToLower

            If ext = ".tif" Or ext = ".tiff" _
                Or ext = ".jpg" Or ext = ".jpeg" Then
                'reset image
                GDImaging.ReleaseGdPictureImage(m_CurrentImage)
                m_CurrentImage = 0
                'load source image
                m_CurrentImage = GDImaging.CreateGdPictureImageFromFile(inFile)
                If m_CurrentImage = 0 Then
                    Return 0
                End If
                'Get PageCount
                If GDImaging.TiffIsMultiPage(m_CurrentImage) Then
                    intPageCount = GDImaging.GetPageCount(m_CurrentImage)
                Else
                    intPageCount = 1
                End If
            ElseIf ext = ".pdf" Then
                ' The PDF is opened only to read its count, then closed and disposed within this
                ' branch.
                Dim pdf = New GdPicture14.GdPicturePDF
                pdf.LoadFromFile(inFile, False)
                intPageCount = pdf.GetPageCount
                pdf.CloseDocument()
                pdf.Dispose()
            End If
            Return intPageCount
        Catch ex As Exception
            NotifyError("   ThreadGetPageCount: " & ex.Message)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Reorders entries 1..BarCount of the barcode arrays in place with an exchange sort. Order 2
    ''' sorts by BarLeft ascending, order 3 by BarLeft descending, and any other value sorts top to
    ''' bottom. Every swap moves all seven arrays together, so each index keeps describing one
    ''' barcode. Index 0 is never read.
    ''' </summary>
    Private Sub SortBarcodes(ByVal BarCount As Integer, ByVal BCSortOrder As Integer)
        Dim j As Integer
        Dim i As Integer
        Dim itmp As String
        Dim ttmp As String
        Dim Tmp1 As Integer
        Dim Tmp2 As Integer
        Dim Tmp3 As Integer
        Dim Tmp4 As Integer
        Dim Tmp5 As Integer
        If BCSortOrder = 2 Then
            ' Sort from Left to right
            For j = 1 To BarCount
                For i = j + 1 To BarCount
                    If BarLeft(j) > BarLeft(i) Then
                        ' Saves the whole j row before overwriting it with row i. The same
                        ' three-step swap appears in all three branches.
                        itmp = BarList(j)
                        ttmp = BarType(j)
                        Tmp1 = BarTop(j)
                        Tmp2 = BarLeft(j)
                        Tmp3 = BarBottom(j)
                        Tmp4 = BarRight(j)
                        Tmp5 = barConfidence(j)
                        BarList(j) = BarList(i)
                        BarType(j) = BarType(i)
                        BarTop(j) = BarTop(i)
                        BarLeft(j) = BarLeft(i)
                        BarBottom(j) = BarBottom(i)
                        BarRight(j) = BarRight(i)
                        barConfidence(j) = barConfidence(i)
                        BarList(i) = itmp
                        BarType(i) = ttmp
                        BarTop(i) = Tmp1
                        BarLeft(i) = Tmp2
                        BarBottom(i) = Tmp3
                        BarRight(i) = Tmp4
                        barConfidence(i) = Tmp5
                    End If
                Next
            Next
            Exit Sub
        End If
        If BCSortOrder = 3 Then
            ' Sort from Right to left
            For j = 1 To BarCount
                For i = j + 1 To BarCount
                    If BarLeft(j) < BarLeft(i) Then
                        itmp = BarList(j)
                        ttmp = BarType(j)
                        Tmp1 = BarTop(j)
                        Tmp2 = BarLeft(j)
                        Tmp3 = BarBottom(j)
                        Tmp4 = BarRight(j)
                        Tmp5 = barConfidence(j)
                        BarList(j) = BarList(i)
                        BarType(j) = BarType(i)
                        BarTop(j) = BarTop(i)
                        BarLeft(j) = BarLeft(i)
                        BarBottom(j) = BarBottom(i)
                        BarRight(j) = BarRight(i)
                        barConfidence(j) = barConfidence(i)
                        BarList(i) = itmp
                        BarType(i) = ttmp
                        BarTop(i) = Tmp1
                        BarLeft(i) = Tmp2
                        BarBottom(i) = Tmp3
                        BarRight(i) = Tmp4
                        barConfidence(i) = Tmp5
                    End If
                Next
            Next
            Exit Sub
        End If
        ' Sort from top to bottom
        For j = 1 To BarCount
            For i = j + 1 To BarCount
                ' The 25-unit tolerance keeps barcodes on roughly the same line in their current
                ' order. For example, tops of 100 and 90 are not swapped because 100 > 115 is
                ' false, but tops of 200 and 100 are swapped because 200 > 125.
                If BarTop(j) > BarTop(i) + 25 Then
                    itmp = BarList(j)
                    ttmp = BarType(j)
                    Tmp1 = BarTop(j)
                    Tmp2 = BarLeft(j)
                    Tmp3 = BarBottom(j)
                    Tmp4 = BarRight(j)
                    Tmp5 = barConfidence(j)
                    BarList(j) = BarList(i)
                    BarType(j) = BarType(i)
                    BarTop(j) = BarTop(i)
                    BarLeft(j) = BarLeft(i)
                    BarBottom(j) = BarBottom(i)
                    BarRight(j) = BarRight(i)
                    barConfidence(j) = barConfidence(i)
                    BarList(i) = itmp
                    BarType(i) = ttmp
                    BarTop(i) = Tmp1
                    BarLeft(i) = Tmp2
                    BarBottom(i) = Tmp3
                    BarRight(i) = Tmp4
                    barConfidence(i) = Tmp5
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Copies page inPage into a fresh PDF and saves it to a temp file named from the GUID and the
    ''' page number. It then collects every regex match, case-insensitive, into textarray. The
    ''' matching replacearray entry holds the masked text, or the same text when no mask is given.
    ''' It returns the match count, or 0 on any failure. replacearray must already be large enough
    ''' for the matches.
    ''' </summary>
    Public Function PDFFindinPDF(ByVal inDocGUID As String, ByVal doctype As String, _
   ByVal InScript As String, _
        ByVal inExpression As String, ByRef inPDF As GdPicture14.GdPicturePDF, ByVal inPage As Integer, ByRef textarray() As String, ByRef replacearray() As String, ByVal strReplaceMask As String) As Integer
        Dim counter As Integer = 0
        Dim ModPDF As New GdPicture14.GdPicturePDF
        Try
            Dim ClonedFileName As String = ModCCP.Temp_Path & inDocGUID & "clonedpage" & inPage.ToString & ".pdf"
            Dim redactedfilename As String = ModCCP.Temp_Path & inDocGUID & "Replacepage" & inPage.ToString & ".pdf"
            ' Has room for 1000 matches, indices 0..999. A further match throws, and the inner
            ' Catch turns that into a return of 0.
            Dim replacepattern(999) As String
            ModPDF.NewPDF()
            ' The code treats a True (non-zero) clone status as failure.
            If ModPDF.ClonePage(inPDF, inPage) Then
                MsgBox("Error loading redaction page")
                ModPDF.CloseDocument()
                Return 0
            End If
            ' A failed save is retried once after _sleepWait; if the second save also fails, the
            ' function gives up with 0.
            If ModPDF.SaveToFile(ClonedFileName) Then
                WriteThreadLog("  Clone File error. retrying page " & inPage.ToString, 1)
                Threading.Thread.Sleep(_sleepWait)
                If ModPDF.SaveToFile(ClonedFileName) Then
                    ModPDF.CloseDocument()
                    Return 0
                End If
            End If
            SautinSoft.Document.DocumentCore.Serial = "YOUR_DOCUMENT_SERIAL"
            WriteThreadLog("   Loading RedactionDocument", 3)
            Try
                Dim SSExpression As New Regex(inExpression, RegexOptions.IgnoreCase)
                Dim replacecount As Integer = 0, matches As Integer = 0
                ' Scanned or image-based pages are searched in the page text read from the cloned
                ' PDF. All other types are loaded from the saved clone file and searched with the
                ' document library's Find.
                If doctype.ToLower = "pdfocr" Or doctype.ToLower = "image" Or doctype.ToLower = "pdfimage" Then
                    Dim scanpageresult As String = ModPDF.GetPageText()
                    Dim matchCollection As MatchCollection = SSExpression.Matches(scanpageresult, 0)
                    matches = matchCollection.Count
                    For Each regexMatch As Match In matchCollection
                        ' A Match's Captures holds the match itself, so each match adds one entry
                        ' and replacecount ends up equal to matches.
                        For Each regexCapture As Capture In regexMatch.Captures
                            If Not strReplaceMask = "" Then
                                replacearray(replacecount) = ReplaceCharacters(regexCapture.Value, strReplaceMask)
                                replacepattern(replacecount) = regexCapture.Value
                            Else
                                replacepattern(replacecount) = regexCapture.Value
                                replacearray(replacecount) = regexCapture.Value
                            End If
                            replacecount += 1
                        Next
                    Next
                Else
                    Dim readchildtext As New SautinSoft.Document.DocumentCore
                    If Not IsNothing(readchildtext) Then
                        readchildtext = SautinSoft.Document.DocumentCore.Load(ClonedFileName)
                    End If

                    replacecount = 0
                    For Each Item In readchildtext.Content.Find(SSExpression)
                        If Not strReplaceMask = "" Then
                            replacearray(replacecount) = ReplaceCharacters(Item.ToString, strReplaceMask)
                            replacepattern(replacecount) = Item.ToString
                        Else
                            replacepattern(replacecount) = Item.ToString
                            replacearray(replacecount) = Item.ToString
                        End If
                        replacecount += 1
                    Next
                    matches = replacecount
                End If
                ' The caller's array is replaced by this local 1000-slot array, not filled in
                ' place.
                textarray = replacepattern
                ModPDF.CloseDocument()
                Return matches
            Catch ex As Exception
                ModPDF.CloseDocument()
                NotifyError("    PDFFindinPDF" & ex.Message)
                Return 0
            End Try
        Catch ex As Exception
            NotifyError("    PDFFindinPDF" & ex.Message)
            Return 0
        Finally
            ' Runs on every exit path, including the early returns, so the cloned document is
            ' always disposed.
            ModPDF.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts regex hits and adds each one to MyListView. It searches either the currently selected
    ''' page or, when SearchAllPages is set, every page in turn, and returns the summed count or 0
    ''' on error.
    ''' </summary>
    Public Function PDFImageGetRegexHitCount(ByRef inPDF As GdPicture14.GdPicturePDF, ByVal intype As String, ByVal inpattern As String, ByVal inPage As Integer, ByRef MyListView As ListView, ByRef SearchAllPages As Boolean,
                    ByVal blnSearchWholeWord As Boolean) As Integer
        Try
            Dim pagetext As String
            pagetext = inPDF.GetPageText()
            'some descriptors are searched as whole terms
            If intype.ToLower.Contains("gender") Then
                blnSearchWholeWord = True
                ' The lookarounds limit matches to whole terms: with pattern "male", the "male"
                ' inside "female" is rejected because a word character precedes it.
                inpattern = "(?<!\w)(?:" & inpattern & ")(?!\w)"
            End If
            Dim Resultcount As Integer
            If SearchAllPages Then
                Dim numpages = inPDF.GetPageCount
                For ipage As Integer = 1 To numpages
                    ' Selecting each page changes inPDF's current page, so the last page stays
                    ' selected after the loop.
                    inPDF.SelectPage(ipage)
                    pagetext = inPDF.GetPageText()
                    Resultcount = Resultcount + GetRegexHits(pagetext, intype, inpattern, MyListView, ipage)
                Next
            Else
                ' The text came from whatever page was selected on entry, but the rows are
                ' labelled with inPage, so the caller must have selected inPage already.
                Resultcount = GetRegexHits(pagetext, intype, inpattern, MyListView, inPage)
            End If
            Return Resultcount
        Catch ex As Exception
            NotifyError("   PDFImageGetRegexHitCount: " & ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns 1 if myRegex matches anywhere in inSearchtext and 0 otherwise, also on error; the
    ''' matched text is written to the console. inPage is not used.
    ''' </summary>
    Private Function IsRegexFound(ByVal inSearchtext As String, ByVal myRegex As String,
                                  ByVal inPage As Integer) As Integer
        Try
            Dim Myoptions As System.Text.RegularExpressions.RegexOptions = SetRegexOptions()
            Dim myrx As New Regex(myRegex, Myoptions)
            Dim MyRegMath As Match = Nothing
            Dim Matches As Integer = 0

            Dim currentpatterntext As String
            currentpatterntext = inSearchtext
            Dim reg As New System.Text.RegularExpressions.Regex(myRegex, Myoptions)
            Dim m As System.Text.RegularExpressions.Match = reg.Match(currentpatterntext)
            If m.Success Then
                Console.WriteLine(m.Value)
            End If
            If m.Success Then
                Return 1
            Else
                Return 0
            End If
        Catch ex As Exception
            NotifyError("    GetRegexHits: " & ex.Message)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Adds one ListView row per match: the matched text, the type, the page, and the fixed count
    ''' "1". The row key has the form "Pg3-abc" and the Tag holds the page number. It returns the
    ''' number of matches.
    ''' </summary>
    Private Function GetRegexHits(ByVal inSearchtext As String, ByVal intype As String, ByVal myRegex As String, ByRef lvListView As ListView, ByVal inPage As Integer) As Integer
        Try
            Dim Myoptions As System.Text.RegularExpressions.RegexOptions = SetRegexOptions()
            Dim myrx As New Regex(myRegex, Myoptions)
            Dim patterntext As String
            Dim MyRegMath As Match = Nothing
            Dim Matches As Integer = 0
            For Each MyRegMath In myrx.Matches(inSearchtext)
                patterntext = MyRegMath.Value
                Dim lvItem = New System.Windows.Forms.ListViewItem
                lvItem.SubItems(0).Text = patterntext
                lvItem.SubItems.Add(intype)
                lvItem.SubItems.Add(inPage.ToString)
                lvItem.SubItems.Add("1")
                lvItem.Name = "Pg" + inPage.ToString + "-" + patterntext
                lvItem.Tag = inPage
                lvListView.Items.Add(lvItem)
                ' Refreshing after every add redraws the list while a long search is still
                ' running.
                lvListView.Refresh()
                Matches = Matches + 1
            Next
            'No match was found on this page
            If IsNothing(MyRegMath) Then
                Return 0
            End If
            If MyRegMath.Success Then
                Return Matches
            Else
                Return 0
            End If
        Catch ex As Exception
            NotifyError("    GetRegexHits: " & ex.Message)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Loads the document and, for each ListView row, treats the row's Tag as a case-insensitive
    ''' regex and its Text as the replacement. Rows run in list order, so later patterns see text
    ''' already replaced by earlier ones. Errors are reported and nothing is saved.
    ''' </summary>
    Public Sub replaceredactionpatterns(ByVal strLoadPath As String, ByRef inlistview As ListView)
        Try
            SautinSoft.Document.DocumentCore.Serial = "YOUR_DOCUMENT_SERIAL"
            Dim readchildtext As SautinSoft.Document.DocumentCore = SautinSoft.Document.DocumentCore.Load(strLoadPath)

            For i = 0 To inlistview.Items.Count - 1
                Dim searchtext As New Regex(CStr(inlistview.Items(i).Tag), RegexOptions.IgnoreCase)

                For Each Item In readchildtext.Content.Find(searchtext)
                    Item.Replace(inlistview.Items(i).Text)
                Next
            Next
            ' The copy goes next to the source with "Replaced" appended: "in.pdf" becomes
            ' "inReplaced.pdf". The original file is left untouched.
            Dim newfilename As String = Path.GetDirectoryName(strLoadPath) & "\" & Path.GetFileNameWithoutExtension(strLoadPath) & "Replaced.pdf"
            readchildtext.Save(newfilename, New SautinSoft.Document.PdfSaveOptions())
        Catch ex As Exception
            NotifyError("    replaceredactionpatterns: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Marks a rectangle on page inPage. A mask containing "black" or "white" permanently redacts
    ''' the area with that colour. Any other mask only draws a translucent gold highlight over the
    ''' page and leaves the content underneath.
    ''' </summary>
    Public Sub PDFImageAddRedactRegion(ByVal inPDF As GdPicture14.GdPicturePDF, ByVal inMask As String, ByVal inType As String, ByVal inPage As Integer, ByVal leftCoordinate As Single, ByVal topCoordinate As Single, ByVal regionWidth As Single, ByVal regionheight As Single)
        Try
            ' For types containing "minnum" or "serv", the box is moved down and shortened: a top
            ' of 2.0 becomes 2.03 and a height of 0.25 becomes 0.2.
            If inType.ToLower.Contains("minnum") Or inType.ToLower.Contains("serv") Then
                topCoordinate = topCoordinate * 1.015
                regionheight = regionheight * 0.8
            End If

            ' Widens the box by 1% for every type, so 3.0 inches becomes 3.03.
            regionWidth = (regionWidth * 1.01)
            inPDF.SelectPage(inPage)
            ' These settings must come before drawing, because the coordinates are read as inches
            ' from the top-left corner.
            inPDF.SetMeasurementUnit(GdPicture14.PdfMeasurementUnit.PdfMeasurementUnitInch)
            inPDF.SetOrigin(GdPicture14.PdfOrigin.PdfOriginTopLeft)

            Dim datacolor As System.Drawing.Color
            ' The checks are case-insensitive substring tests, and "black" wins if a mask mentions
            ' both colours.
            If inMask.ToLower.Contains("black") Then
                datacolor = System.Drawing.Color.Black
                inPDF.SetFillColor(datacolor)
                inPDF.AddRedactionRegion(leftCoordinate, topCoordinate, regionWidth, regionheight, 0, 0, 0)
                ' Applying right away removes the covered content now rather than leaving a
                ' pending region.
                inPDF.ApplyRedaction()
            ElseIf inMask.ToLower.Contains("white") Then
                datacolor = System.Drawing.Color.White
                inPDF.SetFillColor(datacolor)
                inPDF.AddRedactionRegion(leftCoordinate, topCoordinate, regionWidth, regionheight, 255, 255, 255)
                inPDF.ApplyRedaction()
            Else
                datacolor = System.Drawing.Color.Gold
                ' Alpha 75 out of 255 keeps the highlight translucent so the text below stays
                ' readable.
                inPDF.SetFillAlpha(75)
                inPDF.SetFillColor(datacolor)
                inPDF.DrawRectangle(leftCoordinate, topCoordinate,
                 regionWidth, regionheight, True, False)
            End If
        Catch ex As Exception
            NotifyError("    PDFImageAddRedactRegion: " & ex.Message)
        End Try
    End Sub
End Class
