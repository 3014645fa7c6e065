' Splits a batch document's PDF into smaller PDFs, records each split's mining results and
' processing rows in the database, and can back up or delete the source file. SplitEveryN walks
' the thread's page results in fixed-size groups and hands each page range to SaveDocSplits.
' SaveDocSplits clones those pages into a new temp PDF, applies rotation, security and optional
' JPEG output, then either queues the split for QA or releases it. Both methods depend on class
' state for the current thread: threadPages, indexed by 1-based page number, and the settings in
' DocTypePropsArray and MiningProps, keyed by _ThreadId.
Imports GdPicture14
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Data.SqlClient
Imports Newtonsoft
Imports System.Threading
Imports System.Net.Mail
Imports RestSharp
Imports System.Net.Mime.MediaTypeNames
Imports SautinSoft

Partial Public Class clsWorkerThread

    ''' <summary>
    ''' Cuts the document into consecutive groups of SplitCount pages and saves each group through
    ''' SaveDocSplits. Any pages left over are saved as one shorter final split. A False from
    ''' SaveDocSplits does not stop the loop or change the result. Only the page-1 barcode check or
    ''' an exception makes this return False.
    ''' </summary>
    Public Function SplitEveryN(ByRef inDocument As BatchItems, ByVal InemailID As String) As Boolean

        Try

            Dim strDocList As String = ""
            Dim strZoneList As String = ""
            Dim pageCount As Integer
            Dim fileconf As Integer
            Dim confString As String = ""
            Dim regexString As String = ""
            Dim barcodeString As String = ""
            Dim FirstPage As Integer = 0


            Dim tmpFile As String
            Dim CustFileName As String
            Dim AutoinDocs As Integer
            Dim pagetoSavedFrom As Integer = 1
            Dim newDocID As String
            Dim StartPage As Integer = 0
            Dim FRenameString As String
            Dim FolderString As String
            Dim fieldlen As Integer = 1
            ' The status update below is written against the parent document's ID. Each split gets
            ' its own new ID further down.
            Dim documentGUID As String = inDocument.GUIID
            Dim origPageCount As Integer = inDocument.PageCount
            Dim FilePath1 As String = ""
            Dim i As Integer
            Dim iStartPage As Integer


            FRenameString = MiningProps(_ThreadId).FileRenameString
            FolderString = MiningProps(_ThreadId).FolderString

            WriteThreadLog("SplitEveryN:", 3)
            confString = ""

            ModDB.dbUpdateDocumentStatus(documentGUID, "Completed", "Storing Splits", 0)

            FilePath1 = Batch_Path() & "\" & IO.Path.GetFileName(FilePath1)
            AutoinDocs = 0
            FirstPage = 1

            fileconf = 0
            StartPage = 1
            fieldlen = 1
            regexString = ""
            Dim barstr As String = ""

            NotifyStatus("   Splitting every " & DocTypePropsArray(_ThreadId).SplitCount.ToString & " pages")
            System.Windows.Forms.Application.DoEvents()
            ' These values are seeded from page 1 and then carried forward. A group whose pages
            ' have no barcodes inherits the confidence, regex and barcode strings of the last page
            ' that had barcodes.
            Dim tmpZA As ModuleStartUp.PageResults = threadPages(1)
            confString = threadPages(1).Confidence
            regexString = threadPages(1).RegexResults
            barcodeString = threadPages(1).Barcodes
            Dim icounter As Integer
            ' Separator pages are skipped by moving the start page and shortening the count. For
            ' example, a 10-page document with both flags set starts at page 3 with origPageCount
            ' 8, so the loop visits pages 3 through 10.
            If DocTypePropsArray(_ThreadId).RemoveSepPage Then
                iStartPage = 2
                origPageCount = origPageCount - 1
                If DocTypePropsArray(_ThreadId).RemoveSecondSepPage Then
                    iStartPage = 3
                    origPageCount = origPageCount - 1
                End If
            Else
                iStartPage = 1
            End If
            ' Despite its name, fieldlen holds the first page of the group being built, not a
            ' length.
            fieldlen = iStartPage
            FolderString = MiningProps(_ThreadId).FolderString
            FRenameString = MiningProps(_ThreadId).FileRenameString

            For i = iStartPage To iStartPage + origPageCount - 1

                pageCount = pageCount + 1
                System.Windows.Forms.Application.DoEvents()


                ' Only pages that carry barcode text replace the carried strings. Pages with an
                ' empty Barcodes value keep the previous page's results.
                If Not threadPages(i).Barcodes = "" Then
                    Dim tmpZA1 As ModuleStartUp.PageResults = threadPages(i)

                    confString = threadPages(i).Confidence
                    regexString = threadPages(i).RegexResults
                    barcodeString = threadPages(i).Barcodes
                End If

                icounter = 0
                ' Splitting an empty string on "|" yields one element, so a page with no barcode
                ' text still counts as one barcode here.
                icounter = barcodeString.Split("|").Length
                ' This rejection only triggers when the loop starts at page 1. When a separator
                ' page is removed, i begins at 2 or 3 and the check never runs.
                If i = 1 And icounter < DocTypePropsArray(_ThreadId).ExpectedBarcodeCount Then
                    'Rejection due to bad barcode confidence
                    Return False
                End If

                ' With SplitCount 3 and 8 pages starting at page 1, groups close at i = 3 and i =
                ' 6, saving pages 1-3 and 4-6. That leaves pageCount 2 with fieldlen 7 for the
                ' final split.
                If pageCount >= DocTypePropsArray(_ThreadId).SplitCount Then
                    If pageCount > 0 Then
                        newDocID = System.Guid.NewGuid.ToString()
                        tmpFile = Temp_Path() & "\" & newDocID & ".pdf"
                        ' The mining rows are keyed by the ID made in this method, which SaveDocSplits
                        ' stores the split under.
                        If SaveDocSplits(inDocument, fieldlen, fieldlen + DocTypePropsArray(_ThreadId).SplitCount - 1, False, newDocID) Then
                            Thread.Sleep(300)
                            ' TextMining takes precedence. Barcode mining rows are written only
                            ' when text mining is off. Neither is written if the split was not
                            ' saved.
                            If MiningProps(_ThreadId).TextMining Then
                                dbUpdateDocumentOCRMining(newDocID, regexString, confString, FRenameString, FolderString)
                            ElseIf MiningProps(_ThreadId).BarcodeMining Then
                                dbUpdateDocumentBarMining(newDocID, barcodeString, confString, FRenameString, FolderString)
                            End If
                        End If
                        Thread.Sleep(300)
                    End If

                    pageCount = 0
                    ' The next group starts on the page after the one that closed this group.
                    fieldlen = (i + 1)

                End If
            Next
            tmpZA = threadPages(fieldlen)
            ' The remainder's confidence comes from its own first page. Its regex and barcode
            ' strings keep whatever was last carried in the loop.
            confString = threadPages(fieldlen).Confidence
            ' The end page passed here runs past the document end. SaveDocSplits stops at the last
            ' page.
            If pageCount < DocTypePropsArray(_ThreadId).SplitCount And pageCount > 0 Then

                newDocID = System.Guid.NewGuid.ToString()
                tmpFile = Temp_Path() & "\" & newDocID & ".pdf"
                If SaveDocSplits(inDocument, fieldlen, fieldlen + DocTypePropsArray(_ThreadId).SplitCount - 1, False, newDocID) Then
                    Thread.Sleep(300)
                    If MiningProps(_ThreadId).TextMining Then
                        dbUpdateDocumentOCRMining(newDocID, regexString, confString, FRenameString, FolderString)
                    ElseIf MiningProps(_ThreadId).BarcodeMining Then
                        dbUpdateDocumentBarMining(newDocID, barcodeString, confString, FRenameString, FolderString)
                    End If
                End If

            End If
            Thread.Sleep(300)
            ' Success is returned even if individual splits failed to save, since those failures
            ' are reported inside SaveDocSplits.
            Return True

        Catch ex As Exception
            ' Any exception, including an out-of-range threadPages index, ends the split run here,
            ' with no further splits saved.
            WriteThreadLog("   SplitandSave error: " & ex.Message, 1)
            Return False
        End Try


    End Function


    ''' <summary>
    ''' Builds one PDF from pages startpage..endpage of the source, saves it to the temp folder,
    ''' then either sends it to QA or releases it. In both cases it records a processed row and
    ''' mining data under inDocID, or under a new GUID when inDocID is empty.
    ''' </summary>
    Public Function SaveDocSplits(ByVal inThreadDoc As BatchItems, ByVal startpage As Integer, ByVal endpage As Integer, Optional ByVal blnRejectFile As Boolean = False, Optional ByVal inDocID As String = "") As Boolean

        Dim gdoutPDF As New GdPicturePDF
        Dim docPDF As New GdPicturePDF
        Dim imgPDF As New GdPictureImaging
        Dim newPDF As New GdPicturePDF

        Try


            Dim spageCount As Integer

            Dim NewFile As String
            Dim FoutPath As String = ""
            Dim fileconf As Integer
            Dim secPriority As String
            Dim SideVar As Integer

            Dim docPat As String
            Dim docPractice As String
            Dim ConfigFile As String
            Dim secFN As String
            Dim SecConfig As String
            Dim FRenameString As String
            Dim FolderString As String
            Dim blnRules As Boolean
            Dim FileFormat As String
            Dim barstr As String
            Dim zonestr As String
            Dim DocNum As String = ""
            Dim QAReasons As String = ""
            Dim tmpFile As String


            Dim Status As GdPictureStatus
            Dim newFile1 As String
            Dim newImgID As Integer
            Dim pagecnt As Integer
            Dim NewRenamePath As String
            Dim PageConfig As ModCCP.clsPageProps
            Dim SavedPath As String

            Dim newDocID As String
            Dim fileName As String = ""
            Dim blnDocumentOutofThreSholds As Boolean = False
            Dim docCount As Integer
            Dim mergedFile As String
            Dim mergeError As Integer
            Dim i As Integer

            NewFile = System.Guid.NewGuid.ToString() & ".pdf"
            ' Each call gets a fresh GUID file name in the temp folder. Concurrent splits
            ' therefore do not write to the same file.
            FoutPath = Temp_Path() & NewFile

            ' For example, pages 4 to 6 give pagecnt 3. RemoveSepPage lowers that to 2, but in
            ' SplitEveryN mode the count is replaced by SplitCount.
            pagecnt = endpage - startpage + 1
            Dim blnAppend As Boolean = DocTypePropsArray(_ThreadId).AppendToExisting
            Dim strAppendFile As String = ""
            ' threadPages lookups use the unshifted start page. The cover-page shift below only
            ' changes which source pages are cloned and the page number shown in messages.
            Dim originalStartPage As Integer = startpage

            WriteThreadLog("   SaveDocSPlits:", 3)

            If DocTypePropsArray(_ThreadId).RemoveSepPage Then
                pagecnt = pagecnt - 1
            End If

            ' With a cover page, the first page of the range is left out of the output.
            If DocTypePropsArray(_ThreadId).CoverPage Then
                startpage = startpage + 1
            End If

            If DocTypePropsArray(_ThreadId).SplitEveryN Then
                pagecnt = DocTypePropsArray(_ThreadId).SplitCount
            End If

            ' A range that shrinks to zero or fewer pages produces no file and returns False.
            If pagecnt <= 0 Then
                NotifyStatus("   Split ignored, no pages found on page " & startpage.ToString)
                Return False
            End If
            NotifyProgress("SaveDoc" & vbCrLf & " at page:" & startpage.ToString)
            System.Windows.Forms.Application.DoEvents()


            fileconf = 0
            FRenameString = ""
            FolderString = ""
            Dim regexString As String = ""


            ' PDF/A-1a conformance is chosen when the output PDF is created; it is not applied at
            ' save time.
            If PDFSettings.SaveToPDFA Then
                newPDF.NewPDF(GdPicture14.PdfConformance.PDF_A_1a)
            Else
                newPDF.NewPDF()
            End If
            newPDF.SetAuthor(CurrentUser.UserName)
            newPDF.SetTitle(fileName)
            newPDF.SetProducer("LanmeRix LLC")

            ' The monochrome copy of the source is used when _PDFMono is set, otherwise the
            ' original PDF.
            If _PDFMono Then
                docPDF.LoadFromFile(inThreadDoc.MonoPDF, False)
            Else
                docPDF.LoadFromFile(inThreadDoc.PDFFile, False)
            End If

            For i = startpage To endpage

                ' An end page past the source's page count is clipped here, which lets callers
                ' pass a full-size range for a short final split.
                If i > docPDF.GetPageCount Then
                    Exit For
                End If

                docPDF.SelectPage(i)

                ' The first page is dropped as a separator only in range mode. Cover-page and
                ' SplitEveryN modes handle separators elsewhere.
                If Not (DocTypePropsArray(_ThreadId).RemoveSepPage And i = startpage And Not DocTypePropsArray(_ThreadId).CoverPage And Not DocTypePropsArray(_ThreadId).SplitEveryN) Then
                    newPDF.ClonePage(docPDF, i)
                End If
                ' Unauthorized users get "Trial License" drawn near the top and bottom of the
                ' currently selected output page.
                If Not CurrentUser.Authorized Then
                    newPDF.SetTextSize(40)
                    newPDF.DrawText("Arial", 50.0, 50.0, "Trial License")
                    newPDF.DrawText("Arial", 50.0, CInt(newPDF.GetPageHeight - 50), "Trial License")
                End If
                ' The detected angle is undone by rotating the last output page by the complement:
                ' a page found at 270 turns 90 more to reach 360. Angles other than 90, 180 and
                ' 270 are left unchanged.
                If Not threadPages(i).RotationAngle = 0 Then
                    newImgID = newPDF.GetPageCount
                    newPDF.SelectPage(newImgID)
                    If threadPages(i).RotationAngle = 270 Then
                        newPDF.RotatePage(90)
                    ElseIf threadPages(i).RotationAngle = 180 Then
                        newPDF.RotatePage(180)
                    ElseIf threadPages(i).RotationAngle = 90 Then
                        newPDF.RotatePage(270)
                    End If

                End If
            Next

            PDFSettings.PDFEncrypt = PDFSettings.PDFEncrypt
            ' The encrypting SaveToFile overload is used when any permission restriction,
            ' encryption or linearization is enabled. Otherwise the plain save further down is
            ' used.
            If PDFSettings.PDFDisallowCutCopy = True Or PDFSettings.PDFDisallowModify = True Or PDFSettings.PDFDisallowPrint = True Or PDFSettings.PDFEncrypt = True Or PDFSettings.PDFLinearize = True Then
                Dim bPrint As Boolean = Not (PDFSettings.PDFDisallowPrint)
                Dim bCopy As Boolean = Not (PDFSettings.PDFDisallowCutCopy)
                Dim acc As Boolean = Not (PDFSettings.PDFDisallowAccessibility = False)
                Dim bchange As Boolean = Not (PDFSettings.PDFDisallowModify)
                Dim bmetatag As Boolean = True
                Dim bletsign As Boolean = True
                Dim bassembly As Boolean = bCopy
                Dim bmodify As Boolean = False
                Dim bFill As Boolean = bCopy
                Dim PdfEnc As PdfEncryption

                ' PDFEncryptType 1 to 4 select RC4 40, RC4 128, AES 128 and AES 256. Any other
                ' value falls back to 40-bit RC4.
                If PDFSettings.PDFEncryptType = 3 Then
                    'choose AES 128
                    PdfEnc = PdfEncryption.PdfEncryption128BitAES
                ElseIf PDFSettings.PDFEncryptType = 2 Then
                    'choose RC4 128
                    PdfEnc = PdfEncryption.PdfEncryption128BitRC4
                ElseIf PDFSettings.PDFEncryptType = 4 Then
                    'choose AES 256
                    PdfEnc = PdfEncryption.PdfEncryption256BitAES
                ElseIf PDFSettings.PDFEncryptType = 1 Then
                    'choose RC4 40
                    PdfEnc = PdfEncryption.PdfEncryption40BitRC4
                Else
                    'choose default RC4 40
                    PdfEnc = PdfEncryption.PdfEncryption40BitRC4
                End If

                ' An empty owner password opens the frmSave dialog modally, which blocks this
                ' worker until the dialog closes.
                If PDFSettings.PDFPassword = "" Then
                    Dim pdfform As New frmSave
                    pdfform.ShowDialog()
                End If

                ' In append mode with an existing output file, the new pages are first saved to
                ' tmpPDF.pdf in the temp folder and then merged onto the end of that file.
                If blnAppend Then
                    If System.IO.File.Exists(FoutPath) Then
                        Status = newPDF.SaveToFile(Temp_Path() & "\tmpPDF.pdf", PdfEnc, PDFSettings.PDFUserPassword, PDFSettings.PDFPassword, bPrint, bCopy, bchange, True, True, bFill, False, bPrint)
                        Status = newPDF.Merge2Documents(FoutPath, Temp_Path() & "\tmpPDF.pdf", FoutPath)
                        ' Save and merge failures are only reported through NotifyError. The
                        ' method carries on to the QA or release step regardless.
                        If Status <> GdPictureStatus.OK Then
                            NotifyError("gdSavetoPDF" & Status.ToString)
                        End If
                    Else
                        Status = newPDF.SaveToFile(FoutPath, PdfEnc, PDFSettings.PDFUserPassword, PDFSettings.PDFPassword, bPrint, bCopy, bchange, True, True, bFill, False, bPrint)
                        If Status <> GdPictureStatus.OK Then
                            NotifyError("gdSavetoPDF" & Status.ToString)
                        End If
                    End If
                Else
                    Status = newPDF.SaveToFile(FoutPath, PdfEnc, PDFSettings.PDFUserPassword, PDFSettings.PDFPassword, bPrint, bCopy, bchange, True, True, bFill, False, bPrint)
                    If Status <> GdPictureStatus.OK Then
                        NotifyError("gdSavetoPDF" & Status.ToString)
                    End If
                End If

            Else
                ' The unencrypted branch follows the same append logic, writing through tmpPDF.pdf
                ' before merging.
                If blnAppend Then
                    If System.IO.File.Exists(FoutPath) Then
                        newPDF.SaveToFile(Temp_Path() & "\tmpPDF.pdf", True)
                        Status = newPDF.Merge2Documents(FoutPath, Temp_Path() & "\tmpPDF.pdf", FoutPath)
                        If Status <> GdPictureStatus.OK Then
                            NotifyError("gdSavetoPDF" & Status.ToString)
                        End If
                        newPDF.CloseDocument()
                    Else
                        Status = newPDF.SaveToFile(FoutPath)
                        If Status <> GdPictureStatus.OK Then
                            NotifyError("gdSavetoPDF" & Status.ToString)
                        End If
                    End If
                Else
                    If DocTypePropsArray(_ThreadId).SequenceFileName Then
                        NewFile = GetSequFileName(NewFile)
                        Status = newPDF.SaveToFile(FoutPath)
                        If Status <> GdPictureStatus.OK Then
                            NotifyError("gdSavetoPDF" & Status.ToString)
                        End If
                    Else
                        ' Any file already at the output path is deleted before saving, so the new
                        ' split replaces it.
                        If System.IO.File.Exists(FoutPath) Then
                            System.IO.File.Delete(FoutPath)
                        End If
                        Status = newPDF.SaveToFile(FoutPath)
                        If Status <> GdPictureStatus.OK Then
                            NotifyError("gdSavetoPDF" & Status.ToString)
                        End If
                    End If
                End If
            End If
            ' The JPEG is rendered from the new PDF at IRSession.RenderDPI and named after the PDF
            ' plus ".jpg", for example "name.pdf.jpg".
            If DocTypePropsArray(_ThreadId).SavetoJPG Then
                Dim imageID As Integer = newPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True, 0)
                GDImaging.SaveAsJPEG(imageID, FoutPath & ".jpg")
                GDImaging.ReleaseGdPictureImage(imageID)
            End If
            newPDF.CloseDocument()
            docPDF.CloseDocument()

            Thread.Sleep(300)
            fileconf = 0
            Dim NewRBFile As String = ""
            Dim zone1 As String
            Dim barcode1 As String
            Dim regex1 As String

            ' In SplitEveryN mode the barcode and regex values passed on to ReleaseFile always
            ' come from page 1, whichever group is being saved.
            If DocTypePropsArray(_ThreadId).SplitEveryN Then
                barcode1 = threadPages(1).Barcodes
                regex1 = threadPages(1).RegexResults
            Else
                barcode1 = threadPages(originalStartPage).Barcodes
                regex1 = threadPages(originalStartPage).RegexResults
            End If

            zone1 = ""


            Dim rejreason As String = ""
            ' The caller's blnRejectFile value is reset here. Rejection depends only on the
            ' confidence check and the barcode text below.
            blnRejectFile = False
            Dim iQAconf As Integer
            ' An empty confidence string skips the check, so the split cannot be rejected for low
            ' confidence. Barcode mining compares against the document type's threshold, and other
            ' mining compares against MiningProps QAConfidence.
            If Not threadPages(originalStartPage).Confidence = "" Then
                iQAconf = ModDB.GetDataKey(threadPages(originalStartPage).Confidence, 0, "|")
                If MiningProps(_ThreadId).BarcodeMining Then
                    If iQAconf < DocTypePropsArray(_ThreadId).Confidencethreshold Then
                        blnRejectFile = True
                        rejreason = "Page " & startpage.ToString & " rejected with barcode Confidence " & iQAconf & " below the threshold " & DocTypePropsArray(_ThreadId).Confidencethreshold
                    End If
                Else
                    If iQAconf < MiningProps(_ThreadId).QAConfidence Then
                        blnRejectFile = True
                        rejreason = "Page " & startpage.ToString & " of " & Path.GetFileName(inThreadDoc.sourcefile) & " rejected with Zone Confidence " & iQAconf & " below the threshold " & MiningProps(_ThreadId).QAConfidence
                    End If
                End If
            End If

            If pagecnt > 0 Then
                ' An ID supplied by the caller is reused, so the processed and mining rows written
                ' here share that ID.
                newDocID = If(inDocID = "", System.Guid.NewGuid.ToString(), inDocID)

                If IsNothing(barcode1) Then barcode1 = ""
                ' The check is case-insensitive, so any barcode text containing "nobarcodes" sends
                ' the split to QA even when confidence passes.
                If blnRejectFile = True Or barcode1.ToLower.Contains("nobarcodes") Then
                    ' The reject target flags are applied in order, and each one overwrites the
                    ' last: RejectToSource wins over RejectToDest, which wins over RejectToQA.
                    ' With none set, the recorded path is empty.
                    If IRSession.RejectToQA Then NewRBFile = QCFolder & "\" & IO.Path.GetFileName(FoutPath)
                    If IRSession.RejectToDest Then NewRBFile = MiningProps(_ThreadId).DestinationFolder & "\" & Path.GetFileNameWithoutExtension(FoutPath) & Path.GetExtension(FoutPath)
                    If IRSession.RejectToSource Then NewRBFile = MiningProps(_ThreadId).SourceFolder & "\" & Path.GetFileNameWithoutExtension(FoutPath) & Path.GetExtension(FoutPath) & ".rejected"
                    ' The page count here is endpage - startpage + 1 using the possibly shifted
                    ' start page. A cover page therefore lowers it by one.
                    ModDB.DBAddDocumentProcessed(NewRBFile, CurrentUser.EmailAddress, MiningProps(_ThreadId).DocumentType, newDocID, inThreadDoc.GUIID, (endpage - startpage) + 1, "", "PDFImage", "Split And Saved", "qc")
                    If MiningProps(_ThreadId).TextMining Then
                        ModDB.dbUpdateDocumentOCRMining(newDocID, threadPages(originalStartPage).RegexResults, threadPages(originalStartPage).Confidence, MiningProps(_ThreadId).FileRenameString, "")
                    ElseIf MiningProps(_ThreadId).BarcodeMining Then
                        ModDB.dbUpdateDocumentBarMining(newDocID, threadPages(originalStartPage).Barcodes, threadPages(originalStartPage).Confidence, MiningProps(_ThreadId).FileRenameString, "")
                    End If
                    ModDB.dbUpdateDocumentStatus(newDocID, "qc", rejreason, 0)
                    Dim qareason As String = ""
                    ' The specific page-1 message needs both start page 1 and the
                    ' "nobarcodesonpage1" marker. Every other rejection gets the confidence
                    ' wording.
                    If startpage = 1 And barcode1.ToLower.Contains("nobarcodesonpage1") Then
                        qareason = "No barcode was found on Page 1"
                    Else
                        qareason = "Page " & startpage.ToString & " has below confidence scoring (" & threadPages(originalStartPage).Confidence
                    End If
                    ' QAFile receives the temp file path. A rejected split still returns True
                    ' because it has been handed to QA.
                    QAFile(inThreadDoc.GUIID, FoutPath, qareason, 0)
                    Return True
                Else
                    ' When ReleaseFile fails, no processed or mining rows are written for the
                    ' split, and False is returned.
                    If Not ReleaseFile(inThreadDoc, FoutPath, NewRBFile, barcode1, regex1, startpage) Then
                        Return False
                    Else
                        ModDB.DBAddDocumentProcessed(NewRBFile, CurrentUser.EmailAddress, MiningProps(_ThreadId).DocumentType, newDocID, inThreadDoc.GUIID, pagecnt, "", "PDFImage", "Split And Saved", "Split")
                        If MiningProps(_ThreadId).TextMining Then
                            ModDB.dbUpdateDocumentOCRMining(newDocID, threadPages(originalStartPage).RegexResults, threadPages(originalStartPage).Confidence, MiningProps(_ThreadId).FileRenameString, "")
                        ElseIf MiningProps(_ThreadId).BarcodeMining Then
                            ModDB.dbUpdateDocumentBarMining(newDocID, threadPages(originalStartPage).Barcodes, threadPages(originalStartPage).Confidence, MiningProps(_ThreadId).FileRenameString, "")
                        End If
                    End If
                    Return True
                End If
            Else
                NotifyStatus("   Split ignored, no pages found")
                Return True
            End If

        Catch ex As Exception
            NotifyError("  SavetPDF " & ex.Message)
            Return False
        Finally
            ' All four GdPicture objects are disposed on every exit path, including early returns
            ' and exceptions.
            newPDF.Dispose()
            docPDF.Dispose()
            gdoutPDF.Dispose()
            imgPDF.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Copies the source file into the configured backup folder under a time-stamped name. It
    ''' returns True without copying when no backup folder is set.
    ''' </summary>
    Private Function BackupSourceFile(ByVal inThreadDoc As BatchItems, ByVal inprops As ModuleStartUp.MiningDef) As Boolean
        Dim strBarcodeData As String = ""
        Try
            Dim fileDocument As BatchItems = inThreadDoc
            Dim filename As String = Path.GetFileName(inThreadDoc.sourcefile)
            If Not inprops.BackupFolder = "" Then
                WriteThreadLog("BackupSourceFile:", 4)
                Dim backupFile As String = inprops.BackupFolder & "\" & filename
                Dim filebase As String = Path.GetFileNameWithoutExtension(backupFile)
                ' A failure to create the folder is only recorded as an exception row. The copy
                ' below then fails and is caught by the outer handler.
                If System.IO.Directory.Exists(inprops.BackupFolder) = False Then
                    Try
                        System.IO.Directory.CreateDirectory(inprops.BackupFolder)
                    Catch ex As Exception
                        DBAddException(inThreadDoc.GUIID, "CreateDirectory", "CreateDirectory", "Problem creating backup directory.")
                    End Try
                End If
                ' "hh" is a 12-hour field, so report.pdf copied at 14:05:09.123 becomes
                ' report_020509123.pdf.
                Dim bkup As String = Format(Now(), "hhmmssfff")
                Dim filebasename As String = Path.GetFileNameWithoutExtension(backupFile)
                Dim filext As String = Path.GetExtension(backupFile)
                backupFile = inprops.BackupFolder & "\" & filebase & "_" & bkup & filext
                ' File.Copy does not overwrite by default, so an existing name is replaced with a
                ' sequenced one first.
                If File.Exists(backupFile) Then
                    backupFile = GetSequFileName(backupFile)
                End If

                File.Copy(inThreadDoc.sourcefile, backupFile)
                NotifyStatus("   Backup saved to " & Path.GetDirectoryName(backupFile))
            End If
            Return True
        Catch ex As Exception
            ' Any failure in the backup, including the copy itself, is logged and recorded, and
            ' the method returns False.
            NotifyError("  BackupSourceFile: " & ex.Message)
            DBAddException(inThreadDoc.GUIID, "CreateDirectory", "CreateDirectory", "Problem creating backup directory.")
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Deletes the batch item's source file unless the session settings say to keep it.
    ''' </summary>
    Private Function DeleteSourceFile(ByVal inThreadDoc As BatchItems) As Boolean
        Dim strBarcodeData As String = ""
        Dim blnResult As Boolean
        Try
            WriteThreadLog("   DeleteSourceFile:", 3)
            Dim fileDocument As BatchItems = inThreadDoc
            ' In folder-processing mode nothing is deleted and False is returned.
            If IRSession.ProcessFolder = True Then Return False
            Dim stfileid As String = Path.GetFileName(inThreadDoc.sourcefile)
            ' With watchDITC set, deletion is skipped but the method still returns True.
            If Not IRSession.watchDITC Then
                ' A source file that is already gone is not an error; the method still returns
                ' True.
                If System.IO.File.Exists(inThreadDoc.sourcefile) Then
                    System.IO.File.Delete(inThreadDoc.sourcefile)
                    NotifyStatus("   Original Removed")
                End If
            Else
                NotifyStatus("   Skipping DeleteSource")
            End If
            Return True
        Catch ex As Exception
            ' A delete failure is logged, recorded with the exception message, and reported as
            ' False.
            NotifyError("  DeleteSourceFile: " & ex.Message)
            DBAddException(inThreadDoc.GUIID, "DeleteSourceFile", "DeleteSourceFile", "Problem deleting source file." & ex.Message)
            Return False
        End Try
    End Function

End Class
