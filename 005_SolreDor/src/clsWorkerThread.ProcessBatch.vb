Option Strict Off
Option Explicit On
Imports System.IO
Imports GdPicture14
Imports SolreDor.EldaDorLib

Partial Public Class clsWorkerThread

    <Obsolete>
    Public Sub ProcessBatch()
        WriteThreadLog("   ProcessBatch:", 3)
        NotifyProgress("Starting Watching Service...")
        System.Threading.Thread.Sleep(200)
        Dim threadTimer As Stopwatch = New Stopwatch()
        threadTimer.Start()
        While True
            Dim myBatchItem As New BatchItems
            SyncLock SyncLockObj
                If files.Count = 0 Then
                    Exit While
                End If
                ' Takes the first queued item; Exit For follows the Remove at once so the
                ' enumeration never advances over the changed collection.
                For Each myBatchItem In files
                    files.Remove(myBatchItem)
                    Exit For
                Next
            End SyncLock
            Try
                'Load Mining Data
                MiningProps(_ThreadId) = MiningPropsArray(myBatchItem.ProfileIndex)
                MiningProps(_ThreadId).DestinationFolder = myBatchItem.outPath
                ' SplitCount restarts at 1 for each item.
                MiningProps(_ThreadId).SplitCount = 1

                ' The +1 counts the item just taken off the queue. Example: 3 items left shows
                ' 4 pending.
                NotifyPending((files.Count + 1).ToString)

                Dim freemem As String
                Dim infile As String = System.IO.Path.Combine(myBatchItem.inPath, myBatchItem.infilename)
                ' Temp PDF named after the item GUID; Path.GetFileName keeps only its last
                ' path segment. Example: GUID abc gives Temp_Path()\abc.pdf.
                Dim pdfFile As String = Path.Combine(Temp_Path(), Path.GetFileName(myBatchItem.GUIID)) & ".pdf"
                Dim strErr As String = ""
                Dim outPath As String = ""
                Dim continue2 As Boolean = True

                IRSession.BackupFolder = MiningProps(_ThreadId).BackupFolder

                ' Only new files get a database row; reprocessed items keep their existing
                ' one.
                If myBatchItem.isNewFile Then
                    WriteThreadLog("DBAddDocProcessed:" & myBatchItem.GUIID.ToString & " File:" & Path.GetFileName(infile), 3)
                    DBAddDocumentProcessed(infile, CurrentUser.EmailAddress, myBatchItem.ProfileName, myBatchItem.GUIID, "", 1, MiningProps(_ThreadId).WorkflowName, "", "Thread " & _ThreadId.ToString, "Pending")
                End If

                'Load Profile settings 
                DocTypePropsArray(_ThreadId) = ProcessPropsArray(myBatchItem.ProfileIndex)

                _PDFGreyscale = DocTypePropsArray(_ThreadId).PDFGreyscale
                _PDFColor = DocTypePropsArray(_ThreadId).PDFColor
                _PDFMono = DocTypePropsArray(_ThreadId).PDFSaveIsMono
                SetTessLanguages()

                If MiningProps(_ThreadId).WorkflowName <> "" Then
                    workflowDataSet = DBLoadWorkFlowTaskstoDataSet(MiningProps(_ThreadId).WorkflowName)
                End If

                System.Threading.Thread.Sleep(IRSession.SleepWait)
                If Not System.IO.Directory.Exists(QCFolder) Then System.IO.Directory.CreateDirectory(QCFolder)

                If File.Exists(infile) = False Then
                    strErr = "Source File Is Missing"
                    DBAddException(myBatchItem.GUIID, "PDF Document", "ProcessBatch", strErr)
                    RejectFile(myBatchItem, infile, outPath, strErr)
                    NotifyError(myBatchItem.GUIID.ToString & strErr)
                    continue2 = False
                    NotifyStatus("  " & strErr)
                    ' Continue While skips the threadGDPDF cleanup and the last-step update at
                    ' the end of the loop.
                    Continue While
                End If

                If continue2 Then
                    'Report thread status
                    freemem = getAvailableRAM()
                    If myBatchItem.ProcessCount = 0 Then
                        NotifyProgress("Processing " & Path.GetFileName(myBatchItem.sourcefile) & " at " & freemem)
                        NotifyStatus("-->Processing " & myBatchItem.infilename & " as " & myBatchItem.GUIID & " Free-mem:" & freemem)
                    Else
                        NotifyProgress("ReProcessing " & Path.GetFileName(myBatchItem.sourcefile) & " at " & freemem)
                        NotifyStatus("-->ReProcessing " & myBatchItem.infilename & " as " & myBatchItem.GUIID & " Free-mem:" & freemem)
                    End If

                    ' ProcessedCount is shared by the worker threads, so the increment is
                    ' locked.
                    SyncLock SyncLockObj
                        ProcessedCount += 1
                    End SyncLock

                    ' Only a warning; processing goes on with the file in use.
                    If FileInUseStream(pdfFile) Then
                        NotifyStatus("  File " & Path.GetFileName(pdfFile) & " is in use.  ")
                    End If
                    ' Reports the count without the current item, so the first item shows 0.
                    NotifyProcessedcount((ProcessedCount - 1).ToString)

                    'Process files for various settings

                    Dim TypeDesc As String = ""
                    Dim stime As DateTime = Date.Now

                    Dim imageProc As GdPictureImaging = New GdPictureImaging()

                    Dim ext As String = System.IO.Path.GetExtension(infile)
                    Dim gdPictureImaging1 As GdPicturePDF = New GdPicturePDF()

                    Dim pages As Integer = 0
                    ' pgProg and pglabel are only passed to the conversion and OCR calls; they
                    ' are not placed on any form here.
                    Dim pgProg As ProgressBar = New ProgressBar
                    Dim pglabel As Label = New Label
                    Dim pdfImage As GdPicturePDF = New GdPicturePDF

                    ' Threads 1 to 4 get a fresh GdPicturePDF; any other thread id keeps the
                    ' instance created just above.
                    If _ThreadId >= 1 AndAlso _ThreadId <= 4 Then pdfImage.Dispose()
                    Select Case _ThreadId
                        Case 1
                            pdfImage = New GdPicturePDF()
                        Case 2
                            pdfImage = New GdPicturePDF()
                        Case 3
                            pdfImage = New GdPicturePDF()
                        Case 4
                            pdfImage = New GdPicturePDF()
                    End Select
                    ' Extensions are compared upper-cased, so .pdf and .PDF match. Any other
                    ' extension skips conversion, leaving pages at 0 and continue2 True.
                    Select Case ext.ToUpper 'Process according to Source File Types
                        Case ".DOCX", ".RTF"

                            TypeDesc = "text"

                            NotifyProgress("  Converting RTF-Docx To PDF")
                            myBatchItem.LastSteps &= "DocxtoPDF,"
                            If GDPictureConvertDocxtoPDF(infile, pdfFile) = False Then
                                DBAddException(myBatchItem.GUIID, "Word Conversion", "ConvertRTFDocxtoPDF", "The File could Not be converted To PDF")
                                infile = pdfFile
                                myBatchItem.PDFFile = pdfFile
                                RejectFile(myBatchItem, infile, outPath, "Docx File could not convert to PDF")
                                NotifyStatus("  Failed Converting RTF-Docx To PDF")
                                continue2 = False
                            Else
                                NotifyStatus("  Success Converting RTF-Docx To PDF")
                                infile = pdfFile
                                myBatchItem.PDFFile = pdfFile
                                myBatchItem.PageCount = pages
                            End If

                            If continue2 Then
                                NotifyStatus("   Converting PDF To TIF at " & IRSession.RenderDPI.ToString & "dpi Color:" & DocTypePropsArray(_ThreadId).PDFColor & " Grey:" & DocTypePropsArray(_ThreadId).PDFGreyscale)
                                myBatchItem.LastSteps &= "PDF2TIF,"
                                pages = ConvertPDF2TIF(pdfImage, myBatchItem, False, pgProg, pglabel, TypeDesc, strErr)
                                myBatchItem.PageCount = pages

                                If pages = 0 Then
                                    DBAddException(myBatchItem.GUIID, "PDF Document", "ConvertPDF2TIF", "Could Not be converted To TIF" & strErr)
                                    RejectFile(myBatchItem, infile, outPath, "Docx File could not convert to PDF")

                                    NotifyError(myBatchItem.GUIID.ToString & " PDF2TIF - no pages produced")
                                    continue2 = False
                                End If
                            End If
                            ' The document type and page count are recorded even when the item
                            ' was rejected above.
                            dbUpdateDocumentType(myBatchItem.GUIID, TypeDesc, pages)

                        ' For HTML, TypeDesc stays empty and pages stays 0, and that is what
                        ' dbUpdateDocumentType records.
                        Case ".HTML", ".HTM"
                            ConvertHTML2PDF(infile, pdfFile)
                            myBatchItem.PDFFile = pdfFile
                            infile = pdfFile
                            dbUpdateDocumentType(myBatchItem.GUIID, TypeDesc, pages)
                        Case ".TIF", ".TIFF", ".JPG", ".JPEG", ".PNG"  'Process Images
                            TypeDesc = "image"
                            myBatchItem.OriginalPDFFile = Path.Combine(Temp_Path(), myBatchItem.GUIID & "org.pdf")
                            myBatchItem.ImageFile = myBatchItem.sourcefile

                            ' Only TIFF input is enhanced and counted here; JPEG and PNG reach
                            ' ConvertImage2PDF with pages at 0.
                            If ext.ToUpper = ".TIF" Or ext.ToUpper = ".TIFF" Then
                                pages = EnhanceTIF(myBatchItem, False, strErr)
                            End If

                            Dim imageImportPDF As String = System.IO.Path.Combine(Temp_Path(), myBatchItem.GUIID & ".pdf")
                            myBatchItem.LastSteps &= "ImageToPDF,"
                            If ConvertImage2PDF(myBatchItem.sourcefile, imageImportPDF, pages) = False Then
                                DBAddException(myBatchItem.GUIID, "Image Conversion", "ConvertImageToPDF", "Could Not be converted To PDF" & strErr)
                                RejectFile(myBatchItem, infile, outPath, "image File could not convert to PDF")
                                continue2 = False
                                NotifyStatus("  Failed To Convert To PDF")

                            Else
                                myBatchItem.PDFFile = imageImportPDF
                                File.Copy(imageImportPDF, myBatchItem.OriginalPDFFile)
                                NotifyProgress("  Success Converting " & Path.GetFileName(infile) & " To PDF")
                                NotifyStatus("   Converted Image To PDF On " & Path.GetFileName(infile))
                                ' Closes any document left from earlier work before loading.
                                ' pages is reset first, so a failed load reports 0 pages.
                                pdfImage.CloseDocument()
                                pages = 0
                                If pdfImage.LoadFromFile(imageImportPDF, False) = GdPictureStatus.OK Then
                                    pages = pdfImage.GetPageCount
                                    NotifyProgress("  TIF loaded for processing")
                                End If
                            End If
                            ' infile and PDFFile point at the import PDF even when conversion
                            ' failed, so later steps refer to that path.
                            infile = imageImportPDF

                            myBatchItem.PDFFile = imageImportPDF

                            myBatchItem.PageCount = pages

                            dbUpdateDocumentType(myBatchItem.GUIID, TypeDesc, pages)

                        Case ".PDF"

                            ' PDF input is used in place: PDFFile and OriginalPDFFile are both
                            ' the source itself.
                            myBatchItem.PDFFile = infile
                            myBatchItem.OriginalPDFFile = infile

                            Dim start As DateTime = Date.Now

                            NotifyStatus("   Converting PDF To TIF at " & IRSession.RenderDPI.ToString & "dpi Rend Color:" & _PDFColor.ToString & " Rend Grey:" & _PDFGreyscale.ToString & " Save Monochrome:" & _PDFMono.ToString)
                            myBatchItem.LastSteps &= "PDF2TIF,"
                            pages = ConvertPDF2TIF(pdfImage, myBatchItem, False, pgProg, pglabel, TypeDesc, strErr)

                            If DocTypePropsArray(_ThreadId).PDFSaveIsMono Then SavePDFtoMonoTIF(myBatchItem, infile)

                            ' TotalMinutes keeps whole hours, so 1 h 5 min 20 s prints as 65
                            ' minutes, 20 secs.
                            Dim d As TimeSpan = Date.Now - start
                            freemem = getAvailableRAM()
                            NotifyStatus("   TIFRendering of " & pages.ToString & " pages completed in " & Math.Floor(d.TotalMinutes).ToString & " minutes, " & d.Seconds.ToString & " secs FreeMem:" & freemem)

                            myBatchItem.PageCount = pages

                            If pages = 0 Then
                                DBAddException(myBatchItem.GUIID, "PDF Document", "ConvertPDF2TIF", "Could Not be converted To TIF" & strErr)

                                ' The source is backed up before it is rejected.
                                BackupSourceFile(myBatchItem, MiningProps(_ThreadId))

                                RejectFile(myBatchItem, infile, outPath, "PDF File could not convert to TIF")
                                continue2 = False

                            End If

                            dbUpdateDocumentType(myBatchItem.GUIID, TypeDesc, pages)
                    End Select

                    ' Counted even when conversion failed, so the next pass on this item
                    ' reports ReProcessing.
                    myBatchItem.ProcessCount += 1
                    pdfImage.CloseDocument()
                    pdfImage.Dispose()
                    gdPictureImaging1.Dispose()
                    imageProc.Dispose()

                    If continue2 Then
                        'Begin mining process
                        Dim mindexname = MiningProps(_ThreadId).FileRenameString
                        Dim mfoldername = MiningProps(_ThreadId).FolderString
                        Dim confidence As String = ""
                        Dim barcodedata As String = ""
                        Dim strMsgTemp As String = ""
                        Dim RegResults As New EldaDorAPI
                        Dim strReleaseErr As String = ""
                        Dim SplitExtractCount As Integer = 0

                        ' Clears per-page results left by the previous item. Only pages 1 to
                        ' pages are reset, so higher entries keep earlier values, and with 0
                        ' pages nothing is cleared.
                        For pnum As Integer = 1 To pages
                            threadPages(pnum).RegexResults = ""
                            threadPages(pnum).Confidence = ""
                            threadPages(pnum).TesseractOCR = ""
                            threadPages(pnum).LanmeRixOCR = ""
                            threadPages(pnum).TesseractConfidence = ""
                            threadPages(pnum).LanmeRixConfidence = ""
                            threadPages(pnum).OCRText = ""
                        Next
                        myBatchItem.LastSteps &= "Backup,"
                        BackupSourceFile(myBatchItem, MiningProps(_ThreadId))
                        ' Page-1 barcode read used for naming only: the rename template
                        ' contains %bar in any case and full barcode mining is off.
                        If MiningProps(_ThreadId).FileRenameString.ToLower.Contains("%bar") And MiningProps(_ThreadId).BarcodeMining = False Then
                            NotifyStatus("   Extracting Barcode data")
                            myBatchItem.LastSteps &= "BarcodeMining,"
                            ReadBarcodes(myBatchItem.ImageFile, 1, 1)
                            confidence = threadPages(1).Confidence
                            barcodedata = threadPages(1).Barcodes

                            NotifyStatus("   Extracted:" & barcodedata & "(" & confidence & ") on page 1")
                            SplitExtractCount += 1

                            If ValidateExtractions(strMsgboxTemp, threadPages(1).Barcodes, threadPages(2).Barcodes, pages) Then
                                NotifyStatus("   Barcode confidence validation OK: " & confidence & " of 5")
                            Else
                                NotifyStatus("   File Rejected:" & strMsgboxTemp)
                                QAFile(myBatchItem.GUIID, myBatchItem.sourcefile, strMsgboxTemp, SplitExtractCount)

                                ' With text mining on, a failed barcode check still lets text
                                ' mining run; otherwise the item stops here and the
                                ' end-of-loop cleanup is skipped.
                                If MiningProps(_ThreadId).TextMining = False Then
                                    Continue While
                                End If
                            End If
                        ElseIf MiningProps(_ThreadId).BarcodeMining Then
                            NotifyStatus("   Extracting Barcode data")
                            myBatchItem.LastSteps &= "BarcodeMining,"
                            ReadBarcodes(myBatchItem.ImageFile, 1, pages)

                            confidence = threadPages(1).Confidence
                            barcodedata = threadPages(1).Barcodes

                            ' Each page with a barcode adds one, and page 1 always adds one
                            ' with or without a barcode. Example: 4 pages with barcodes on
                            ' pages 1 and 3 give 2; a barcode only on page 3 also gives 2.
                            If MiningProps(_ThreadId).SplitFiles Or DocTypePropsArray(_ThreadId).BookmarkSplits Then

                                For sp As Integer = 1 To pages
                                    If threadPages(sp).Barcodes <> "" Then
                                        NotifyStatus("   Extracted:" & threadPages(sp).Barcodes & "(" & threadPages(sp).Confidence & "), (Types:" & threadPages(sp).BarcodeType & ") on page " & sp.ToString)
                                        SplitExtractCount += 1
                                    End If
                                    If sp = 1 And threadPages(sp).Barcodes = "" Then
                                        NotifyStatus("   Warning: No barcodes found on page 1")
                                        SplitExtractCount += 1
                                    End If
                                Next

                            Else
                                NotifyStatus("   Extracted:" & barcodedata & "(" & confidence & ") on page 1")
                                SplitExtractCount += 1
                            End If
                            ' Only the page-1 barcode and confidence are stored, even when
                            ' several pages were read.
                            dbUpdateDocumentBarMining(myBatchItem.GUIID, barcodedata, confidence, mindexname, mfoldername)
                            myBatchItem.LastSteps &= "Validate,"

                            strMsgboxTemp = ""
                            If ValidateExtractions(strMsgboxTemp, threadPages(1).Barcodes, threadPages(2).Barcodes, pages) Then
                                NotifyStatus("   Barcode confidence validation OK: " & confidence & " of 5")

                                If MiningProps(_ThreadId).TextMining = False Then
                                    ' Release is decided here only when text mining is off.
                                    ' Precedence is SplitEveryN, then SplitFiles, then
                                    ' BookmarkSplits, then a plain release when no workflow is
                                    ' set.
                                    If DocTypePropsArray(_ThreadId).SplitEveryN Then
                                        If SplitEveryN(myBatchItem, CurrentUser.EmailAddress) Then
                                            dbUpdateDocumentStatus(myBatchItem.GUIID, "Completed", "Released to splitting", SplitExtractCount)
                                            DeleteSourceFile(myBatchItem)
                                            myBatchItem.Success = True
                                        Else
                                            NotifyStatus("   File Rejected:" & strMsgboxTemp)
                                            QAFile(myBatchItem.GUIID, myBatchItem.sourcefile, strMsgboxTemp, SplitExtractCount)
                                        End If

                                    ElseIf MiningProps(_ThreadId).SplitFiles Then
                                        If SplitandRelease(myBatchItem, CurrentUser.EmailAddress) Then

                                            dbUpdateDocumentStatus(myBatchItem.GUIID, "Completed", "Released to splitting", SplitExtractCount)

                                            DeleteSourceFile(myBatchItem)
                                            myBatchItem.Success = True

                                        Else
                                            NotifyStatus("   File Rejected:" & strMsgboxTemp)
                                            QAFile(myBatchItem.GUIID, myBatchItem.sourcefile, strMsgboxTemp, SplitExtractCount)
                                        End If

                                    ElseIf DocTypePropsArray(_ThreadId).BookmarkSplits Then
                                        If BookmarkSplits(myBatchItem, DocTypePropsArray(_ThreadId).bookmarkLayout) Then
                                            dbUpdateDocumentStatus(myBatchItem.GUIID, "Completed", "Bookmarks on splits", SplitExtractCount)
                                            DeleteSourceFile(myBatchItem)
                                            myBatchItem.Success = True
                                        Else
                                            NotifyStatus("   File Rejected:" & strMsgboxTemp)
                                            QAFile(myBatchItem.GUIID, myBatchItem.sourcefile, strMsgboxTemp, SplitExtractCount)

                                        End If

                                    ElseIf MiningProps(_ThreadId).WorkflowName = "" Then
                                        ' Builds a fresh PDF from the image file before
                                        ' release.
                                        Dim OutFile As String = System.IO.Path.Combine(Temp_Path(), myBatchItem.GUIID & ".pdf")
                                        ConvertImage2PDF(myBatchItem.ImageFile, OutFile, pages)
                                        If ReleaseFile(myBatchItem, OutFile, strReleaseErr, threadPages(1).Barcodes, threadPages(1).RegexResults, 1) Then
                                            DeleteSourceFile(myBatchItem)
                                            myBatchItem.Success = True
                                        End If
                                    End If
                                End If

                            Else

                                NotifyStatus("   File Rejected:" & strMsgboxTemp)
                                QAFile(myBatchItem.GUIID, myBatchItem.sourcefile, strMsgboxTemp, SplitExtractCount)
                                If MiningProps(_ThreadId).TextMining = False Then
                                    Continue While
                                End If
                            End If
                        End If
                        If MiningProps(_ThreadId).TextMining Then
                            '****************************
                            'REGEX page doc Extraction
                            '****************************

                            RegResults.OCRSpecialChars = OCRSettings.OCRSpecialChars
                            _OCRDespeckle = OCRSettings.OCRDespeckle
                            _OCRisNumeric = OCRSettings.OCRisNumeric
                            _OCRSpecialChars = ""
                            _OCRRemoveGridLines = OCRSettings.OCRRemoveGridLines
                            _OCRRemUnderlines = OCRSettings.OCRRemUnderlines
                            RegResults.OCRisUpper = OCRSettings.OCRisUpper
                            RegResults.OCRisLower = OCRSettings.OCRisLower
                            RegResults.AutoRotate = OCRSettings.OCRAutoRotate
                            RegResults.OCRisOther = OCRSettings.OCRisOthers
                            RegResults.OCRRemoveGridLines = OCRSettings.OCRRemoveGridLines
                            RegResults.OCRRemUnderlines = OCRSettings.OCRRemUnderlines
                            RegResults.OCRThickenCharacters = OCRSettings.OCRThickenCharacters
                            RegResults.OCRSmooth = OCRSettings.OCRSmooth
                            _OCRDespeckle = OCRSettings.OCRDespeckle
                            _autoRotate = OCRSettings.OCRAutoRotate
                            ' Only the ocrChars of field 1 apply; when it is empty the special
                            ' characters stay cleared.
                            If MiningProps(_ThreadId).Fields(1).ocrChars <> "" Then
                                _OCRSpecialChars = MiningProps(_ThreadId).Fields(1).ocrChars
                            End If

                            Dim readOK As Boolean = False

                            If (TypeDesc.ToLower = "pdftext" Or TypeDesc.ToLower = "text") And False Then
                                readOK = ReadPDFTextMiningZones(myBatchItem.PDFFile, 1, MiningProps(_ThreadId).Fields, strMsgTemp)
                            Else
                                myBatchItem.LastSteps &= "TextMining,"
                                ' "dual" is tested first, so a mode naming several engines
                                ' runs both readers, and readOK then holds only the LanmeRix
                                ' result. Any unrecognised mode falls back to Tesseract.
                                If OCRSettings.OCRMode.ToLower.Contains("dual") Then
                                    readOK = ReadOCRTessThreadMiningZones(myBatchItem.ImageFile, pages, MiningProps(_ThreadId).Fields)
                                    readOK = ReadLanmeRixOCRMiningZones(myBatchItem.ImageFile, pages, MiningProps(_ThreadId).Fields, strMsgTemp, pgProg)
                                    GetBestOCRResults(MiningProps(_ThreadId).Fields, 1)
                                ElseIf OCRSettings.OCRMode.ToLower.Contains("tesseract") Then
                                    readOK = ReadOCRTessThreadMiningZones(myBatchItem.ImageFile, pages, MiningProps(_ThreadId).Fields)
                                ElseIf OCRSettings.OCRMode.ToLower.Contains("lanmerix") Then
                                    ' LanmeRix-only mode reads page 1 only, while the Tesseract
                                    ' calls pass the full page count.
                                    readOK = ReadLanmeRixOCRMiningZones(myBatchItem.ImageFile, 1, MiningProps(_ThreadId).Fields, strMsgTemp, pgProg)
                                Else
                                    readOK = ReadOCRTessThreadMiningZones(myBatchItem.ImageFile, pages, MiningProps(_ThreadId).Fields)
                                End If

                            End If

                            ' A failed read sends the file to QA and leaves the item, so the
                            ' source delete and the workflow or stamp step below do not run.
                            If readOK = False Then
                                Dim strErrors As String = "Text Mining Confidence " & threadPages(1).Confidence & " is below set confidence of " & MiningProps(_ThreadId).QAConfidence.ToString
                                NotifyStatus("   " & strErrors)
                                QAFile(myBatchItem.GUIID, myBatchItem.sourcefile, strErrors, 0)
                                NotifyQA("Issues")
                                dbUpdateDocumentLastStep(myBatchItem.GUIID, myBatchItem.LastSteps)
                                Continue While
                            Else
                                dbUpdateDocumentOCRMining(myBatchItem.GUIID, threadPages(1).RegexResults, threadPages(1).Confidence, mindexname, mfoldername)

                                ' Default zone mask when the profile has none; it is written
                                ' to this thread's profile slot, so later items using that
                                ' slot see it too.
                                If IsNothing(DocTypePropsArray(_ThreadId).MandatoryZones) Then
                                    DocTypePropsArray(_ThreadId).MandatoryZones = "1|0|0|0|0"
                                End If

                                ' SplitFiles bypasses the confidence check, so split profiles
                                ' go on to release whatever chkDocConfidence returns.
                                If chkDocConfidence(threadPages(1).Confidence, "", "", MiningProps(_ThreadId).QAConfidence, DocTypePropsArray(_ThreadId).MandatoryZones) Or MiningProps(_ThreadId).SplitFiles Then
                                    If MiningProps(_ThreadId).SplitFiles Then
                                        If SplitandRelease(myBatchItem, CurrentUser.EmailAddress) Then
                                            SplitExtractCount += pages
                                            DeleteSourceFile(myBatchItem)
                                            myBatchItem.Success = True
                                        Else
                                            NotifyStatus("   File Rejected:" & strMsgboxTemp)
                                            QAFile(myBatchItem.GUIID, myBatchItem.sourcefile, strMsgboxTemp, SplitExtractCount)
                                            dbUpdateDocumentLastStep(myBatchItem.GUIID, myBatchItem.LastSteps)
                                            Continue While
                                        End If

                                    ElseIf DocTypePropsArray(_ThreadId).SplitEveryN Then
                                        If SplitEveryN(myBatchItem, CurrentUser.EmailAddress) Then
                                            SplitExtractCount += pages
                                            DeleteSourceFile(myBatchItem)
                                            myBatchItem.Success = True
                                        Else
                                            NotifyStatus("   File Rejected:" & strMsgboxTemp)
                                            QAFile(myBatchItem.GUIID, myBatchItem.sourcefile, strMsgboxTemp, SplitExtractCount)
                                            dbUpdateDocumentLastStep(myBatchItem.GUIID, myBatchItem.LastSteps)
                                            Continue While
                                        End If

                                    Else
                                        'Release  file
                                        SplitExtractCount += 1
                                        Dim OutFile As String = System.IO.Path.Combine(Temp_Path(), myBatchItem.GUIID & ".pdf")
                                        System.Threading.Thread.Sleep(500)
                                        Dim released As Boolean = ConvertImage2PDF(myBatchItem.ImageFile, OutFile, pages)
                                        System.Threading.Thread.Sleep(500)
                                        If released Then released = ReleaseFile(myBatchItem, OutFile, strReleaseErr, threadPages(1).Barcodes, threadPages(1).RegexResults, 1)
                                        If released = False Then
                                            NotifyStatus("   File Rejected: could not release " & Path.GetFileName(OutFile))
                                            QAFile(myBatchItem.GUIID, myBatchItem.sourcefile, "Text mined file could not be released", SplitExtractCount)
                                            Continue While
                                        End If
                                        myBatchItem.Success = True
                                    End If
                                Else

                                    Dim strErrors As String = "Text Mining Confidence " & threadPages(1).Confidence & " is below set confidence of " & MiningProps(_ThreadId).QAConfidence.ToString
                                    NotifyStatus("   " & strErrors)
                                    QAFile(myBatchItem.GUIID, myBatchItem.sourcefile, strErrors, 0)
                                    NotifyQA("Issues")
                                    NotifyStatus(" xx File Rejected " & strErrors)
                                    ' Continue While skips the last-step update at the bottom
                                    ' of the loop, so the steps are written here before
                                    ' leaving.
                                    dbUpdateDocumentLastStep(myBatchItem.GUIID, myBatchItem.LastSteps)
                                    Continue While

                                End If

                            End If

                            ' Reached only after a text-mined release; the QA paths leave the
                            ' loop before this point.
                            DeleteSourceFile(myBatchItem)

                        End If
                        If MiningProps(_ThreadId).WorkflowName <> "" Then

                            ' Profile names starting with "Classify" (case-sensitive) load a
                            ' template from a fixed folder named after the workflow.
                            If myBatchItem.ProfileName.StartsWith("Classify") Then
                                LoadADRTemplate("C:\Accounts\DocClassifier\" & MiningProps(_ThreadId).WorkflowName)
                                ClassifyCurrentDocument(myBatchItem)
                            Else
                                ThreadProcessAudit(myBatchItem, TypeDesc, pages)

                            End If
                        Else
                            Dim enhanceProcess As Boolean = False
                            Dim OutFile2 As String = ""

                            enhanceProcess = DocTypePropsArray(_ThreadId).enhanceProps.PerformAdaptiveBinarization Or
                                DocTypePropsArray(_ThreadId).enhanceProps.RemoveSpeckles Or
                                DocTypePropsArray(_ThreadId).enhanceProps.StraightenPage Or DocTypePropsArray(_ThreadId).enhanceProps.AutoCrop

                            ' The enhancement and searchable-PDF path runs only when neither
                            ' barcode nor text mining is enabled and at least one enhancement
                            ' flag or SearchablePDF is set.
                            If MiningProps(_ThreadId).TextMining = False And MiningProps(_ThreadId).BarcodeMining = False And (enhanceProcess = True Or MiningProps(_ThreadId).SearchablePDF) Then 'OCR and save searchable PDF
                                WriteThreadLog("   ProcessBatch: NotMining with enhancements", 3)
                                'Perform basic enhancements
                                If ThreadSaveImagetoPDF(myBatchItem, mindexname, 1, pages, OutFile2) Then
                                    BackupSourceFile(myBatchItem, MiningProps(_ThreadId))
                                    If ReleaseFile(myBatchItem, OutFile2, strReleaseErr, threadPages(1).Barcodes, threadPages(1).RegexResults, 1) Then
                                        myBatchItem.Success = True
                                        DeleteSourceFile(myBatchItem)
                                    End If
                                End If
                            ElseIf DocTypePropsArray(_ThreadId).StampBarcodes Then
                                myBatchItem.LastSteps &= "StampBCode,"
                                If ReleaseFile(myBatchItem, myBatchItem.sourcefile, strReleaseErr, "", "", 1) Then
                                    myBatchItem.Success = True
                                    DeleteSourceFile(myBatchItem)
                                End If
                            ElseIf myBatchItem.Success = False And Not MiningProps(_ThreadId).TextMining And Not MiningProps(_ThreadId).BarcodeMining Then
                                If ReleaseFile(myBatchItem, myBatchItem.PDFFile, strReleaseErr, threadPages(1).Barcodes, threadPages(1).RegexResults, 1) Then
                                    myBatchItem.Success = True
                                    DeleteSourceFile(myBatchItem)
                                End If
                            End If
                        End If
                    End If
                Else
                    NotifyStatus("Skip-" & myBatchItem.outFile & " outfile already exists")
                    NotifyError(myBatchItem.infilename & " - outfile already exists")
                End If
            Catch ex As Exception
                NotifyError(myBatchItem.infilename & " - " & ex.Message)
                DBAddException(myBatchItem.GUIID, "PDF Document", "ProcessBatch", ex.Message)
                RejectFile(myBatchItem, myBatchItem.sourcefile, "", ex.Message)
            End Try
            ' In Visual Basic a Nothing string compares equal to "", so the IsNothing test is
            ' what limits this delete to items whose redacttasks is an actual empty string.
            If myBatchItem.redacttasks = "" And Not IsNothing(myBatchItem.redacttasks) Then
                DeleteSourceFile(myBatchItem)
            End If

            ' The per-thread GdPicture document is cleared after every item so its resources
            ' are not held into the next file.
            threadGDPDF(_ThreadId).ClearCachedResources()
            threadGDPDF(_ThreadId).CloseDocument()
            ' LastSteps is a comma-terminated list of steps, e.g.
            ' "PDF2TIF,Backup,BarcodeMining,".
            dbUpdateDocumentLastStep(myBatchItem.GUIID, myBatchItem.LastSteps)
        End While
        threadTimer.Stop()
        ' Elapsed.TotalMinutes keeps whole hours, so a 65-minute batch shows 65
        ' minutes.
        NotifyStatus("--> Batch Finished at: " & Date.Now.ToShortTimeString & " Duration:" & Math.Floor(threadTimer.Elapsed.TotalMinutes).ToString & " minutes, " & threadTimer.Elapsed.Seconds.ToString & " secs")
        NotifyStatus("-->Thread Finished")
        System.Threading.Thread.Sleep(1000)
        NotifyPending(files.Count.ToString)
        NotifyProcessedcount(ProcessedCount.ToString)
        Threading.Thread.Sleep(1000)
        NotifyProgress(" Removing Files")
        Try
            ' Per-thread temp folder, e.g. Temp_Path()\Thread2. Only top-level files are
            ' deleted, and a file that cannot be deleted is skipped without stopping the rest.
            If System.IO.Directory.Exists(Temp_Path() & "\Thread" & _ThreadId.ToString) = True Then
                For Each File As String In Directory.GetFiles(Temp_Path() & "\Thread" & _ThreadId.ToString)
                    Try
                        IO.File.Delete(File)
                    Catch ex As Exception

                    End Try
                Next
            End If
            System.Threading.Thread.Sleep(200)
            NotifyProgress("Idle")
            NotifyFinish()
        Catch ex As Exception

        End Try

    End Sub

End Class
