' Finds, lists and marks regex matches for redaction in PDFs, sorts barcode hits and runs OCR on
' image files, all inside the worker thread. SortBarcodes reorders the class-level parallel
' barcode arrays. PDFFindinPDF copies one page into a temporary one-page PDF and collects the
' matches into caller arrays: from GdPicture page text for OCR and image types, or through a
' SautinSoft DocumentCore search otherwise. PDFImageGetRegexHitCount and GetRegexHits add one
' ListView row per match, labelled with its page. PDFImageAddRedactRegion then burns or highlights
' a rectangle on that page. OCRNicom drives the engine held in NsOCR through the shared ImgObj,
' SvrObj and CfgObj handles and saves or merges its output.
Imports GdPicture14
Imports QlmLicenseLib
Imports nsoftware.CloudStorage
Imports System.Windows.Forms
Imports REST_API_Library
Imports System.IO
Imports System.Text.RegularExpressions
Imports SautinSoft.Document
Imports System.Drawing

Partial Public Class clsWorkerThread
    ''' <summary>
    ''' Exchange sort over indices 1 to BarCount of the class-level arrays BarList, BarType, BarTop,
    ''' BarLeft, BarBottom, BarRight and barConfidence. Every swap moves all seven together, so one
    ''' barcode's fields stay on one index. Sort order 2 sorts by left ascending, 3 by left
    ''' descending, and any other value by top with a tolerance. Each array needs at least
    ''' BarCount+1 elements. A BarCount of 0 or less leaves them untouched.
    ''' </summary>
    Private Sub SortBarcodes(ByVal BarCount As Integer, BCSortOrder As Integer)
        Dim strPage As String
        Dim intTop As Integer
        Dim intLeft As Integer
        Dim intBottom As Integer
        Dim intRight As Integer
        Dim strBarType As String
        Dim intConfidence As Integer
        If BCSortOrder = 2 Then 'sort by left
            For intRLoop1 = 1 To BarCount
                'sort by left adjacency ascending
                For intRLoop2 = intRLoop1 + 1 To BarCount
                    If BarLeft(intRLoop1) > BarLeft(intRLoop2) Then
                        strPage = BarList(intRLoop1)
                        strBarType = BarType(intRLoop1)
                        intTop = BarTop(intRLoop1)
                        intLeft = BarLeft(intRLoop1)
                        intBottom = BarBottom(intRLoop1)
                        intRight = BarRight(intRLoop1)
                        intConfidence = barConfidence(intRLoop1)
                        BarList(intRLoop1) = BarList(intRLoop2)
                        BarType(intRLoop1) = BarType(intRLoop2)
                        BarTop(intRLoop1) = BarTop(intRLoop2)
                        BarLeft(intRLoop1) = BarLeft(intRLoop2)
                        BarBottom(intRLoop1) = BarBottom(intRLoop2)
                        BarRight(intRLoop1) = BarRight(intRLoop2)
                        barConfidence(intRLoop1) = barConfidence(intRLoop2)
                        BarList(intRLoop2) = strPage
                        BarType(intRLoop2) = strBarType
                        BarTop(intRLoop2) = intTop
                        BarLeft(intRLoop2) = intLeft
                        BarBottom(intRLoop2) = intBottom
                        BarRight(intRLoop2) = intRight
                        barConfidence(intRLoop2) = intConfidence
                    End If
                Next
            Next
        ElseIf BCSortOrder = 3 Then
            For intRLoop1 = 1 To BarCount
                'sort by left adjacency (descending)
                For intRLoop2 = intRLoop1 + 1 To BarCount
                    If BarLeft(intRLoop1) < BarLeft(intRLoop2) Then
                        strPage = BarList(intRLoop1)
                        strBarType = BarType(intRLoop1)
                        intTop = BarTop(intRLoop1)
                        intLeft = BarLeft(intRLoop1)
                        intBottom = BarBottom(intRLoop1)
                        intRight = BarRight(intRLoop1)
                        intConfidence = barConfidence(intRLoop1)
                        BarList(intRLoop1) = BarList(intRLoop2)
                        BarType(intRLoop1) = BarType(intRLoop2)
                        BarTop(intRLoop1) = BarTop(intRLoop2)
                        BarLeft(intRLoop1) = BarLeft(intRLoop2)
                        BarBottom(intRLoop1) = BarBottom(intRLoop2)
                        BarRight(intRLoop1) = BarRight(intRLoop2)
                        barConfidence(intRLoop1) = barConfidence(intRLoop2)
                        BarList(intRLoop2) = strPage
                        BarType(intRLoop2) = strBarType
                        BarTop(intRLoop2) = intTop
                        BarLeft(intRLoop2) = intLeft
                        BarBottom(intRLoop2) = intBottom
                        BarRight(intRLoop2) = intRight
                        barConfidence(intRLoop2) = intConfidence
                    End If
                Next
            Next
        Else
            For intRLoop1 = 1 To BarCount
                'sort by top (ascending)
                For intRLoop2 = intRLoop1 + 1 To BarCount
                    ' The 25-unit slack swaps only when the first top is more than 25 below the
                    ' second. Tops 130 and 100 swap because 130 > 125, but tops 110 and 100 do
                    ' not, so barcodes on roughly the same line are not reordered by this
                    ' comparison.
                    If BarTop(intRLoop1) > BarTop(intRLoop2) + 25 Then
                        strPage = BarList(intRLoop1)
                        strBarType = BarType(intRLoop1)
                        intTop = BarTop(intRLoop1)
                        intLeft = BarLeft(intRLoop1)
                        intBottom = BarBottom(intRLoop1)
                        intRight = BarRight(intRLoop1)
                        intConfidence = barConfidence(intRLoop1)
                        BarList(intRLoop1) = BarList(intRLoop2)
                        BarType(intRLoop1) = BarType(intRLoop2)
                        BarTop(intRLoop1) = BarTop(intRLoop2)
                        BarLeft(intRLoop1) = BarLeft(intRLoop2)
                        BarBottom(intRLoop1) = BarBottom(intRLoop2)
                        BarRight(intRLoop1) = BarRight(intRLoop2)
                        barConfidence(intRLoop1) = barConfidence(intRLoop2)
                        BarList(intRLoop2) = strPage
                        BarType(intRLoop2) = strBarType
                        BarTop(intRLoop2) = intTop
                        BarLeft(intRLoop2) = intLeft
                        BarBottom(intRLoop2) = intBottom
                        BarRight(intRLoop2) = intRight
                        barConfidence(intRLoop2) = intConfidence
                    End If
                Next
            Next
        End If

    End Sub
    ''' <summary>
    ''' Returns the number of matches of inExpression on page inPage and fills textarray with the
    ''' matched texts. replacearray gets, at the same index, either the masked text from
    ''' ReplaceCharacters or the plain text when strReplaceMask is empty. The caller must size
    ''' replacearray. textarray is replaced by a new 1000-slot array, so more than 1000 matches
    ''' raises an exception that is caught and yields 0. The early Return False exits convert to 0.
    ''' </summary>
    Public Function PDFFindinPDF(inDocGUID As String, doctype As String, InScript As String, ByVal inExpression As String, ByRef inPDF As GdPicture14.GdPicturePDF, inPage As Integer, ByRef textarray() As String, ByRef replacearray() As String, strReplaceMask As String) As Integer
        Dim TestPDF As New GdPicture14.GdPicturePDF
        Try
            ' The temp file name combines the document GUID and the page number, so each page of
            ' each document gets its own clone file.
            Dim strPDFCloneName As String = ModCCP.Temp_Path() & inDocGUID & "clonedpage" & inPage.ToString & ".pdf"
            Dim strPDFReplacement As String = ModCCP.Temp_Path() & inDocGUID & "Replacepage" & inPage.ToString & ".pdf"
            Dim m_Text(999) As String
            Dim m_ReplaceText() As String
            Dim strRedactText As String = ""
            Dim i As Integer
            TestPDF.NewPDF()
            ' Copies only the requested page into the fresh TestPDF, so both the page text and the
            ' saved clone cover that single page.
            Dim eClone As GdPicture14.GdPictureStatus = TestPDF.ClonePage(inPDF, inPage)
            If eClone <> GdPictureStatus.OK Then
                MsgBox("Error loading redaction page")
                TestPDF.CloseDocument()
                Return False
            End If
            ' A failed save is retried once after waiting _sleepWait. A second failure closes the
            ' clone and returns 0.
            eClone = TestPDF.SaveToFile(strPDFCloneName)
            If eClone <> GdPictureStatus.OK Then
                WriteThreadLog("  Clone File error. retrying page " & inPage.ToString, 1)
                Threading.Thread.Sleep(_sleepWait)
                eClone = TestPDF.SaveToFile(strPDFCloneName)
                If eClone <> GdPictureStatus.OK Then
                    TestPDF.CloseDocument()
                    Return False

                End If
            End If
            DocumentCore.Serial = "YOUR-SAUTINSOFT-SERIAL"
            WriteThreadLog("   Loading RedactionDocument", 3)
            Try
                ' Case-insensitive pattern. An invalid expression throws here and the inner Catch
                ' returns 0.
                Dim myReg As New Regex(inExpression, RegexOptions.IgnoreCase)
                Dim replacecount As Integer = 0
                Dim replaceindex As Integer
                Dim replacetotal As Integer = 0

                ' OCR and image documents are searched in the text layer returned by GdPicture.
                ' Other types are searched by loading the saved clone file into DocumentCore.
                If doctype.ToLower = "pdfocr" Or doctype.ToLower = "image" Or doctype.ToLower = "pdfimage" Then
                    Dim strPageText As String = TestPDF.GetPageText()
                    Dim myTextmatches = myReg.Matches(strPageText, 0)
                    replacetotal = myTextmatches.Count
                    For Each myMatch As Match In myTextmatches
                        ' A Match's Captures collection holds just the match itself, so each match
                        ' adds one entry and replacecount ends equal to replacetotal.
                        For Each myCapture As Capture In myMatch.Captures
                            If strReplaceMask <> "" Then
                                replacearray(replacecount) = ReplaceCharacters(myCapture.Value, strReplaceMask)
                                m_Text(replacecount) = myCapture.Value
                            Else
                                m_Text(replacecount) = myCapture.Value
                                replacearray(replacecount) = myCapture.Value
                            End If
                            replacecount += 1
                        Next
                    Next
                Else
                    Dim PDFDocument As New DocumentCore
                    If IsNothing(PDFDocument) = False Then
                        PDFDocument = DocumentCore.Load(strPDFCloneName)
                    End If
                    replacecount = 0
                    ' DocumentCore.Find yields one ContentRange per hit, and ToString gives the
                    ' hit's text for both arrays.
                    For Each RedactText As ContentRange In PDFDocument.Content.Find(myReg)
                        If strReplaceMask <> "" Then
                            replacearray(replacecount) = ReplaceCharacters(RedactText.ToString, strReplaceMask)
                            m_Text(replacecount) = RedactText.ToString
                        Else
                            m_Text(replacecount) = RedactText.ToString
                            replacearray(replacecount) = RedactText.ToString
                        End If
                        replacecount += 1
                    Next
                    replacetotal = replacecount
                End If
                ' Slots past the last match stay Nothing. Callers should read only the first
                ' returned-count entries.
                textarray = m_Text
                TestPDF.CloseDocument()
                Return replacetotal
            Catch ex As Exception
                TestPDF.CloseDocument()
                NotifyError("    PDFFindinPDF" & ex.Message)
                Return 0
            End Try

        Catch ex As Exception
            NotifyError("    PDFFindinPDF" & ex.Message)
            Return 0
        Finally
            ' Runs on every exit, including the early returns, so the one-page clone is always
            ' disposed.
            TestPDF.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the number of matches of inpattern and adds one ListView row per match through
    ''' GetRegexHits. Without SearchAllPages, the text comes from whichever page is currently
    ''' selected in inPDF, and inPage only labels the rows. With SearchAllPages, every page is
    ''' selected in turn and the last page stays selected afterward.
    ''' </summary>
    Public Function PDFImageGetRegexHitCount(ByRef inPDF As GdPicture14.GdPicturePDF, ByVal intype As String, ByVal inpattern As String, ByVal inPage As Integer, ByRef MyListView As ListView, ByRef SearchAllPages As Boolean, ByVal blnSearchWholeWord As Boolean) As Integer
        Dim lblnIsWordFound As Boolean = False
        Dim lblnIsNumberFound As Boolean = False
        Dim lstrSearchtext As String
        Dim lintRegexHitCount As Integer
        Try
            lstrSearchtext = inPDF.GetPageText
            If intype.ToLower.Contains("gender") Then
                blnSearchWholeWord = True
                ' Gender patterns are wrapped so a match cannot touch a word character on either
                ' side. For example, "male" then no longer matches inside "female".
                inpattern = "(?<!\w)(?:" & inpattern & ")(?!\w)"
            End If

            'search the entire document when searching for lastname in full name or company names without first,last
            If SearchAllPages Then
                For lintPageCount As Integer = 1 To inPDF.GetPageCount
                    inPDF.SelectPage(lintPageCount)
                    lstrSearchtext = inPDF.GetPageText
                    lintRegexHitCount += GetRegexHits(lstrSearchtext, intype, inpattern, MyListView, lintPageCount)
                Next
            Else
                lintRegexHitCount = GetRegexHits(lstrSearchtext, intype, inpattern, MyListView, inPage)
            End If
            Return lintRegexHitCount
        Catch ex As Exception
            NotifyError("   PDFImageGetRegexHitCount: " & ex.Message)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Returns 1 when myRegex matches anywhere in inSearchtext and 0 when it does not or when the
    ''' pattern is invalid. The options come from SetRegexOptions, as in GetRegexHits.
    ''' </summary>
    Private Function IsRegexFound(ByVal inSearchtext As String, ByVal myRegex As String, inPage As Integer) As Integer
        Try
            Dim OPTIONS As RegexOptions = SetRegexOptions()
            Dim reg As Regex = New Regex(myRegex, OPTIONS)
            Dim lmatch As Match = Nothing
            Dim intLoop As Integer = 0

            Dim currentpatterntext As String = inSearchtext
            Dim main As Regex
            Dim matchvar As Match
            main = New Regex(myRegex, OPTIONS)
            matchvar = main.Match(currentpatterntext)
            If matchvar.Success Then
                Console.WriteLine(matchvar.Value)
            End If
            If matchvar.Success Then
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
    ''' Adds one ListView row per match with columns match text, type, page and "1". The row's Name
    ''' is "Pg&lt;page&gt;-&lt;match&gt;" and its Tag is the page number. Returns the match count.
    ''' For example, two "Smith" hits on page 3 give two rows both named "Pg3-Smith" and a return of
    ''' 2.
    ''' </summary>
    Private Function GetRegexHits(ByVal inSearchtext As String, intype As String, ByVal myRegex As String, ByRef lvListView As ListView, inPage As Integer) As Integer
        Try
            Dim OPTIONS As RegexOptions = SetRegexOptions()
            Dim reg As Regex = New Regex(myRegex, OPTIONS)
            Dim lmatch As Match = Nothing
            Dim intLoop As Integer = 0
            Dim strMATCH As String

            For Each lmatch In reg.Matches(inSearchtext)
                strMATCH = lmatch.Value
                Dim lvNewitem As New ListViewItem
                Dim blnNewitem As Boolean = False
                lvNewitem.SubItems(0).Text = strMATCH 'Members
                lvNewitem.SubItems.Add(intype)
                lvNewitem.SubItems.Add(inPage.ToString)
                lvNewitem.SubItems.Add("1")
                lvNewitem.Name = "Pg" & inPage.ToString & "-" & strMATCH
                lvNewitem.Tag = inPage
                lvListView.Items.Add(lvNewitem)
                ' Refreshing after each add redraws the list as rows arrive, at the cost of one
                ' redraw per match.
                lvListView.Refresh()
                intLoop += 1
            Next
            ' After the loop, lmatch still holds the last match. It stays Nothing only when there
            ' were no matches, which returns 0. Matches from Matches are always successful, so
            ' otherwise the count is returned.
            If IsNothing(lmatch) Then
                Return 0
            Else
                If lmatch.Success Then Return intLoop
            End If
        Catch ex As Exception
            NotifyError("    GetRegexHits: " & ex.Message)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Loads the file, replaces every case-insensitive hit of each item's Tag pattern with that
    ''' item's Text, and saves the result beside the source as "&lt;name&gt;Replaced.pdf". The
    ''' source file is left unchanged. Items are applied in list order, so a later pattern searches
    ''' text already changed by earlier ones.
    ''' </summary>
    Public Sub replaceredactionpatterns(ByVal strLoadPath As String, ByRef inlistview As ListView)
        Try
            '//process the redraction patterns
            DocumentCore.Serial = "YOUR-SAUTINSOFT-SERIAL"
            Dim document = DocumentCore.Load(strLoadPath)
            For piLoop As Integer = 0 To inlistview.Items.Count - 1
                ' Tag is converted to the pattern string here, so every item must carry a valid
                ' regex in Tag or the whole pass stops in the Catch.
                Dim patterng2 As New Regex(inlistview.Items(piLoop).Tag, RegexOptions.IgnoreCase)
                For Each range0 As ContentRange In document.Content.Find(patterng2)
                    range0.Replace(inlistview.Items(piLoop).Text)
                Next
            Next
            Dim strNewPDF As String = Path.GetDirectoryName(strLoadPath) & "\" & Path.GetFileNameWithoutExtension(strLoadPath) & "Replaced.pdf"
            document.Save(strNewPDF, New PdfSaveOptions())

        Catch ex As Exception
            NotifyError("    replaceredactionpatterns: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Draws a mask rectangle in inches from the page's top-left corner. A black or white mask adds
    ''' and applies a redaction region, which removes the content underneath and fills it. Any other
    ''' mask draws a translucent gold rectangle that only highlights.
    ''' </summary>
    Public Sub PDFImageAddRedactRegion(ByVal inPDF As GdPicture14.GdPicturePDF, ByVal inMask As String, ByVal inType As String, ByVal inPage As Integer, ByVal leftCoordinate As Single, ByVal topCoordinate As Single, regionWidth As Single, regionheight As Single)
        Try
            'move\adjust mask coordinates and dimensions 
            'Integers are not placed corectly from textsearch
            If inType.ToLower.Contains("minnum") Or inType.ToLower.Contains("serv") Then
                ' For minnum and serv types the box moves down 1.5% and shrinks to 80% height. For
                ' example, top 2.0 becomes 2.03 and height 0.25 becomes 0.2. Every box is also
                ' widened by 1%.
                topCoordinate = topCoordinate * 1.015
                regionheight = regionheight * 0.8
            End If
            regionWidth = regionWidth * 1.01
            inPDF.SelectPage(inPage)
            ' Units and origin are set before the region is added because the incoming coordinates
            ' are inches measured from the top-left.
            inPDF.SetMeasurementUnit(GdPicture14.PdfMeasurementUnit.PdfMeasurementUnitInch)
            inPDF.SetOrigin(GdPicture14.PdfOrigin.PdfOriginTopLeft)
            Dim CurrentColor As Color
            If inMask.ToLower.Contains("black") Then
                CurrentColor = Color.Black
                inPDF.SetFillColor(CurrentColor)
                inPDF.AddRedactionRegion(leftCoordinate, topCoordinate, regionWidth, regionheight, 0, 0, 0)
                inPDF.ApplyRedaction()
            ElseIf inMask.ToLower.Contains("white") Then
                CurrentColor = Color.White
                inPDF.SetFillColor(CurrentColor)
                inPDF.AddRedactionRegion(leftCoordinate, topCoordinate, regionWidth, regionheight, 255, 255, 255)
                inPDF.ApplyRedaction()
            Else
                CurrentColor = Color.Gold
                ' An alpha of 75 out of 255 keeps the gold fill see-through, and DrawRectangle is
                ' called with fill on and stroke off.
                inPDF.SetFillAlpha(75)
                inPDF.SetFillColor(CurrentColor)
                inPDF.DrawRectangle(leftCoordinate, topCoordinate, regionWidth, regionheight, True, False)

            End If

        Catch ex As Exception
            NotifyError("    PDFImageAddRedactRegion: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Loads inFile into ImgObj and clears its blocks. Then it recreates SvrObj from CfgObj, runs
    ''' page processing while frmProcessing is shown modally, and saves the result to
    ''' OutputFilePath. Engine results above &amp;H70000000 are treated as errors. Returns True only
    ''' when the final save succeeds, and the image is unloaded on each path after a successful
    ''' load.
    ''' </summary>
    Public Function OCRNicom(ByVal inFile As String, OutputFilePath As String) As Boolean
        Dim z As Boolean = True
        InitializeNicomSoft()
        If NsOCR Is Nothing Then
            WriteThreadLog("Error creating OCR engine", 1)
            Return False
        End If
        Dim result As Integer = NsOCR.Img_LoadFile(ImgObj, inFile)
        If result <> 0 Then
            WriteThreadLog("Error loading image file into OCR engine", 1)
            NsOCR.Img_Unload(ImgObj)
            Return False
        End If
        NsOCR.Img_DeleteAllBlocks(ImgObj)
        'get nicom file options
        LoadNicomOptions()
        Try

            Dim intPageCount As Integer = NsOCR.Img_GetPageCount(ImgObj)
            ' Any server object left from an earlier run is destroyed before a new one is created
            ' into SvrObj.
            If SvrObj <> 0 Then NsOCR.Svr_Destroy(SvrObj)
            result = NsOCR.Svr_Create(CfgObj, 1, SvrObj)
            Dim mnuOCR As New frmProcessing
            mnuOCR.OCRmode = 1
            result = NsOCR.Ocr_ProcessPages(ImgObj, SvrObj, 0, -1, 0, 1)
            mnuOCR.ShowDialog()
            ' This check only logs the processing result. The result that decides failure is the
            ' dialog's res read next.
            If result > &H70000000 Then
                WriteThreadLog("Img_OCR" & result.ToString, 1)
            End If
            result = mnuOCR.res
            mnuOCR.Dispose()
            If result > &H70000000 Then
                WriteThreadLog("Svr_SaveToFile" & result.ToString, 1)
                NsOCR.Img_Unload(ImgObj)
                Return False
            End If
            ' The output file's base name and two fixed strings are set as document info before
            ' saving.
            NsOCR.Svr_SetDocumentInfo(SvrObj, 4, System.IO.Path.GetFileNameWithoutExtension(OutputFilePath))
            NsOCR.Svr_SetDocumentInfo(SvrObj, 3, "LanmeRix")
            NsOCR.Svr_SetDocumentInfo(SvrObj, 2, "ImageRamp Batch")

            'check output directory structure
            If Directory.Exists(Path.GetDirectoryName(OutputFilePath)) = False Then
                Directory.CreateDirectory(Path.GetDirectoryName(OutputFilePath))
            End If
            If _AppendToExisting = True Then
                If File.Exists(OutputFilePath) Then
                    ' When appending to an existing file, the output is first saved to tempPDF.pdf
                    ' and then merged into OutputFilePath by MergePDF. Deleting the old temp file
                    ' first means a missing file does not throw.
                    File.Delete(Temp_Path() & "\tempPDF.pdf")
                    result = NsOCR.Svr_SaveToFile(SvrObj, Temp_Path() & "\tempPDF.pdf")
                    MergePDF(OutputFilePath, Temp_Path() & "\tempPDF.pdf")
                Else
                    result = NsOCR.Svr_SaveToFile(SvrObj, OutputFilePath)
                End If

            Else
                result = NsOCR.Svr_SaveToFile(SvrObj, OutputFilePath)
            End If
            NsOCR.Img_Unload(ImgObj)
            ' Only the save's result is checked here. The merge's outcome is not reflected in the
            ' return value.
            If result > &H70000000 Then
                WriteThreadLog("LanmeRixOCR Save Pages Error " & result.ToString, 1)
                z = False
                Return False
            End If
            Return True
        Catch ex As Exception
            ' Unloads the image and records the exception through DBAddException with fixed
            ' labels, then reports failure.
            NsOCR.Img_Unload(ImgObj)
            DBAddException("NicomOSR", "OCRProcessing", "InitializeNicomSoft", ex.Message)
            Return False
        End Try

    End Function
End Class
