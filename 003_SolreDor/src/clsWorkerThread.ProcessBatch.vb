Imports System.IO
Imports System.Threading
Imports GdPicture14
Imports SolreDor.EldaDorLib
Partial Public Class clsWorkerThread
#Region "Thread ProcessBatch"

    ''' <summary>
    ''' Runs until the shared files queue is empty. Each pass takes one item under SyncLockObj, and
    ''' the thread's temp folder is emptied once the queue is drained.
    ''' </summary>
    <Obsolete>
    Public Sub ProcessBatch()

        Dim FreeRAM As String
        Dim sourcefile As String
        Dim pdfFile As String
        Dim strErr As String
        Dim strReject As String
        Dim DocumentType As String
        Dim filerenamestring As String
        Dim folderstring As String
        Dim Barcodedata As String
        Dim names As String
        Dim BarcodeConfidence As String
        Dim PDFSearch As Boolean
        Dim sw As Stopwatch
        Dim ReleaseResults As String
        Dim barcodeType As String
        Dim bcx As Integer
        Dim BarcodeHits As Integer
        Dim DocSucess As Boolean
        Dim compfile As String
        Dim ImportZoneConfig As String
        WriteThreadLog("   ProcessBatch:", 3)

        NotifyProgress("Starting Watching Service...")
        Thread.Sleep(200)

        sw = New Stopwatch()
        sw.Start()
        Do
            ' inf doubles as the For Each control variable below, so after Exit For it holds the
            ' dequeued item and this new instance is dropped.
            Dim inf As New SolreDor.clsWorkerThread.BatchItems
            'Don't process a file that is currently being processed
            SyncLock SyncLockObj
                ' Removing inside For Each is only allowed because Exit For follows at once; the
                ' enumerator is never advanced after the change. Without Exit For the next
                ' iteration throws. The net effect is a dequeue of the first item.
                If files.Count = 0 Then
                    Exit Do
                Else
                    For Each inf In files
                        files.Remove(inf)
                        Exit For
                    Next
                End If
            End SyncLock

            Try


                MiningProps(_ThreadId) = MiningPropsArray(inf.ProfileIndex)
                ' The split count starts at 1 for every document.
                MiningProps(_ThreadId).SplitCount = 1

                ' The pending count includes the item just taken.
                NotifyPending(files.Count + 1.ToString)
                sourcefile = Path.Combine(inf.inPath, inf.infilename)
                pdfFile = Path.Combine(Temp_Path, Path.GetFileName(inf.GUIID)) & ".pdf"
                strErr = ""
                strReject = ""
                DocSucess = True
                IRSession.BackupFolder = MiningProps(_ThreadId).BackupFolder
                ' Only a first sighting creates the database record. Reprocessed items keep their
                ' existing record.
                If inf.isNewFile = True Then
                    WriteThreadLog("DBAddDocProcessed:" & inf.GUIID.ToString & " File:" & Path.GetFileName(sourcefile), 3)
                    DBAddDocumentProcessed(sourcefile, CurrentUser.EmailAddress, inf.ProfileName, inf.GUIID, "", 1, MiningProps(_ThreadId).WorkflowName, "", "Thread " & _ThreadId.ToString, "Pending")
                End If

                DocTypePropsArray(_ThreadId) = ProcessPropsArray(inf.ProfileIndex)
                _PDFGreyscale = DocTypePropsArray(_ThreadId).PDFGreyscale
                _PDFColor = DocTypePropsArray(_ThreadId).PDFColor
                _PDFMono = DocTypePropsArray(_ThreadId).PDFSaveIsMono
                SetTessLanguages()


                If MiningProps(_ThreadId).WorkflowName <> "" Then
                    WorkFlowDataSet = DBLoadWorkFlowTaskstoDataSet(MiningProps(_ThreadId).WorkflowName)
                End If
                Thread.Sleep(IRSession.SleepWait)

                If Directory.Exists(QCFolder) = False Then
                    Directory.CreateDirectory(QCFolder)
                End If
                If File.Exists(sourcefile) = False Then
                    strErr = "Source File Is Missing"
                    DBAddException(inf.GUIID, "PDF Document", "ProcessBatch", strErr)
                    RejectFile(inf, sourcefile, strReject, strErr)
                    NotifyError(inf.GUIID.ToString & strErr)
                    DocSucess = False
                    NotifyStatus("  " & strErr)
                    ' Continue Do jumps straight to the next item and skips the steps after the
                    ' Try block: no DeleteSourceFile, no threadGDPDF cleanup and no LastSteps
                    ' write for this item.
                    Continue Do
                End If

                If DocSucess = True Then
#Region "Convert PDFs to TIF"
                    FreeRAM = getAvailableRAM()
                    If inf.ProcessCount = 0 Then
                        NotifyProgress("Processing " & Path.GetFileName(inf.sourcefile) & " at " & FreeRAM.ToString)
                        NotifyStatus("-->Processing " & inf.infilename & " as " & inf.GUIID & " Free-mem:" & FreeRAM.ToString)
                    Else
                        NotifyProgress("ReProcessing " & Path.GetFileName(inf.sourcefile) & " at " & FreeRAM.ToString)
                        NotifyStatus("-->ReProcessing " & inf.infilename & " as " & inf.GUIID & " Free-mem:" & FreeRAM.ToString)
                    End If
                    SyncLock SyncLockObj
                        ProcessedCount += 1
                    End SyncLock
                    If FileInUseStream(pdfFile) Then NotifyStatus("  File " & Path.GetFileName(pdfFile) & " is in use.  ")
                    NotifyProcessedcount((ProcessedCount - 1).ToString)
                    DocumentType = ""
                    Dim dimRenderStart As Date = Date.Now
                    Dim imaging As New GdPicture14.GdPictureImaging
                    Dim convertfile As String
                    Dim ext = Path.GetExtension(sourcefile)

                    Dim threadPDF As New GdPicturePDF
                    Dim PageCount As Integer = 0

                    Dim pb As New ProgressBar
                    Dim bl As New Label

                    ' Each case creates a new instance just like the declaration above. A
                    ' _ThreadId outside 1 to 4 keeps the instance from that declaration.
                    If _ThreadId >= 1 AndAlso _ThreadId <= 4 Then threadPDF.Dispose()
                    Select Case _ThreadId
                        Case 1
                            Dim thread1 As New GdPicturePDF
                            threadPDF = thread1
                        Case 2
                            Dim thread2 As New GdPicturePDF
                            threadPDF = thread2
                        Case 3
                            Dim thread3 As New GdPicturePDF
                            threadPDF = thread3
                        Case 4
                            Dim thread4 As New GdPicturePDF
                            threadPDF = thread4
                    End Select

                    Select Case ext.ToUpper
                        Case ".RTF", ".DOCX"
                            DocumentType = "text"
                            NotifyProgress("  Converting RTF-Docx To PDF")
                            inf.LastSteps &= "DocxtoPDF,"
                            If Not GDPictureConvertDocxtoPDF(sourcefile, pdfFile) Then
                                DBAddException(inf.GUIID, "Word Conversion", "ConvertRTFDocxtoPDF", "The File could Not be converted To PDF")
                                sourcefile = pdfFile
                                inf.PDFFile = pdfFile
                                RejectFile(inf, sourcefile, strReject, "Docx File could not convert to PDF")
                                NotifyStatus("  Failed Converting RTF-Docx To PDF")
                                DocSucess = False
                            Else
                                NotifyStatus("  Success Converting RTF-Docx To PDF")
                                sourcefile = pdfFile
                                inf.PDFFile = pdfFile
                                inf.PageCount = PageCount
                            End If

                            NotifyStatus("   Converting PDF To TIF at " & IRSession.RenderDPI.ToString & "dpi Color:" & DocTypePropsArray(_ThreadId).PDFColor & " Grey:" & DocTypePropsArray(_ThreadId).PDFGreyscale)
                            inf.LastSteps &= "PDF2TIF,"
                            PageCount = ConvertPDF2TIF(threadPDF, inf, False, pb, bl, DocumentType, strErr)
                            inf.PageCount = PageCount


                            If PageCount = 0 Then
                                DBAddException(inf.GUIID, "PDF Document", "ConvertPDF2TIF", "Could Not be converted To TIF" & strErr)
                                RejectFile(inf, sourcefile, strReject, "Docx File could not convert to PDF")
                                'Error unable to get pageCount
                                ' backup sourcefile -> move to Reject folder
                                NotifyError(inf.GUIID.ToString & " PDF2TIF - no pages produced")
                                DocSucess = False
                            End If
                            DBUpdateDocumentType(inf.GUIID, DocumentType, PageCount)

                        ' HTML leaves DocumentType empty and PageCount 0, so the page loops and
                        ' native PDF text mining below do not apply to it.
                        Case ".HTML", ".HTM"
                            COnvertHTML2PDF(sourcefile, pdfFile)
                            inf.PDFFile = pdfFile
                            sourcefile = pdfFile
                            DBUpdateDocumentType(inf.GUIID, DocumentType, PageCount)
                        Case ".TIF", ".TIFF", ".JPG", ".PNG", ".JPEG"
                            DocumentType = "image"
                            inf.OriginalPDFFile = Path.Combine(Temp_Path, inf.GUIID & "org.pdf")
                            inf.ImageFile = inf.sourcefile
                            ' Only TIF and TIFF go through EnhanceTIF. For JPG and PNG, PageCount
                            ' is still 0 when it is passed to ConvertImage2PDF.
                            If ext.ToUpper = ".TIF" Or ext.ToUpper = ".TIFF" Then
                                PageCount = EnhanceTIF(inf, False, strErr)
                            End If

                            convertfile = Path.Combine(Temp_Path, inf.GUIID & ".pdf")
                            inf.LastSteps &= "ImageToPDF,"
                            Dim saveImage As Boolean = True
                            If Not ConvertImage2PDF(inf.sourcefile, convertfile, PageCount) Then
                                DBAddException(inf.GUIID, "Image Conversion", "ConvertImageToPDF", "Could Not be converted To PDF" & strErr)
                                RejectFile(inf, sourcefile, strReject, "image File could not convert to PDF")
                                DocSucess = False
                                NotifyStatus("  Failed To Convert To PDF")
                            Else
                                inf.PDFFile = convertfile
                                NotifyProgress("  Success Converting " & Path.GetFileName(sourcefile) & " To PDF")
                                NotifyStatus("   Converted Image To PDF On " & Path.GetFileName(sourcefile))
                                ' Closes whatever this PDF object holds before loading the new
                                ' file into it.
                                threadPDF.CloseDocument()

                                ' PageCount is reset first so that a failed load leaves 0, which
                                ' the mining loops treat as no pages. It is then taken from the
                                ' PDF just written, not from EnhanceTIF.
                                PageCount = 0
                                If threadPDF.LoadFromFile(convertfile, False) = GdPictureStatus.OK Then
                                    PageCount = threadPDF.GetPageCount()
                                    NotifyProgress("  TIF loaded for processing")
                                End If

                            End If
                            sourcefile = convertfile
                            inf.PDFFile = convertfile
                            inf.PageCount = PageCount


                            DBUpdateDocumentType(inf.GUIID, DocumentType, PageCount)
                        Case ".PDF"

                            inf.PDFFile = sourcefile
                            inf.OriginalPDFFile = sourcefile

                            Dim RenderStartTime As Date = Date.Now
                            NotifyStatus("   Converting PDF To TIF at " & IRSession.RenderDPI.ToString & "dpi Rend Color:" & _PDFColor.ToString & " Rend Grey:" & _PDFGreyscale.ToString & " Save Monochrome:" & _PDFMono.ToString)
                            inf.LastSteps &= "PDF2TIF,"
                            PageCount = ConvertPDF2TIF(threadPDF, inf, False, pb, bl, DocumentType, strErr)
                            If DocTypePropsArray(_ThreadId).PDFSaveIsMono Then
                                'Save a mono version of the image
                                SavePDFtoMonoTIF(inf, sourcefile)
                            End If

                            Dim Rendereinish As Date = Date.Now
                            Dim Renderduration As TimeSpan = Rendereinish - RenderStartTime
                            FreeRAM = getAvailableRAM()
                            ' TotalMinutes keeps whole hours, so a render of 1h 2m 5s is shown as
                            ' "62 minutes, 5 secs".
                            NotifyStatus("   TIFRendering of " & PageCount.ToString & " pages completed in " & Math.Floor(Renderduration.TotalMinutes).ToString & " minutes, " & Renderduration.Seconds.ToString & " secs FreeMem:" & FreeRAM.ToString)
                            inf.PageCount = PageCount
                            If PageCount = 0 Then
                                'Error unable to get pageCount
                                ' backup sourcefile -> move to Reject folder
                                DBAddException(inf.GUIID, "PDF Document", "ConvertPDF2TIF", "Could Not be converted To TIF" & strErr)

                                ' A failed PDF render backs up the source before rejecting it.
                                BackupSourceFile(inf, MiningProps(_ThreadId))
                                RejectFile(inf, sourcefile, strReject, "PDF File could not convert to TIF")
                                DocSucess = False
                            End If
                            DBUpdateDocumentType(inf.GUIID, DocumentType, PageCount)

                    End Select

                    ' ProcessCount above zero makes the next pass report "ReProcessing".
                    inf.ProcessCount += 1
                    threadPDF.CloseDocument()
                    threadPDF.Dispose()
                    imaging.Dispose()
#End Region

                    'File is a PDF/Docx and has been rendered to TIFS on local resources 
#Region "Barcode /Text Mining"

                    If DocSucess = True Then
                        filerenamestring = MiningProps(_ThreadId).FileRenameString

                        folderstring = MiningProps(_ThreadId).FolderString
                        Barcodedata = ""
                        BarcodeConfidence = ""
                        names = ""
                        ImportZoneConfig = ""
                        barcodeType = ""
                        Dim IRZones As New EldaDorAPI
                        ReleaseResults = ""
                        BarcodeHits = 0
                        PDFSearch = False


                        ' threadPages is used from index 1 to PageCount. Index 2 is also read
                        ' during validation even for single-page documents, so the array needs at
                        ' least three slots. With PageCount 0 this loop does nothing.
                        For i As Integer = 1 To PageCount
                            threadPages(i).RegexResults = ""
                            threadPages(i).Confidence = ""
                            threadPages(i).TesseractOCR = ""
                            threadPages(i).LanmeRixOCR = ""
                            threadPages(i).TesseractConfidence = ""
                            threadPages(i).LanmeRixConfidence = ""
                            threadPages(i).OCRText = ""
                        Next


                        inf.LastSteps &= "Backup,"
                        BackupSourceFile(inf, MiningProps(_ThreadId))


                        If MiningProps(_ThreadId).FileRenameString.ToLower.Contains("%bar") And Not MiningProps(_ThreadId).BarcodeMining Then
                            NotifyStatus("   Extracting Barcode data")
                            inf.LastSteps &= "BarcodeMining,"
                            ' Only reads with page arguments 1, 1, where the full barcode-mining
                            ' branch passes 1, PageCount. This serves a %bar rename token when
                            ' barcode mining itself is off.
                            bcx = ReadBarcodes(inf.ImageFile, 1, 1)
                            BarcodeConfidence = threadPages(1).Confidence
                            Barcodedata = threadPages(1).Barcodes
                            barcodeType = threadPages(1).BarcodeType
                            NotifyStatus("   Extracted:" & Barcodedata & "(" & BarcodeConfidence & ") on page " & "1")

                            BarcodeHits += 1
                            If ValidateExtractions(strMsgboxTemp, threadPages(1).Barcodes, threadPages(2).Barcodes, PageCount) Then
                                NotifyStatus("   Barcode confidence validation OK: " & BarcodeConfidence & " of 5")
                            Else
                                NotifyStatus("   File Rejected" & ":" & "" & strMsgboxTemp)
                                QAFile(inf.GUIID, inf.sourcefile, strMsgboxTemp, BarcodeHits)
                                ' A failed barcode check still goes on to text mining when it is
                                ' enabled, after the item has already been sent to QA. Otherwise
                                ' the item ends here and skips the end-of-loop cleanup.
                                If MiningProps(_ThreadId).TextMining Then GoTo TextMiner
                                Continue Do
                            End If

                        ElseIf MiningProps(_ThreadId).BarcodeMining = True Then

                            NotifyStatus("   Extracting Barcode data")
                            inf.LastSteps &= "BarcodeMining,"
                            bcx = ReadBarcodes(inf.ImageFile, 1, PageCount)
                            BarcodeConfidence = threadPages(1).Confidence
                            Barcodedata = threadPages(1).Barcodes
                            barcodeType = threadPages(1).BarcodeType

                            ' BarcodeHits counts the pages with a barcode, and page 1 counts even
                            ' when it has none. Three pages with barcodes only on 2 and 3 give 1 +
                            ' 2 = 3.
                            If MiningProps(_ThreadId).SplitFiles = True Or DocTypePropsArray(_ThreadId).BookmarkSplits = True Then
                                For i As Integer = 1 To PageCount
                                    If threadPages(i).Barcodes <> "" Then
                                        NotifyStatus("   Extracted:" & threadPages(i).Barcodes & "(" & threadPages(i).Confidence & ")" & ", (Types:" & threadPages(i).BarcodeType & ")" & " on page " & i.ToString)
                                        BarcodeHits += 1
                                    End If
                                    If i = 1 And threadPages(i).Barcodes = "" Then
                                        NotifyStatus("   Warning: No barcodes found on page 1")
                                        BarcodeHits += 1
                                    End If
                                Next
                            Else
                                NotifyStatus("   Extracted:" & Barcodedata & "(" & BarcodeConfidence & ")" & " on page " & "1")
                                BarcodeHits += 1
                            End If

                            DBUpdateDocumentBarMining(inf.GUIID, Barcodedata, BarcodeConfidence, filerenamestring, folderstring)

                            inf.LastSteps &= "Validate,"
                            strMsgboxTemp = ""
                            If ValidateExtractions(strMsgboxTemp, threadPages(1).Barcodes, threadPages(2).Barcodes, PageCount) Then

                                NotifyStatus("   Barcode confidence validation OK: " & BarcodeConfidence & " of 5")
                                ' With text mining on, the split and release choices below are
                                ' skipped. Splitting and release are then decided in the text
                                ' mining branch.
                                If MiningProps(_ThreadId).TextMining Then GoTo TextMiner
                                ' The precedence is SplitEveryN, then SplitFiles, then
                                ' BookmarkSplits, then a plain release only when no workflow is
                                ' set. With a workflow name set, nothing is released here and
                                ' routing happens further down.
                                If DocTypePropsArray(_ThreadId).SplitEveryN Then

                                    If SplitEveryN(inf, CurrentUser.EmailAddress) Then
                                        DBUpdateDocumentStatus(inf.GUIID, "Completed", "Released to splitting", BarcodeHits)
                                        DeleteSourceFile(inf)

                                        inf.Success = True
                                    Else
                                        'reject split file pages
                                        NotifyStatus("   File Rejected" & ":" & "" & strMsgboxTemp)
                                        QAFile(inf.GUIID, inf.sourcefile, strMsgboxTemp, BarcodeHits)
                                    End If
                                ElseIf MiningProps(_ThreadId).SplitFiles Then
                                    If SplitandRelease(inf, CurrentUser.EmailAddress) Then
                                        DBUpdateDocumentStatus(inf.GUIID, "Completed", "Released to splitting", BarcodeHits)
                                        DeleteSourceFile(inf)
                                        inf.Success = True
                                    Else
                                        NotifyStatus("   File Rejected" & ":" & "" & strMsgboxTemp)
                                        QAFile(inf.GUIID, inf.sourcefile, strMsgboxTemp, BarcodeHits)
                                    End If
                                ElseIf DocTypePropsArray(_ThreadId).BookmarkSplits Then

                                    If BookmarkSplits(inf, DocTypePropsArray(_ThreadId).bookmarkLayout) Then
                                        DBUpdateDocumentStatus(inf.GUIID, "Completed", "Bookmarks on splits", BarcodeHits)
                                        DeleteSourceFile(inf)
                                        inf.Success = True
                                    Else
                                        NotifyStatus("   File Rejected" & ":" & "" & strMsgboxTemp)
                                        QAFile(inf.GUIID, inf.sourcefile, strMsgboxTemp, BarcodeHits)
                                    End If

                                ElseIf MiningProps(_ThreadId).WorkflowName = "" Then

                                    ' This is the same name as pdfFile and convertfile (Temp_Path
                                    ' plus GUIID plus .pdf), so this conversion replaces that PDF
                                    ' before release.
                                    compfile = Path.Combine(Temp_Path, inf.GUIID & ".pdf")
                                    ConvertImage2PDF(inf.ImageFile, compfile, PageCount)
                                    If ReleaseFile(inf, compfile, ReleaseResults, threadPages(1).Barcodes, threadPages(1).RegexResults, 1) Then
                                        inf.Success = True
                                    End If
                                End If
                            Else
                                NotifyStatus("   File Rejected" & ":" & "" & strMsgboxTemp)
                                QAFile(inf.GUIID, inf.sourcefile, strMsgboxTemp, BarcodeHits)
                                If MiningProps(_ThreadId).TextMining Then GoTo TextMiner
                                Continue Do
                            End If
                        End If
TextMiner:
                        If MiningProps(_ThreadId).TextMining Then


                            IRZones.OCRSpecialChars = OCRSettings.OCRSpecialChars

                            _OCRDespeckle = OCRSettings.OCRDespeckle
                            _OCRisNumeric = OCRSettings.OCRisNumeric
                            _OCRSpecialChars = ""

                            _OCRRemoveGridLines = OCRSettings.OCRRemoveGridLines
                            _OCRRemUnderlines = OCRSettings.OCRRemUnderlines
                            IRZones.OCRisUpper = OCRSettings.OCRisUpper
                            IRZones.OCRisLower = OCRSettings.OCRisLower
                            IRZones.AutoRotate = OCRSettings.OCRAutoRotate
                            IRZones.OCRisOther = OCRSettings.OCRisOthers
                            IRZones.OCRRemoveGridLines = OCRSettings.OCRRemoveGridLines
                            IRZones.OCRRemUnderlines = OCRSettings.OCRRemUnderlines
                            IRZones.OCRThickenCharacters = OCRSettings.OCRThickenCharacters
                            IRZones.OCRSmooth = OCRSettings.OCRSmooth

                            _OCRDespeckle = OCRSettings.OCRDespeckle
                            _autoRotate = OCRSettings.OCRAutoRotate

                            ' _OCRSpecialChars is cleared above and only the first field's
                            ' ocrChars can set it. Fields(1) must exist.
                            If MiningProps(_ThreadId).Fields(1).ocrChars <> "" Then _OCRSpecialChars = MiningProps(_ThreadId).Fields(1).ocrChars
                            Dim textMiningConfirm As Boolean = False
                            Dim QAString As String = ""
                            '4.2 checks for reprocessflag and skips ocr redo if reprocess flag = true
                            If Not reprocessFlag And (DocumentType.ToLower = "pdftext" Or DocumentType.ToLower = "text") Then


                                '8.2 - Allow for text mining PDF natively   

                                textMiningConfirm = ReadPDFTextMiningZones(inf.PDFFile, 1, MiningProps(_ThreadId).Fields, ImportZoneConfig)
                                QAString = "  Extracting PDFText Zones resulted In an Error."
                            Else

                                inf.LastSteps &= "TextMining,"
                                ' "dual" is tested first, so a mode string that contains both
                                ' "dual" and an engine name runs both engines. An unrecognised
                                ' mode falls back to Tesseract.
                                If OCRSettings.OCRMode.ToLower.Contains("dual") Then

                                    ' In dual mode the Tesseract result is overwritten, so only
                                    ' the LanmeRix call decides textMiningConfirm.
                                    ' GetBestOCRResults then picks per field across both engines.
                                    textMiningConfirm = ReadOCRTessThreadMiningZones(inf.ImageFile, PageCount, MiningProps(_ThreadId).Fields)

                                    textMiningConfirm = ReadLanmeRixOCRMiningZones(inf.ImageFile, PageCount, MiningProps(_ThreadId).Fields, ImportZoneConfig, pb)


                                    GetBestOCRResults(MiningProps(_ThreadId).Fields, 1)
                                ElseIf OCRSettings.OCRMode.ToLower.Contains("tesseract") Then

                                    textMiningConfirm = ReadOCRTessThreadMiningZones(inf.ImageFile, PageCount, MiningProps(_ThreadId).Fields)


                                ElseIf OCRSettings.OCRMode.ToLower.Contains("lanmerix") Then

                                    ' LanmeRix-only mode passes 1 as the page argument, where the
                                    ' other modes pass PageCount.
                                    textMiningConfirm = ReadLanmeRixOCRMiningZones(inf.ImageFile, 1, MiningProps(_ThreadId).Fields, ImportZoneConfig, pb)

                                Else

                                    textMiningConfirm = ReadOCRTessThreadMiningZones(inf.ImageFile, PageCount, MiningProps(_ThreadId).Fields)
                                End If

                            End If
                            If textMiningConfirm = False Then
                                QAString = "Text Mining Confidence " & threadPages(1).Confidence & " is below set confidence of " & MiningProps(_ThreadId).QAConfidence.ToString

                                NotifyStatus("   " & QAString)
                                QAFile(inf.GUIID, inf.sourcefile, QAString, 0)
                                NotifyQA("Issues")
                                DBUpdateDocumentLastStep(inf.GUIID, inf.LastSteps)
                                Continue Do
                            Else
                                DBUpdateDocumentOCRMining(inf.GUIID, threadPages(1).RegexResults, threadPages(1).Confidence, filerenamestring, folderstring)
                                ' This default applies only when the profile has no mandatory zone
                                ' setting.
                                If IsNothing(DocTypePropsArray(_ThreadId).MandatoryZones) Then DocTypePropsArray(_ThreadId).MandatoryZones = "1|0|0|0|0"

                                ' SplitFiles lets a document through even when the confidence
                                ' check fails.
                                If chkDocConfidence(threadPages(1).Confidence, "", "", MiningProps(_ThreadId).QAConfidence, DocTypePropsArray(_ThreadId).MandatoryZones) Or MiningProps(_ThreadId).SplitFiles Then

                                    If MiningProps(_ThreadId).SplitFiles Then

                                        If SplitandRelease(inf, CurrentUser.EmailAddress) Then
                                            BarcodeHits += PageCount
                                            DeleteSourceFile(inf)
                                            inf.Success = True
                                        Else
                                            NotifyStatus("   File Rejected" & ":" & "" & strMsgboxTemp)
                                            QAFile(inf.GUIID, inf.sourcefile, strMsgboxTemp, BarcodeHits)
                                            DBUpdateDocumentLastStep(inf.GUIID, inf.LastSteps)
                                            Continue Do
                                        End If
                                    ElseIf DocTypePropsArray(_ThreadId).SplitEveryN Then

                                        If SplitEveryN(inf, CurrentUser.EmailAddress) Then
                                            BarcodeHits += PageCount
                                            DeleteSourceFile(inf)
                                            inf.Success = True
                                        Else
                                            'reject split file pages
                                            NotifyStatus("   File Rejected" & ":" & "" & strMsgboxTemp)
                                            QAFile(inf.GUIID, inf.sourcefile, strMsgboxTemp, BarcodeHits)
                                            DBUpdateDocumentLastStep(inf.GUIID, inf.LastSteps)
                                            Continue Do
                                        End If
                                    Else
                                        ' text mining success....release all pages as single document
                                        BarcodeHits += 1
                                        compfile = Temp_Path & Path.GetFileNameWithoutExtension(inf.ImageFile) & ".pdf"
                                        Thread.Sleep(500)
                                        ConvertImage2PDF(inf.ImageFile, compfile, PageCount)
                                        Thread.Sleep(500)
                                        If ReleaseFile(inf, compfile, ReleaseResults, threadPages(1).Barcodes, threadPages(1).RegexResults, 1) = False Then
                                            NotifyStatus("   File Rejected: could not release " & Path.GetFileName(compfile))
                                            QAFile(inf.GUIID, inf.sourcefile, "Text mined file could not be released", BarcodeHits)
                                            DBUpdateDocumentLastStep(inf.GUIID, inf.LastSteps)
                                            Continue Do
                                        End If
                                        inf.Success = True
                                    End If

                                Else 'no extract confidence
                                    QAString = "Text Mining Confidence " & threadPages(1).Confidence & " is below set confidence of " & MiningProps(_ThreadId).QAConfidence.ToString

                                    NotifyStatus("   " & QAString)
                                    QAFile(inf.GUIID, inf.sourcefile, QAString, 0)
                                    NotifyQA("Issues")
                                    NotifyStatus(" xx File Rejected " & QAString)
                                    ' LastSteps is written here because the Continue Do below
                                    ' skips the write at the end of the loop.
                                    DBUpdateDocumentLastStep(inf.GUIID, inf.LastSteps)
                                    Continue Do
                                End If
                            End If
                            ' Reached only after a text-mined release; the QA paths leave the
                            ' loop before this point.
                            DeleteSourceFile(inf)

                        End If

                        If MiningProps(_ThreadId).WorkflowName <> "" Then

                            ' Profiles whose name starts with "Classify" load a template named
                            ' after the workflow from a fixed folder. All other workflow items go
                            ' to the audit step.
                            If inf.ProfileName.StartsWith("Classify") Then
                                LoadADRTemplate("C:\Accounts\DocClassifier\" & MiningProps(_ThreadId).WorkflowName)
                                ClassifyCurrentDocument(inf)
                            Else
                                ThreadprocessAudit(inf, DocumentType, PageCount)
                            End If

                        Else


                            Dim docEnhanced As Boolean = False
                            Dim enhanceFile As String = ""
                            ' Any one of these four enhancement flags counts as enhanced.
                            docEnhanced = (DocTypePropsArray(_ThreadId).enhanceProps.PerformAdaptiveBinarization Or DocTypePropsArray(_ThreadId).enhanceProps.RemoveSpeckles Or DocTypePropsArray(_ThreadId).enhanceProps.StraightenPage Or DocTypePropsArray(_ThreadId).enhanceProps.AutoCrop)

                            ' When no mining is done, a PDF is rebuilt only if enhancement or a
                            ' searchable PDF is wanted. Otherwise one of the releases below
                            ' applies.
                            If Not MiningProps(_ThreadId).TextMining And Not MiningProps(_ThreadId).BarcodeMining And (docEnhanced Or MiningProps(_ThreadId).SearchablePDF) Then

                                WriteThreadLog("   ProcessBatch: NotMining with enhancements", 3)
                                If ThreadSaveImagetoPDF(inf, filerenamestring, 1, PageCount, enhanceFile) Then
                                    BackupSourceFile(inf, MiningProps(_ThreadId))
                                    If ReleaseFile(inf, enhanceFile, ReleaseResults, threadPages(1).Barcodes, threadPages(1).RegexResults, 1) Then
                                        inf.Success = True
                                        DeleteSourceFile(inf)
                                    End If
                                End If
                            ElseIf DocTypePropsArray(_ThreadId).StampBarcodes Then
                                inf.LastSteps &= "StampBCode,"
                                ' Releases the original source file with empty barcode and regex
                                ' values.
                                If ReleaseFile(inf, inf.sourcefile, ReleaseResults, "", "", 1) Then
                                    inf.Success = True
                                    DeleteSourceFile(inf)
                                End If
                            ElseIf Not inf.Success And Not MiningProps(_ThreadId).TextMining And Not MiningProps(_ThreadId).BarcodeMining Then
                                If ReleaseFile(inf, inf.PDFFile, ReleaseResults, threadPages(1).Barcodes, threadPages(1).RegexResults, 1) Then
                                    inf.Success = True
                                    DeleteSourceFile(inf)
                                End If
                            End If
                        End If
                    End If
#End Region

                Else
                    NotifyStatus("Skip-" & inf.outFile & " outfile already exists")
                    NotifyError(inf.infilename & " - outfile already exists")
                End If
            Catch ex As Exception

                ' The error is reported and recorded per item, the file rejected, and the loop
                ' goes on. The cleanup after the Try block still runs for this item.
                NotifyError(inf.infilename & " - " & ex.Message)
                DBAddException(inf.GUIID, "PDF Document", "ProcessBatch", ex.Message)
                RejectFile(inf, inf.sourcefile, "", ex.Message)
            End Try
            ' For VB strings, Nothing = "" is True, so the IsNothing test is what limits this to
            ' an empty, non-Nothing redacttasks. Items with redaction tasks keep their source
            ' file.
            If inf.redacttasks = "" And Not IsNothing(inf.redacttasks) Then DeleteSourceFile(inf)

            ' This thread's threadGDPDF slot is cleared and closed after each item that reaches
            ' this point.
            threadGDPDF(_ThreadId).ClearCachedResources()


            threadGDPDF(_ThreadId).CloseDocument()
            DBUpdateDocumentLastStep(inf.GUIID, inf.LastSteps)
        Loop
        sw.Stop()
        ' Same display as the render time: whole hours count as minutes.
        NotifyStatus("--> Batch Finished at: " & Date.Now.ToShortTimeString & " Duration:" & Math.Floor(sw.Elapsed.TotalMinutes).ToString & " minutes, " & sw.Elapsed.Seconds.ToString & " secs")
        NotifyStatus("-->Thread Finished")
        Thread.Sleep(1000)
        NotifyPending(files.Count.ToString)
        NotifyProcessedcount(ProcessedCount.ToString)
        Thread.Sleep(1000)


        NotifyProgress(" Removing Files")
        Try
            If Directory.Exists(Temp_Path & "\Thread" & _ThreadId.ToString) Then
                For Each f As String In Directory.GetFiles(Temp_Path & "\Thread" & _ThreadId.ToString)
                    ' Each delete failure is ignored, so one locked file does not stop the others
                    ' from being removed.
                    Try
                        File.Delete(f)
                    Catch ex As Exception

                    End Try

                Next
            End If
            Thread.Sleep(200)
            NotifyProgress("Idle")
            NotifyFinish()
            Exit Sub

        Catch ex As Exception

        End Try
    End Sub

#End Region


End Class
