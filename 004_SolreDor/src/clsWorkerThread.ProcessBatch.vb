Imports System.IO
Imports SolreDor.EldaDorLib
Imports GdPicture14
Imports SautinSoft
Imports System.Drawing.Imaging
Imports System.Threading

Partial Public Class clsWorkerThread

    <Obsolete()>
    Public Sub ProcessBatch()
        WriteThreadLog("ProcessBatch:", 3)
        NotifyProgress("Starting Watching Service...")
        Thread.Sleep(200)

        Dim CmdStopWatch As New Stopwatch
        CmdStopWatch.Start()

        Do While True


            Dim batch As New BatchItems
            SyncLock SyncLockObj
                ' An empty queue is the only way out of the Do loop, so the thread runs until
                ' every queued file has been taken by some worker.
                If files.Count = 0 Then
                    Exit Do
                Else
                    ' Removing from the list inside For Each is allowed only because Exit For
                    ' follows at once; any further enumeration after the Remove would throw.
                    For Each item As BatchItems In files
                        batch = item
                        files.Remove(item)
                        Exit For
                    Next
                End If
            End SyncLock

            Try

                ' Each worker uses its own slot, indexed by _ThreadId, and SplitCount starts at 1
                ' for every file.
                MiningProps(_ThreadId) = ModuleStartUp.MiningPropsArray(batch.ProfileIndex)
                MiningProps(_ThreadId).SplitCount = 1

                Dim qCount As Integer
                qCount = 1
                ' With a number on one side, VB "+" turns the string into a number and adds, so 3
                ' files left plus this batch shows 4 pending.
                NotifyPending(files.Count + qCount.ToString)

                Dim fileSrc As String
                fileSrc = Path.Combine(batch.inPath, batch.infilename)
                Dim fileTgt As String
                fileTgt = Path.Combine(batch.outPath, Path.GetFileName(batch.outFile))
                Dim FreeMem As String


                Dim inifilename As String
                Dim ReleaseFolder As String
                Dim ReleaseFileName As String
                Dim DocValues As String
                Dim FileRedactions As String
                Dim ErrMsg As String = ""
                Dim Qreason As String = ""
                Dim ExtractCount As Integer
                Dim ReleaseOK As Boolean = True
                Dim PageCount As Integer

                ' Only new files get a Pending row; a reprocessed file keeps its existing row
                ' under the same GUIID.
                If batch.isNewFile = True Then
                    ModDB.DBAddDocumentProcessed(fileSrc, ModCCP.CurrentUser.EmailAddress, batch.ProfileName,
                                                 batch.GUIID, "", 1, MiningProps(_ThreadId).WorkflowName, "",
                                                 "Thread " & _ThreadId.ToString, "Pending")

                End If


                If ModDB.LoadProfileDBSettings(batch.ProfileName, MiningProps(_ThreadId)) = False Then

                    ErrMsg = "Profile " & batch.ProfileName & " could not be loaded"
                    RejectFile(batch, fileSrc, Qreason, ErrMsg)

                    NotifyError(batch.GUIID.ToString & ErrMsg)
                    ReleaseOK = False
                    NotifyStatus(ErrMsg)
                    ' Continue Do skips the end-of-loop steps, so this file's threadGDPDF is not
                    ' cleared or closed here and LastSteps is not saved.
                    Continue Do

                End If


                DocTypePropsArray(_ThreadId) = LoadProcessingSettings(MiningProps(_ThreadId).DocumentType)

                If MiningProps(_ThreadId).WorkflowName <> "" Then
                    workflowDataSet = ModDB.DBLoadWorkFlowTaskstoDataSet(MiningProps(_ThreadId).WorkflowName)
                End If

                Thread.Sleep(IRSession.SleepWait)

                If Not File.Exists(fileSrc) Then
                    ErrMsg = "Source File Is Missing"
                    ModDB.DBAddException(batch.GUIID, "PDF Document", "ProcessBatch", ErrMsg)
                    RejectFile(batch, fileSrc, Qreason, ErrMsg)
                    NotifyError(batch.GUIID.ToString & ErrMsg)
                    ReleaseOK = False
                    NotifyStatus("  " & ErrMsg)
                    Continue Do

                End If


                If ReleaseOK = True Then

                    FreeMem = getAvailableRAM()


                    If batch.ProcessCount = 0 Then
                        NotifyProgress("Processing " & Path.GetFileName(batch.sourcefile) & " at " & FreeMem.ToString)
                        NotifyStatus("-->Processing " & batch.infilename & " as " & batch.GUIID & " Free-mem:" & FreeMem.ToString)
                    Else
                        NotifyProgress("ReProcessing " & Path.GetFileName(batch.sourcefile) & " at " & FreeMem.ToString)
                        NotifyStatus("-->ReProcessing " & batch.infilename & " as " & batch.GUIID & " Free-mem:" & FreeMem.ToString)
                    End If

                    ' ProcessedCount is shared by every worker, so it is only changed under the
                    ' lock.
                    SyncLock SyncLockObj
                        ProcessedCount += 1
                    End SyncLock

                    ' An in-use target is only reported; processing goes on.
                    If ModDB.FileInUseStream(fileTgt) Then
                        NotifyStatus("  File " & Path.GetFileName(fileTgt) & " is in use.  ")

                    End If

                    Dim bcount As Integer
                    ' Shows files finished before this one: the 5th file taken shows 4.
                    bcount = ProcessedCount - 1
                    NotifyProcessedcount(bcount.ToString)
                    Dim documentType = ""
                    Dim ProcDate As Date = System.DateTime.Now
                    Dim GDPic As New GdPictureImaging
                    Dim fileExt As String = Path.GetExtension(fileSrc)
                    Dim GDPDF As New GdPicturePDF
                    Dim imageCount As Integer = 0
                    Dim ProgressBar1 As New System.Windows.Forms.ProgressBar
                    Dim Label1 As New System.Windows.Forms.Label

                    Dim ThreadPDF As New GdPicturePDF
                    Select Case _ThreadId
                        Case 1
                            ThreadPDF.Dispose()
                            ThreadPDF = New GdPicturePDF
                        Case 2
                            ThreadPDF.Dispose()
                            ThreadPDF = New GdPicturePDF
                        Case 3
                            ThreadPDF.Dispose()
                            ThreadPDF = New GdPicturePDF
                        Case 4
                            ThreadPDF.Dispose()
                            ThreadPDF = New GdPicturePDF

                    End Select


                    ' Matching ignores case; any other extension matches no case, leaving
                    ' imageCount 0 and documentType empty.
                    Select Case fileExt.ToUpper

                        Case ".DOCX", ".RTF"
                            documentType = "text"
                            NotifyProgress("  Converting RTF-Docx To PDF")
                            batch.LastSteps &= "DocxtoPDF,"
                            Dim fileConverted As Boolean
                            fileConverted = GDPictureConvertDocxtoPDF(fileSrc, fileTgt)
                            If fileConverted = False Then
                                ModDB.DBAddException(batch.GUIID, "Word Conversion", "ConvertRTFDocxtoPDF", "The File could Not be converted To PDF")
                                ' The path is switched to the intended PDF before rejecting, so
                                ' RejectFile gets that path rather than the original file.
                                fileSrc = fileTgt
                                batch.PDFFile = fileTgt
                                RejectFile(batch, fileSrc, Qreason, "Docx File could not convert to PDF")
                                NotifyStatus("  Failed Converting RTF-Docx To PDF")
                                ReleaseOK = False
                            Else
                                NotifyStatus("  Success Converting RTF-Docx To PDF")
                                fileSrc = fileTgt
                                batch.PDFFile = fileTgt
                                batch.PageCount = imageCount
                            End If


                            If ReleaseOK = True Then
                                NotifyStatus("   Converting PDF To TIF at " & IRSession.RenderDPI.ToString & "dpi Color:" & IRSession.PDFColor & " Grey:" & IRSession.PDFGreyscale)
                                batch.LastSteps &= "PDF2TIF,"
                                imageCount = ConvertPDF2TIF(ThreadPDF, batch, False, ProgressBar1, Label1, documentType, ErrMsg)
                                batch.PageCount = imageCount
                                ' A PDF that renders to no pages is treated as a failed conversion.
                                If imageCount = 0 Then
                                    ModDB.DBAddException(batch.GUIID, "PDF Document", "ConvertPDF2TIF", "Could Not be converted To TIF" & ErrMsg)
                                    RejectFile(batch, fileSrc, Qreason, "Docx File could not convert to PDF")
                                    NotifyError(batch.GUIID.ToString & " PDF2TIF - no pages produced")
                                    ReleaseOK = False
                                End If
                            End If
                            ModDB.dbUpdateDocumentType(batch.GUIID, documentType, imageCount)


                        Case ".HTML", ".HTM"
                            COnvertHTML2PDF(fileSrc, fileTgt)
                            batch.PDFFile = fileTgt
                            fileSrc = fileTgt
                            ModDB.dbUpdateDocumentType(batch.GUIID, documentType, imageCount)


                        Case ".TIF", ".TIFF", ".JPEG", ".JPG", ".PNG"
                            documentType = "image"
                            batch.OriginalPDFFile = Path.Combine(Temp_Path, batch.GUIID & "org.pdf")
                            batch.ImageFile = batch.sourcefile
                            ' Only TIF and TIFF are enhanced here; JPEG and PNG get their page
                            ' count from the PDF built below.
                            If fileExt.ToUpper = ".TIF" Or fileExt.ToUpper = ".TIFF" Then
                                imageCount = EnhanceTIF(batch, False, ErrMsg)
                            End If

                            Dim tmpFile As String = Path.Combine(Temp_Path, batch.GUIID & ".pdf")

                            batch.LastSteps &= "ImageToPDF,"


                            If ConvertImage2PDF(batch.sourcefile, tmpFile, imageCount) = False Then
                                ModDB.DBAddException(batch.GUIID, "Image Conversion", "ConvertImageToPDF", "Could Not be converted To PDF" & ErrMsg)
                                RejectFile(batch, fileSrc, Qreason, "image File could not convert to PDF")
                                ReleaseOK = False
                                NotifyStatus("  Failed To Convert To PDF")
                            Else
                                batch.PDFFile = tmpFile
                                NotifyProgress("  Success Converting " & Path.GetFileName(fileSrc) & " To PDF")
                                NotifyStatus("   Converted Image To PDF On " & Path.GetFileName(fileSrc))
                                ThreadPDF.CloseDocument()
                                ' The page count is reset and taken from the new PDF; if that PDF
                                ' fails to load it stays 0.
                                imageCount = 0 ' start a new page count
                                If ThreadPDF.LoadFromFile(tmpFile, False) = GdPicture14.GdPictureStatus.OK Then
                                    imageCount = ThreadPDF.GetPageCount()
                                    NotifyProgress("  TIF loaded for processing")
                                End If

                            End If

                            fileSrc = tmpFile
                            batch.PDFFile = tmpFile
                            batch.PageCount = imageCount
                            ModDB.dbUpdateDocumentType(batch.GUIID, documentType, imageCount)

                        Case ".PDF"
                            batch.PDFFile = fileSrc
                            batch.OriginalPDFFile = fileSrc
                            Dim TIFStart As Date = System.DateTime.Now
                            NotifyStatus("   Converting PDF To TIF at " & IRSession.RenderDPI.ToString & "dpi Color:" & IRSession.PDFColor & " Grey:" & IRSession.PDFGreyscale)
                            batch.LastSteps &= "PDF2TIF,"
                            imageCount = ConvertPDF2TIF(ThreadPDF, batch, False, ProgressBar1, Label1, documentType, ErrMsg)
                            Dim TIFduration = System.DateTime.Now - TIFStart
                            FreeMem = getAvailableRAM()
                            NotifyStatus("   TIFRendering completed in " & Math.Floor(TIFduration.TotalMinutes).ToString & " minutes, " & TIFduration.Seconds.ToString & " secs FreeMem:" & FreeMem.ToString)
                            batch.PageCount = imageCount
                            If imageCount = 0 Then
                                ModDB.DBAddException(batch.GUIID, "PDF Document", "ConvertPDF2TIF", "Could Not be converted To TIF" & ErrMsg)
                                BackupSourceFile(batch, MiningProps(_ThreadId))
                                RejectFile(batch, fileSrc, Qreason, "PDF File could not convert to TIF")
                                ReleaseOK = False
                            End If

                            ModDB.dbUpdateDocumentType(batch.GUIID, documentType, imageCount)


                    End Select

                    GDPic.Dispose()
                    GDPDF.Dispose()
                    ThreadPDF.Dispose()

                    ' Counted after conversion whether it worked or not; a value above 0 makes the
                    ' next pass report "ReProcessing".
                    batch.ProcessCount += 1

                    If ReleaseOK = True Then
                        ReleaseFolder = MiningProps(_ThreadId).FolderString
                        ReleaseFileName = MiningProps(_ThreadId).FileRenameString

                        DocValues = ""
                        Dim ocrText As String = ""

                        FileRedactions = ""

                        Dim fResults As New EldaDorAPI
                        Dim outPutString As String = ""
                        ExtractCount = 0


                        ' Initialize page Array
                        For pageIndex = 1 To imageCount
                            ' threadPages is reused from file to file on this thread, so pages 1
                            ' to imageCount are cleared to keep the last file's results out; slot
                            ' 0 is never used.
                            threadPages(pageIndex).RegexResults = ""
                            threadPages(pageIndex).Confidence = ""
                            threadPages(pageIndex).TesseractOCR = ""
                            threadPages(pageIndex).LanmeRixOCR = ""
                            threadPages(pageIndex).TesseractConfidence = ""
                            threadPages(pageIndex).LanmeRixConfidence = ""
                            threadPages(pageIndex).OCRText = ""

                        Next

                        batch.LastSteps &= "Backup,"
                        ' The backup is taken before any QA hand-off or release, since those paths
                        ' may delete the source.
                        BackupSourceFile(batch, MiningProps(_ThreadId))

                        ' ToLower makes the %bar token match in any case.
                        If MiningProps(_ThreadId).FileRenameString.ToLower.Contains("%bar") And Not MiningProps(_ThreadId).BarcodeMining Then
                            'Read Barcodes from first page only here to get confidence for file renaming
                            NotifyStatus("   Extracting Barcode data")
                            batch.LastSteps &= "BarcodeMining,"
                            ReadBarcodes(batch.ImageFile, 1, 1)
                            inifilename = threadPages(1).Confidence
                            Dim BcodeMID As String = threadPages(1).Barcodes

                            NotifyStatus("   Extracted:" & BcodeMID & "(" & inifilename & ") on page 1")

                            ExtractCount += 1

                            ' Page 2's slot is read even for a single-page file, so threadPages
                            ' needs at least three slots (0 to 2).
                            If ValidateExtractions(mIndexFile.strMsgboxTemp, threadPages(1).Barcodes, threadPages(2).Barcodes, imageCount) = True Then
                                NotifyStatus("   Barcode confidence validation OK: " & inifilename)
                            Else
                                NotifyStatus("   File Rejected:" & mIndexFile.strMsgboxTemp)
                                QAFile(batch.GUIID, batch.sourcefile, strMsgboxTemp, ExtractCount)
                                ' With text mining on, a barcode rejection does not end the file;
                                ' it has gone to QA and OCR still runs below.
                                If MiningProps(_ThreadId).TextMining = False Then
                                    Continue Do
                                End If
                            End If
                        ElseIf MiningProps(_ThreadId).BarcodeMining Then
                            NotifyStatus("   Extracting Barcode data")
                            batch.LastSteps &= "BarcodeMining,"

                            ReadBarcodes(batch.ImageFile, 1, imageCount)
                            inifilename = threadPages(1).Confidence
                            Dim BcodeMID As String = threadPages(1).Barcodes


                            If MiningProps(_ThreadId).SplitFiles = True Or DocTypePropsArray(_ThreadId).BookmarkSplits = True Then
                                For idx = 1 To imageCount
                                    If threadPages(idx).Barcodes <> "" Then
                                        NotifyStatus("   Extracted:" & threadPages(idx).Barcodes & "(" & threadPages(idx).Confidence & "), (Types:" & threadPages(idx).BarcodeType & ") on page " & idx.ToString)
                                        ExtractCount += 1
                                    End If
                                    ' A page 1 without barcodes still counts once, so pages 1
                                    ' empty, 3 and 5 with barcodes give ExtractCount 3.
                                    If idx = 1 And threadPages(idx).Barcodes = "" Then
                                        NotifyStatus(" Warning: No barcodes found on page 1")
                                        ExtractCount += 1
                                    End If
                                Next

                            Else
                                NotifyStatus("   Extracted:" & BcodeMID & "(" & inifilename & ") on page 1")
                                ExtractCount += 1
                            End If


                            ' Barcode values are stored before validation, so the record holds
                            ' them even when the file goes to QA.
                            ModDB.dbUpdateDocumentBarMining(batch.GUIID, BcodeMID, inifilename, ReleaseFolder, ReleaseFileName)

                            batch.LastSteps &= "Validate,"
                            ' The message buffer is cleared so a rejection reports only this
                            ' file's validation text.
                            mIndexFile.strMsgboxTemp = ""
                            If ValidateExtractions(mIndexFile.strMsgboxTemp, threadPages(1).Barcodes, threadPages(2).Barcodes, imageCount) = True Then
                                NotifyStatus(" Barcode confidence validation OK: " & inifilename)
                                If MiningProps(_ThreadId).TextMining = False Then

                                    ' Only the first matching mode runs: every-N splitting, then
                                    ' barcode splitting, then bookmark splits, then a plain
                                    ' release.
                                    If DocTypePropsArray(_ThreadId).SplitEveryN Then
                                        'release split files

                                        If SplitEveryN(batch, ModCCP.CurrentUser.EmailAddress) Then
                                            ModDB.dbUpdateDocumentStatus(batch.GUIID, "Completed", "Released to splitting", ExtractCount)
                                            DeleteSourceFile(batch)
                                            batch.Success = True
                                        Else
                                            NotifyStatus("   File Rejected:" & mIndexFile.strMsgboxTemp)
                                            QAFile(batch.GUIID, batch.sourcefile, strMsgboxTemp, ExtractCount)
                                            Continue Do
                                        End If


                                    ElseIf MiningProps(_ThreadId).SplitFiles Then
                                        'release split files


                                        If SplitandRelease(batch, ModCCP.CurrentUser.EmailAddress) Then
                                            ModDB.dbUpdateDocumentStatus(batch.GUIID, "Completed", "Released to splitting", ExtractCount)
                                            DeleteSourceFile(batch)
                                            batch.Success = True
                                        Else
                                            NotifyStatus("   File Rejected:" & mIndexFile.strMsgboxTemp)
                                            QAFile(batch.GUIID, batch.sourcefile, strMsgboxTemp, ExtractCount)
                                            Continue Do
                                        End If
                                    ElseIf DocTypePropsArray(_ThreadId).BookmarkSplits = True Then
                                        ' release with bookmarks
                                        If BookmarkSplits(batch, DocTypePropsArray(_ThreadId).bookmarkLayout) = True Then
                                            ModDB.dbUpdateDocumentStatus(batch.GUIID, "Completed", "Bookmarks on splits", ExtractCount)
                                            DeleteSourceFile(batch)
                                            batch.Success = True
                                        Else
                                            NotifyStatus("   File Rejected:" & mIndexFile.strMsgboxTemp)
                                            QAFile(batch.GUIID, batch.sourcefile, strMsgboxTemp, ExtractCount)
                                            Continue Do
                                        End If
                                    Else
                                        'release files(s)

                                        Dim tmpFile As String = Path.Combine(Temp_Path, batch.GUIID & ".pdf")
                                        ConvertImage2PDF(batch.ImageFile, tmpFile, imageCount)
                                        If ReleaseFile(batch, tmpFile, outPutString, threadPages(1).Barcodes, threadPages(1).RegexResults, 1) = True Then
                                            batch.Success = True
                                        End If

                                    End If
                                End If
                            Else
                                NotifyStatus(" File Rejected:" & mIndexFile.strMsgboxTemp)
                                QAFile(batch.GUIID, batch.sourcefile, strMsgboxTemp, ExtractCount)
                                If MiningProps(_ThreadId).TextMining = False Then
                                    Continue Do
                                End If
                            End If

                        End If

                        If MiningProps(_ThreadId).TextMining Then
                            fResults.OCRSpecialChars = ocrSettings.OCRSpecialChars
                            _OCRDespeckle = ocrSettings.OCRDespeckle
                            _OCRisNumeric = ocrSettings.OCRisNumeric
                            ' Cleared for each file so the previous file's characters don't carry
                            ' over; only the first field's ocrChars can set it.
                            _OCRSpecialChars = ""
                            _OCRRemoveGridLines = ocrSettings.OCRRemoveGridLines
                            _OCRRemUnderlines = ocrSettings.OCRRemUnderlines
                            fResults.OCRisUpper = ocrSettings.OCRisUpper
                            fResults.OCRisLower = ocrSettings.OCRisLower
                            fResults.AutoRotate = ocrSettings.OCRAutoRotate
                            fResults.OCRisOther = ocrSettings.OCRisOthers
                            fResults.OCRRemoveGridLines = ocrSettings.OCRRemoveGridLines
                            fResults.OCRRemUnderlines = ocrSettings.OCRRemUnderlines
                            fResults.OCRThickenCharacters = ocrSettings.OCRThickenCharacters
                            fResults.OCRSmooth = ocrSettings.OCRSmooth
                            _OCRDespeckle = ocrSettings.OCRDespeckle
                            _autoRotate = ocrSettings.OCRAutoRotate

                            If MiningProps(_ThreadId).Fields(1).ocrChars <> "" Then
                                _OCRSpecialChars = MiningProps(_ThreadId).Fields(1).ocrChars
                            End If

                            Dim TextMiningResults As Boolean = False
                            If False And (documentType.ToLower = "pdftext" Or documentType.ToLower = "text") Then

                                TextMiningResults = ReadPDFTextMiningZones(batch.PDFFile, 1, MiningProps(_ThreadId).Fields, ocrText)
                            Else

                                batch.LastSteps &= "TextMining,"

                                ' Modes are matched by substring in this order, so a mode
                                ' containing "dual" runs dual even if it also names an engine, and
                                ' an unknown mode falls back to Tesseract.
                                If ocrSettings.OCRMode.ToLower.Contains("dual") Then
                                    ' In dual mode Tesseract reads all pages and LanmeRix only
                                    ' page 1, and the LanmeRix result overwrites the flag, so only
                                    ' its outcome decides the QA branch.
                                    TextMiningResults = ReadOCRTessThreadMiningZones(batch.ImageFile, imageCount, MiningProps(_ThreadId).Fields)
                                    TextMiningResults = ReadLanmeRixOCRMiningZones(batch.ImageFile, 1, MiningProps(_ThreadId).Fields, ocrText, ProgressBar1)
                                    GetBestOCRResults(MiningProps(_ThreadId).Fields, 1)


                                ElseIf ocrSettings.OCRMode.ToLower.Contains("tesseract") Then
                                    TextMiningResults = ReadOCRTessThreadMiningZones(batch.ImageFile, imageCount, MiningProps(_ThreadId).Fields)
                                ElseIf ocrSettings.OCRMode.ToLower.Contains("lanmerix") Then
                                    TextMiningResults = ReadLanmeRixOCRMiningZones(batch.ImageFile, 1, MiningProps(_ThreadId).Fields, ocrText, ProgressBar1)
                                Else
                                    TextMiningResults = ReadOCRTessThreadMiningZones(batch.ImageFile, imageCount, MiningProps(_ThreadId).Fields)

                                End If
                            End If

                            If TextMiningResults = False Then

                                Dim icrMsg As String = "Text Mining Confidence " & threadPages(1).Confidence & " is below set confidence of " & MiningProps(_ThreadId).QAConfidence.ToString
                                NotifyStatus("   " & icrMsg)
                                QAFile(batch.GUIID, batch.sourcefile, icrMsg, 0)
                                NotifyQA("Issues")
                                Continue Do

                            Else

                                ModDB.dbUpdateDocumentOCRMining(batch.GUIID, threadPages(1).RegexResults, threadPages(1).Confidence, ReleaseFolder, ReleaseFileName)


                                ' Profiles that split files release even when page 1 confidence is
                                ' below QAConfidence; the confidence check decides only for
                                ' non-split profiles.
                                If chkDocConfidence(threadPages(1).Confidence, "", "", MiningProps(_ThreadId).QAConfidence, DocTypePropsArray(_ThreadId).MandatoryZones) = True Or MiningProps(_ThreadId).SplitFiles = True Then
                                    'release files

                                    If MiningProps(_ThreadId).SplitFiles Then
                                        If SplitandRelease(batch, ModCCP.CurrentUser.EmailAddress) = False Then
                                            NotifyStatus("   File Rejected:" & mIndexFile.strMsgboxTemp)
                                            QAFile(batch.GUIID, batch.sourcefile, strMsgboxTemp, ExtractCount)
                                            Continue Do
                                        End If
                                        ' A split release counts every page as an extraction.
                                        ExtractCount += imageCount
                                        DeleteSourceFile(batch)
                                        batch.Success = True
                                    Else
                                        ExtractCount += 1

                                        Dim tmpFile As String = Path.Combine(Temp_Path, batch.GUIID & ".pdf")
                                        Thread.Sleep(500)
                                        Dim released As Boolean = ConvertImage2PDF(batch.ImageFile, tmpFile, imageCount)
                                        Thread.Sleep(500)
                                        If released Then released = ReleaseFile(batch, tmpFile, outPutString, threadPages(1).Barcodes, threadPages(1).RegexResults, 1)
                                        If released = False Then
                                            NotifyStatus("   File Rejected: could not release " & Path.GetFileName(tmpFile))
                                            QAFile(batch.GUIID, batch.sourcefile, "Text mined file could not be released", ExtractCount)
                                            Continue Do
                                        End If

                                        batch.Success = True
                                    End If

                                Else
                                    Dim icrMsg As String = "Text Mining Confidence " & threadPages(1).Confidence & " is below set confidence of " & MiningProps(_ThreadId).QAConfidence.ToString
                                    NotifyStatus("   " & icrMsg)
                                    QAFile(batch.GUIID, batch.sourcefile, icrMsg, 0)
                                    NotifyQA("Issues")
                                    NotifyStatus(" xx File Rejected " & icrMsg)
                                    ' LastSteps is saved here because the Continue Do below
                                    ' bypasses the save at the end of the loop.
                                    ModDB.dbUpdateDocumentLastStep(batch.GUIID, batch.LastSteps)

                                    Continue Do
                                End If

                            End If

                            ' Reached only after a text-mined release; low-confidence QA hand-offs
                            ' leave the loop before this point.
                            DeleteSourceFile(batch)

                        End If


                        ' A workflow name sends the file to the audit step instead of any release
                        ' below.
                        If MiningProps(_ThreadId).WorkflowName <> "" Then

                            ThreadProcessAudit(batch, documentType, imageCount)

                        Else
                            Dim NotminingwithEds As Boolean = False
                            Dim ProcessedTIFF As String = ""

                            NotminingwithEds = DocTypePropsArray(_ThreadId).enhanceProps.PerformAdaptiveBinarization Or
                                DocTypePropsArray(_ThreadId).enhanceProps.RemoveSpeckles Or
                                DocTypePropsArray(_ThreadId).enhanceProps.StraightenPage Or
                                DocTypePropsArray(_ThreadId).enhanceProps.AutoCrop


                            ' Profiles with no mining but with enhancements or searchable PDF
                            ' output are rebuilt from the images before release.
                            If MiningProps(_ThreadId).TextMining = False And MiningProps(_ThreadId).BarcodeMining = False And (NotminingwithEds Or MiningProps(_ThreadId).SearchablePDF) Then
                                WriteThreadLog("ProcessBatch: NotMining with enhancements", 3)
                                If ThreadSaveImagetoPDF(batch, ReleaseFolder, 1, imageCount, ProcessedTIFF) Then
                                    BackupSourceFile(batch, MiningProps(_ThreadId))
                                    If ReleaseFile(batch, ProcessedTIFF, outPutString, threadPages(1).Barcodes, threadPages(1).RegexResults, 1) Then
                                        batch.Success = True
                                        DeleteSourceFile(batch)
                                    End If
                                End If

                            ElseIf DocTypePropsArray(_ThreadId).StampBarcodes Then
                                'stamp barcode
                                batch.LastSteps &= "StampBCode,"
                                If ReleaseFile(batch, batch.sourcefile, outPutString, "", "", 1) Then
                                    batch.Success = True
                                    DeleteSourceFile(batch)
                                End If

                            ElseIf batch.Success = False Then
                                'release files(s)

                                If ReleaseFile(batch, batch.PDFFile, outPutString, threadPages(1).Barcodes, threadPages(1).RegexResults, 1) Then
                                    batch.Success = True
                                    DeleteSourceFile(batch)
                                End If

                            End If

                        End If

                    End If

                Else
                    NotifyStatus("Skip-" & batch.outFile & " outfile already exists")
                    NotifyError(batch.infilename & " - outfile already exists")

                End If
            Catch ex As Exception
                ' Any error is logged, recorded and the file rejected; the loop goes on to the
                ' next file, and the cleanup below still runs for this one.
                NotifyError(batch.infilename & " - " & ex.Message)
                ModDB.DBAddException(batch.GUIID, "PDF Document", "ProcessBatch", ex.Message)
                RejectFile(batch, batch.sourcefile, "", ex.Message)
            End Try

            ' In VB, comparing Nothing with "" by "=" is True, so the IsNothing test is needed to
            ' delete the source only when redacttasks is an actual empty string.
            If batch.redacttasks = "" And IsNothing(batch.redacttasks) = False Then
                DeleteSourceFile(batch)
            End If

            ' This runs once per file that reaches the end of the loop body, including after an
            ' exception.
            threadGDPDF(_ThreadId).ClearCachedResources()
            threadGDPDF(_ThreadId).CloseDocument()

            ' Every step added to LastSteps during this pass is saved once here.
            ModDB.dbUpdateDocumentLastStep(batch.GUIID, batch.LastSteps)


        Loop

        CmdStopWatch.Stop()

        NotifyStatus("--> Batch Finished at: " & System.DateTime.Now.ToShortTimeString & " Duration:" & CmdStopWatch.Elapsed.TotalMinutes.ToString & " (minutes)")

        NotifyStatus("-->Thread Finished")
        Thread.Sleep(1000)

        ' The queue should be empty here, so the pending count normally shows 0.
        Dim qCount2 As Integer = files.Count
        NotifyPending(qCount2.ToString)
        NotifyProcessedcount(ProcessedCount.ToString)
        Thread.Sleep(1000)
        NotifyProgress(" Removing Files")

        Try

            ' Cleanup temp files
            If Directory.Exists(Temp_Path() & "\Thread" & _ThreadId.ToString) Then


                ' Files in this thread's own temp folder are removed one by one; a file that can't
                ' be deleted is skipped so the rest are still removed.
                Dim di As String() = IO.Directory.GetFiles(Temp_Path() & "\Thread" & _ThreadId.ToString)

                For Each fil As String In di
                    Try
                        IO.File.Delete(fil)
                    Catch ex As Exception

                    End Try

                Next fil
            End If
            Thread.Sleep(200)
            NotifyProgress("Idle")
            NotifyFinish()

        Catch ex As Exception

        End Try

    End Sub
End Class
