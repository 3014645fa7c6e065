' Carries out per-document steps for a worker thread: cleaning and stamping a PDF in place,
' routing a rejected document to QA locations, and running privacy workflows that find
' text-pattern and barcode hits and draw redaction or highlight regions over them. Per-thread
' state is reached through arrays indexed by _ThreadId, while threadPages holds per-page data by
' 1-based page number and lvInfractions carries the current pattern's hits. Barcode positions
' arrive in image pixels and go through ConvertImageToPDFCoordinates, which reads the thread's
' GUID-named TIF in the temp folder, before being scaled to the PDF page in inches.
Imports GdPicture14
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.IO
Imports GdPicture14.WIA
Imports System.Data.SqlClient
Imports System.Threading
Imports GdPicture14.TIFF
Imports System.Runtime.Serialization.Formatters.Binary
Imports GdPicture14.Text
Imports System.Encoding
Imports SautinSoft.Document
Imports SautinSoft
Imports System.Drawing.Imaging
Imports System.Drawing
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Text.RegularExpressions
Imports DevComponents.DotNetBar
Imports Microsoft.VisualBasic.FileIO
Imports SoftekBarcodeNet.DataMatrix
Imports SoftekBarcodeNet
Imports SoftekBarcodeNet.QRCode
Imports PdfSharp.Pdf.Security
Imports RestSharp
Imports System.Security.Cryptography
Imports GdPicture14.TWAIN
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Net.Http.Headers

Partial Public Class clsWorkerThread

    ''' <summary>
    ''' Works on the thread's shared GdPicturePDF: it deletes blank pages, optionally stamps a
    ''' barcode and/or text on the first remaining page, then saves to a temp file and swaps that
    ''' file in under the original name. Returns True on success; on any exception it logs, closes
    ''' the document and returns False, leaving infile untouched if the failure came before
    ''' File.Delete.
    ''' </summary>
    Private Function PerformPDFEnhancements(ByVal inDoc As BatchItems, ByVal infile As String, ByVal blnAutoRotate As Boolean, ByVal blnRemoveBlanks As Boolean, ByVal blnkThreshold As Integer) As Boolean
        Try
            threadGDPDF(_ThreadId).LoadFromFile(infile, False)
            Dim strGUID As String = inDoc.GUIID

            ' The threshold arrives in thousandths: 50 becomes 0.05, so a page whose BlankRatio is
            ' above 0.05 (not equal to it) is treated as blank.
            Dim dblBlanker As Double = blnkThreshold / 1000

            WriteThreadLog("PerformPDFEnhancements:", 3)
            ' A fresh GUID name means the save never writes to the file that is open as the
            ' source.
            ocrOut(_ThreadId) = ModCCP.Temp_Path() & System.Guid.NewGuid().ToString() & ".pdf"

            ' Walking from the last page down means deleting page i never renumbers a page still
            ' to be checked, so threadPages(i), indexed by the original 1-based page numbers,
            ' stays matched to the selected page. Example: in a 3-page file, deleting page 3 and
            ' then page 1 leaves old page 2 as the only page.
            For i = threadGDPDF(_ThreadId).GetPageCount() To 1 Step -1
                threadGDPDF(_ThreadId).SelectPage(i)
                If blnRemoveBlanks Then
                    If threadPages(i).BlankRatio > dblBlanker Then
                        threadGDPDF(_ThreadId).DeletePage(i)
                        NotifyStatus("   Blank Page " & i.ToString & " Removed")
                    End If
                End If
            Next

            ' The stamp goes on page 1 after blank removal, that is, the first page that survived.
            If ModuleStartUp.DocTypePropsArray(_ThreadId).StampBarcodes = True Then
                threadGDPDF(_ThreadId).SelectPage(1)
                Dim X, Y, w, H As Integer
                Dim pw As Integer = threadGDPDF(_ThreadId).GetPageWidth()
                Dim pH As Integer = threadGDPDF(_ThreadId).GetPageHeight()
                ' StampXpos and StampYpos are percentages of the page size, while the barcode
                ' width and height are used as absolute values. Example: Xpos 10 on a page 612
                ' wide gives 61.2, stored as 61 in the Integer.
                X = ModuleStartUp.DocTypePropsArray(_ThreadId).StampXpos * pw / 100
                Y = ModuleStartUp.DocTypePropsArray(_ThreadId).StampYpos * pH / 100
                w = ModuleStartUp.DocTypePropsArray(_ThreadId).Stamp1DWidth
                H = ModuleStartUp.DocTypePropsArray(_ThreadId).Stamp1DHeight

                Dim c As System.Drawing.Color = System.Drawing.Color.Black
                Dim strCode As String
                ' The encoded content comes from the separator script; the placeholders below are
                ' then filled from the batch item's source file path.
                strCode = ModCCP.GetOutputString(ModuleStartUp.DocTypePropsArray(_ThreadId).SeparatorScript, "", "", "", False, "1")
                ' The check ignores case but Replace does not, so only the spellings written out
                ' here are substituted: %filename, %Filename and %FileName for the name without
                ' extension, and lowercase %fullpath and %filepath for the full path and its
                ' directory.
                If InStr(strCode.ToLower, "%filename") Then
                    strCode = Replace(strCode, "%filename", Path.GetFileNameWithoutExtension(inDoc.sourcefile))
                    strCode = Replace(strCode, "%Filename", Path.GetFileNameWithoutExtension(inDoc.sourcefile))
                    strCode = Replace(strCode, "%FileName", Path.GetFileNameWithoutExtension(inDoc.sourcefile))
                End If
                If InStr(strCode.ToLower, "%fullpath") Then
                    strCode = Replace(strCode, "%fullpath", Path.GetFullPath(inDoc.sourcefile))
                End If
                If InStr(strCode.ToLower, "%filepath") Then
                    strCode = Replace(strCode, "%filepath", Path.GetDirectoryName(inDoc.sourcefile))
                End If
                ' Special-character replacement applies to every encoding except qrcode, so QR
                ' content keeps the script's characters as they are.
                If ModuleStartUp.DocTypePropsArray(_ThreadId).StampEncoding.ToLower <> "qrcode" Then
                    strCode = ModCCP.ReplaceSpecialCharacters(strCode, False)
                End If
                'Text
                If ModuleStartUp.DocTypePropsArray(_ThreadId).StampShowText Then
                    threadGDPDF(_ThreadId).SetTextSize(ModuleStartUp.DocTypePropsArray(_ThreadId).StampTextSize)
                    Dim strFontName As String = ModuleStartUp.DocTypePropsArray(_ThreadId).StampTextFont

                    ' Text is drawn only for horizontal stamps, at the stamp position; Y then
                    ' moves by 12 units so the barcode drawn next is offset from the text line.
                    If ModuleStartUp.DocTypePropsArray(_ThreadId).StampVertical = False Then
                        threadGDPDF(_ThreadId).DrawText(strFontName, X, Y, strCode)
                        Y = Y + 12
                    End If
                End If

                ' A vertical stamp swaps the configured size, so 200 by 50 becomes 50 by 200.
                If ModuleStartUp.DocTypePropsArray(_ThreadId).StampVertical = True Then
                    Dim iTemp As Integer = H
                    H = w
                    w = iTemp
                End If
                ' Encoding names are compared lowercased: code39 and any unrecognised name use the
                ' two 1D writer types below, qrcode draws a QR symbol at X,Y without the
                ' configured width and height, and text draws no symbol, leaving only the text
                ' drawn above when StampShowText is set and the stamp is horizontal.
                If ModuleStartUp.DocTypePropsArray(_ThreadId).StampEncoding.ToLower = "code39" Then
                    threadGDPDF(_ThreadId).DrawBarcode1D(CType(10, GdPicture14.Barcode1DWriterType), strCode, X, Y, w, H, c)
                ElseIf ModuleStartUp.DocTypePropsArray(_ThreadId).StampEncoding.ToLower = "qrcode" Then
                    threadGDPDF(_ThreadId).DrawBarcodeQrCode(strCode, CType(2, GdPicture14.BarcodeQREncodingMode), CType(1, GdPicture14.BarcodeQRErrorCorrectionLevel), 0, 3, X, Y, c)
                ElseIf ModuleStartUp.DocTypePropsArray(_ThreadId).StampEncoding.ToLower = "text" Then
                Else
                    threadGDPDF(_ThreadId).DrawBarcode1D(CType(26, GdPicture14.Barcode1DWriterType), strCode, X, Y, w, H, c)
                End If
            End If
            ' Order matters: the document is saved to the temp path and closed, releasing its hold
            ' on infile, before infile is deleted and the temp file moved into its place, so
            ' callers keep using the same path.
            threadGDPDF(_ThreadId).SaveToFile(ocrOut(_ThreadId))
            threadGDPDF(_ThreadId).CloseDocument()
            File.Delete(infile)
            File.Move(ocrOut(_ThreadId), infile)
            PerformPDFEnhancements = True
        Catch ex As Exception
            WriteThreadLog("PerformPDFEnhancements:" & ex.Message, 3)
            ' Closing here releases the shared per-thread document so the next load on this thread
            ' starts from a closed document.
            threadGDPDF(_ThreadId).CloseDocument()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns available physical memory as text in whole megabytes, e.g. 8,589,934,592 bytes gives
    ''' "8,192 MB"; on failure the string holds the error message instead, so callers always get
    ''' text back.
    ''' </summary>
    Public Function getAvailableRAM() As String

        Try

            Dim pc As New Microsoft.VisualBasic.Devices.ComputerInfo
            Dim UsedRAM As UInt64
            Dim AvailableRAM As UInt64
            AvailableRAM = pc.AvailablePhysicalMemory
            UsedRAM = pc.TotalPhysicalMemory - pc.AvailablePhysicalMemory

            ' CInt rounds the megabyte value, and the ###,### pattern prints no digit for zero, so
            ' less than half a megabyte yields " MB".
            Dim strm As String = CInt(AvailableRAM / (1024 * 1024)).ToString("###,###") & " MB"
            Dim sUsedRam As String = CStr(UsedRAM / (1024 * 1024)) & " MB"
            Return strm
        Catch exp As Exception
            Return "GetAvailableRam:" & exp.Message

        End Try

    End Function

    ''' <summary>
    ''' Reports True when opening the file for shared binary read throws, for any reason; a file
    ''' that does not exist returns False.
    ''' </summary>
    Private Function ThreadFileInUse(ByVal sFile As String) As Boolean
        If System.IO.File.Exists(sFile) Then
            Try
                ' FreeFile supplies an unused VB file number; the file is closed at once, since
                ' only whether the open succeeded matters.
                Dim FF As Short = FreeFile()
                FileOpen(FF, sFile, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
                FileClose(FF)
                ThreadFileInUse = False
            Catch
                ThreadFileInUse = True
            End Try
        Else
            ThreadFileInUse = False
        End If
    End Function

    ''' <summary>
    ''' Marks a document for quality check: stores the description, copies or moves InFile to each
    ''' rejection target the session enables, records the last target used as the document's QC
    ''' source file and sets its status to QC. Returns False on any exception without logging, so
    ''' copies made before the failure remain.
    ''' </summary>
    Private Function QAFile(ByVal inGUID As String, ByVal InFile As String, ByVal inDesc As String, Optional ByVal intPageCount As Integer = 0) As Boolean
        Try
            Dim strfile As String = ""
            WriteThreadLog("QAFile:" & inDesc, 3)
            dbUpdateDocumentDescription(inGUID, inDesc)
            ' The two copies must come before the RejectToSource move, because the move removes
            ' InFile and a later copy would have nothing to read.
            If IRSession.RejectToQA Then
                strfile = QCFolder & "\" & System.IO.Path.GetFileName(InFile)
                If File.Exists(strfile) Then
                    strfile = ModCCP.GetSequFileName(strfile)
                End If
                System.IO.File.Copy(InFile, strfile)
                NotifyStatus("File Rejected to QA Folder")
            End If
            If IRSession.RejectToDest Then
                strfile = MiningProps(_ThreadId).DestinationFolder & "\" & System.IO.Path.GetFileName(InFile)
                If File.Exists(strfile) Then
                    strfile = ModCCP.GetSequFileName(strfile)
                End If
                System.IO.File.Copy(InFile, strfile)
                NotifyStatus("File Rejected to Source Folder as " & System.IO.Path.GetFileName(strfile))
            End If
            If IRSession.RejectToSource Then
                ' The moved file keeps its name with .rejected appended, e.g. scan.pdf becomes
                ' scan.pdf.rejected in the source folder.
                strfile = MiningProps(_ThreadId).SourceFolder & "\" & System.IO.Path.GetFileName(InFile) & ".rejected"
                If File.Exists(strfile) Then
                    strfile = ModCCP.GetSequFileName(strfile)
                End If
                System.IO.File.Move(InFile, strfile)
                NotifyStatus("File Rejected to Source Folder as " & System.IO.Path.GetFileName(strfile))
            End If
            ' Outside folder processing the input is removed if still present; after a
            ' RejectToSource move it is already gone, hence the existence check.
            If IRSession.ProcessFolder = False Then
                If File.Exists(InFile) Then
                    File.Delete(InFile)
                End If
            End If
            ' strfile holds the last target written (source over destination over QA) and stays
            ' empty when no rejection option is on, in which case the source file record is left
            ' alone.
            If strfile <> "" Then dbUpdateDocumentSourceFile(inGUID, "QC", strfile, 0)
            ' Only a positive page count is passed through; zero or a negative count is stored as
            ' 0.
            If intPageCount > 0 Then
                dbUpdateDocumentStatus(inGUID, "QC", inDesc, intPageCount)
            Else
                dbUpdateDocumentStatus(inGUID, "QC", inDesc, 0)
            End If

            Thread.Sleep(100)
            Return True
        Catch exp As Exception
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Turns a pixel rectangle on page inpage of an image file into fractions of that page's width
    ''' and height, for callers to multiply by a PDF page size. Example: on a 2550 by 3300 image,
    ''' left 255 and top 330 give 0.1 and 0.1. Errors are swallowed, leaving the ByRef outputs as
    ''' the caller passed them.
    ''' </summary>
    Private Sub ConvertImageToPDFCoordinates(ByVal inImage As String, ByVal inpage As Integer, ByVal inL As Integer, ByVal inT As Integer, ByVal inW As Integer, ByVal inH As Integer, ByRef outl As Double, ByRef outt As Double, ByRef outw As Double, ByRef outh As Double)
        Try
            Dim img As Integer
            img = GDImaging.CreateGdPictureImageFromFile(inImage)
            GDImaging.SelectPage(img, inpage)
            Dim w As Integer = GDImaging.GetWidth(img)
            Dim H As Integer = GDImaging.GetHeight(img)
            outl = (inL) / w
            outt = (inT) / H
            outw = (inW) / w
            outh = (inH) / H
            GDImaging.ReleaseGdPictureImage(img)

        Catch exp As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Redacts every barcode listed for the document: ReadBarcodes runs first on the image file and
    ''' its return value is the count reported and returned, while the positions redacted come from
    ''' threadPages(n).BarcodePositions. Pages 2 through PageCount are handled before page 1; each
    ''' position gets a 5-pixel buffer and, with AuditDetails on, one audit row. Exceptions are
    ''' rethrown to the caller.
    ''' </summary>
    Private Function RedactBarcodes(ByRef tmpDoc As BatchItems, ByRef mypdf As GdPicturePDF, ByVal strMask As String, ByVal strtype As String) As Integer

        Try
            Dim strpagepositions(10) As String
            Dim strpageBarcodes(10) As String
            Dim strType_primary As String = tmpDoc.ImageFile
            Dim iPageNumber As Integer = 1
            Dim iBarcodeCounter As Integer
            Dim iCount As Integer = 0

            iBarcodeCounter = ReadBarcodes(strType_primary, iPageNumber, iCount)
            ' Whatever ReadBarcodes left in iCount is replaced by the document's own page count,
            ' which bounds the page loop.
            iCount = tmpDoc.PageCount
            For iPageNumber = 2 To iCount
                If threadPages(iPageNumber).BarcodePositions <> "" Then
                    ' Several barcodes on one page are separated by |, each entry being a
                    ' comma-separated left,top,width,height in image pixels as parsed by
                    ' RedactBarcodeRegion.
                    For Each strValue In threadPages(iPageNumber).BarcodePositions.Split("|")
                        RedactBarcodeRegion(strValue, strMask, strtype, iPageNumber, mypdf, tmpDoc, 5)
                        If ModuleStartUp.DocTypePropsArray(_ThreadId).AuditDetails Then
                            ' The audit row stores the raw pixel position string, with the pattern
                            ' recorded as Barcodes and occurrence 1.
                            DBAddPrivacyDetails(strPrivacyAuditConn, CurrentUser.EmailAddress, "Barcodes", "", iPageNumber, 1, strValue, tmpDoc.infilename, tmpDoc.GUIID)

                        End If
                    Next strValue
                End If
            Next
            ' Page 1 is redacted last, after the loop, with the same buffer and audit handling.
            If threadPages(1).BarcodePositions <> "" Then
                For Each strValue In threadPages(1).BarcodePositions.Split("|")
                    RedactBarcodeRegion(strValue, strMask, strtype, 1, mypdf, tmpDoc, 5)
                    If ModuleStartUp.DocTypePropsArray(_ThreadId).AuditDetails Then
                        DBAddPrivacyDetails(strPrivacyAuditConn, CurrentUser.EmailAddress, "Barcodes", "", 1, 1, strValue, tmpDoc.infilename, tmpDoc.GUIID)

                    End If
                Next strValue
            End If
            NotifyStatus("   " & iBarcodeCounter.ToString & " Barcode(s) Found and Redacted  on this document.")
            Return iBarcodeCounter
        Catch exp As Exception
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Pads a pixel rectangle by RedactionBuffer on every side, converts it to page fractions using
    ''' the thread's GUID-named TIF in the temp folder, scales that by the PDF page size and adds a
    ''' redaction region on iPage. Example with buffer 5: "100,200,300,50" becomes 95,195,310,60
    ''' pixels; on a 2550-pixel-wide image and an 8.5-inch page, left is 95/2550*8.5, about 0.32
    ''' inch. A malformed string (fewer than four fields or non-numeric) throws inside the Try and
    ''' that barcode is skipped silently.
    ''' </summary>
    Private Sub RedactBarcodeRegion(ByVal strPosition As String, ByVal inmask As String, ByVal intype As String, ByVal iPage As Integer, ByVal inPDF As GdPicturePDF, ByVal indoc As BatchItems, ByVal RedactionBuffer As Integer)
        Dim dl, dt, dw, dh As Single
        Dim sarrayL, sarrayt, sarrayw, sarrayh As Double
        Try
            If strPosition Is Nothing Then Return
            Dim secArray() As String = strPosition.Split("|")
            Dim primarypos() As String = strPosition.Split(",")
            dl = CDbl(primarypos(0)) - RedactionBuffer
            dt = CDbl(primarypos(1)) - RedactionBuffer
            dw = CDbl(primarypos(2)) + (2 * RedactionBuffer)
            dh = CDbl(primarypos(3)) + (2 * RedactionBuffer)

            ' The TIF must exist at Temp_Path() & GUID & ".tif" with iPage as a frame; otherwise
            ' the conversion fails silently and the fractions stay 0, giving a zero-size region at
            ' the top-left corner.
            ConvertImageToPDFCoordinates(Temp_Path() & indoc.GUIID & ".tif", iPage, dl, dt, dw, dh, sarrayL, sarrayt, sarrayw, sarrayh)

            dh = sarrayh
            dw = sarrayw
            dt = sarrayt
            dl = sarrayL

            ' Page width and height are read from the page currently selected in inPDF, so the
            ' scaling assumes that page has iPage's size; ProcessWorkflows sets the units to
            ' inches.
            dl = dl * inPDF.GetPageWidth
            dt = dt * inPDF.GetPageHeight
            dw = dw * inPDF.GetPageWidth
            dh = dh * inPDF.GetPageHeight

            ' A width or height larger than the page is replaced by the fixed values 0.5 and 0.2
            ' in the document's units.
            If dw > inPDF.GetPageWidth Then dw = 0.5
            If dh > inPDF.GetPageHeight Then dh = 0.2

            PDFImageAddRedactRegion(inPDF, inmask, intype, iPage, dl, dt, dw, dh)
        Catch exp As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs every workflow row against one document: optional OCR of the working copy, then per
    ''' pattern either barcode redaction or a text search whose hits are redacted, highlighted
    ''' and/or audited, then a save to strdestfile and a status of QC or Completed. For image
    ''' documents hits are located in the OCR'd working file but marked on the original PDF, which
    ''' is what gets saved; other types are marked and saved from the working file. No hits sends
    ''' the document through QAFile. Returns True unless an exception occurs.
    ''' </summary>
    Private Function ProcessWorkflows(ByRef inDoc As BatchItems, ByVal filename As String, strdestfile As String, ByVal inDocType As String, ByVal wfDataSet As DataSet) As Boolean
        Dim rowCur As DataRow
        Dim strPatternname As String
        Dim sMask As String
        Dim sType As String
        Dim regHitCount As Integer = 0
        Dim pdfGDWFile As GdPicturePDF
        Dim pdfGDDestFile As GdPicturePDF
        Dim gdstat As GdPicture14.GdPictureStatus
        Dim strInfractions() As String = New String(999) {}    ' For instance, 11 patterns were found
        Dim strInfractionsValue() As String = New String(999) {} ' For instance, 11 patterns were found
        Dim strCodes() As Integer = New Integer(999) {}
        Dim CumIfractions As Integer = 0
        Dim intCumCount As Integer = 1     ' 11 patterns was/were appearing in 5 different pages.
        Dim iPage As Integer
        Dim strGUID As String
        Dim audittext As String = ""
        Dim strRedaction As String
        strGUID = inDoc.GUIID
        Dim strRedacted As String
        Dim strNewRedised As String
        Dim wfOK As Boolean = False
        Dim sDocCode As String
        Dim regx As ListViewItem
        Dim iAction As Integer
        Dim regx1 As ListViewItem
        Dim x1, x2, y1, y2 As Single
        Dim outl As Double
        Dim outt As Double
        Dim outw As Double
        Dim outh As Double
        Try

            ' With no workflow data there is nothing to apply; the method returns True without
            ' loading, saving or changing status.
            If IsNothing(wfDataSet) Then
                Return True
            End If
            If wfDataSet.Tables.Count = 0 Then
                Return True
            End If
            WriteThreadLog("ProcessWorkflows:", 3)
            pdfGDWFile = New GdPicturePDF
            pdfGDWFile.LoadFromFile(filename, True)
            Dim strError As String = ""

            If inDocType.ToLower = "image" Then wfOK = True
            ' OCR runs only for pdfimage and image types; on success the text layer is saved back
            ' to filename so the searches below can find words, and "OCR," is added to LastSteps.
            ' On failure an exception row is written and processing continues with whatever text
            ' the file already has.
            If inDocType.ToLower = "pdfimage" Or inDocType.ToLower = "image" Then
                If GDTessOCRPages(pdfGDWFile, strError) Then
                    Dim strOCRText As String = ""
                    inDoc.LastSteps &= "OCR,"
                    Dim savesuccess = pdfGDWFile.SaveToFile(filename)
                Else
                    DBAddException(strGUID, "OCRPDF", "OCRAllPages", strError)
                End If

            End If

            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            pdfGDDestFile = New GdPicturePDF

            ' The original PDF is loaded only when a workflow name is set; it is the document that
            ' image-type hits are drawn on and saved from.
            If MiningProps(_ThreadId).WorkflowName <> "" Then
                pdfGDDestFile.LoadFromFile(inDoc.OriginalPDFFile, True)
            End If
            ' Both documents use inches from the top-left so SearchText coordinates from the
            ' working file can go straight into a redaction on either one, and
            ' RedactBarcodeRegion's fractions scale to inches.
            pdfGDWFile.SetMeasurementUnit(GdPicture14.PdfMeasurementUnit.PdfMeasurementUnitInch)
            pdfGDWFile.SetOrigin(GdPicture14.PdfOrigin.PdfOriginTopLeft)
            pdfGDDestFile.SetMeasurementUnit(GdPicture14.PdfMeasurementUnit.PdfMeasurementUnitInch)
            pdfGDDestFile.SetOrigin(GdPicture14.PdfOrigin.PdfOriginTopLeft)
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            For wfcount As Integer = 0 To wfDataSet.Tables(0).Rows.Count - 1
                rowCur = wfDataSet.Tables(0).Rows(wfcount)
                strPatternname = CType(rowCur("PatternName"), String)
                sType = "redact"
                ' PatternName, Masking and RedactionScript must be non-null strings or CType
                ' throws and the whole workflow fails; Replacement alone may be DBNull, read as
                ' empty.
                sMask = CType(rowCur("Masking"), String)
                strRedaction = CType(rowCur("RedactionScript"), String)
                ' GET BARCODES AND REDACT THEM IN NO TIME
                If Not IsDBNull(rowCur("Replacement")) Then
                    strNewRedised = CType(rowCur("Replacement"), String)
                Else
                    strNewRedised = ""
                End If

                NotifyProgress("Workflow" & vbCrLf & strPatternname)
                Dim strcount As Integer = lvInfractions.Items.Count - 1
                ' Pattern names starting with barcode, in any case, skip the text search; their
                ' count adds to the total and to audittext like text hits.
                If strPatternname.ToLower.StartsWith("barcode") Then
                    regHitCount = RedactBarcodes(inDoc, If(inDocType.ToLower = "image", pdfGDDestFile, pdfGDWFile), sMask, strPatternname)
                    CumIfractions += regHitCount
                    If regHitCount > 0 Then
                        audittext &= regHitCount.ToString & " " & strPatternname & "|"
                    End If
                Else
                    ' Cleared per text pattern so list indexes 0 to regHitCount-1 refer only to
                    ' this pattern's matches.
                    lvInfractions.Items.Clear()
                    Select Case sType.ToLower
                        Case "redact", "audit", "redactaudit", "replace"

                            ' so we know that the page count corresponds to our list view documents listed.
                            If inDocType.ToLower = "pdfimage" Or inDocType.ToLower = "image" Or inDocType.ToLower = "pdfocr" Or inDocType.ToLower = "pdftext" Then
                                ' PDFImageGetRegexHitCount fills lvInfractions with the matched
                                ' text and returns the count, which the loop below uses as item
                                ' indexes, so it must add at least that many items.
                                regHitCount = PDFImageGetRegexHitCount(pdfGDWFile, strPatternname, strRedaction, 1, lvInfractions, True, True)

                                WriteLog("Redaction Pattern " & strPatternname & " found " & regHitCount.ToString & " patterns using " & strRedaction, 3)
                                CumIfractions += regHitCount
                                If regHitCount > 0 Then
                                    NotifyStatus("   " & regHitCount.ToString & " Infraction(s) found processing Privacy Audit " & strPatternname)
                                    audittext &= regHitCount.ToString & " " & strPatternname & "|"
                                End If

                                ' so we know that the page count corresponds to our list view documents listed.
                                For ctr = 0 To regHitCount - 1  'ctr = no of infractions, +-which is same as listview items count that was found by the regex.
                                    ' inf represents infractions
                                    Dim strInfraction As String = lvInfractions.Items(ctr).Text
                                    ' Each hit is searched for on every page; iAction is the
                                    ' 1-based occurrence asked of SearchText, restarted per page
                                    ' and increased until no further occurrence is found. A value
                                    ' matched more than once by the regex appears as several list
                                    ' items, so its occurrences are marked and audited once per
                                    ' item.
                                    For i = 1 To pdfGDWFile.GetPageCount()
                                        iAction = 1
                                        pdfGDWFile.SelectPage(i)
                                        While pdfGDWFile.SearchText(lvInfractions.Items(ctr).Text, iAction, False, False, True, x1, y1, x2, y2)
                                            If sType.ToLower.Contains("redact") Then
                                                ' Image documents take the mark on the original PDF,
                                                ' other types on the working file, matching which
                                                ' file is saved later.
                                                If inDocType.ToLower = "image" Then
                                                    PDFImageAddRedactRegion(pdfGDDestFile, sMask, strPatternname, i, x1, y1, x2, y2)
                                                Else
                                                    PDFImageAddRedactRegion(pdfGDWFile, sMask, strPatternname, i, x1, y1, x2, y2)
                                                End If
                                                If ModuleStartUp.DocTypePropsArray(_ThreadId).AuditDetails Then
                                                    DBAddPrivacyDetails(strPrivacyAuditConn, CurrentUser.EmailAddress, strPatternname, strInfraction, i, iAction, x1 & "|" & y1 & "|" & x2 & "|" & y2, filename, strGUID)
                                                End If
                                            End If
                                            If sType.ToLower.Contains("audit") Then
                                                DBAddPrivacyDetails(strPrivacyAuditConn, CurrentUser.EmailAddress, strPatternname, lvInfractions.Items(ctr).Text, i, iAction, x1 & "|" & y1 & "|" & x2 & "|" & y2, filename, strGUID)
                                            End If
                                            iAction = iAction + 1
                                        End While
                                    Next
                                Next
                            Else

                                ' Other document types are searched page by page: PDFFindinPDF
                                ' fills strInfractions (the text searched for) and
                                ' strInfractionsValue (the value shown) for page i and returns how
                                ' many it found.
                                iAction = 1
                                For i = 1 To pdfGDWFile.GetPageCount()
                                    regHitCount = 0
                                    If inDocType = "image" Then

                                        regHitCount = PDFFindinPDF(inDoc.GUIID, inDocType, strPatternname, strRedaction, pdfGDWFile, i, strInfractions, strInfractionsValue, strNewRedised)

                                    Else

                                        regHitCount = PDFFindinPDF(inDoc.GUIID, inDocType, strPatternname, strRedaction, pdfGDWFile, i, strInfractions, strInfractionsValue, strNewRedised)
                                    End If
                                    ' Here audittext gets one entry per page with hits, e.g. three
                                    ' hits on page 1 and two on page 4 for pattern P add "3 P|2
                                    ' P|".
                                    CumIfractions += regHitCount
                                    If regHitCount > 0 Then
                                        NotifyStatus("   " & regHitCount.ToString & " Infraction(s) found processing Privacy Audit " & strPatternname & " on page " & i.ToString)
                                        audittext &= regHitCount.ToString & " " & strPatternname & "|"
                                    End If

                                    ' Each hit becomes a list item: text is the value, Tag the
                                    ' search text, then subitems pattern name, page number and
                                    ' that page's hit count.
                                    For ctr = 1 To regHitCount  'ctr = no of infractions, +-which is same as listview items count that was found by the regex.
                                        regx = New ListViewItem

                                        regx.Text = strInfractionsValue(ctr - 1)
                                        regx.Tag = strInfractions(ctr - 1)

                                        regx.SubItems.Add(strPatternname)
                                        regx.SubItems.Add(i.ToString)
                                        regx.SubItems.Add(regHitCount.ToString)

                                        lvInfractions.Items.Add(regx)
                                        iAction = 1
                                        While pdfGDWFile.SearchText(CStr(regx.Tag), iAction, False, True, True, x1, y1, x2, y2)
                                            If sType.ToLower.Contains("redact") Then
                                                ' When the row has a Replacement value the region is
                                                ' drawn as highlight instead of with the row's mask.
                                                If strNewRedised <> "" Then
                                                    PDFImageAddRedactRegion(pdfGDWFile, "highlight", strPatternname, i, x1, y1, x2, y2)
                                                Else
                                                    PDFImageAddRedactRegion(pdfGDWFile, sMask, strPatternname, i, x1, y1, x2, y2)
                                                End If

                                                Dim tmptxt As String = regx.Text
                                                If ModuleStartUp.DocTypePropsArray(_ThreadId).AuditDetails Then
                                                    DBAddPrivacyDetails(strPrivacyAuditConn, CurrentUser.EmailAddress, strPatternname, regx.Text, i, iAction, x1 & "|" & y1 & "|" & x2 & "|" & y2, filename, strGUID)
                                                End If
                                            ElseIf sType.ToLower.Contains("replace") Then
                                                If ModuleStartUp.DocTypePropsArray(_ThreadId).AuditDetails Then
                                                    DBAddPrivacyDetails(strPrivacyAuditConn, CurrentUser.EmailAddress, strPatternname, regx.Text, i, iAction, x1 & "|" & y1 & "|" & x2 & "|" & y2, filename, strGUID)
                                                End If
                                            ElseIf sType.ToLower.Contains("audit") Then
                                                ' sMask is not to be used off audit.
                                                PDFImageAddRedactRegion(pdfGDWFile, "highlight", strPatternname, i, x1, y1, x2, y2)
                                                If ModuleStartUp.DocTypePropsArray(_ThreadId).AuditDetails Then
                                                    DBAddPrivacyDetails(strPrivacyAuditConn, CurrentUser.EmailAddress, strPatternname, regx.Text, i, iAction, x1 & "|" & y1 & "|" & x2 & "|" & y2, filename, strGUID)
                                                End If
                                            End If
                                            iAction = iAction + 1
                                        End While
                                    Next
                                Next
                            End If

                    End Select
                End If
            Next

            ' audittext ends as the per-pattern entries plus a total; e.g. 3 hits for PatternA and
            ' 2 for a pattern BarcodeAll give "3 PatternA|2 BarcodeAll|5 Infractions Found,
            ' Quality Check Required." when release to QC is on.
            If CumIfractions > 0 Then
                NotifyInfractions(CumIfractions.ToString)
                ' The working file is closed right after its save; the original PDF stays open
                ' until the closing calls below.
                If inDocType.ToLower = "image" Then
                    gdstat = pdfGDDestFile.SaveToFile(strdestfile)
                Else
                    gdstat = pdfGDWFile.SaveToFile(strdestfile)
                    pdfGDWFile.CloseDocument()
                End If

                ' With AuditInfractions on, an infraction record is written and the status follows
                ' AuditReleasetoQC (QC or Completed); without it the document is Completed with
                ' the hit summary.
                If ModuleStartUp.DocTypePropsArray(_ThreadId).AuditInfractions Then          ' based on redaction pattern

                    If ModuleStartUp.DocTypePropsArray(_ThreadId).AuditReleasetoQC Then
                        audittext = audittext & CumIfractions.ToString & " Infractions Found, Quality Check Required."
                        WriteThreadLog("ProcessWorkflows:AuditReleaseToQC " & audittext, 3)
                        DBAddPrivacyInfraction(filename, strdestfile, CurrentUser.EmailAddress, CumIfractions, audittext, strGUID, "QC")
                        dbUpdateDocumentStatus(strGUID, "QC", audittext, 0)
                    Else
                        audittext = audittext & CumIfractions.ToString & " Infractions Found, No Check Required."
                        WriteThreadLog("ProcessWorkflows:NoAuditRelease " & audittext, 3)
                        DBAddPrivacyInfraction(filename, strdestfile, CurrentUser.EmailAddress, CumIfractions, audittext, strGUID, "Completed")
                        dbUpdateDocumentStatus(strGUID, "Completed", audittext, 0)
                    End If
                Else
                    dbUpdateDocumentStatus(strGUID, "Completed", audittext, 0)
                End If
                NotifyStatus("   Privacy Workflows Completed, Saved as " & strdestfile)
            Else
                ' No hits: when AuditInfractions is on, a record and QC status name the workflow;
                ' the working file is saved to strdestfile either way, then QAFile sets QC status
                ' with the message and may copy, move or delete the source file according to the
                ' session.
                If ModuleStartUp.DocTypePropsArray(_ThreadId).AuditInfractions Then
                    audittext = "No " & MiningProps(_ThreadId).WorkflowName & " Infractions Found, Quality Check Required."
                    WriteThreadLog("ProcessWorkflows:NoPrivacyInfractions " & audittext, 3)
                    DBAddPrivacyInfraction(filename, strdestfile, CurrentUser.EmailAddress, CumIfractions, audittext, strGUID, "QC")
                    dbUpdateDocumentStatus(strGUID, "QC", audittext, 0)
                End If
                gdstat = pdfGDWFile.SaveToFile(strdestfile)
                pdfGDWFile.CloseDocument()
                Dim strmsg As String = "No Privacy Infractions found on " & strdestfile
                NotifyStatus("   " & strmsg)
                QAFile(strGUID, inDoc.sourcefile, strmsg)

            End If
            ' Outside folder processing the source is backed up and deleted after the save; in the
            ' no-hit path QAFile has already handled the source file by then.
            If IRSession.ProcessFolder = False Then
                BackupSourceFile(inDoc, MiningProps(_ThreadId))
                DeleteSourceFile(inDoc)
            End If

            ' A failed save is reported; otherwise GetStat reports the last call on pdfGDWFile.
            If gdstat = GdPicture14.GdPictureStatus.OK Then gdstat = pdfGDWFile.GetStat()
            ' A failed save is logged as an exception but does not change the True result.
            If gdstat <> GdPicture14.GdPictureStatus.OK Then
                DBAddException(strGUID, "ProcessWorkflow", "Saving File", gdstat.ToString)
            End If

            ' Both documents are closed here whichever path saved them.
            pdfGDWFile.CloseDocument()
            pdfGDDestFile.CloseDocument()

            Select Case DocTypePropsArray(_ThreadId).AuditInfractions
                Case True
                Case False

            End Select


            Return True
        Catch exp As Exception

            NotifyError("ProcessWorkflows: " & exp.Message)
            ' The Nothing checks matter because an exception before the destination object is
            ' created, such as during loading or OCR, leaves pdfGDDestFile unset.
            If pdfGDWFile IsNot Nothing Then pdfGDWFile.CloseDocument()
            If pdfGDDestFile IsNot Nothing Then pdfGDDestFile.CloseDocument()
            Return False
        End Try

    End Function

End Class
