' Applies privacy patterns to a document's PDF: each pattern row from a workflow data set either
' redacts barcode regions or finds text matches, marks them with redaction or highlight regions,
' and records each hit in a list view and a privacy audit database. ProcessWorkflows drives the
' run. For "image" and "pdfimage" documents it first runs OCR, then calls RedactBarcodes or the
' text search helpers for each pattern, saves the marked PDF and updates the document status. For
' documents of type "image", redactions go onto a second PDF loaded from the original file, and
' that PDF is the one saved. OCRPDF rebuilds a PDF in place by OCRing each page and swapping the
' result in, and ReplaceCharacters masks a string by a pattern of asterisks.
Imports System.Data.SqlClient
Imports System.IO
Imports GdPicture14
Partial Public Class clsWorkerThread
    ''' <summary>
    ''' Returns the number of barcode regions redacted across all pages. Any exception is passed
    ''' on to the caller.
    ''' </summary>
    Private Function RedactBarcodes(ByRef tmpDoc As BatchItems, ByRef mypdf As GdPicturePDF, strMask As String) As Integer
        Try
            Dim lngInfractionCount As Integer
            Dim strInBarcodes As String
            Dim strPgfile As Object
            Dim x As Integer
            Dim y As Integer
            Dim w As Integer
            Dim h As Integer
            Dim intX0 As Single
            Dim intY0 As Single
            Dim intx1 As Single
            Dim inty1 As Single
            Dim BarCodePos() As String
            Dim BarCodeArray() As String
            Dim intTotal As Integer
            Dim StartPos As Integer
            Dim intPDFPgw As Single
            Dim intPDFPgh As Single
            Dim intpH As Single
            Dim intpW As Single
            Dim prj As Integer
            Dim prjTotal As Integer
            Dim tmppos As String()
            Dim tmpbc As String()
            Dim i As Integer

            ' These starting sizes are replaced whenever a page has barcodes, since Split returns
            ' new arrays.
            ReDim BarCodePos(10)
            ReDim BarCodeArray(10)
            prj = 0
            prjTotal = 0

            ' The loop below reads each page's Barcodes and BarcodePositions from threadPages, so
            ' it relies on this call leaving entries there for pages 1 through PageCount.
            ReadBarcodes(tmpDoc.ImageFile, 1, 0)

            intTotal = tmpDoc.PageCount

            For PageNum As Integer = 1 To intTotal

                strInBarcodes = threadPages(PageNum).Barcodes

                strPgfile = threadPages(PageNum)

                If strInBarcodes <> "" Then
                    ' Positions and values are both pipe-delimited, with one entry per barcode.
                    ' Only the position list drives the loop, and empty entries, such as one after
                    ' a trailing pipe, are skipped.
                    BarCodePos = threadPages(PageNum).BarcodePositions.Split("|")
                    BarCodeArray = strInBarcodes.Split("|")
                    For r As Integer = 0 To BarCodePos.Length - 1
                        If BarCodePos(r).Length > 0 Then

                            ' Each position entry holds comma-separated x, y, width and height in
                            ' image coordinates; "10,20,100,40" gives x=10, y=20, w=100, h=40.
                            x = GetDataKey(BarCodePos(r), 0, ",")
                            y = GetDataKey(BarCodePos(r), 1, ",")
                            w = GetDataKey(BarCodePos(r), 2, ",")
                            h = GetDataKey(BarCodePos(r), 3, ",")

                            ConvertImageToPDFCoordinates(tmpDoc.ImageFile, x, y, w, h, intX0, intY0, intx1, inty1)

                            ' The converted corners are multiplied by the selected page's width
                            ' and height, so the conversion is treated as returning fractions of
                            ' the page; 0.5 on a 612-wide page becomes 306.
                            mypdf.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitUndefined)
                            intPDFPgw = mypdf.GetPageWidth
                            intPDFPgh = mypdf.GetPageHeight

                            mypdf.GetPageImageResolution(1, intpW, intpH)
                            intX0 = intPDFPgw * intX0
                            intY0 = intPDFPgh * intY0
                            intx1 = intPDFPgw * intx1
                            inty1 = intPDFPgh * inty1

                            ' Each region is added with highlight index 1 on the loop's page, and
                            ' one region counts as one infraction.
                            PDFImageAddRedactRegion2(mypdf, strMask, PageNum, 1, intX0, intY0, intx1, inty1, True)
                            lngInfractionCount += 1
                        End If
                    Next
                    ' The per-page count is reported, added to the running total and then reset,
                    ' so each message shows only that page's barcodes.
                    NotifyStatus("    " & lngInfractionCount.ToString & " Barcodes Redacted  on page " & PageNum.ToString)
                    prjTotal += lngInfractionCount
                    lngInfractionCount = 0

                End If
            Next

            Return prjTotal
        Catch ex As Exception
            Throw
        End Try
    End Function

    <Obsolete()>
    Private Function ProcessWorkflows(ByRef inDoc As BatchItems, filename As String, strdestfile As String, inDocType As String, wfDataSet As DataSet) As Boolean
        Dim mypdf As GdPicturePDF = Nothing
        Dim OriginalPDF As GdPicturePDF = Nothing
        Try
            ' A missing data set, or one with no tables, means there are no patterns to apply;
            ' this counts as success and leaves the document untouched.
            If IsNothing(wfDataSet) = True Then
                Return True
            End If

            If wfDataSet.Tables.Count = 0 Then
                Return True
            End If
            Dim CurPattern As DataRow
            Dim PiiModifier As String
            Dim PatternName As String

            Dim tmpLine As String
            Dim tmpMasking As String
            Dim tmpTotal As Integer

            Dim tmpAction As String
            Dim CurrentPage As Integer = 1

            Dim workOutReplacement As String
            Dim foundText() As String
            Dim hitPosition() As Integer
            Dim upperhitarray() As String
            ReDim foundText(999)
            ReDim upperhitarray(999)
            Dim highlightID As Integer
            Dim prjTotal As Integer
            Dim patternHits As Integer
            Dim pdfState As GdPictureStatus = GdPictureStatus.OK

            ReDim hitPosition(999)

            Dim RedactPage As Integer
            Dim StartCount As Integer
            Dim x0 As Single
            Dim y0 As Single
            Dim X1 As Single
            Dim Y1 As Single
            Dim AuditString As String
            Dim workObjectName As String
            Dim logOutput As String
            Dim blnprocessed As Boolean
            Dim foundpattern As Boolean
            AuditString = ""
            workObjectName = inDoc.GUIID
            Dim ErrMsg As String
            WriteThreadLog("ProcessWorkflows:", 3)
            mypdf = New GdPicturePDF
            mypdf.LoadFromFile(filename, True)
            ErrMsg = ""
            blnprocessed = False
            ' For plain images, blnprocessed sends redactions to OriginalPDF and makes it the file
            ' saved at the end, while mypdf is still used for OCR and text search.
            If inDocType.ToLower = "image" Then
                blnprocessed = True
            End If
            If inDocType.ToLower = "pdfimage" Or inDocType.ToLower = "image" Then
                ' An OCR failure is logged but does not stop the workflow, and the patterns then
                ' run on the PDF as loaded. On success the OCR'd PDF is written back over the
                ' input file.
                If GDTessOCRPages(mypdf, ErrMsg) Then
                    inDoc.LastSteps &= "OCR,"
                    mypdf.SaveToFile(filename)
                Else

                    DBAddException(workObjectName, "OCRPDF", "OCRAllPages", ErrMsg)
                End If
            End If

            OriginalPDF = New GdPicturePDF
            ' OriginalPDF stays an empty document when no workflow name is set for this thread.
            If MiningPropsArray(_ThreadId).WorkflowName <> "" Then
                OriginalPDF.LoadFromFile(inDoc.OriginalPDFFile, True)
            End If

            For c As Integer = 0 To wfDataSet.Tables(0).Rows.Count - 1
                CurPattern = wfDataSet.Tables(0).Rows.Item(c)
                ' patternHits records the running total before this row, so the check at the end
                ' of the row can tell whether this pattern found anything. With hits from "SSN"
                ' and none from "Email", AuditString ends as "SSN|".
                patternHits = prjTotal
                PatternName = CurPattern("PatternName")
                ' The modifier is set to "redact" for every row, so the Select always takes its
                ' single case and the redact branches below are the ones that run.
                PiiModifier = "redact"
                tmpMasking = CurPattern("Masking")
                foundpattern = False
                tmpAction = CurPattern("RedactionScript")
                ' A null Replacement becomes an empty string, which selects the pattern's own
                ' masking mode further down.
                If Not IsDBNull((CurPattern("Replacement"))) Then
                    workOutReplacement = CurPattern("Replacement")
                Else
                    workOutReplacement = ""
                End If
                If PatternName.ToLower = "barcode" Then
                    prjTotal += RedactBarcodes(inDoc, mypdf, tmpMasking)
                Else

                    ' PDFImageGetRegexHitCount adds its hits to lvInfractions after the count
                    ' taken here, so this pattern's hits sit at indexes StartCount through
                    ' StartCount + tmpTotal - 1.
                    StartCount = lvInfractions.Items.Count

                    If StartCount < 0 Then
                        StartCount = 0
                    End If
                    Select Case PiiModifier.ToLower
                        Case "redact", "audit", "redactaudit", "replace"
                            If inDocType.ToLower = "pdfimage" Or inDocType.ToLower = "image" Then
                                tmpTotal = PDFImageGetRegexHitCount(mypdf, PatternName, tmpAction, 1, lvInfractions, True, True)
                                prjTotal += tmpTotal
                                If tmpTotal > 0 Then
                                    NotifyStatus("   " & tmpTotal.ToString & " Infractions found processing Privacy Audit " & PatternName)
                                End If
                                For n As Integer = 1 To tmpTotal
                                    ' Each hit row carries the matched text, with the page number
                                    ' in its Tag. The summary row added below goes to the end of
                                    ' the list, so it never shifts the hit rows still to be read.
                                    tmpLine = lvInfractions.Items.Item(StartCount + n - 1).Text
                                    CurrentPage = lvInfractions.Items.Item(StartCount + n - 1).Tag
                                    highlightID = 1

                                    Dim li As New System.Windows.Forms.ListViewItem
                                    li.Text = tmpLine
                                    li.SubItems.Add(PatternName)
                                    li.SubItems.Add(CurrentPage.ToString)
                                    li.SubItems.Add(tmpTotal.ToString)
                                    lvInfractions.Items.Add(li)
                                    mypdf.SelectPage(CurrentPage)
                                    ' SearchText asks for the highlightID-th occurrence of the
                                    ' text on the selected page. Counting from 1 until an
                                    ' occurrence isn't found gives every occurrence its own region
                                    ' and audit record.
                                    While (mypdf.SearchText(lvInfractions.Items.Item(StartCount + n - 1).Text, highlightID, False, True, True, x0, y0, X1, Y1))
                                        If PiiModifier.ToLower.Contains("redact") Then
                                            If blnprocessed Then
                                                PDFImageAddRedactRegion(OriginalPDF, tmpMasking, CurrentPage, highlightID, x0, y0, X1, Y1, True)
                                            Else
                                                PDFImageAddRedactRegion(mypdf, tmpMasking, CurrentPage, highlightID, x0, y0, X1, Y1, True)
                                            End If

                                            ' Audit rows store the match rectangle as
                                            ' "x0|y0|X1|Y1", together with the page and the
                                            ' occurrence index.
                                            DBAddPrivacyDetails(strPrivacyAuditConn, CurrentUser.EmailAddress, PatternName, tmpLine, CurrentPage, highlightID, x0 & "|" & y0 & "|" & X1 & "|" & Y1, filename, workObjectName)
                                        End If
                                        If PiiModifier.ToLower.Contains("audit") Then
                                            DBAddPrivacyDetails(strPrivacyAuditConn, CurrentUser.EmailAddress, PatternName, lvInfractions.Items.Item(StartCount + n - 1).Text, CurrentPage, highlightID, x0 & "|" & y0 & "|" & X1 & "|" & Y1, filename, workObjectName)
                                        End If
                                        highlightID += 1
                                    End While
                                Next
                            Else


                                ' Text PDFs are searched page by page. PDFFindinPDF fills
                                ' foundText with matched text and upperhitarray with the text
                                ' shown in the list, both from index 0, and returns how many
                                ' entries it filled; both arrays have 1000 slots.
                                highlightID = 1
                                For l As Integer = 1 To mypdf.GetPageCount()

                                    tmpTotal = 0
                                    If blnprocessed Then
                                        tmpTotal = PDFFindinPDF(inDoc.GUIID, inDocType, PatternName, tmpAction, mypdf, l, foundText, upperhitarray, workOutReplacement)
                                    Else
                                        tmpTotal = PDFFindinPDF(inDoc.GUIID, inDocType, PatternName, tmpAction, mypdf, l, foundText, upperhitarray, workOutReplacement)
                                    End If

                                    prjTotal += tmpTotal
                                    If tmpTotal > 0 Then
                                        NotifyStatus("   " & tmpTotal.ToString & " Infractions found processing Privacy Audit " & PatternName & " on page " & l.ToString)
                                    End If
                                    For n As Integer = 1 To tmpTotal

                                        Dim li As New System.Windows.Forms.ListViewItem
                                        li.Text = upperhitarray(n - 1)
                                        li.Tag = foundText(n - 1)
                                        li.SubItems.Add(PatternName)
                                        li.SubItems.Add(l.ToString)
                                        li.SubItems.Add(tmpTotal.ToString)
                                        lvInfractions.Items.Add(li)
                                        highlightID = 1
                                        highlightID = 1
                                        ' The raw matched text held in Tag is what gets searched,
                                        ' while the list row shows the upperhitarray entry.
                                        While mypdf.SearchText(li.Tag, highlightID, False, True, True, x0, y0, X1, Y1)

                                            If PiiModifier.ToLower.Contains("redact") Then
                                                ' When the pattern has a replacement value, the
                                                ' region is added with the "highlight" mask instead
                                                ' of the pattern's masking mode.
                                                If workOutReplacement <> "" Then
                                                    PDFImageAddRedactRegion(mypdf, "highlight", l, highlightID, x0, y0, X1, Y1, True)
                                                Else
                                                    PDFImageAddRedactRegion(mypdf, tmpMasking, l, highlightID, x0, y0, X1, Y1, True)
                                                End If
                                                DBAddPrivacyDetails(strPrivacyAuditConn, CurrentUser.EmailAddress, PatternName, li.Text, l, highlightID, x0 & "|" & y0 & "|" & X1 & "|" & Y1, filename, workObjectName)
                                            ElseIf PiiModifier.ToLower.Contains("replace") Then
                                                DBAddPrivacyDetails(strPrivacyAuditConn, CurrentUser.EmailAddress, PatternName, li.Text, l, highlightID, x0 & "|" & y0 & "|" & X1 & "|" & Y1, filename, workObjectName)
                                            ElseIf PiiModifier.ToLower.Contains("audit") Then
                                                PDFImageAddRedactRegion(mypdf, "highlight", l, highlightID, x0, y0, X1, Y1, True)
                                                DBAddPrivacyDetails(strPrivacyAuditConn, CurrentUser.EmailAddress, PatternName, li.Text, l, highlightID, x0 & "|" & y0 & "|" & X1 & "|" & Y1, filename, workObjectName)
                                            End If
                                            highlightID += 1
                                        End While

                                    Next
                                Next
                            End If
                    End Select
                End If
                If prjTotal > patternHits Then
                    AuditString &= PatternName & "|"
                End If
            Next
            ' The destination file is written only when some pattern or barcode produced a hit;
            ' otherwise nothing is saved and pdfState stays OK.
            If prjTotal > 0 Then
                NotifyInfractions(prjTotal.ToString)

                If blnprocessed Then
                    pdfState = OriginalPDF.SaveToFile(strdestfile)
                Else
                    pdfState = mypdf.SaveToFile(strdestfile)
                    mypdf.CloseDocument()
                End If
                dbUpdateDocumentStatus(workObjectName, "Completed", "", 0)
                NotifyStatus("   Privacy Workflows Completed")
            Else
                dbUpdateDocumentStatus(workObjectName, "Completed", "No Privacy Infractions", 0)
            End If

            ' Unless a folder is being processed, the source is backed up and then deleted, in
            ' that order, whether or not anything was found.
            If IRSession.ProcessFolder = False Then
                BackupSourceFile(inDoc, MiningProps(_ThreadId))
                DeleteSourceFile(inDoc)
            End If

            ' A failed save is logged as an exception, but the method still returns True; it
            ' returns False only from the catch block.
            If pdfState <> GdPictureStatus.OK Then
                DBAddException(workObjectName, "ProcessWorkflow", "Saving File", pdfState.ToString)
            End If
            mypdf.CloseDocument()
            OriginalPDF.CloseDocument()
            ' The summary record holds the total hit count and the pipe-joined names of the
            ' patterns that produced hits.
            If prjTotal > 0 Then
                DBAddPrivacyInfraction(filename, strdestfile, CurrentUser.EmailAddress, prjTotal, AuditString, workObjectName)
            End If
            Return True
        Catch ex As Exception
            NotifyError("   ProcessWorkflows:" & ex.Message)
            DBAddException(inDoc.GUIID, "ProcessWorkflow", "ProcessWorkflows", ex.Message)
            Return False
        Finally
            ' Both documents are disposed on every exit. The early returns come before either one
            ' is created, so the Nothing checks cover them.
            If mypdf IsNot Nothing Then mypdf.Dispose()
            If OriginalPDF IsNot Nothing Then OriginalPDF.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Masks InSource position by position: wherever inPattern has "*", the source character
    ''' becomes "*", and every other character is kept. "123-45-6789" with "***-**-9999" gives
    ''' "***-**-6789". A pattern shorter than the source fails on indexing, and the catch then
    ''' returns the input unmasked; extra pattern characters are ignored.
    ''' </summary>
    Private Function ReplaceCharacters(InSource As String, inPattern As String) As String
        Try
            Dim tmpSource As Char() = InSource.ToCharArray()
            Dim MaskPosition As Integer
            Dim tmpPattern As Char() = inPattern.ToCharArray()
            Dim tmpLength As Integer = tmpSource.Length
            Dim tmpPatternLength As Integer = tmpPattern.Length


            For c As Integer = 0 To tmpSource.Length - 1
                If tmpPattern(c) = "*" Then
                    tmpSource(c) = "*"
                End If
            Next
            Return New String(tmpSource)
        Catch ex As Exception
            Return InSource
        End Try
    End Function
    ''' <summary>
    ''' Replaces each page of inPDF with an OCR'd version. The page is rendered, converted to 1 bit
    ''' per pixel, saved as a TIFF and run through OCRNicom into a one-page PDF, whose page is
    ''' swapped into place. Returns True even if some pages were skipped, and False only when an
    ''' exception is raised.
    ''' </summary>
    Private Function OCRPDF(ByRef inPDF As GdPicturePDF) As Boolean
        Dim imgOCR As GdPictureImaging = New GdPictureImaging
        Dim ocrPagePDF As GdPicturePDF = New GdPicturePDF
        Dim OCRResult As Integer
        Try
            Dim TotalPages As Integer = inPDF.GetPageCount

            WriteThreadLog("OCRPDF:", 3)
            For c As Integer = 1 To TotalPages
                ' Pumps pending window messages between pages so the interface keeps responding
                ' during long documents.
                Application.DoEvents()
                inPDF.SelectPage(c)
                OCRResult = inPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True)
                imgOCR.ConvertTo1Bpp(OCRResult)

                ' The page is rendered at the session DPI and saved as a CCITT4 bilevel TIFF for
                ' the OCR engine. Each thread's temp file names are reused for every page.
                Dim saveStatus As GdPictureStatus = imgOCR.SaveAsTIFF(OCRResult, Temp_Path() & "\ocrClip" & _ThreadId & ".tif", TiffCompression.TiffCompressionCCITT4)
                imgOCR.ReleaseGdPictureImage(OCRResult)
                ' Zeroing the handle after release keeps the Finally block from releasing the same
                ' image twice.
                OCRResult = 0
                ' A page whose save or OCR fails keeps its original content.
                If saveStatus <> GdPictureStatus.OK Then Continue For
                If OCRNicom(Temp_Path() & "\ocrClip" & _ThreadId & ".tif", Temp_Path() & "\ocrpage" & _ThreadId & ".pdf") Then
                    ocrPagePDF.LoadFromFile(Temp_Path() & "\ocrpage" & _ThreadId & ".pdf", True)
                    ' ClonePage appends the OCR page at the end; swapping it with page c and
                    ' deleting the last page keeps the page count unchanged, so the TotalPages
                    ' bound stays valid. With 3 pages and c = 2, the clone becomes page 4, the
                    ' swap puts it at 2 and the original at 4, and page 4 is deleted.
                    inPDF.ClonePage(ocrPagePDF, 1)
                    inPDF.SwapPages(c, inPDF.GetPageCount)
                    inPDF.DeletePage(inPDF.GetPageCount)
                    ocrPagePDF.CloseDocument()
                End If
            Next
            Return True
        Catch ex As Exception
            NotifyError("   OCRPDF:" & ex.Message)
            Return False
        Finally
            If OCRResult <> 0 Then imgOCR.ReleaseGdPictureImage(OCRResult)
            ocrPagePDF.CloseDocument()
            ocrPagePDF.Dispose()
            imgOCR.Dispose()
        End Try
    End Function

End Class
