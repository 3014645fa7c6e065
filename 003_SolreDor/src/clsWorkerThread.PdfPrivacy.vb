' Post-processes documents for one worker thread. It removes blank pages and stamps a barcode or
' text on page one of a PDF, reports free memory, tests whether a file is locked, routes rejected
' files to QC, destination or source folders, and runs privacy workflows that find pattern hits in
' a PDF, mask or highlight them and record the outcome. Per-thread state (threadGDPDF, ocrOut,
' DocTypePropsArray, MiningProps) is indexed by _ThreadId, while threadPages is indexed by page
' number and holds blank ratios and barcode positions. ProcessWorkflows drives RedactBarcodes,
' which calls RedactBarcodeRegion and ConvertImageToPDFCoordinates, and it falls back to QAFile
' when no hits are found.
Imports System.Data.SqlClient
Imports RestSharp
Imports Newtonsoft.Json
Imports GdPicture14
Imports System.IO
Imports System.Threading
Imports System.Runtime
Imports nsoftware.async

Partial Public Class clsWorkerThread

#Region "PDF"

    ''' <summary>
    ''' Edits infile in place. It deletes pages whose blank ratio exceeds the threshold, optionally
    ''' stamps page one, saves to a temporary file and then swaps that file in for infile.
    ''' blnkThreshold is in thousandths: 950 becomes 0.95, so a page with BlankRatio 0.97 is removed
    ''' and one at exactly 0.95 is kept. Returns False on any exception after closing the thread's
    ''' document.
    ''' </summary>
    Private Function PerformPDFEnhancements(inDoc As BatchItems, infile As String, blnAutoRotate As Boolean, blnRemoveBlanks As Boolean, blnkThreshold As Integer) As Boolean
        Try

            Dim BlnOK As Boolean = True

            ' Loads into this thread's own GdPicturePDF instance, so parallel worker threads never
            ' share a document object. The document stays open until CloseDocument, which runs
            ' before infile is deleted.
            threadGDPDF(_ThreadId).LoadFromFile(infile, False)

            Dim PageCount As Integer
            Dim GUIID As String = inDoc.GUIID
            Dim blankThresholdPercent As Double = blnkThreshold / 1000

            Dim tmpGDImage As GdPictureImage
            Dim thisPage As Integer

            Dim Iret As GdPictureStatus
            Dim Block As Integer = 0
            Dim Region As Integer = 0
            Dim strTempOut As String
            Dim mypagewidth As Integer
            Dim mypageheight As Integer

            WriteThreadLog("PerformPDFEnhancements:", 3)

            ' ocrOut holds a fresh GUID-named path in the temp folder for this thread, so saving
            ' never overwrites infile while it is still open.
            Me.ocrOut(Me._ThreadId) = ModCCP.Temp_Path() & Guid.NewGuid.ToString & ".pdf"
            PageCount = threadGDPDF(Me._ThreadId).GetPageCount
            'Blank Page Detection

            For thispage = PageCount To 1 Step -1
                ' Pages are walked from last to first, so deleting a page never renumbers a page
                ' not yet visited. In a 5-page file, removing page 3 leaves pages 1 and 2 at their
                ' original numbers, and those numbers still match the threadPages entries they are
                ' checked against.
                threadGDPDF(Me._ThreadId).SelectPage(thispage)

                If blnRemoveBlanks Then
                    ' The test is strict greater-than, so a page exactly at the threshold
                    ' survives.
                    If (threadPages(thispage).BlankRatio > blankThresholdPercent) Then
                        threadGDPDF(Me._ThreadId).DeletePage(thispage)
                        NotifyStatus("   Blank Page " & thispage.ToString & " Removed")
                    End If
                End If

            Next

            'stamp the first page with the barcode
            'DocTypePropsArray

            If DocTypePropsArray(Me._ThreadId).StampBarcodes Then
                Dim str1DText As String
                Dim BarCodeDotsColor As System.Drawing.Color
                Dim BarCodeDotsColor_red As Integer = 0
                Dim BarCodeDotsColor_green As Integer = 0
                Dim BarCodeDotsColor_blue As Integer = 0
                Dim Stamp1DXpos As Integer
                Dim Stamp1DYpos As Integer
                Dim mywidth As Integer = 0
                Dim myheight As Integer = 0
                Dim str1DNum As String
                Dim wStr1DNum As String
                Dim thispageheight As Integer
                Dim thispagewidth As Integer

                ' Page 1 here is the first page left after blank removal, which may have been page
                ' 2 or later in the input.
                threadGDPDF(Me._ThreadId).SelectPage(1)

                thispagewidth = threadGDPDF(Me._ThreadId).GetPageWidth

                thispageheight = threadGDPDF(Me._ThreadId).GetPageHeight

                ' StampXpos and StampYpos are percentages of the page size, converted to page
                ' units. For example, 10 on a page 612 units wide gives CInt(61.2) = 61.
                Stamp1DXpos = CInt(DocTypePropsArray(Me._ThreadId).StampXpos * thispagewidth / 100)

                Stamp1DYpos = CInt(DocTypePropsArray(Me._ThreadId).StampYpos * thispageheight / 100)

                mywidth = DocTypePropsArray(Me._ThreadId).Stamp1DWidth

                myheight = DocTypePropsArray(Me._ThreadId).Stamp1DHeight

                BarCodeDotsColor = Color.Black

                ' The stamp text comes from the document type's separator script. The %filename,
                ' %fullpath and %filepath tokens are then filled from the batch item's source
                ' file.
                str1DNum = GetOutputString(DocTypePropsArray(Me._ThreadId).SeparatorSCript, "", "", "", False, "1")

                ' The presence test ignores case, but the replacements handle exactly the three
                ' spellings listed.
                If InStr(str1DNum.ToLower, "%filename") <> 0 Then
                    str1DNum = Replace(str1DNum, "%filename", Path.GetFileNameWithoutExtension(inDoc.sourcefile))
                    str1DNum = Replace(str1DNum, "%Filename", Path.GetFileNameWithoutExtension(inDoc.sourcefile))
                    str1DNum = Replace(str1DNum, "%FileName", Path.GetFileNameWithoutExtension(inDoc.sourcefile))
                End If
                ' Only the all-lowercase %fullpath token is replaced; %filepath below works the
                ' same way and yields the source file's directory.
                If InStr(str1DNum.ToLower, "%fullpath") <> 0 Then
                    str1DNum = Replace(str1DNum, "%fullpath", Path.GetFullPath(inDoc.sourcefile))
                End If
                If InStr(str1DNum.ToLower, "%filepath") <> 0 Then
                    str1DNum = Replace(str1DNum, "%filepath", Path.GetDirectoryName(inDoc.sourcefile))
                End If

                ' QR codes keep the raw text. The other encodings pass it through
                ' ReplaceSpecialCharacters first.
                If DocTypePropsArray(Me._ThreadId).StampEncoding.ToLower <> "qrcode" Then
                    str1DNum = ModCCP.ReplaceSpecialCharacters(str1DNum, False)
                End If

                'If the tickbox is set...include the text
                If DocTypePropsArray(Me._ThreadId).StampShowText Then
                    Dim strTextFont As String
                    ' The text size is set on the PDF before DrawText, so it applies to the
                    ' stamped text.
                    threadGDPDF(Me._ThreadId).SetTextSize(CSng(DocTypePropsArray(Me._ThreadId).StampTextSize))
                    strTextFont = DocTypePropsArray(Me._ThreadId).StampTextFont

                    If DocTypePropsArray(Me._ThreadId).StampVertical Then

                    Else
                        'stamp Horizontally
                        Iret = threadGDPDF(Me._ThreadId).DrawText(strTextFont, Stamp1DXpos, Stamp1DYpos, str1DNum)
                        ' After horizontal text is drawn, the barcode origin moves down 12 page
                        ' units so the barcode is drawn below the text rather than over it.
                        Stamp1DYpos += 12
                    End If

                End If
                'If the barcode is vertical swap width and height
                If DocTypePropsArray(Me._ThreadId).StampVertical Then
                    ' For vertical stamps the configured width and height are exchanged before
                    ' drawing. Stamp1DHeight is read again because myheight has already been
                    ' overwritten.
                    myheight = mywidth
                    mywidth = DocTypePropsArray(Me._ThreadId).Stamp1DHeight
                End If

                ' The encoding name is compared in lowercase: "code39", "qrcode" and "text" each
                ' have their own branch, and any other value, including an empty one, draws Code
                ' 128.
                If DocTypePropsArray(Me._ThreadId).StampEncoding.ToLower = "code39" Then
                    'just stamp the number if they like
                    Iret = threadGDPDF(Me._ThreadId).DrawBarcode1D(GdPicture14.Barcode1DWriterType.Barcode1DWriterCode39, str1DNum, Stamp1DXpos, Stamp1DYpos, mywidth, myheight, BarCodeDotsColor)
                ElseIf DocTypePropsArray(Me._ThreadId).StampEncoding.ToLower = "qrcode" Then
                    ' QR codes take their size from the fixed arguments passed here, not from
                    ' Stamp1DWidth or Stamp1DHeight, and use alphanumeric mode with error
                    ' correction level M.
                    Iret = threadGDPDF(Me._ThreadId).DrawBarcodeQrCode(str1DNum, BarcodeQREncodingMode.BarcodeQREncodingModeAlphanumeric, BarcodeQRErrorCorrectionLevel.BarcodeQRErrorCorrectionLevelM, 0, 3, Stamp1DXpos, Stamp1DYpos, BarCodeDotsColor)
                ElseIf DocTypePropsArray(Me._ThreadId).StampEncoding.ToLower = "text" Then
                    'Do nothing...it will have been stamped with the text above on previous step
                Else
                    Iret = threadGDPDF(Me._ThreadId).DrawBarcode1D(GdPicture14.Barcode1DWriterType.Barcode1DWriterCode128, str1DNum, Stamp1DXpos, Stamp1DYpos, mywidth, myheight, BarCodeDotsColor)
                End If

            End If

            ' The file is saved and closed first, then the original is deleted and the temp file
            ' is moved into its name, so callers keep using the same infile path.
            threadGDPDF(Me._ThreadId).SaveToFile(Me.ocrOut(Me._ThreadId))
            threadGDPDF(Me._ThreadId).CloseDocument()

            File.Delete(infile)
            File.Move(Me.ocrOut(Me._ThreadId), infile)
            Return True
        Catch ex As Exception
            WriteThreadLog("PerformPDFEnhancements:" & ex.Message, 3)
            threadGDPDF(Me._ThreadId).CloseDocument()
            Return False
        End Try

    End Function


#End Region

    ''' <summary>
    ''' Returns available physical memory in megabytes (bytes divided by 1048576) as formatted text.
    ''' For example, 8589934592 bytes gives "8,192 MB". On failure it returns the exception message
    ''' prefixed with the function name, not a number.
    ''' </summary>
    Function getAvailableRAM() As String
        Try

            Dim mc As New Microsoft.VisualBasic.Devices.ComputerInfo()
            Dim availableRam As ULong = ULong.Parse(mc.AvailablePhysicalMemory.ToString)
            Dim usedRam As ULong = ULong.Parse(mc.TotalPhysicalMemory.ToString) - ULong.Parse(mc.AvailablePhysicalMemory.ToString)

            ' CInt rounds the Double quotient. The "###,###" format adds group separators and
            ' renders zero as an empty string, leaving just " MB".
            Dim outAvailableRAM = CInt(availableRam / 1048576).ToString("###,###") & " MB"
            Dim outUsedRAM = ((usedRam / 1048576) & " MB").ToString

            Return outAvailableRAM
        Catch ex As Exception
            Return "GetAvailableRam:" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Reports whether another process holds the file: if a shared read open fails, the file counts
    ''' as in use. A path that does not exist falls through to the Boolean default, False.
    ''' </summary>
    Private Function ThreadFileInUse(ByVal sFile As String) As Boolean

        If File.Exists(sFile) Then
            Try
                ' FreeFile supplies an unused VB file number, which the FileOpen and FileClose
                ' pair releases at once.
                Dim intFileNum As Short = FreeFile()
                FileOpen(intFileNum, sFile, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
                FileClose(intFileNum)
                Return False
            Catch
                Return True
            End Try
        End If

    End Function

    ''' <summary>
    ''' Routes a rejected file according to the session's RejectTo flags and marks the document "QC"
    ''' in the database with inDesc as its description. Returns False if any step throws. Steps
    ''' completed before the exception are not undone.
    ''' </summary>
    Private Function QAFile(inGUID As String, InFile As String, inDesc As String, Optional intPageCount As Integer = 0) As Boolean

        Try
            Dim destFile As String = ""
            WriteThreadLog("QAFile:" & inDesc, 3)
            ModDB.dbUpdateDocumentDescription(inGUID, inDesc)
            If ModCCP.IRSession.RejectToQA Then
                ' Each copy target gets a sequenced name from GetSequFileName if a file with that
                ' name already exists, so earlier rejects are never overwritten.
                destFile = QCFolder & "\" & Path.GetFileName(InFile)
                If File.Exists(destFile) Then
                    destFile = GetSequFileName(destFile)
                End If
                File.Copy(InFile, destFile)
                NotifyStatus("File Rejected to QA Folder")
            End If

            If ModCCP.IRSession.RejectToDest Then
                ' The destination and QC copies are made before the source move below, because
                ' after File.Move the original path no longer exists to copy from.
                destFile = MiningProps(Me._ThreadId).DestinationFolder & "\" & Path.GetFileName(InFile)
                If File.Exists(destFile) Then
                    destFile = GetSequFileName(destFile)
                End If
                File.Copy(InFile, destFile)
                NotifyStatus("File Rejected to Destination Folder as " & Path.GetFileName(destFile))
            End If

            If ModCCP.IRSession.RejectToSource Then
                ' Rejects back to the source folder are renamed with a ".rejected" suffix, so the
                ' original extension no longer matches and the file is not picked up again as a
                ' new input.
                destFile = MiningProps(Me._ThreadId).SourceFolder & "\" & Path.GetFileName(InFile) & ".rejected"
                If File.Exists(destFile) Then
                    destFile = GetSequFileName(destFile)
                End If
                File.Move(InFile, destFile)
                NotifyStatus("File Rejected to Source Folder as " & Path.GetFileName(destFile))
            End If

            'Delete the file from source if we're not auditing with Process Folder
            If Not ModCCP.IRSession.ProcessFolder Then
                ' File.Exists guards this delete because the RejectToSource move may already have
                ' removed InFile.
                If File.Exists(InFile) Then
                    File.Delete(InFile)
                End If
                'Backup and DeleteSource done from calling routine
            End If

            ' destFile keeps only the last target chosen. With both RejectToQA and RejectToSource
            ' on, the database records the ".rejected" path in the source folder.
            If destFile <> "" Then
                ModDB.dbUpdateDocumentSourceFile(inGUID, "QC", destFile, 0)
            End If

            ' Negative page counts are recorded as 0, the same as when no count is supplied.
            If intPageCount > 0 Then
                ModDB.dbUpdateDocumentStatus(inGUID, "QC", inDesc, intPageCount)
            Else
                ModDB.dbUpdateDocumentStatus(inGUID, "QC", inDesc, 0)
            End If
            ' Pauses the thread briefly after the status update before returning.
            System.Threading.Thread.Sleep(100)
            Return True

        Catch ex As Exception
            Return False
        End Try


    End Function

#Region "Privacy Audit Functions, Redact,Replace Regions"

    ''' <summary>
    ''' Turns a pixel rectangle on page inpage of an image file into fractions of that image's width
    ''' and height. For example, L=300 on a 2400-pixel-wide image gives 0.125. Callers multiply the
    ''' fractions by PDF page dimensions. On any error the ByRef outputs keep the values the caller
    ''' passed in.
    ''' </summary>
    Private Sub ConvertImageToPDFCoordinates(inImage As String, inpage As Integer, inL As Integer, inT As Integer, inW As Integer, inH As Integer, ByRef outl As Double, ByRef outt As Double, ByRef outw As Double, ByRef outh As Double)
        Try

            Dim iGdPicture As Integer = GDImaging.CreateGdPictureImageFromFile(inImage)
            GDImaging.SelectPage(iGdPicture, inpage)
            Dim iWidth As Integer = GDImaging.GetWidth(iGdPicture)
            Dim iHeight As Integer = GDImaging.GetHeight(iGdPicture)

            outl = inL / iWidth
            outt = inT / iHeight
            outw = inW / iWidth
            outh = inH / iHeight

            ' The GdPicture image handle is released after the size is read. It is not released if
            ' an exception occurs first.
            GDImaging.ReleaseGdPictureImage(iGdPicture)

        Catch ex As Exception
            'Leave the defaults set outside the function
        End Try
    End Sub

    ''' <summary>
    ''' Masks every barcode recorded in threadPages for the document on mypdf and logs each region
    ''' when AuditDetails is set. The value returned and shown in the status message is the count
    ''' from ReadBarcodes on the document's image file. The regions masked come from the
    ''' BarcodePositions strings. Exceptions are rethrown to ProcessWorkflows.
    ''' </summary>
    Private Function RedactBarcodes(ByRef tmpDoc As BatchItems, ByRef mypdf As GdPicturePDF, strMask As String, strtype As String) As Integer
        Try
            Dim I As Integer
            Dim thisPage As Integer = 1
            Dim BCStrings(10) As String
            Dim strBC(10) As String
            Dim pageCount As Integer = 0
            Dim count As Integer = 0

            Dim j As Integer = 0
            Dim BarcodeCount As Integer = ReadBarcodes(tmpDoc.ImageFile, 1, j)

            pageCount = tmpDoc.PageCount

            'Go through pagesarray and find Barcodes
            For thisPage = 2 To tmpDoc.PageCount
                ' BarcodePositions holds "|"-separated entries, each a comma list of left, top,
                ' width and height in image pixels. An empty string means the page has none.
                If (threadPages(thisPage).BarcodePositions <> "") Then

                    BCStrings = threadPages(thisPage).BarcodePositions.Split(CChar("|"))

                    For Each strItem In BCStrings
                        ' Each region is padded by 5 pixels on every side before masking; see
                        ' RedactBarcodeRegion.
                        RedactBarcodeRegion(strItem, strMask, strtype, thisPage, mypdf, tmpDoc, 5)

                        If DocTypePropsArray(Me._ThreadId).AuditDetails Then
                            ModDB.DBAddPrivacyDetails(strPrivacyAuditConn, CurrentUser.EmailAddress, "Barcodes", "", thisPage, 1, strItem, tmpDoc.infilename, tmpDoc.GUIID)
                        End If
                    Next

                End If
            Next

            ' Page 1 is handled after pages 2 to PageCount, by the same steps as in the loop.
            If (threadPages(1).BarcodePositions <> "") Then

                BCStrings = threadPages(1).BarcodePositions.Split(CChar("|"))

                For Each strItem In BCStrings
                    'replacement text is ""
                    RedactBarcodeRegion(strItem, strMask, strtype, 1, mypdf, tmpDoc, 5)

                    If DocTypePropsArray(Me._ThreadId).AuditDetails Then
                        ModDB.DBAddPrivacyDetails(strPrivacyAuditConn, CurrentUser.EmailAddress, "Barcodes", "", 1, 1, strItem, tmpDoc.infilename, tmpDoc.GUIID)
                    End If
                Next

            End If

            NotifyStatus("   " & BarcodeCount.ToString & " Barcode(s) Found and Redacted  on this document.")

            Return BarcodeCount

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Parses one "L,T,W,H" pixel position, pads it, maps it onto the PDF page and adds a redaction
    ''' region with the given mask. Any exception, such as a malformed number or too few fields, is
    ''' swallowed, so one bad entry does not stop the other barcodes from being masked.
    ''' </summary>
    Private Sub RedactBarcodeRegion(strPosition As String, inmask As String, intype As String, iPage As Integer, inPDF As GdPicturePDF, indoc As BatchItems, RedactionBuffer As Integer)
        Dim tmpL As Single
        Dim tmpT As Single
        Dim tmpW As Single
        Dim tmpH As Single
        Dim l As Single
        Dim t As Single
        Dim w As Single
        Dim h As Single
        Try
            If (strPosition Is Nothing) Then
                Return
            End If

            Dim posL As Single
            Dim posT As Single
            Dim posW As Single
            Dim posH As Single


            Dim BCStrings() As String = strPosition.Split(CChar("|"))
            Dim BCPosition() As String = strPosition.Split(CChar(","))
            ' Padding grows the box by the buffer on every side: "100,200,50,20" with a buffer of
            ' 5 becomes left 95, top 195, width 60, height 30.
            tmpL = CDbl(BCPosition(0)) - RedactionBuffer
            tmpT = CDbl(BCPosition(1)) - RedactionBuffer
            tmpW = CDbl(BCPosition(2)) + (2 * RedactionBuffer)
            tmpH = CDbl(BCPosition(3)) + (2 * RedactionBuffer)


            posL = tmpL
            posT = tmpT
            posW = tmpW
            posH = tmpH

            'try and convert the coordinates to normalized coordinates
            ConvertImageToPDFCoordinates(Temp_Path() & indoc.GUIID & ".tif", iPage, CInt(posL), CInt(posT), CInt(posW), CInt(posH), l, t, w, h)

            ' The fractions from ConvertImageToPDFCoordinates are scaled by the PDF page size,
            ' giving page units that line up with the rendered page regardless of the image's
            ' resolution.
            l *= inPDF.GetPageWidth
            t *= inPDF.GetPageHeight
            w *= inPDF.GetPageWidth
            h *= inPDF.GetPageHeight

            ' A width or height that would extend past the page is replaced by a small fixed size
            ' instead of being passed on oversized.
            If w > inPDF.GetPageWidth() Then w = 0.5
            If h > inPDF.GetPageHeight() Then h = 0.2

            'add barcode to redact text

            PDFImageAddRedactRegion(inPDF, inmask, intype, iPage, l, t, w, h)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs each workflow pattern row against a PDF. It OCRs image documents first, then finds
    ''' matches, adds mask or highlight regions and writes audit rows. The result is saved to
    ''' strdestfile, and the document status is set to QC or Completed. Returns True when the run
    ''' completes, even if a save reported a non-OK status, which is then logged as an exception.
    ''' Returns False on any exception, after closing both PDFs.
    ''' </summary>
    Private Function ProcessWorkflows(ByRef inDoc As BatchItems, filename As String, strdestfile As String, inDocType As String, wfDataSet As DataSet) As Boolean
        Dim myGDPDF As GdPicturePDF = Nothing
        Dim myOrigGPDF As GdPicturePDF = Nothing
        Dim status As GdPictureStatus
        Try
            ' A missing dataset or one with no tables means there are no workflows to run, which
            ' counts as success.
            If IsNothing(wfDataSet) Then Return True
            If wfDataSet.Tables.Count = 0 Then Return True
            Dim wfRow As DataRow

            Dim strWorkflow = ""

            Dim tmppattern As String
            Dim tmport As String
            Dim tmpmask As String
            Dim tmpscript As String
            Dim tmpReplaceText As String

            Dim intFoundCount As Integer = 0

            'Used to store LVtest locations and displaytext (tags and descriptions but no longer the charposition)
            Dim tmpFoundText(999) As String
            Dim tmpFoundTextPos(999) As String
            Dim tmpFoundTextPage(999) As Integer

            Dim intTotFoundText As Integer = 0
            Dim thisFoundText As String = ""
            Dim thisPage As Integer = 1

            Dim Intret As Integer
            Dim lvCount As Integer = 0

            'Used to store the locations and descriptions on a single page
            Dim intTotpages As Integer = 1
            Dim intthisPage As Integer = 0
            Dim tmpWrkflowDesc As String = ""

            Dim charPosInString As Integer
            Dim myFoundText As String
            Dim myStr As String
            Dim x0 As Single
            Dim x1 As Single
            Dim y0 As Single
            Dim y1 As Single

            Dim strNewFilename As String
            Dim strNewDir As String
            Dim tmpDocType As String
            Dim strStatus As String
            Dim strSearch As String = ""


            Dim tmpGUID As String = inDoc.GUIID

            Dim bln As Boolean = False
            WriteThreadLog("ProcessWorkflows:", 3)
            'instance levels

            myGDPDF = New GdPicturePDF
            ' myGDPDF is the working copy. It is searched for text and, for non-image types, also
            ' receives the redactions and is saved.
            myGDPDF.LoadFromFile(filename, True)

            Dim Description As String

            Dim ocrdesc = ""

            ' For "image" documents, bln redirects redactions and the final save to myOrigGPDF,
            ' the original PDF, while text is still searched in the OCR'd myGDPDF.
            If inDocType.ToLower = "image" Then bln = True

            If inDocType.ToLower = "pdfimage" Or
                    inDocType.ToLower = "image" Then
                'OCR and then privacy audit it?
                If GDTessOCRPages(myGDPDF, ocrdesc) Then
                    inDoc.LastSteps &= "OCR,"
                    myGDPDF.SaveToFile(filename)
                Else
                    DBAddException(tmpGUID, "OCRPDF", "OCRAllPages", ocrdesc)
                End If
            End If

            myOrigGPDF = New GdPicturePDF

            If (MiningProps(Me._ThreadId).WorkflowName <> "") Then
                ' The original PDF is loaded only when a workflow name is configured; otherwise
                ' myOrigGPDF stays an empty instance.
                myOrigGPDF.LoadFromFile(inDoc.OriginalPDFFile, True)
            End If

            For I = 0 To wfDataSet.Tables(0).Rows.Count - 1

                wfRow = wfDataSet.Tables(0).Rows(I)

                ' Each row supplies the pattern name, mask style and redaction script. The
                ' operation is always "redact", so the Select below always takes the redact path
                ' and the redact branches below are reached before the audit and replace ones.
                tmppattern = CStr(wfRow("PatternName"))
                tmport = "redact"
                tmpmask = CStr(wfRow("Masking"))
                tmpscript = CStr(wfRow("RedactionScript"))

                ' A NULL Replacement column becomes an empty string, which later selects the
                ' configured mask rather than highlighting.
                If (Not IsDBNull(wfRow("Replacement"))) Then
                    tmpReplaceText = CStr(wfRow("Replacement"))
                Else
                    tmpReplaceText = ""
                End If


                NotifyProgress("Workflow" & Chr(13) & Chr(10) & tmppattern)

                lvCount = lvInfractions.Items.Count - 1

                If lvCount < 0 Then
                    lvCount = 0
                End If
                ' Patterns whose names start with "barcode" skip the text search and mask the
                ' regions recorded by barcode reading instead.
                If tmppattern.ToLower.StartsWith("barcode") Then
                    intFoundCount = RedactBarcodes(inDoc, If(bln, myOrigGPDF, myGDPDF), tmpmask, tmppattern)
                    intTotFoundText += intFoundCount
                    If intFoundCount > 0 Then
                        strWorkflow += intFoundCount.ToString & " " & tmppattern & "|"
                    End If
                Else

                    ' Cleared for each text pattern so hits from an earlier pattern are not
                    ' searched again.
                    lvInfractions.Items.Clear()

                    Select Case tmport.ToLower
                        Case "redact", "audit", "redactaudit", "replace"

                            If inDocType.ToLower = "pdfimage" Or
                            inDocType.ToLower = "image" Or
                            inDocType.ToLower = "pdfocr" Or
                            inDocType.ToLower = "pdftext" Then

                                ' Fills lvInfractions with the matches for this pattern. Each
                                ' match text is then located on every page with SearchText to get
                                ' its coordinates.
                                intFoundCount = PDFImageGetRegexHitCount(myGDPDF, tmppattern, tmpscript, 1, lvInfractions, True, True)
                                WriteLog("Redaction Pattern " & tmppattern & " found " & intFoundCount.ToString & " patterns using " & tmpscript, 3)
                                intTotFoundText += intFoundCount
                                If intFoundCount > 0 Then
                                    NotifyStatus("   " & intFoundCount.ToString & " Infraction(s) found processing Privacy Audit " & tmppattern)
                                    strWorkflow += intFoundCount.ToString & " " & tmppattern & "|"
                                End If
                                For ii = 0 To intFoundCount - 1
                                    Dim strTmpFoundText = lvInfractions.Items(ii).Text
                                    Dim PDFPageCount = myGDPDF.GetPageCount
                                    thisPage = 1
                                    While thisPage <= PDFPageCount
                                        charPosInString = 1
                                        myGDPDF.SelectPage(thisPage)
                                        ' charPosInString is the occurrence number to find. It
                                        ' starts at 1 on each page and goes up after each hit
                                        ' until SearchText returns False. For example, text found
                                        ' twice on page 3 masks occurrences 1 and 2, then the
                                        ' search for 3 fails and page 4 begins.
                                        While myGDPDF.SearchText(lvInfractions.Items(ii).Text, charPosInString, False, False, True, x0, y0, x1, y1)
                                            If tmport.ToLower.Contains("redact") Then
                                                ' For "image" documents the region goes onto the
                                                ' original PDF, using coordinates found on the OCR'd
                                                ' copy.
                                                If bln Then
                                                    PDFImageAddRedactRegion(myOrigGPDF, tmpmask, tmppattern, thisPage, x0, y0, x1, y1)
                                                Else
                                                    PDFImageAddRedactRegion(myGDPDF, tmpmask, tmppattern, thisPage, x0, y0, x1, y1)
                                                End If

                                                If DocTypePropsArray(Me._ThreadId).AuditDetails Then
                                                    ModDB.DBAddPrivacyDetails(strPrivacyAuditConn, CurrentUser.EmailAddress, tmppattern, strTmpFoundText, thisPage, charPosInString, x0 & "|" & y0 & "|" & x1 & "|" & y1, filename, tmpGUID)
                                                End If
                                            End If
                                            ' An operation string containing "audit" logs a second
                                            ' detail row for the same hit.
                                            If tmport.ToLower.Contains("audit") Then
                                                If DocTypePropsArray(Me._ThreadId).AuditDetails Then
                                                    ModDB.DBAddPrivacyDetails(strPrivacyAuditConn, CurrentUser.EmailAddress, tmppattern, lvInfractions.Items(ii).Text, thisPage, charPosInString, x0 & "|" & y0 & "|" & x1 & "|" & y1, filename, tmpGUID)
                                                End If
                                            End If

                                            charPosInString += 1
                                        End While
                                        thisPage += 1
                                    End While
                                Next
                            Else
                                'Pdfembedded, newsletter, transaction, ccr?
                                charPosInString = 1
                                ' Document types other than the image, OCR and text ones are
                                ' searched one page at a time with PDFFindinPDF. It returns the
                                ' hit count and fills tmpFoundText with the text and
                                ' tmpFoundTextPos with the display value. Both branches of the bln
                                ' test make the same call.
                                Dim PDFPageCount As Integer = myGDPDF.GetPageCount

                                For thisPage = 1 To PDFPageCount
                                    intFoundCount = 0
                                    If bln Then
                                        'In practice, pdfimages do not go through this routine
                                        intFoundCount = PDFFindinPDF(inDoc.GUIID, inDocType, tmppattern, tmpscript, myGDPDF, thisPage, tmpFoundText, tmpFoundTextPos, tmpReplaceText)
                                    Else
                                        intFoundCount = PDFFindinPDF(inDoc.GUIID, inDocType, tmppattern, tmpscript, myGDPDF, thisPage, tmpFoundText, tmpFoundTextPos, tmpReplaceText)
                                    End If

                                    intTotFoundText += intFoundCount
                                    If intFoundCount > 0 Then
                                        NotifyStatus("   " & intFoundCount.ToString & " Infraction(s) found processing Privacy Audit " & tmppattern & " on page " & thisPage.ToString)
                                        strWorkflow += intFoundCount.ToString & " " & tmppattern & "|"
                                    End If
                                    For i1 = 1 To intFoundCount
                                        Dim newLstv As New ListViewItem
                                        ' The display value goes in Text and the matched text in
                                        ' Tag, and the Tag is what SearchText looks for below.
                                        newLstv.Text = tmpFoundTextPos(i1 - 1)
                                        newLstv.Tag = tmpFoundText(i1 - 1)
                                        newLstv.SubItems.Add(tmppattern)
                                        newLstv.SubItems.Add(thisPage.ToString)
                                        newLstv.SubItems.Add(intFoundCount.ToString)
                                        'Add it to the infractions listview!
                                        lvInfractions.Items.Add(newLstv)
                                        ' The occurrence counter restarts at 1 for each hit that
                                        ' is listed.
                                        charPosInString = 1
                                        While myGDPDF.SearchText(newLstv.Tag, charPosInString, False, True, True, x0, y0, x1, y1)

                                            If tmport.ToLower.Contains("redact") Then
                                                ' When a replacement text is configured, the hit is
                                                ' highlighted instead of masked with the row's
                                                ' Masking style.
                                                If tmpReplaceText <> "" Then
                                                    PDFImageAddRedactRegion(myGDPDF, "highlight", tmppattern, thisPage, x0, y0, x1, y1)
                                                Else
                                                    PDFImageAddRedactRegion(myGDPDF, tmpmask, tmppattern, thisPage, x0, y0, x1, y1)
                                                End If
                                                Description = newLstv.Text

                                                If DocTypePropsArray(Me._ThreadId).AuditDetails Then
                                                    ModDB.DBAddPrivacyDetails(strPrivacyAuditConn, CurrentUser.EmailAddress, tmppattern, newLstv.Text, thisPage, charPosInString, x0 & "|" & y0 & "|" & x1 & "|" & y1, filename, tmpGUID)
                                                End If
                                            ElseIf tmport.ToLower.Contains("replace") Then
                                                'ReplaceInPDF has been done...just add the details to the database
                                                If DocTypePropsArray(Me._ThreadId).AuditDetails Then
                                                    ModDB.DBAddPrivacyDetails(strPrivacyAuditConn, CurrentUser.EmailAddress, tmppattern, newLstv.Text, thisPage, charPosInString, x0 & "|" & y0 & "|" & x1 & "|" & y1, filename, tmpGUID)
                                                End If
                                            ElseIf tmport.ToLower.Contains("audit") Then
                                                ' Audit-only hits are highlighted rather than
                                                ' masked, so the text stays readable for review.
                                                PDFImageAddRedactRegion(myGDPDF, "highlight", tmppattern, thisPage, x0, y0, x1, y1)
                                                If DocTypePropsArray(Me._ThreadId).AuditDetails Then
                                                    ModDB.DBAddPrivacyDetails(strPrivacyAuditConn, CurrentUser.EmailAddress, tmppattern, newLstv.Text, thisPage, charPosInString, x0 & "|" & y0 & "|" & x1 & "|" & y1, filename, tmpGUID)
                                                End If
                                            End If

                                            charPosInString += 1
                                        End While
                                    Next
                                Next
                            End If

                    End Select
                End If
            Next

            ' With at least one hit, the redacted PDF (the original for "image" types) is saved to
            ' strdestfile and the document gets a status. It becomes QC when infractions are
            ' audited and release to QC is set. Otherwise it becomes Completed.
            If intTotFoundText > 0 Then
                NotifyInfractions(intTotFoundText.ToString)

                If bln = True Then
                    myOrigGPDF.SaveToFile(strdestfile)
                Else
                    status = myGDPDF.SaveToFile(strdestfile)
                    myGDPDF.CloseDocument()
                    bln = False
                End If

                'need to pass original cleartext details as the processfile will only contain blocked text
                If DocTypePropsArray(Me._ThreadId).AuditInfractions Then

                    If DocTypePropsArray(Me._ThreadId).AuditReleasetoQC Then
                        ' strWorkflow already lists each pattern's count as "N pattern|" entries.
                        ' The summary sentence is appended after them and recorded with the
                        ' infraction row.
                        strWorkflow &= intTotFoundText.ToString & " Infractions Found, Quality Check Required."
                        WriteThreadLog("ProcessWorkflows:AuditReleaseToQC " & strWorkflow, 3)
                        DBAddPrivacyInfraction(filename, strdestfile, CurrentUser.EmailAddress, intTotFoundText, strWorkflow, tmpGUID, "QC")
                        'setup Quality Check1
                        dbUpdateDocumentStatus(tmpGUID, "QC", strWorkflow, 0)
                    Else
                        strWorkflow &= intTotFoundText.ToString & " Infractions Found, No Check Required."
                        WriteThreadLog("ProcessWorkflows:NoAuditRelease " & strWorkflow, 3)
                        DBAddPrivacyInfraction(filename, strdestfile, CurrentUser.EmailAddress, intTotFoundText, strWorkflow, tmpGUID, "Completed")
                        dbUpdateDocumentStatus(tmpGUID, "Completed", strWorkflow, 0)
                    End If

                Else
                    'No auditing required
                    dbUpdateDocumentStatus(tmpGUID, "Completed", strWorkflow, 0)

                End If
                NotifyStatus("   Privacy Workflows Completed, Saved as " & strdestfile)
            Else

                ' With no hits and auditing on, a QC infraction row and status are still written,
                ' so every audited document is checked.
                If DocTypePropsArray(Me._ThreadId).AuditInfractions Then

                    strWorkflow = "No " & MiningProps(Me._ThreadId).WorkflowName & " Infractions Found, Quality Check Required."
                    WriteThreadLog("ProcessWorkflows:NoPrivacyInfractions " & strWorkflow, 3)
                    DBAddPrivacyInfraction(filename, strdestfile, CurrentUser.EmailAddress, intTotFoundText, strWorkflow, tmpGUID, "QC")
                    'setup Quality Check1
                    dbUpdateDocumentStatus(tmpGUID, "QC", strWorkflow, 0)

                End If

                ' The unmodified working PDF is still saved to strdestfile. QAFile then routes the
                ' source file and sets status "QC" with the "No Privacy Infractions" description;
                ' it runs last, so its description replaces the one set above.
                status = myGDPDF.SaveToFile(strdestfile)
                myGDPDF.CloseDocument()

                strStatus = "No Privacy Infractions found on " & strdestfile
                NotifyStatus("   " & strStatus)
                QAFile(tmpGUID, inDoc.sourcefile, strStatus, 0)

            End If

            ' Backup and deletion of the source happen here only when the session is not using the
            ' process folder, the same case in which QAFile deletes its input itself.
            If Not ModCCP.IRSession.ProcessFolder Then
                ' If it is auditing, do we still copy to backup and delete sourcefile???

                BackupSourceFile(inDoc, MiningProps(Me._ThreadId))
                DeleteSourceFile(inDoc)
            End If

            ' A failed save is reported; otherwise GetStat reports the outcome of the most recent
            ' GdPicturePDF call, so it is read before the final close.
            If status = GdPictureStatus.OK Then status = myGDPDF.GetStat

            ' A non-OK status is recorded as an exception row but does not change the True result.
            If status <> GdPictureStatus.OK Then
                DBAddException(tmpGUID, "ProcessWorkflow", "Saving File", status.ToString)
            End If
            myGDPDF.CloseDocument()

            myOrigGPDF.CloseDocument()

            If DocTypePropsArray(Me._ThreadId).AuditInfractions Then
            End If

            Return True
        Catch ex As Exception
            NotifyError("ProcessWorkflows: " & ex.Message)
            ' Each PDF is closed only if it was created before the exception.
            If myGDPDF IsNot Nothing Then myGDPDF.CloseDocument()
            If myOrigGPDF IsNot Nothing Then myOrigGPDF.CloseDocument()
            Return False
        End Try

    End Function


#End Region

End Class
