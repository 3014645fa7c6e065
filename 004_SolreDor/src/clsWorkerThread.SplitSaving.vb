' Splits a batch's source PDF into smaller PDFs and looks after the original file afterwards.
' SplitEveryN walks the thread's page list in fixed-size groups. For each group it passes a new
' GUID to ThreadSaveDocSPlitsToDITC, then records mining results under that GUID.
' ThreadSaveDocSPlitsToDITC copies a page range into a new GdPicture PDF and saves it to the temp
' folder. It then uses the start page's confidence and barcode text to send the split to QA or
' release it. All methods read shared per-thread state: threadPages (per-page barcodes, regex
' results, confidence and rotation, read from index 1), and DocTypePropsArray and MiningProps
' indexed by _ThreadId.
Imports System.IO
Imports System.Threading
Imports GdPicture14
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports System.Security.Permissions
Imports System.Windows.Forms
Imports Newtonsoft.Json

Partial Public Class clsWorkerThread



    ''' <summary>
    ''' ''' in the case of an Every n template, use this and just create a doc whenever page count is N
    ''' </summary>
    ''' <param name="inDocument"></param>
    ''' <param name="InemailID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SplitEveryN(ByRef inDocument As BatchItems, ByVal InemailID As String) As Boolean
        Try
            Dim outPDFName As String = ""
            Dim outpagestring As String = ""
            Dim startPage As Integer = 0
            Dim EndPage As Integer = 1
            Dim outBarcodeString As String = ""
            Dim outRegExString As String = ""
            Dim batchGUIID As String = inDocument.GUIID
            Dim inBarcodeString As String
            Dim inConfidence As String
            Dim PageCount As Integer
            ' PageCount starts as the batch's full page count and is reduced below by one for each
            ' separator page that is skipped.
            PageCount = inDocument.PageCount
            Dim i As Integer
            Dim valStart As Integer
            Dim FixedFileName As String
            Dim fldrstr As String
            FixedFileName = MiningProps(_ThreadId).FileRenameString
            fldrstr = MiningProps(_ThreadId).FolderString
            Dim BarcodeCount As Integer = 1
            WriteThreadLog("SplitEveryN:", 3)

            outpagestring = ""

            ModDB.dbUpdateDocumentStatus(batchGUIID, "Completed", "Storing Splits", 0)
            outPDFName = ModuleComm.Batch_Path() & "\" & Path.GetFileName(outPDFName)
            startPage = 0
            EndPage = 1
            outBarcodeString = ""
            outRegExString = ""
            NotifyStatus("    Splitting every " & DocTypePropsArray(_ThreadId).SplitCount.ToString & " pages")
            System.Windows.Forms.Application.DoEvents()
            ' The barcode, confidence and regex strings are seeded from page 1, so every group
            ' carries page 1's values until a later page has barcodes of its own.
            inBarcodeString = threadPages(1).Barcodes
            inConfidence = threadPages(1).Confidence
            outRegExString = threadPages(1).RegexResults
            outBarcodeString = threadPages(1).Barcodes
            ' Skipping separators moves the first page processed: one removed separator starts at
            ' page 2, two start at page 3. PageCount shrinks to match, so the loop still ends on
            ' the last page.
            If DocTypePropsArray(_ThreadId).RemoveSepPage Then
                valStart = 2
                PageCount = PageCount - 1
                If DocTypePropsArray(_ThreadId).RemoveSecondSepPage Then
                    valStart = 3
                    PageCount = PageCount - 1
                End If
            Else
                valStart = 1
            End If
            ' EndPage holds the first page of the group being built, not its last page; it is
            ' passed as the start of the range when the group is saved.
            EndPage = valStart

            fldrstr = MiningProps(_ThreadId).FolderString
            FixedFileName = MiningProps(_ThreadId).FileRenameString

            ' Example with SplitCount 3, no separators and 7 pages: pages 1 to 3 are saved, then 4
            ' to 6. Page 7 then sets startPage to 1 and the loop ends, so a trailing group shorter
            ' than SplitCount is not saved here.
            For i = valStart To valStart + PageCount - 1
                startPage = startPage + 1
                System.Windows.Forms.Application.DoEvents()
                ' A page with no barcodes keeps the values carried over from the last page that
                ' had some.
                If threadPages(i).Barcodes <> "" Then
                    inBarcodeString = threadPages(i).Barcodes
                    inConfidence = threadPages(i).Confidence
                    outRegExString = threadPages(i).RegexResults
                    outBarcodeString = threadPages(i).Barcodes
                End If

                BarcodeCount = 0
                ' The barcode string is '|'-delimited. An empty string still splits into one
                ' element, so the count is never below 1.
                BarcodeCount = outBarcodeString.Split("|").Length
                ' The expected-count check can only trigger when the loop starts at page 1, which
                ' means no separator page is removed.
                If i = 1 And BarcodeCount < DocTypePropsArray(_ThreadId).ExpectedBarcodeCount Then
                    Return False 'leave the function since barcodes do not match the expected count
                End If
                ' startPage counts pages in the current group, and reaching SplitCount closes the
                ' group.
                If startPage >= DocTypePropsArray(_ThreadId).SplitCount Then 'create a new doc for each n pages
                    If startPage > 0 Then
                        Dim outOCR As String = System.Guid.NewGuid.ToString
                        Dim tmpfileName As String
                        tmpfileName = Temp_Path() & "\" & outOCR & ".pdf"
                        ' The GUID is passed as inDocID, so the saved split's database record and
                        ' the mining update that follows share one key.
                        If ThreadSaveDocSPlitsToDITC(inDocument, EndPage, EndPage + DocTypePropsArray(_ThreadId).SplitCount - 1, False, outOCR) Then
                            System.Threading.Thread.Sleep(300)
                            If MiningProps(_ThreadId).TextMining Then
                                ' Text mining takes priority: when both flags are set, only the
                                ' OCR mining record is written.
                                ModDB.dbUpdateDocumentOCRMining(outOCR, outRegExString, inConfidence, FixedFileName, fldrstr)

                            ElseIf MiningProps(_ThreadId).BarcodeMining Then
                                ModDB.dbUpdateDocumentBarMining(outOCR, outBarcodeString, inConfidence, FixedFileName, fldrstr)
                            End If
                        End If
                        System.Threading.Thread.Sleep(300)

                    End If
                    ' Resetting the counter and moving EndPage to the next page starts a fresh
                    ' group.
                    startPage = 0
                    EndPage = i + 1
                Else
                    ' Keeps EndPage at the group's first page: with startPage 2 at i = 5, EndPage
                    ' = 5 - 2 + 1 = 4.
                    EndPage = i - startPage + 1
                End If
            Next
            inConfidence = threadPages(EndPage).Confidence
            System.Threading.Thread.Sleep(300)
            Return True
        Catch ex As System.Exception
            WriteThreadLog("   SplitandSave error: " & ex.Message, 1)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' ''' Save a partial PDF Doc to file and then store it in the destination specified
    ''' </summary>
    ''' <param name="inThreadDoc"></param>
    ''' <param name="startpage"></param>
    ''' <param name="endpage"></param>
    ''' <param name="blnRejectFile"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ThreadSaveDocSPlitsToDITC(ByVal inThreadDoc As clsWorkerThread.BatchItems, ByVal startpage As Integer, ByVal endpage As Integer,
        Optional blnRejectFile As Boolean = False, Optional inDocID As String = "") As Boolean
        'Parameters: Input Document, start page, end page
        'Returns true if the file is saved, sent to QA or has no pages to store
        Dim gdfile As New GdPicturePDF
        Dim loadedfile As New GdPicturePDF
        Dim gdimage As New GdPictureImaging
        Dim sdoc As New GdPicturePDF
        Try
            Dim outPDFName As String = ""
            Dim pdfstatus As GdPictureStatus
            Dim newfile As String = System.Guid.NewGuid.ToString + ".pdf"
            Dim tmpfilename As String = Temp_Path() & newfile
            ' noofones starts as the inclusive range size, for example pages 4 to 6 give 3. It is
            ' adjusted below, and a result of zero or less aborts the save.
            Dim noofones As Integer = endpage - startpage + 1
            Dim appendexisting As Boolean = IRSession.AppendToExisting
            Dim targetpath As String = ""
            Dim batchGUIID As String = inThreadDoc.GUIID
            WriteThreadLog("ThreadSaveDocSPlitsToDITC:", 3)
            If DocTypePropsArray(_ThreadId).RemoveSepPage Then
                noofones = noofones - 1
            End If
            NotifyProgress("SaveDoc" & vbCrLf & " page:" & startpage.ToString)
            System.Windows.Forms.Application.DoEvents()
            ' For fixed-size splits, the page count is always SplitCount, overriding the separator
            ' adjustment above.
            If DocTypePropsArray(_ThreadId).SplitEveryN Then
                noofones = DocTypePropsArray(_ThreadId).SplitCount
            End If
            ' Returning False here means no PDF was written and no database record was created for
            ' this range.
            If noofones <= 0 Then
                NotifyStatus("   Split ignored, no pages found on page " & startpage.ToString)
                Return False
            End If
            'Open and Parse multi page file
            If PDFSettings.SaveToPDFA Then
                ' The PDF/A setting chooses the conformance level of the new output document when
                ' it is created.
                sdoc.NewPDF(PdfConformance.PDF_A_1a)
            Else
                sdoc.NewPDF()
            End If
            sdoc.SetAuthor(CurrentUser.UserName)
            sdoc.SetTitle(outPDFName)
            sdoc.SetProducer("LanmeRix LLC")

            ' The whole source PDF is loaded each call, and only the pages in the requested range
            ' are cloned from it.
            loadedfile.LoadFromFile(inThreadDoc.PDFFile, False)
            Dim page As Integer
            For page = startpage To endpage
                ' A range running past the end of the source PDF is clipped rather than raising an
                ' error.
                If page > loadedfile.GetPageCount Then Exit For
                loadedfile.SelectPage(page)
                ' The first page of the range is dropped as a separator only for ordinary splits.
                ' Cover-page and every-N splits keep it, because SplitEveryN has already excluded
                ' separators from its ranges.
                If DocTypePropsArray(_ThreadId).RemoveSepPage And page = startpage And Not DocTypePropsArray(_ThreadId).CoverPage And Not DocTypePropsArray(_ThreadId).SplitEveryN Then
                    'Skip the separation page
                Else
                    sdoc.ClonePage(loadedfile, page)
                End If
                'Mark the page if the user is not authorized
                If Not CurrentUser.Authorized Then
                    ' An unauthorized user gets a text mark near the top and bottom of the
                    ' output's current page, using its page height to place the lower mark.
                    sdoc.SetTextSize(40)
                    sdoc.DrawText("Arial", 50, 50, "Trial License")
                    sdoc.DrawText("Arial", 50, CInt(sdoc.GetPageHeight - 50), "Trial License")
                End If
                ' A nonzero stored angle is undone on the page just added to the output by
                ' rotating the other way. 270 becomes 90, 90 becomes 270 and 180 stays 180.
                If threadPages(page).RotationAngle Then
                    Dim pgcount As Integer = sdoc.GetPageCount
                    sdoc.SelectPage(pgcount)
                    If threadPages(page).RotationAngle = 270 Then
                        sdoc.RotatePage(90)
                    ElseIf threadPages(page).RotationAngle = 180 Then
                        sdoc.RotatePage(180)
                    ElseIf threadPages(page).RotationAngle = 90 Then
                        sdoc.RotatePage(270)
                    End If
                End If
            Next
            Dim saveasimage As Boolean = False
            If PDFSettings.PDFEncrypt Then
            End If
            ' The encrypted save path is used whenever any permission restriction, encryption or
            ' linearization is set. The permission flags are the inverses of the disallow
            ' settings, and annotations are always allowed.
            If PDFSettings.PDFDisallowCutCopy Or PDFSettings.PDFDisallowModify Or PDFSettings.PDFDisallowPrint Or
                PDFSettings.PDFEncrypt Or PDFSettings.PDFLinearize Then
                Dim blnAllowPrint As Boolean, blnAllowModify As Boolean, blnAllowContentcopy As Boolean, blnAllowAnnotations As Boolean
                blnAllowPrint = Not (PDFSettings.PDFDisallowPrint)
                blnAllowContentcopy = Not (PDFSettings.PDFDisallowCutCopy)
                blnAllowAnnotations = True
                blnAllowModify = Not (PDFSettings.PDFDisallowModify)
                Dim pdfEnc As PdfEncryption
                pdfEnc = PdfEncryption.PdfEncryptionNone
                ' PDFEncryptType maps 2 to 128-bit RC4, 3 to 128-bit AES and 4 to 256-bit AES.
                ' Both 1 and any other value give 40-bit RC4.
                If PDFSettings.PDFEncryptType = 3 Then
                    pdfEnc = PdfEncryption.PdfEncryption128BitAES
                ElseIf PDFSettings.PDFEncryptType = 2 Then
                    pdfEnc = PdfEncryption.PdfEncryption128BitRC4
                ElseIf PDFSettings.PDFEncryptType = 4 Then
                    pdfEnc = PdfEncryption.PdfEncryption256BitAES
                ElseIf PDFSettings.PDFEncryptType = 1 Then
                    pdfEnc = PdfEncryption.PdfEncryption40BitRC4
                Else
                    pdfEnc = PdfEncryption.PdfEncryption40BitRC4
                End If
                If appendexisting Then
                    If File.Exists(tmpfilename) Then
                        pdfstatus = sdoc.SaveToFile(Temp_Path() & "\tmpPDF.pdf", pdfEnc, PDFSettings.PDFUserPassword,
                            PDFSettings.PDFPassword, blnAllowPrint, blnAllowContentcopy, blnAllowModify,
                            blnAllowAnnotations, True, blnAllowContentcopy, False, blnAllowPrint)
                        ' When appending and a file already exists at the temp path, the new pages
                        ' go to tmpPDF.pdf first. They are then merged onto the end of the
                        ' existing file, written back under the same name.
                        pdfstatus = sdoc.Merge2Documents(tmpfilename, Temp_Path() & "\tmpPDF.pdf", tmpfilename)
                        If pdfstatus <> GdPictureStatus.OK Then
                            NotifyError("gdSavetoPDF" & pdfstatus.ToString)
                        End If
                    Else
                        pdfstatus = sdoc.SaveToFile(tmpfilename, pdfEnc, PDFSettings.PDFUserPassword,
                            PDFSettings.PDFPassword, blnAllowPrint, blnAllowContentcopy, blnAllowModify,
                            blnAllowAnnotations, True, blnAllowContentcopy, saveasimage, blnAllowPrint)
                        If pdfstatus <> GdPictureStatus.OK Then
                            NotifyError("gdSavetoPDF" & pdfstatus.ToString)
                        End If
                    End If
                Else ' not append the PDF
                    pdfstatus = sdoc.SaveToFile(tmpfilename, pdfEnc, PDFSettings.PDFUserPassword,
                        PDFSettings.PDFPassword, blnAllowPrint, blnAllowContentcopy, blnAllowModify, blnAllowAnnotations,
                        True, blnAllowContentcopy, saveasimage, blnAllowPrint)
                    If pdfstatus <> GdPictureStatus.OK Then
                        NotifyError("gdSavetoPDF" & pdfstatus.ToString)
                    End If
                End If
            Else
                If appendexisting Then
                    If File.Exists(tmpfilename) Then
                        ' This is the same append-by-merge as the encrypted branch, but saved
                        ' without encryption.
                        sdoc.SaveToFile(Temp_Path() & "\tmpPDF.pdf", True)
                        pdfstatus = sdoc.Merge2Documents(tmpfilename, Temp_Path() & "\tmpPDF.pdf", tmpfilename)
                        If pdfstatus <> GdPictureStatus.OK Then
                            NotifyError("gdSavetoPDF" & pdfstatus.ToString)
                        End If
                        sdoc.CloseDocument()
                    Else
                        pdfstatus = sdoc.SaveToFile(tmpfilename)
                        If pdfstatus <> GdPictureStatus.OK Then
                            NotifyError("gdSavetoPDF" & pdfstatus.ToString)
                        End If
                    End If
                Else
                    If IRSession.SequenceFileName Then
                        newfile = GetSequFileName(newfile)
                        pdfstatus = sdoc.SaveToFile(tmpfilename)
                        If pdfstatus <> GdPictureStatus.OK Then
                            NotifyError("gdSavetoPDF" & pdfstatus.ToString)
                        End If
                    Else
                        ' Any existing file at the temp path is removed so the save writes a fresh
                        ' document.
                        If File.Exists(tmpfilename) Then File.Delete(tmpfilename)
                        pdfstatus = sdoc.SaveToFile(tmpfilename)
                        If pdfstatus <> GdPictureStatus.OK Then
                            NotifyError("gdSavetoPDF" & pdfstatus.ToString)
                        End If
                    End If
                End If
            End If

            ' Both documents are closed before the temp file is reused by the QA or release steps
            ' below. The Finally block disposes them whether or not this point is reached.
            sdoc.CloseDocument()
            loadedfile.CloseDocument()
            System.Threading.Thread.Sleep(300)
            Dim ImageSourceURL As String = ""
            Dim inBarcodeString As String
            Dim outregex As String
            ' Every-N splits take the barcode and regex text from page 1, which matches how
            ' SplitEveryN seeds its carried values. Other splits use the range's start page.
            If DocTypePropsArray(_ThreadId).SplitEveryN Then
                inBarcodeString = threadPages(1).Barcodes
                outregex = threadPages(1).RegexResults
            Else
                inBarcodeString = threadPages(startpage).Barcodes
                outregex = threadPages(startpage).RegexResults
            End If
            Dim FileReason As String = ""
            blnRejectFile = False
            ' Only the start page's confidence decides rejection for the whole split. A blank
            ' confidence never rejects.
            If Not threadPages(startpage).Confidence = "" Then 'if confidence is not blank, process it
                ' CInt throws on a non-numeric value, which sends control to the Catch block and
                ' makes the method return False.
                Dim intTempConfidence As Integer = CInt(ModDB.GetDataKey(threadPages(startpage).Confidence, 0, "|"))
                If MiningProps(_ThreadId).BarcodeMining Then
                    ' Barcode mining compares against the document type's threshold, while text
                    ' mining uses the QA confidence from MiningProps. For example, confidence 65
                    ' against a threshold of 80 rejects the split.
                    If intTempConfidence < DocTypePropsArray(_ThreadId).Confidencethreshold Then
                        blnRejectFile = True
                        FileReason = "Page " & startpage.ToString & " rejected with barcode Confidence " & intTempConfidence & " below the threshold " & DocTypePropsArray(_ThreadId).Confidencethreshold
                    End If
                Else 'text mining options
                    If intTempConfidence < MiningProps(_ThreadId).QAConfidence Then
                        blnRejectFile = True
                        FileReason = "Page " & startpage.ToString & " of " & Path.GetFileName(inThreadDoc.sourcefile) & " rejected with Zone Confidence " & intTempConfidence & " below the threshold " & MiningProps(_ThreadId).QAConfidence
                    End If
                End If
            End If
            If noofones > 0 Then
                Dim outOCR As String = If(inDocID = "", System.Guid.NewGuid.ToString, inDocID)
                ' The barcode text is also checked for the 'nobarcodes' marker in any letter case.
                ' A match rejects the split even when confidence passes.
                If blnRejectFile = True Or inBarcodeString.ToLower.Contains("nobarcodes") Then 'Reject this file and move on to the next one
                    ' The reject flags are tested in order, so when several are set, the last
                    ' matching one sets the recorded location.
                    If IRSession.RejectToQA Then
                        ImageSourceURL = QCFolder & "\" & Path.GetFileName(tmpfilename)
                    End If
                    If IRSession.RejectToDest Then
                        ImageSourceURL = MiningProps(_ThreadId).DestinationFolder & "\" & Path.GetFileNameWithoutExtension(tmpfilename) & Path.GetExtension(tmpfilename)
                    End If
                    If IRSession.RejectToSource Then
                        ImageSourceURL = MiningProps(_ThreadId).SourceFolder & "\" & Path.GetFileNameWithoutExtension(tmpfilename) & Path.GetExtension(tmpfilename) & ".rejected"
                    End If
                    ' The rejected split is recorded with status "qc" and the inclusive page count
                    ' of the range, not noofones.
                    ModDB.DBAddDocumentProcessed(ImageSourceURL, CurrentUser.EmailAddress, MiningProps(_ThreadId).DocumentType, outOCR, inThreadDoc.GUIID, (endpage - startpage) + 1, "", "PDFImage", "Split And Saved", "qc")

                    If MiningProps(_ThreadId).TextMining Then
                        ModDB.dbUpdateDocumentOCRMining(outOCR, threadPages(startpage).RegexResults, threadPages(startpage).Confidence, MiningProps(_ThreadId).FileRenameString, "")

                    ElseIf MiningProps(_ThreadId).BarcodeMining Then
                        ModDB.dbUpdateDocumentBarMining(outOCR, threadPages(startpage).Barcodes, threadPages(startpage).Confidence, MiningProps(_ThreadId).FileRenameString, "")
                    End If
                    ModDB.dbUpdateDocumentStatus(outOCR, "qc", FileReason, 0)

                    ' A missing barcode on page 1 gets its own QA reason. Every other rejection is
                    ' reported as low confidence on the start page.
                    If startpage = 1 And inBarcodeString.ToLower.Contains("nobarcodesonpage1") Then
                        Dim Reason As String = "No barcode was found on Page 1"
                        QAFile(inThreadDoc.GUIID, tmpfilename, Reason, 0)
                    Else
                        Dim Reason As String = "Page " & startpage.ToString & " has below confidence scoring (" & threadPages(startpage).Confidence
                        QAFile(inThreadDoc.GUIID, tmpfilename, Reason, 0)

                    End If
                    ' True is returned for rejected splits too, because the document has been
                    ' handed to QA rather than lost.
                    Return True
                End If
                ' Add to destination
                If ReleaseFile(inThreadDoc, tmpfilename, ImageSourceURL, inBarcodeString, outregex, startpage) Then
                    ' The processed record is only written when ReleaseFile succeeds. A failed
                    ' release falls through to return False with no record.
                    ModDB.DBAddDocumentProcessed(ImageSourceURL, CurrentUser.EmailAddress, MiningProps(_ThreadId).DocumentType, outOCR, inThreadDoc.GUIID, noofones, "", "PDFImage", "Split And Saved", "Split")
                    If MiningProps(_ThreadId).TextMining Then
                        ModDB.dbUpdateDocumentOCRMining(outOCR, threadPages(startpage).RegexResults, threadPages(startpage).Confidence, MiningProps(_ThreadId).FileRenameString, "")
                    ElseIf MiningProps(_ThreadId).BarcodeMining Then
                        ModDB.dbUpdateDocumentBarMining(outOCR, threadPages(startpage).Barcodes, threadPages(startpage).Confidence, MiningProps(_ThreadId).FileRenameString, "")
                    End If
                    Return True
                End If
            Else
                NotifyStatus("   Split ignored, no pages found")
                Return True
            End If
            Return False
        Catch ex As System.Exception

            NotifyError("  SavetPDF " & ex.Message)
            Return False
        Finally
            ' All GdPicture objects are disposed here on every exit path, including early returns
            ' and exceptions.
            sdoc.Dispose()
            loadedfile.Dispose()
            gdimage.Dispose()
            gdfile.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' The copy is made only when a backup folder is configured. An empty folder setting skips it
    ''' and still returns True.
    ''' </summary>
    Private Function BackupSourceFile(ByVal inThreadDoc As clsWorkerThread.BatchItems, ByVal inprops As ModuleStartUp.MiningDef) As Boolean
        Try
            Dim baseName As String = Path.GetFileName(inThreadDoc.sourcefile)
            If Not IRSession.BackupFolder = "" Then
                WriteThreadLog("BackupSourceFile:", 4)
                Dim newname = IRSession.BackupFolder & "\" & baseName
                Dim bFName As String = Path.GetFileNameWithoutExtension(newname)
                Dim bFileNameAppendDate As String = String.Empty
                Dim bFileExt As String = String.Empty
                ' A failure to create the folder is logged to the database but not rethrown. The
                ' later File.Copy then fails and the outer Catch returns False.
                If (Not (IO.Directory.Exists(IRSession.BackupFolder))) Then
                    Try
                        IO.Directory.CreateDirectory(IRSession.BackupFolder)
                    Catch ex As Exception
                        ModDB.DBAddException(inThreadDoc.GUIID, "CreateDirectory", "CreateDirectory", "Problem creating backup directory.")
                    End Try

                End If
                ' The time stamp uses a 12-hour clock with milliseconds. For example, invoice.pdf
                ' copied at 2:05:09.123 PM becomes invoice_020509123.pdf.
                bFileNameAppendDate = Format(Now, "hhmmssfff")
                bFName = Path.GetFileNameWithoutExtension(newname)
                bFileExt = Path.GetExtension(newname)
                newname = IRSession.BackupFolder & "\" & bFName & "_" & bFileNameAppendDate & bFileExt
                ' A name clash at the same millisecond is resolved by GetSequFileName before
                ' copying. File.Copy does not overwrite, so an unresolved clash would throw.
                If File.Exists(newname) Then
                    newname = ModCCP.GetSequFileName(newname)
                End If
                File.Copy(inThreadDoc.sourcefile, newname)
                NotifyStatus("   Backup saved to " & Path.GetDirectoryName(newname))

            End If
            Return True
        Catch ex As Exception
            NotifyError("  BackupSourceFile: " & ex.Message)
            ModDB.DBAddException(inThreadDoc.GUIID, "CreateDirectory", "CreateDirectory", "Problem creating backup directory.")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False without touching the file when the session processes a folder. When watchDITC
    ''' is set, deletion is skipped but the method still reports success.
    ''' </summary>
    Private Function DeleteSourceFile(ByVal inThreadDoc As clsWorkerThread.BatchItems) As Boolean
        Try
            WriteThreadLog("DeleteSourceFile:", 3)
            If ModCCP.IRSession.ProcessFolder Then Return False
            Dim baseName As String = Path.GetFileName(inThreadDoc.sourcefile)
            If Not ModCCP.IRSession.watchDITC Then
                ' A source file that is already gone is not an error, and the method still returns
                ' True.
                If File.Exists(inThreadDoc.sourcefile) Then
                    File.Delete(inThreadDoc.sourcefile)
                    NotifyStatus("   Original Removed")
                End If
            Else
                NotifyStatus("   Skipping DeleteSource")
            End If
            ' True signals that deletion was carried out or deliberately skipped. Only the folder
            ' mode and exceptions give False.
            Return True
        Catch ex As Exception
            NotifyError("  DeleteSourceFile: " & ex.Message)
            ModDB.DBAddException(inThreadDoc.GUIID, "DeleteSourceFile", "DeleteSourceFile", "Problem deleting source file." & ex.Message)
            Return False
        End Try
    End Function


End Class
