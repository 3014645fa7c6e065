' Splits a scanned batch document into fixed-size PDF pieces, saves each piece with the configured
' PDF/A, security and append options, and records it in the database as released or sent to QC; it
' also backs up or deletes the source file. SplitEveryN walks the per-page results in threadPages
' and carries the latest barcode and regex values forward. It calls SaveDocSPlits every SplitCount
' pages and once more for any remainder. SaveDocSPlits clones the page range out of the colour or
' mono source PDF with GdPicture, writes it, checks the first page's confidence, then hands the
' piece to QAFile or ReleaseFile. All methods read per-thread settings indexed by _ThreadId and
' the shared threadPages array, whose indexes are source page numbers starting at 1.
Imports GdPicture14
Imports System.IO
Imports IR_DB
Imports System.Threading
Imports QlmLicenseLib
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices.Marshal
Imports System.Text.RegularExpressions

Partial Public Class clsWorkerThread


    ''' <summary>
    ''' Returns False when page 1 carries fewer barcodes than ExpectedBarcodeCount or when an
    ''' exception is thrown, otherwise True, even if an individual SaveDocSPlits call returned
    ''' False.
    ''' </summary>
    Function SplitEveryN(ByRef inDocument As BatchItems, InemailID As String) As Boolean
        Try
            Dim PatchCodeFile As String = ""
            Dim recognizedPath As String = ""
            Dim extractedData As String = ""
            Dim zoneOCR As String = ""
            Dim bcount As Boolean = False
            Dim pd As Integer = 0
            Dim startpg As Integer = 1
            Dim Error_String As String = ""
            Dim Confidence As String
            Dim FoundBarcodes As String = ""
            Dim Regexresults As String = ""
            Dim ZoneText As String = ""
            Dim BarcodeMining As String = ""
            Dim TextMining As String = ""


            Dim DocTypeGUID As String = inDocument.GUIID
            Dim pcount As Integer = inDocument.PageCount
            Dim outfilename As String = inDocument.PDFFile
            Dim OutProfileName As String = inDocument.ProfileName
            Dim ep As Integer
            Dim doccount As Integer
            Dim newGUID As String
            Dim NewDocPath As String
            Dim newName As String
            Dim newFolder As String

            newName = MiningProps(_ThreadId).FileRenameString
            newFolder = MiningProps(_ThreadId).FolderString

            doccount = 1

            WriteThreadLog("SplitEveryN:", 3)

            zoneOCR = ""
            dbUpdateDocumentStatus(DocTypeGUID, "Completed", "Storing Splits", 0)
            recognizedPath = Batch_Path() & "\" & Path.GetFileName(recognizedPath)
            bcount = False
            pd = 0
            startpg = 1
            Regexresults = ""
            ZoneText = ""
            TextMining = ""

            Dim errorZone As String = ""
            NotifyStatus("   Splitting every " & DocTypePropsArray(_ThreadId).SplitCount.ToString & " pages")
            Application.DoEvents()

            ' Seeds the carried-forward mining values from page 1, so a chunk that starts on a
            ' page without barcodes still inherits the most recent ones.
            BarcodeMining = threadPages(1).BarcodeType
            Confidence = threadPages(1).Confidence
            Regexresults = threadPages(1).RegexResults
            FoundBarcodes = threadPages(1).Barcodes
            ' Skips one or two leading separator pages: startpg moves to 2 or 3 and pcount shrinks
            ' by the same amount, so the loop still ends on the document's last page. Example: 10
            ' pages with both options set gives ep running from 3 to 10 over 8 pages.
            If DocTypePropsArray(_ThreadId).RemoveSepPage = True Then
                startpg = 2
                pcount = pcount - 1
                If DocTypePropsArray(_ThreadId).RemoveSecondSepPage = True Then
                    startpg = 3
                    pcount = pcount - 1
                End If
            Else
                startpg = 1
            End If

            ' doccount holds the first source page of the chunk being built, and pd counts the
            ' pages taken into it so far.
            doccount = startpg

            newFolder = MiningProps(_ThreadId).FolderString
            newName = MiningProps(_ThreadId).FileRenameString
            For ep = startpg To startpg + (pcount - 1)
                pd = pd + 1

                Application.DoEvents()

                'take the next barcode or regex result
                If Not threadPages(ep).Barcodes = "" Then
                    BarcodeMining = threadPages(ep).BarcodeType
                    Confidence = threadPages(ep).Confidence
                    Regexresults = threadPages(ep).RegexResults
                    FoundBarcodes = threadPages(ep).Barcodes
                End If
                Dim barcodecount As Integer = 0
                ' Counts pipe-separated barcode values; String.Split always returns at least one
                ' element, so an empty string counts as one. Example: "INV1|PO7" gives 2.
                Dim FoundBarcodesBits() As String = FoundBarcodes.Split("|")
                barcodecount = FoundBarcodesBits.Length
                ' The expected-count check can only fire when page 1 is inside the loop, that is
                ' when no separator page is removed; failing it aborts the whole split before
                ' anything is saved.
                If ep = 1 And (barcodecount) < CInt(DocTypePropsArray(_ThreadId).ExpectedBarcodeCount) Then
                    Return False
                End If


                Dim newsplit As Boolean = False

                ' A chunk closes once pd reaches SplitCount. Example: SplitCount 3 and 7 pages
                ' from page 1 saves pages 1–3 at ep 3 and 4–6 at ep 6, leaving page 7 for the tail
                ' save after the loop.
                If pd >= DocTypePropsArray(_ThreadId).SplitCount Then
                    'cannot have more pages than the split count
                    'save the current file, with current barcode
                    'move to next file, with next barcode
                    If pd > 0 Then
                        'we have a file to save
                        newGUID = Guid.NewGuid.ToString

                        PatchCodeFile = Temp_Path() & "\" & newGUID & ".pdf"

                        ' The new GUID is passed as inDocID, so SaveDocSPlits records the piece
                        ' under that ID and the mining update below adds the rename and folder
                        ' strings to the same record. Text mining takes precedence over barcode
                        ' mining, and neither update runs if the save returned False.
                        If SaveDocSPlits(inDocument, doccount, doccount + DocTypePropsArray(_ThreadId).SplitCount - 1, False, newGUID) Then
                            System.Threading.Thread.Sleep(300)
                            If MiningProps(_ThreadId).TextMining = True Then
                                dbUpdateDocumentOCRMining(newGUID, Regexresults, Confidence, newName, newFolder)
                            Else
                                If MiningProps(_ThreadId).BarcodeMining = True Then
                                    dbUpdateDocumentBarMining(newGUID, FoundBarcodes, Confidence, newName, newFolder)
                                End If
                            End If
                        End If

                        System.Threading.Thread.Sleep(300)
                    End If
                    pd = 0
                    ' Resets the chunk so the next one starts on the page after ep.
                    doccount = ep + 1
                Else

                End If
            Next
            ' The tail chunk's barcode type and confidence come from its first page, while regex
            ' results and barcodes keep the last carried-forward values.
            BarcodeMining = threadPages(doccount).BarcodeType
            Confidence = threadPages(doccount).Confidence
            ' Saves the remainder when the page count is not a multiple of SplitCount; pd is 0
            ' when the last chunk closed exactly on the final page, so nothing extra is written.
            ' The end page still assumes a full SplitCount, and SaveDocSPlits stops at the
            ' source's last page.
            If pd < DocTypePropsArray(_ThreadId).SplitCount And pd > 0 Then
                'we have a file to save
                newGUID = Guid.NewGuid.ToString

                PatchCodeFile = Temp_Path() & "\" & newGUID & ".pdf"

                If SaveDocSPlits(inDocument, doccount, doccount + DocTypePropsArray(_ThreadId).SplitCount - 1, False, newGUID) Then
                    System.Threading.Thread.Sleep(300)
                    If MiningProps(_ThreadId).TextMining = True Then
                        dbUpdateDocumentOCRMining(newGUID, Regexresults, Confidence, newName, newFolder)
                    Else
                        If MiningProps(_ThreadId).BarcodeMining = True Then
                            dbUpdateDocumentBarMining(newGUID, FoundBarcodes, Confidence, newName, newFolder)
                        End If
                    End If
                End If
            End If
            System.Threading.Thread.Sleep(300)
            Return True
        Catch ex As Exception
            ' Any exception ends the split and reports failure; pieces already saved stay where
            ' they were written.
            WriteThreadLog("   SplitandSave error: " & ex.Message, 1)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds one output PDF from source pages startpage to endpage and writes it under a new GUID
    ''' name in the temp path. It then decides by confidence and the barcode marker whether to queue
    ''' the piece for QC or release it, recording the result in the database. Returns False when
    ''' there are no pages to save, when release fails or when an exception is thrown. inDocID, when
    ''' given, becomes the piece's database ID. blnRejectFile is overwritten below, so the caller's
    ''' value has no effect.
    ''' </summary>
    Function SaveDocSPlits(inThreadDoc As BatchItems, startpage As Integer, endpage As Integer, Optional blnRejectFile As Boolean = False, Optional inDocID As String = "") As Boolean
        Dim gPDF As New GdPicturePDF
        Dim pagesPDF As New GdPicturePDF
        Dim Imaging1 As New GdPicturePDF
        Dim tempoutputPDFDocument As New GdPicturePDF
        Try


            Dim I As Integer
            Dim PDFTitle As String = ""
            Dim gsPDFError As gdPictureStatus
            Dim newGUID As String = Guid.NewGuid.ToString
            Dim newPdfFileName As String = newGUID & ".pdf"
            Dim outputPDFDocument As String = Temp_Path() & newPdfFileName
            Dim TextResults As String = ""
            ' Inclusive page count: pages 4 to 6 give 3.
            Dim pagestoSave As Integer = (endpage - startpage) + 1

            Dim bAppendToExisting As Boolean = DocTypePropsArray(_ThreadId).AppendToExisting
            Dim DocStatus As String = ""
            ' pPagenum keeps the requested first page from before the cover-page shift below;
            ' mining data and confidence are read from that page.
            Dim pPagenum As Integer = startpage
            WriteThreadLog("   SaveDocSPlits:", 3)

            ' One page fewer is counted when a separator page is dropped, and with a cover page
            ' the range starts one page later; for split-every-N runs the count is simply
            ' SplitCount.
            If DocTypePropsArray(_ThreadId).RemoveSepPage = True Then
                pagestoSave = pagestoSave - 1
            End If

            If DocTypePropsArray(_ThreadId).CoverPage = True Then
                startpage = startpage + 1
            End If

            If DocTypePropsArray(_ThreadId).SplitEveryN = True Then
                'dont split on FTI filter
                pagestoSave = DocTypePropsArray(_ThreadId).SplitCount
            End If

            ' Nothing is written or recorded for an empty range; for example startpage 5 and
            ' endpage 5 with a separator removed gives 0.
            If pagestoSave <= 0 Then
                NotifyStatus("   Split ignored, no pages found on page " & startpage.ToString)
                Return False
            End If

            NotifyProgress("SaveDoc" & vbCrLf & " at page:" & startpage.ToString)
            Application.DoEvents()

            Application.DoEvents()
            ' PDF/A-1a conformance is used when the PDF settings ask for it; otherwise a plain PDF
            ' is started.
            If PDFSettings.SaveToPDFA = True Then
                pagesPDF.NewPDF(PdfConformance.PDF_A_1a)
            Else
                pagesPDF.NewPDF()
            End If
            pagesPDF.SetAuthor(CurrentUser.UserName)
            pagesPDF.SetTitle(PDFTitle)
            pagesPDF.SetProducer("LanmeRix LLC")

            ' The _PDFMono flag picks the monochrome copy of the source over the original PDF;
            ' pages are cloned from whichever one is loaded.
            If _PDFMono = True Then
                Imaging1.LoadFromFile(inThreadDoc.MonoPDF, False)
            Else
                Imaging1.LoadFromFile(inThreadDoc.PDFFile, False)
            End If

            Dim PDFError As gdPictureStatus

            For I = startpage To endpage

                ' Stops early when the range runs past the source's last page, which happens for
                ' the last split-every-N chunk because its endpage is padded to a full SplitCount.
                If I > Imaging1.GetPageCount Then
                    Exit For
                End If
                Imaging1.SelectPage(I)
                ' The first page of the range is left out as a separator only for splits without a
                ' cover page that are not split-every-N; split-every-N runs have already skipped
                ' separators through their start page.
                If DocTypePropsArray(_ThreadId).RemoveSepPage = True And I = startpage And DocTypePropsArray(_ThreadId).CoverPage = False And DocTypePropsArray(_ThreadId).SplitEveryN = False Then
                    'do nothing...
                Else
                    pagesPDF.ClonePage(Imaging1, I)
                End If


                ' Unlicensed users get the text drawn twice on the output, at 50 units from the
                ' left and at 50 units from both ends of the page height.
                If CurrentUser.Authorized = False Then
                    pagesPDF.SetTextSize(40)
                    pagesPDF.DrawText("Arial", 50, 50, "Trial License")
                    pagesPDF.DrawText("Arial", 50, pagesPDF.GetPageHeight - 50, "Trial License")
                End If

                If threadPages(I).RotationAngle <> 0 Then
                    'rotate the page, if asked to
                    Dim cTotalPages As Integer = pagesPDF.GetPageCount
                    pagesPDF.SelectPage(cTotalPages)
                    If threadPages(I).RotationAngle = 270 Then
                        pagesPDF.RotatePage(90)
                    ElseIf threadPages(I).RotationAngle = 180 Then
                        pagesPDF.RotatePage(180)
                    ElseIf threadPages(I).RotationAngle = 90 Then
                        pagesPDF.RotatePage(270)
                    End If
                End If

            Next
            PDFSettings.PDFEncrypt = PDFSettings.PDFEncrypt
            ' The full SaveToFile overload is used only when a permission, encryption or
            ' linearization setting is on; each permission is the inverse of its matching disallow
            ' flag.
            If PDFSettings.PDFDisallowCutCopy = True Or PDFSettings.PDFDisallowModify = True Or PDFSettings.PDFDisallowPrint = True Or PDFSettings.PDFEncrypt = True Or PDFSettings.PDFLinearize = True Then

                Dim bAllowprint As Boolean = IIf(PDFSettings.PDFDisallowPrint = True, False, True)
                Dim bAllowCopyContents As Boolean = IIf(PDFSettings.PDFDisallowCutCopy = True, False, True)
                Dim bAllowedit As Boolean = IIf(PDFSettings.PDFEncrypt = True, False, True)
                Dim bAllowchanges As Boolean = IIf(PDFSettings.PDFDisallowModify = True, False, True)
                Dim EncryptType As PdfEncryption = PdfEncryption.PdfEncryptionNone
                ' Encryption type codes: 2 gives 128-bit RC4, 3 gives 128-bit AES, 4 gives 256-bit
                ' AES, and 1 or any other value gives 40-bit RC4.
                If PDFSettings.PDFEncryptType = 3 Then
                    EncryptType = PdfEncryption.PdfEncryption128BitAES
                ElseIf PDFSettings.PDFEncryptType = 2 Then
                    EncryptType = PdfEncryption.PdfEncryption128BitRC4
                ElseIf PDFSettings.PDFEncryptType = 4 Then
                    EncryptType = PdfEncryption.PdfEncryption256BitAES
                ElseIf PDFSettings.PDFEncryptType = 1 Then
                    EncryptType = PdfEncryption.PdfEncryption40BitRC4
                Else
                    EncryptType = PdfEncryption.PdfEncryption40BitRC4
                End If

                ' When appending to an existing output, the new pages go to a fixed tmpPDF.pdf in
                ' the temp folder and are merged with the existing file, with the result written
                ' back over that file.
                If bAppendToExisting = True Then
                    If File.Exists(outputPDFDocument) Then
                        PDFError = pagesPDF.SaveToFile(Temp_Path() & "\tmpPDF.pdf", EncryptType, PDFSettings.PDFUserPassword, PDFSettings.PDFPassword, bAllowprint, bAllowCopyContents, bAllowchanges, True, True, bAllowCopyContents, False, bAllowprint)

                        PDFError = pagesPDF.Merge2Documents(outputPDFDocument, Temp_Path() & "\tmpPDF.pdf", outputPDFDocument)
                        If PDFError <> GdPictureStatus.OK Then
                            NotifyError("gdSavetoPDF" & PDFError.ToString)
                        End If
                    Else
                        PDFError = pagesPDF.SaveToFile(outputPDFDocument, EncryptType, PDFSettings.PDFUserPassword, PDFSettings.PDFPassword, bAllowprint, bAllowCopyContents, bAllowchanges, True, True, bAllowCopyContents, False, bAllowprint)
                        If PDFError <> GdPictureStatus.OK Then
                            NotifyError("gdSavetoPDF" & PDFError.ToString)
                        End If
                    End If
                Else
                    PDFError = pagesPDF.SaveToFile(outputPDFDocument, EncryptType, PDFSettings.PDFUserPassword, PDFSettings.PDFPassword, bAllowprint, bAllowCopyContents, bAllowchanges, True, True, bAllowCopyContents, False, bAllowprint)
                    If PDFError <> GdPictureStatus.OK Then
                        NotifyError("gdSavetoPDF" & PDFError.ToString)
                    End If
                End If

            Else
                If bAppendToExisting = True Then
                    If File.Exists(outputPDFDocument) Then
                        pagesPDF.SaveToFile(Temp_Path() & "\tmpPDF.pdf", True)
                        PDFError = pagesPDF.Merge2Documents(outputPDFDocument, Temp_Path() & "\tmpPDF.pdf", outputPDFDocument)
                        If PDFError <> GdPictureStatus.OK Then
                            NotifyError("gdSavetoPDF" & PDFError.ToString)
                        End If

                        pagesPDF.CloseDocument()
                    Else
                        PDFError = pagesPDF.SaveToFile(outputPDFDocument)

                        If PDFError <> GdPictureStatus.OK Then
                            NotifyError("gdSavetoPDF" & PDFError.ToString)
                        End If


                    End If
                Else
                    ' With sequenced names, GetSequFileName supplies the name to write to;
                    ' otherwise any file with the same name is deleted first, so the save replaces
                    ' it.
                    If DocTypePropsArray(_ThreadId).SequenceFileName = True Then
                        'check if this file name has been used before 
                        outputPDFDocument = GetSequFileName(outputPDFDocument)
                        PDFError = pagesPDF.SaveToFile(outputPDFDocument)
                        If PDFError <> GdPictureStatus.OK Then
                            NotifyError("gdSavetoPDF" & PDFError.ToString)
                        End If

                    Else
                        If File.Exists(outputPDFDocument) Then
                            File.Delete(outputPDFDocument)
                        End If
                        PDFError = pagesPDF.SaveToFile(outputPDFDocument)
                        If PDFError <> GdPictureStatus.OK Then
                            NotifyError("gdSavetoPDF" & PDFError.ToString)
                        End If

                    End If

                End If
            End If


            ' The JPEG copy renders the output's currently selected page at the session render DPI
            ' and is saved next to the PDF with .jpg appended to the full file name; the GdPicture
            ' image is released right after saving.
            If DocTypePropsArray(_ThreadId).SavetoJPG = True Then
                Dim imgID As Integer = pagesPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True)
                GDImaging.SaveAsJPEG(imgID, outputPDFDocument & ".jpg")
                GDImaging.ReleaseGdPictureImage(imgID)
            End If
            pagesPDF.CloseDocument()
            Imaging1.CloseDocument()

            System.Threading.Thread.Sleep(300)

            Dim newfileName As String = ""
            Dim zoneOCR As String = ""
            Dim extractedData As String = ""
            Dim fileStatus As String = ""
            Dim barcodes As String = ""
            Dim regextresults As String = ""
            ' Split-every-N pieces take barcodes and regex results from source page 1, while other
            ' splits use the values of the piece's own first page.
            If DocTypePropsArray(_ThreadId).SplitEveryN = True Then
                barcodes = threadPages(1).Barcodes
                regextresults = threadPages(1).RegexResults
            Else
                barcodes = threadPages(pPagenum).Barcodes
                regextresults = threadPages(pPagenum).RegexResults
            End If

            Dim newName As String = ""
            blnRejectFile = False
            ' Rejection depends only on the value GetDataKey returns for position 0 of the first
            ' page's pipe-separated confidence string. Barcode mining compares it with the
            ' document type's Confidencethreshold, and other modes compare it with QAConfidence.
            ' For example, 72 against a threshold of 80 rejects the piece and builds the reason
            ' text stored below.
            If Not threadPages(pPagenum).Confidence = "" Then
                Dim confidences As Integer = CInt(GetDataKey(threadPages(pPagenum).Confidence, 0, "|"))

                Dim confidencePercent As Integer = confidences
                If MiningProps(_ThreadId).BarcodeMining = True Then
                    If confidencePercent < DocTypePropsArray(_ThreadId).Confidencethreshold Then
                        blnRejectFile = True
                        newName = "Page " & startpage.ToString & " rejected with barcode Confidence " & confidencePercent & " below the threshold " & DocTypePropsArray(_ThreadId).Confidencethreshold
                    End If
                Else
                    If confidencePercent < MiningProps(_ThreadId).QAConfidence Then
                        blnRejectFile = True
                        newName = "Page " & startpage.ToString & " of " & Path.GetFileName(inThreadDoc.sourcefile) & " rejected with Zone Confidence " & confidencePercent & " below the threshold " & MiningProps(_ThreadId).QAConfidence
                    End If

                End If
            End If

            If pagestoSave > 0 Then
                ' The piece's database ID is inDocID when one is supplied, so a caller can update
                ' the same record afterwards.
                Dim newGUID1 As String = If(inDocID = "", Guid.NewGuid.ToString, inDocID)
                If IsNothing(barcodes) Then barcodes = ""
                ' A piece goes to QC when it failed the confidence check or when its barcode text
                ' contains a nobarcodes marker, compared case-insensitively.
                If blnRejectFile = True Or barcodes.ToLower.Contains("nobarcodes") Then

                    ' Reject destinations are checked in the order QA, destination, source, so
                    ' when several are enabled the last one set becomes the recorded path. The
                    ' source-folder path gets a .rejected suffix.
                    If IRSession.RejectToQA = True Then
                        fileStatus = QCFolder & "\" & Path.GetFileName(outputPDFDocument)
                    End If
                    If IRSession.RejectToDest = True Then
                        fileStatus = MiningProps(_ThreadId).DestinationFolder & "\" & Path.GetFileNameWithoutExtension(outputPDFDocument) & Path.GetExtension(outputPDFDocument)
                    End If
                    If IRSession.RejectToSource = True Then
                        fileStatus = MiningProps(_ThreadId).SourceFolder & "\" & Path.GetFileNameWithoutExtension(outputPDFDocument) & Path.GetExtension(outputPDFDocument) & ".rejected"
                    End If
                    ' The QC record counts endpage − startpage + 1 after the cover-page shift,
                    ' while the release path below records pagestoSave.
                    DBAddDocumentProcessed(fileStatus, CurrentUser.EmailAddress, MiningProps(_ThreadId).DocumentType, newGUID1, inThreadDoc.GUIID, (endpage - startpage) + 1, "", "PDFImage", "Split And Saved", "qc")
                    If MiningProps(_ThreadId).TextMining = True Then
                        dbUpdateDocumentOCRMining(newGUID1, threadPages(pPagenum).RegexResults, threadPages(pPagenum).Confidence, MiningProps(_ThreadId).FileRenameString, "")
                    Else
                        If MiningProps(_ThreadId).BarcodeMining = True Then
                            dbUpdateDocumentBarMining(newGUID1, threadPages(pPagenum).Barcodes, threadPages(pPagenum).Confidence, MiningProps(_ThreadId).FileRenameString, "")
                        End If
                    End If
                    dbUpdateDocumentStatus(newGUID1, "qc", newName, 0)
                    ' A nobarcodesonpage1 marker on page 1 gets its own message; any other reject
                    ' reports the first page's confidence string.
                    If startpage = 1 And barcodes.ToLower.Contains("nobarcodesonpage1") Then
                        DocStatus = "No barcode was found on Page 1"
                    Else
                        DocStatus = "Page " & startpage.ToString & " has below confidence scoring (" & threadPages(pPagenum).Confidence
                    End If
                    QAFile(inThreadDoc.GUIID, outputPDFDocument, DocStatus, 0)
                Else
                    ' Only when ReleaseFile returns True is the piece recorded as Split along with
                    ' its mining data; otherwise the method returns False and writes no record.
                    If ReleaseFile(inThreadDoc, outputPDFDocument, fileStatus, barcodes, regextresults, startpage) Then
                        DBAddDocumentProcessed(fileStatus, CurrentUser.EmailAddress, MiningProps(_ThreadId).DocumentType, newGUID1, inThreadDoc.GUIID, pagestoSave, "", "PDFImage", "Split And Saved", "Split")
                        If MiningProps(_ThreadId).TextMining = True Then
                            dbUpdateDocumentOCRMining(newGUID1, threadPages(pPagenum).RegexResults, threadPages(pPagenum).Confidence, MiningProps(_ThreadId).FileRenameString, "")
                        Else
                            If MiningProps(_ThreadId).BarcodeMining = True Then
                                dbUpdateDocumentBarMining(newGUID1, threadPages(pPagenum).Barcodes, threadPages(pPagenum).Confidence, MiningProps(_ThreadId).FileRenameString, "")
                            End If
                        End If
                    Else
                        Return False
                    End If

                End If
            Else
                NotifyStatus("   Split ignored, no pages found")
                Return True
            End If
            Return True

        Catch ex As Exception
            NotifyError("  SavetPDF " & ex.Message)
            Return False
        Finally
            ' The GdPicture objects are disposed whether the method returns normally, fails or
            ' throws.
            pagesPDF.Dispose()
            Imaging1.Dispose()
            gPDF.Dispose()
            tempoutputPDFDocument.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Copies the source file into the mining definition's backup folder under a time-stamped name
    ''' and leaves the source in place. An empty BackupFolder means no backup is made, and the
    ''' method still returns True. Any exception returns False and is logged as a directory problem,
    ''' whatever its cause.
    ''' </summary>
    Private Function BackupSourceFile(inThreadDoc As BatchItems, inprops As SolreDor.ModuleStartUp.MiningDef) As Boolean
        Try
            Dim shortfilename As String = System.IO.Path.GetFileName(inThreadDoc.sourcefile)
            Dim newPath As String = ""
            Dim i As Integer = 1
            Dim j As Integer = 0
            If Not inprops.BackupFolder = "" Then
                WriteThreadLog("BackupSourceFile:", 4)
                newPath = inprops.BackupFolder & "\" & shortfilename
                Dim filename As String = Path.GetFileNameWithoutExtension(newPath)
                ' A failure to create the folder is only logged; the copy below then fails and is
                ' caught by the outer handler.
                If Not Directory.Exists(inprops.BackupFolder) Then
                    Try
                        IO.Directory.CreateDirectory(inprops.BackupFolder)
                    Catch inner As Exception
                        DBAddException(inThreadDoc.GUIID, "CreateDirectory", "CreateDirectory", "Problem creating backup directory.")
                    End Try
                End If


                ' The stamp uses 12-hour hours, then minutes, seconds and milliseconds, so
                ' scan.pdf copied at 14:15:30.123 becomes scan_021530123.pdf. If that name already
                ' exists, GetSequFileName supplies another one.
                Dim timesubmitted As String = Format(Now, "hhmmssfff")
                Dim newfilename As String = Path.GetFileNameWithoutExtension(newPath)
                Dim pathExtension As String = Path.GetExtension(newPath)
                newPath = inprops.BackupFolder & "\" & filename & "_" & timesubmitted & pathExtension
                If (System.IO.File.Exists(newPath)) Then
                    newPath = GetSequFileName(newPath)
                End If
                ' File.Copy does not overwrite, so an existing target raises an exception that the
                ' handler turns into False.
                IO.File.Copy(inThreadDoc.sourcefile, newPath)
                NotifyStatus("   Backup saved to " & Path.GetDirectoryName(newPath))
            End If
            Return True
        Catch ex As Exception
            NotifyError("  BackupSourceFile: " & ex.Message)
            DBAddException(inThreadDoc.GUIID, "CreateDirectory", "CreateDirectory", "Problem creating backup directory.")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ProcessFolder makes the method return False before anything is deleted. watchDITC skips the
    ''' deletion but still returns True, and a source file that no longer exists also counts as
    ''' success.
    ''' </summary>
    Private Function DeleteSourceFile(inThreadDoc As BatchItems) As Boolean
        'delete source file 
        Try
            WriteThreadLog("   DeleteSourceFile:", 3)
            If IRSession.ProcessFolder Then
                'removed source file when DITC imported
                Return False
            End If

            Dim shortfilename As String = System.IO.Path.GetFileName(inThreadDoc.sourcefile)
            If IRSession.watchDITC = False Then
                If File.Exists(inThreadDoc.sourcefile) Then
                    File.Delete(inThreadDoc.sourcefile)
                    NotifyStatus("   Original Removed")
                End If
            Else
                NotifyStatus("   Skipping DeleteSource")
                Return True
            End If
            Return True
        Catch ex As Exception
            NotifyError("  DeleteSourceFile: " & ex.Message)
            DBAddException(inThreadDoc.GUIID, "DeleteSourceFile", "DeleteSourceFile", "Problem deleting source file." & ex.Message)
            Return False
        End Try
    End Function


End Class
