' Releases one processed document to its output location and sends rejected documents to QA.
' ReleaseFile builds the destination path from the naming strings and may rewrite the input
' through PerformPDFEnhancements and an OCR pass. It can also write CSV or XML index files through
' ExportCSVXMLData, then moves, copies or merges the file according to the IRSession flags. QAFile
' copies or moves a rejected file to the QC, destination or source folder. All methods read
' per-thread settings and GdPicture objects indexed by _ThreadId, plus the shared threadPages
' array, so they must run on the worker that filled them.
Imports System.IO
Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports DevComponents.DotNetBar
Imports GdPicture14
Imports SoftekBarcodeNet
Imports KellermanSoftware.NetFileTransferLibrary
Imports System.Diagnostics
Imports System.Threading
Imports SautinSoft.Document
Partial Public Class clsWorkerThread

    ''' <summary>
    ''' On return outDestPath holds the final path the file was written to, and callers record it.
    ''' The result is False after a rejection or an exception, and True otherwise.
    ''' </summary>
    Private Function ReleaseFile(ByRef inDoc As BatchItems, infile As String, ByRef outDestPath As String, strBarcodes As String, strTextmined As String, Optional ByVal pageNum As Integer = 1) As Boolean
        Dim outName As String
        Dim folderStr As String
        Dim taskID As String
        Dim OutputFile As String

        Dim ext As String
        taskID = inDoc.GUIID
        Try
            outName = ""
            folderStr = ""
            WriteThreadLog("ReleaseFile:" & outDestPath, 3)
            ' The incoming outDestPath is only logged. The path is rebuilt from scratch below.
            outDestPath = ""
            Dim fileFormatString As String = MiningProps(_ThreadId).FileRenameString
            ' The extension comes from the input file. An empty input name falls back to ".pdf".
            If infile.Length > 0 Then
                ext = Path.GetExtension(infile)
            Else
                ext = ".pdf"
            End If
            ' outName is only the file name. The folder part comes from FolderString or
            ' DestinationFolder below.
            outName = GetThreadFolderName(fileFormatString, strBarcodes, strTextmined, pageNum, inDoc.sourcefile)
            '//the outName generally consists of the filename (split or joined file). Outname needs to obtain the self directory information from the folder path
            If MiningProps(_ThreadId).FolderString <> "" Then
                folderStr = GetThreadOutputString(MiningProps(_ThreadId).FolderString, strBarcodes, strTextmined, "|", False, "1")

                Dim newFolder As String = ""
                ' A folder string that resolves to nothing rejects the document instead of writing
                ' into the destination root.
                If folderStr = "" Then
                    RejectFile(inDoc, infile, newFolder, "No value found for folder naming string:" & MiningProps(_ThreadId).FolderString)
                    dbUpdateDocumentStatus(inDoc.GUIID, "Rejected", "", inDoc.PageCount)
                    Return False
                End If
                folderStr = ReplaceSpecialCharacters(folderStr, True)
                ' All three page tokens become the same number. For example, "Box_%page" with
                ' pageNum 3 gives "Box_3".
                If folderStr.ToLower.Contains("%split") Then
                    folderStr = folderStr.Replace("%split", pageNum.ToString)
                End If
                If folderStr.ToLower.Contains("%seq") Then
                    folderStr = folderStr.Replace("%seq", pageNum.ToString)
                End If
                If folderStr.ToLower.Contains("%page") Then
                    folderStr = folderStr.Replace("%page", pageNum.ToString)
                End If

                ' %qrfolder takes the directory part of the first "|"-separated barcode value.
                ' That folder must already exist, otherwise the document is rejected.
                If folderStr.ToLower.Contains("%qrfolder") Then

                    Dim qrFolder As String = ModDB.GetDataKey(strBarcodes, 0, "|")
                    qrFolder = IO.Path.GetDirectoryName(qrFolder)

                    If (Not Directory.Exists(qrFolder)) Then
                        dbUpdateDocumentStatus(taskID, "Rejected", "The Destination directory does not exist.", 0)
                        Return False
                    End If
                    folderStr = folderStr.Replace("%qrfolder", qrFolder)
                    ' In the %qrfolder and %barpath branches the path comes from barcode data and
                    ' is not placed under DestinationFolder.
                    If folderStr.ToLower.Contains("%barpath") Then
                        folderStr = folderStr.Replace("%barpath", ModDB.GetDataKey(strBarcodes, 0, "|"))
                        outDestPath = folderStr & "\" & outName & ext
                    Else
                        outDestPath = folderStr & "\" & outName & ext
                    End If
                ElseIf folderStr.ToLower.Contains("%barpath") Then
                    folderStr = folderStr.Replace("%barpath", ModDB.GetDataKey(strBarcodes, 0, "|"))
                    outDestPath = folderStr & "\" & outName & ext
                Else
                    outDestPath = folderStr & "\" & outName & ext
                    outDestPath = MiningProps(_ThreadId).DestinationFolder & "\" & outDestPath
                End If
            Else
                ' Without a folder string the file goes straight into DestinationFolder, for
                ' example "D:\Out\inv1.pdf".
                outDestPath = outName & ext
                outDestPath = MiningProps(_ThreadId).DestinationFolder & "\" & outDestPath
            End If
            If Not Directory.Exists(Path.GetDirectoryName(outDestPath)) Then
                Try
                    Directory.CreateDirectory(Path.GetDirectoryName(outDestPath))
                Catch ex As Exception

                    ' A failed directory creation is recorded as Rejected, but the method carries
                    ' on with the same path.
                    mvarExceptionCount += 1
                    dbUpdateDocumentStatus(taskID, "Rejected", "Problem creating destination directory " & outDestPath, 0)
                    DBAddException(taskID, "CreateDirectory", "CreateDirectory", "Problem creating destination director " & outDestPath)
                End Try
            End If
            Dim filename As String
            If MiningProps(_ThreadId).SaveToDITClouds Then
                filename = Path.GetFileName(infile)
            End If


            '//Check to see if the file is being accessed by another process.
            If ThreadFileInUse(infile) Then
                Thread.Sleep(500)
                If ThreadFileInUse(infile) Then
                    mvarExceptionCount += 1
                    ModDB.DBAddException(taskID, "FileInUse", "Open File", "File Is In use by another process")
                    dbUpdateDocumentStatus(taskID, "Rejected", "File Is In use by another process", 0)
                    Return False
                Else
                    MoveFile(infile, outDestPath)
                End If

            Else
                ' An existing target gets a sequenced name, is kept for appending, or is deleted.
                ' It is left in place in folder or watch mode, and the copy further down handles
                ' it.
                If File.Exists(outDestPath) Then
                    If IRSession.SequenceFileName Then
                        outDestPath = GetSequFileName(outDestPath)
                    ElseIf IRSession.AppendToExisting Then

                    ElseIf Not IRSession.ProcessFolder And Not IRSession.watchDITC Then
                        File.Delete(outDestPath)
                    End If
                End If
                ' PerformPDFEnhancements replaces infile in place, so the later steps see the
                ' enhanced pages under the same path.
                If DocTypePropsArray(_ThreadId).enhanceProps.AutoRotate Or DocTypePropsArray(_ThreadId).enhanceProps.RemoveBlankPages Or MiningProps(_ThreadId).SearchablePDF Or DocTypePropsArray(_ThreadId).StampBarcodes Then
                    inDoc.LastSteps &= "PDFEnhance,"
                    PerformPDFEnhancements(inDoc, infile, DocTypePropsArray(_ThreadId).enhanceProps.AutoRotate, DocTypePropsArray(_ThreadId).enhanceProps.RemoveBlankPages, DocTypePropsArray(_ThreadId).enhanceProps.BlankRatio)
                End If
                ' The export is passed outDestPath only to place the CSV or XML files next to the
                ' released document.
                If MiningProps(_ThreadId).SaveCSV Or IndexProps.SaveToCSV Or MiningProps(_ThreadId).SaveXML Then
                    ExportCSVXMLData(strTextmined, strBarcodes, outDestPath)
                End If
                Thread.Sleep(500)
                If MiningProps(_ThreadId).SearchablePDF Then
                    WriteThreadLog("ReleaseFile:OCRING " & infile, 3)
                    ' Each OCR pass uses a fresh GdPicturePDF for this thread, and the previous
                    ' one is disposed first.
                    If threadGDPDF(_ThreadId) IsNot Nothing Then threadGDPDF(_ThreadId).Dispose()
                    threadGDPDF(_ThreadId) = New GdPicture14.GdPicturePDF
                    threadGDPDF(_ThreadId).LoadFromFile(infile, True)
                    Try
                        Dim ocrOut As String = ""
                        ' The OCR result goes to the temp folder, named by the document GUID, so
                        ' it does not overwrite the input.
                        OutputFile = Temp_Path() & inDoc.GUIID.ToString & "OCR.pdf"
                        NotifyProgress("OCRing")
                        AddHandler threadGDPDF(_ThreadId).OcrPagesProgress, AddressOf OcrPagesProgress
                        AddHandler threadGDPDF(_ThreadId).BeforePageOcr, AddressOf BeforePageOcr
                        AddHandler threadGDPDF(_ThreadId).OcrPagesDone, AddressOf OcrPagesDone
                        If GDTessOCRPages(threadGDPDF(_ThreadId), ocrOut) Then
                            If Not Directory.Exists(Path.GetDirectoryName(outDestPath)) Then
                                Directory.CreateDirectory(Path.GetDirectoryName(outDestPath))
                            End If
                            threadGDPDF(_ThreadId).SaveToFile(OutputFile)
                            WriteThreadLog("ReleaseFile: OCRSaved as " & OutputFile, 3)
                            _gdPictureOcr(_ThreadId).ReleaseOCRResults()
                            ' From here on the OCR copy is what gets released. If OCR fails, the
                            ' exception is logged and the original input is released instead.
                            infile = OutputFile
                        Else
                            DBAddException(inDoc.GUIID, "OCRPDF", "OCRAllPages", ocrOut)
                        End If
                    Finally
                        ' The document is closed whether OCR succeeded or threw.
                        threadGDPDF(_ThreadId).CloseDocument()
                    End Try

                End If

                ' A missing input is only logged. The move or copy below then throws and lands in
                ' the outer Catch.
                If Not File.Exists(infile) Then
                    ModDB.DBAddException(inDoc.GUIID, "Created File", "Does not exist", "Source file does not exist")
                End If
                ' In append mode an existing target is merged and the input deleted. Otherwise the
                ' input is moved there and the original source file is deleted too.
                If IRSession.AppendToExisting Then
                    If File.Exists(outDestPath) Then
                        AppendFile(infile, outDestPath)
                        NotifyStatus("   Merged into <DestPath>\" & Path.GetFileName(outDestPath))
                        File.Delete(infile)
                    Else
                        MoveFile(infile, outDestPath)
                        If MiningProps(_ThreadId).FolderString.ToLower.Contains("barpath") Then
                            NotifyStatus("   Saved as: " & outDestPath & " (FreeMem:" & getAvailableRAM() & ")")
                        Else
                            NotifyStatus("   Saved as <DestPath>\" & Path.GetFileName(outDestPath) & " (FreeMem:" & getAvailableRAM() & ")")
                        End If
                        If File.Exists(inDoc.sourcefile) Then
                            WriteThreadLog("DeletingSourceFile", 3)
                            File.Delete(inDoc.sourcefile)
                        End If
                    End If
                ElseIf IRSession.SequenceFileName Then
                    ' The sequenced name is recomputed here, so a name already sequenced above can
                    ' be advanced again.
                    outDestPath = GetSequFileName(outDestPath)

                    ' Folder and watch modes copy instead of move, so the input stays in place.
                    If IRSession.watchDITC Or IRSession.ProcessFolder Then
                        If File.Exists(outDestPath) Then
                            File.Delete(outDestPath)
                        End If
                        File.Copy(infile, outDestPath)
                    Else
                        MoveFile(infile, outDestPath)
                        NotifyStatus("   Sequenced into <DestPath>\" & Path.GetFileName(outDestPath))
                        If File.Exists(inDoc.sourcefile) Then
                            WriteThreadLog("DeletingSourceFile", 3)
                            File.Delete(inDoc.sourcefile)
                        End If
                    End If
                    NotifyStatus("   Saved Document as " & Path.GetFileName(outDestPath))
                Else
                    ' In the default mode any existing target is replaced. Both branches copy, so
                    ' the input is kept.
                    If File.Exists(outDestPath) Then
                        File.Delete(outDestPath)
                    End If
                    If IRSession.watchDITC Or IRSession.ProcessFolder Then
                        File.Copy(infile, outDestPath)
                    Else
                        File.Copy(infile, outDestPath)
                    End If
                    If MiningProps(_ThreadId).FolderString.ToLower.Contains("barpath") Then
                        NotifyStatus("   Saved as: " & folderStr & "\" & Path.GetFileName(outDestPath) & " (FreeMem:" & getAvailableRAM() & ")")
                    Else
                        NotifyStatus("   Saved as: <DestPath>\" & folderStr & "\" & Path.GetFileName(outDestPath) & " (FreeMem:" & getAvailableRAM() & ")")
                    End If

                End If
                ' In watch mode the notification is sent even when emailFile is off, using the
                ' document's EmailTo recipient and outDestPath.
                If MiningProps(_ThreadId).emailFile Or IRSession.watchDITC Then
                    Dim Body As String = "<BR></BR>"
                    Body &= "Congratulations, your document " & Path.GetFileName(outDestPath) & ", captured using MobileBot Capture, has been processed by the LorraNo Services."
                    Body &= " We have performed the workflow tasks you requested using the profile:  " & MiningProps(_ThreadId).DocumentType & "."
                    Body &= "<BR></BR>The attached PDF file describes the MobileBot application and administration console, which brings cloud services to your iOS or Android mobile devices."
                    SendgridMail(outDestPath, True, inDoc.EmailTo, "Your LorraNo File Is Processed", Body, "info@service.example", "support@vendor.example")

                End If
                ' LastSteps collects comma-separated step markers. Split runs are marked with the
                ' same marker as enhancement.
                If MiningProps(_ThreadId).SplitFiles Then
                    inDoc.LastSteps &= "PDFEnhance,"
                ElseIf DocTypePropsArray(_ThreadId).BookmarkSplits Then
                    inDoc.LastSteps &= "Bookmarked,"
                Else
                    inDoc.LastSteps &= "Released,"
                End If
                dbUpdateDocumentStatus(inDoc.GUIID, "Completed", "", inDoc.PageCount)
            End If
            Return True
        Catch ex As Exception
            mvarExceptionCount += 1
            dbUpdateDocumentStatus(taskID, "Rejected", ex.Message, 0)
            DBAddException(taskID, "CreateDirectory", "CreateDirectory", "Problem creating destination directory.")
            Return False
        End Try

    End Function
    Private Sub ExportBatch2CSVXML(inBatchID As String)
    End Sub

    ''' <summary>
    ''' Writes one row of index data to a CSV file and one record set to an XML file beside outpath.
    ''' Errors are reported through NotifyError and not rethrown.
    ''' </summary>
    Private Sub ExportCSVXMLData(ByVal inTextMined As String, inBarcodes As String, outpath As String)
        Try
            Dim m_sw As StreamWriter
            Dim strHeader As String = "FilePath|"
            Dim strData As String = "Zone1|Zone2|zone3"


            Dim i As Integer = 0
            Dim intFields As Integer = 0

            Dim arrTextMined() As String = inTextMined.Split("|")
            ' These three names label the XML elements, so at most three mined values become XML
            ' records however many are present.
            Dim arrHeaders() As String = strData.Split("|")
            intFields = arrTextMined.Length

            ' The CSV header always has FilePath plus five columns. Without settings it is
            ' "FilePath|Zone1|Zone2|Zone3|Zone4|Zone5|", and unnamed fields fall back to "ZoneN".
            For i = 1 To 5
                If IsNothing(MiningPropsArray(_ThreadId)) Then
                    strHeader = strHeader & "Zone" & i.ToString() & "|"
                Else
                    If MiningPropsArray(_ThreadId).Fields(i).Name <> "" Then
                        strHeader = strHeader + MiningPropsArray(_ThreadId).Fields(i).Name & "|"
                    Else
                        strHeader = strHeader & "Zone" & i.ToString() & "|"
                    End If
                End If

            Next
            Dim CSVPath As String
            If IndexProps.SaveToCSV Or MiningProps(_ThreadId).SaveCSV Then
                ' Frequency 0 writes one file per document, so "D:\Out\inv1.pdf" gives
                ' "D:\Out\inv1.csv". A frequency of 1 shares a daily file tagged with the batch
                ' count, such as "yyyy-MM-dd(Batch4).csv", and any other value shares one daily
                ' file.
                If DocTypePropsArray(_ThreadId).SaveCSVFrequency = 0 Then
                    CSVPath = System.IO.Path.GetDirectoryName(outpath) & "\" & System.IO.Path.GetFileNameWithoutExtension(outpath) & ".csv"
                ElseIf DocTypePropsArray(_ThreadId).SaveCSVFrequency = 1 Then

                    CSVPath = System.IO.Path.GetDirectoryName(outpath) & "\" & Now.Date.ToString("yyyy-MM-dd") & "(Batch" & IRSession.BatchCount.ToString & ").csv"
                Else
                    CSVPath = System.IO.Path.GetDirectoryName(outpath) & "\" & Now.Date.ToString("yyyy-MM-dd") & ".csv"
                End If

                ' Shared files are appended to, so rows from several documents accumulate.
                If System.IO.File.Exists(CSVPath) Then
                    m_sw = File.AppendText(CSVPath)
                Else
                    m_sw = File.CreateText(CSVPath)
                End If



                ' The row starts with the output file name, and the barcode string is appended to
                ' its end as is.
                inTextMined = Path.GetFileName(outpath) & "|" & inTextMined
                If inBarcodes <> "" Then inTextMined &= inBarcodes

                ' The header is written only into an empty file, so an appended file keeps a
                ' single header.
                If Not DocTypePropsArray(_ThreadId).RemoveCSVHeader And m_sw.BaseStream.Length = 0 Then
                    m_sw.WriteLine(strHeader)
                End If

                ' Single quotes in the row are turned into double quotes.
                m_sw.WriteLine(Replace(inTextMined, Chr(39), Chr(34)))

                m_sw.Close()
                If DocTypePropsArray(_ThreadId).SaveCSVFrequency = 0 Then
                    NotifyStatus("   Saved CSV File " & IO.Path.GetFileName(CSVPath))
                Else
                    NotifyStatus("   Appended CSV File " & IO.Path.GetFileName(CSVPath))
                End If
            End If
            If IndexProps.SaveTOXML Or MiningProps(_ThreadId).SaveXML Then
                Dim MYXML As String = ""
                If DocTypePropsArray(_ThreadId).SaveCSVFrequency = 0 Then
                    MYXML = System.IO.Path.GetDirectoryName(outpath) & "\" & System.IO.Path.GetFileNameWithoutExtension(outpath) & ".xml"
                ElseIf DocTypePropsArray(_ThreadId).SaveCSVFrequency = 1 Then

                    MYXML = System.IO.Path.GetDirectoryName(outpath) & "\" & Now.Date.ToString("yyyy-MM-dd") & "(Batch" & IRSession.BatchCount.ToString & ").xml"
                Else
                    MYXML = System.IO.Path.GetDirectoryName(outpath) & "\" & Now.Date.ToString("yyyy-MM-dd") & ".xml"
                End If
                Dim strXMLRecord As String
                Dim j As Integer
                Dim priorXML As String = ""
                ' An accumulating XML file is read back without its closing tag, rewritten whole,
                ' and closed again after the new records. In per-file mode the file is simply
                ' overwritten.
                If DocTypePropsArray(_ThreadId).SaveCSVFrequency <> 0 AndAlso File.Exists(MYXML) Then
                    priorXML = File.ReadAllText(MYXML).Replace("</Index>", "").TrimEnd()
                End If
                Using t As StreamWriter = File.CreateText(MYXML)
                If priorXML = "" Then
                    t.WriteLine("<?xml version=""1.0"" ?>")
                    t.WriteLine("<Index>")
                Else
                    t.WriteLine(priorXML)
                End If
                Dim cnt As Integer = 0
                For j = 0 To intFields - 1
                    ' Elements are numbered index1, index2 and so on in write order. Name and
                    ' value are XML-escaped.
                    strXMLRecord = "<index" & cnt + 1


                    If j < arrHeaders.Length AndAlso Not IsNothing(arrHeaders(j)) Then
                        If arrHeaders(j).ToLower() = "filepath" Then arrTextMined(j) = outpath
                        strXMLRecord &= " name=""" & System.Security.SecurityElement.Escape(arrHeaders(j)) & """>" & System.Security.SecurityElement.Escape(arrTextMined(j))
                        strXMLRecord &= "</index" & (cnt + 1).ToString & ">"
                        t.WriteLine(strXMLRecord)
                        cnt += 1
                    End If
                Next

                t.WriteLine("</Index>")
                t.Close()
                End Using
            End If


        Catch ex As Exception
            NotifyError("    Index data export failed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites infile in place, removing pages above the blank threshold and optionally stamping a
    ''' barcode on page 1. threadGDPDF for this thread must already exist, since it is only loaded
    ''' here and not created.
    ''' </summary>
    Private Function PerformPDFEnhancements(inDoc As BatchItems, infile As String, blnAutoRotate As Boolean, blnRemoveBlanks As Boolean, blnkThreshold As Integer) As Boolean
        Try
            threadGDPDF(_ThreadId).LoadFromFile(infile, False)
            Dim taskID As String = inDoc.GUIID

            ' The setting is in thousandths, so 950 gives 0.95. A page is dropped when its
            ' recorded BlankRatio exceeds that.
            Dim blankRation As Double = blnkThreshold / 1000

            WriteThreadLog("PerformPDFEnhancements:", 3)
            ocrOut(_ThreadId) = ModCCP.Temp_Path() & Guid.NewGuid.ToString & ".pdf"
            ' Pages are visited from last to first, so deleting one does not shift the numbers of
            ' pages still to be checked.
            For i = threadGDPDF(_ThreadId).GetPageCount() To 1 Step -1
                threadGDPDF(_ThreadId).SelectPage(i)
                If blnRemoveBlanks Then
                    If threadPages(i).BlankRatio > blankRation Then
                        threadGDPDF(_ThreadId).DeletePage(i)
                        NotifyStatus("   Blank Page " & i.ToString & " Removed")
                    End If
                End If
            Next
            ' The stamp goes on page 1 after blank pages are removed. The position is a percentage
            ' of the page size, so StampXpos 10 on a 600-wide page gives left 60.
            If DocTypePropsArray(_ThreadId).StampBarcodes Then
                Dim left, top, width, height As Integer
                threadGDPDF(_ThreadId).SelectPage(1)

                Dim pageWidth As Integer = threadGDPDF(_ThreadId).GetPageWidth()
                Dim pageHeight As Integer = threadGDPDF(_ThreadId).GetPageHeight()
                left = DocTypePropsArray(_ThreadId).StampXpos * pageWidth / 100
                top = DocTypePropsArray(_ThreadId).StampYpos * pageHeight / 100
                width = DocTypePropsArray(_ThreadId).Stamp1DWidth
                height = DocTypePropsArray(_ThreadId).Stamp1DHeight
                Dim foreColor As System.Drawing.Color = System.Drawing.Color.Black
                Dim stampString As String = GetOutputString(DocTypePropsArray(_ThreadId).SeparatorSCript, "", "", "", False, "1")
                ' Placeholders are filled from the original source file, not from the working
                ' copy.
                If InStr(stampString.ToLower(), "%filename") <> 0 Then
                    stampString = Replace(stampString, "%filename", IO.Path.GetFileNameWithoutExtension(inDoc.sourcefile))
                End If
                If InStr(stampString.ToLower(), "%fullpath") <> 0 Then
                    stampString = Replace(stampString, "%fullpath", IO.Path.GetFullPath(inDoc.sourcefile))
                End If
                If InStr(stampString.ToLower(), "%filepath") <> 0 Then
                    stampString = Replace(stampString, "%filepath", IO.Path.GetDirectoryName(inDoc.sourcefile))
                End If
                ' Special-character replacement is skipped for QR codes, which can encode them.
                If DocTypePropsArray(_ThreadId).StampEncoding.ToLower <> "qrcode" Then
                    stampString = ReplaceSpecialCharacters(stampString, False)
                End If
                ' Caption text is drawn only for horizontal stamps, and it pushes the barcode 12
                ' units down.
                If DocTypePropsArray(_ThreadId).StampShowText Then
                    threadGDPDF(_ThreadId).SetTextSize(DocTypePropsArray(_ThreadId).StampTextSize)
                    Dim fontName As String = DocTypePropsArray(_ThreadId).StampTextFont
                    If DocTypePropsArray(_ThreadId).StampVertical = False Then
                        threadGDPDF(_ThreadId).DrawText(fontName, left, top, stampString)
                        top = top + 12
                    End If
                End If
                ' A vertical stamp swaps the configured width and height.
                If DocTypePropsArray(_ThreadId).StampVertical Then
                    height = width
                    width = DocTypePropsArray(_ThreadId).Stamp1DHeight
                End If
                ' code39 and qrcode each use their own writer settings, and any other encoding
                ' uses the last branch.
                If DocTypePropsArray(_ThreadId).StampEncoding.ToLower = "code39" Then
                    threadGDPDF(_ThreadId).DrawBarcode1D(CType(10, Barcode1DWriterType), stampString, left, top, width, height, foreColor)
                ElseIf DocTypePropsArray(_ThreadId).StampEncoding.ToLower = "qrcode" Then
                    threadGDPDF(_ThreadId).DrawBarcodeQrCode(stampString, CType(2, BarcodeQREncodingMode), CType(1, BarcodeQRErrorCorrectionLevel), 0, 3, left, top, foreColor)
                Else
                    threadGDPDF(_ThreadId).DrawBarcode1D(CType(26, Barcode1DWriterType), stampString, left, top, width, height, foreColor)
                End If
            End If
            ' The edited copy is saved to a temp name, then moved over the original so the
            ' caller's path stays valid.
            threadGDPDF(_ThreadId).SaveToFile(ocrOut(_ThreadId))
            threadGDPDF(_ThreadId).CloseDocument()
            File.Delete(infile)
            File.Move(ocrOut(_ThreadId), infile)
            Return True
        Catch ex As Exception
            ' ReleaseFile does not check this result, so the release continues with whatever
            ' infile then holds.
            WriteThreadLog("PerformPDFEnhancements:" & ex.Message, 3)
            threadGDPDF(_ThreadId).CloseDocument()
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Returns free physical memory in whole megabytes with group separators. 8,589,934,592 bytes
    ''' divided by 1,048,576 gives "8,192 MB". On error the message text is returned instead.
    ''' </summary>
    Public Function getAvailableRAM() As String
        Dim TotalRAM As ULong
        Dim AvailRAM As ULong
        Dim UsedRam As ULong

        Try
            Dim MyRAM As New Microsoft.VisualBasic.Devices.ComputerInfo()
            AvailRAM = ULong.Parse(MyRAM.AvailablePhysicalMemory.ToString())
            TotalRAM = ULong.Parse(MyRAM.TotalPhysicalMemory.ToString())
            UsedRam = TotalRAM - ULong.Parse(MyRAM.AvailablePhysicalMemory.ToString())
            Dim strAvail As String = (CInt((AvailRAM / 1048576))).ToString("###,###") & " MB"
            Dim strUsed As String = (UsedRam / 1048576 & " MB").ToString
            Return strAvail
        Catch ex As Exception
            Return "GetAvailableRam:" & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Treats a file as in use when it cannot be opened for shared read. A missing file, or one
    ''' that opens, yields False.
    ''' </summary>
    Private Function ThreadFileInUse(sFile As String) As Boolean
        If File.Exists(sFile) Then
            Try
                Dim iFileNum As Short = FreeFile()
                FileOpen(iFileNum, sFile, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
                FileClose(iFileNum)
            Catch
                Return True
            End Try
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Records the reason, then places the rejected file in every enabled reject target. The
    ''' source-folder move comes last because the copies before it still need the file.
    ''' </summary>
    Private Function QAFile(inGUID As String, InFile As String, inDesc As String, Optional intPageCount As Integer = 0) As Boolean
        Try
            Dim RejectFile As String = ""
            WriteThreadLog("QAFile:" & inDesc, 3)
            ModDB.dbUpdateDocumentDescription(inGUID, inDesc)
            If IRSession.RejectToQA Then
                ' An existing name in the target gets a sequenced name, so earlier rejects are
                ' kept.
                RejectFile = QCfolder & "\" & Path.GetFileName(InFile)
                If File.Exists(RejectFile) Then
                    RejectFile = GetSequFileName(RejectFile)
                End If
                File.Copy(InFile, RejectFile)
            End If
            If IRSession.RejectToDest Then
                RejectFile = MiningProps(_ThreadId).DestinationFolder & "\" & Path.GetFileName(InFile)
                If File.Exists(RejectFile) Then
                    RejectFile = GetSequFileName(RejectFile)
                End If
                File.Copy(InFile, RejectFile)
            End If
            If IRSession.RejectToSource Then
                ' The ".rejected" suffix keeps the returned file from matching the source folder's
                ' normal input.
                RejectFile = MiningProps(_ThreadId).SourceFolder & "\" & Path.GetFileName(InFile) & ".rejected"
                If File.Exists(RejectFile) Then
                    RejectFile = GetSequFileName(RejectFile)
                End If
                File.Move(InFile, RejectFile)
            End If

            ' Outside folder mode the input is removed once it has been copied.
            If Not IRSession.ProcessFolder Then
                If File.Exists(InFile) Then
                    File.Delete(InFile)
                End If
            End If

            ' The recorded path is the last target written, so source beats destination, which
            ' beats QA. With no target enabled it stays empty.
            ModDB.dbUpdateDocumentSourceFile(inGUID, "QC", RejectFile, 0)
            If intPageCount > 0 Then
                dbUpdateDocumentStatus(inGUID, "QC", inDesc, intPageCount)
            Else
                dbUpdateDocumentStatus(inGUID, "QC", inDesc, 0)
            End If
            System.Threading.Thread.Sleep(100)
            Return True
        Catch ex As Exception
            ' Any failure returns False without updating the status.
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Converts a pixel rectangle into fractions of the image size. For example, left 300 on a
    ''' 2400-pixel-wide image gives 0.125. On an exception the output values are left as they were.
    ''' </summary>
    Private Sub ConvertImageToPDFCoordinates(ByVal inImage As String, ByVal inL As Integer, ByVal inT As Integer, ByVal inW As Integer, ByVal inH As Integer, ByRef outl As Double, ByRef outt As Double, ByRef outw As Double, ByRef outh As Double)

        Try


            Dim imageId As Integer
            imageId = GDImaging.CreateGdPictureImageFromFile(inImage)

            Dim imgWidth As Integer = GDImaging.GetWidth(imageId)
            Dim imgHeight As Integer = GDImaging.GetHeight(imageId)
            outl = inL / imgWidth
            outt = inT / imgHeight
            outw = inW / imgWidth
            outh = inH / imgHeight

            GDImaging.ReleaseGdPictureImage(imageId)

        Catch ex As Exception

        End Try
    End Sub

End Class
