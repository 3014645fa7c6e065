' Runs the late stages of a document job: a privacy workflow that records completion, a per-field
' choice between two OCR engines' text, PDF building from images, HTML or DOCX, barcode-driven
' bookmarks with optional removal of separator pages, barcode validation against document-type
' settings, and routing of rejected files. Most methods read and write the per-page array
' threadPages and settings indexed by _ThreadId (MiningProps, MiningPropsArray, DocTypeProps,
' DocTypePropsArray). BookmarkSplits reads the Barcodes fields that ValidateBarcodeExtractions
' rewrites, so it sees filtered values when validation runs first. Most failures are caught,
' reported through NotifyError or dbAddException, and turned into False instead of being thrown.
Imports System.IO
Imports SautinSoft.Document
Imports GdPicture14
Imports System.Threading
Partial Public Class clsWorkerThread

    ''' <summary>
    ''' Runs the privacy workflow for one batch item and targets a PDF path under the thread's
    ''' destination folder. DITCITEM is ByRef, so changes to LastSteps, redacttasks and Success
    ''' reach the caller. Success is set to True only on the workflow's success path. Exceptions are
    ''' logged against the GUID and not rethrown.
    ''' </summary>
    Private Sub ThreadProcessAudit(ByRef DITCITEM As BatchItems, ByVal doctype As String, ByVal intpagecount As Integer)
        Try
            Dim strError = ""
            Dim strFolder = ""
            Dim strDestinFile = ""
            ' This first value is always replaced by one of the two branches below, so the
            ' destination depends only on whether FolderString is set.
            strDestinFile = GetThreadOutputString(DITCITEM.sourcefile, "", "", "|", False, "1")

            If MiningProps(_ThreadId).FolderString <> "" Then
                ' FolderString is expanded by GetThreadOutputString with the same arguments used
                ' for the source file, giving a subfolder name under DestinationFolder.
                strFolder = GetThreadOutputString(MiningProps(_ThreadId).FolderString, "", "", "|", False, "1")
                ' Creates the subfolder on first use so the workflow can write into it. Paths are
                ' joined with a literal backslash, so destination D:\Out and folder value Acme
                ' give D:\Out\Acme\<source name>.pdf.
                If Directory.Exists(MiningProps(_ThreadId).DestinationFolder & "\" & strFolder) = False Then

                    Directory.CreateDirectory(MiningProps(_ThreadId).DestinationFolder & "\" & strFolder)
                End If
                strDestinFile = MiningProps(_ThreadId).DestinationFolder & "\" & strFolder & "\" & Path.GetFileNameWithoutExtension(DITCITEM.sourcefile) & ".pdf"
            Else
                strDestinFile = MiningProps(_ThreadId).DestinationFolder & "\" & Path.GetFileNameWithoutExtension(DITCITEM.sourcefile) & ".pdf"
            End If

            ' Appends a step marker to a comma-separated trail. RejectFile adds "Rejected," to the
            ' same trail.
            DITCITEM.LastSteps &= "ProcessWorkflow,"


            ' Tasks carried on the item take precedence over the thread's named workflow. Either
            ' way, the result goes into the shared field workflowDataSet, which is then passed to
            ' ProcessWorkflows.
            If DITCITEM.redacttasks <> "" Then
                workflowDataSet = ModDB.DBCreateWorkFlowDataset(DITCITEM.redacttasks)
            Else
                workflowDataSet = ModDB.DBLoadWorkFlowTaskstoDataSet(MiningProps(_ThreadId).WorkflowName)
                NotifyStatus("   Processing Privacy Workflow: " & MiningProps(_ThreadId).WorkflowName)
            End If
            ' Clears the item's task list after the dataset is built, so a later pass over the
            ' same ByRef item falls back to the named workflow.
            DITCITEM.redacttasks = ""
            ' A False result routes the source file through RejectFile with the reason
            ' "WorkflowTask Problems" instead of marking it complete.
            If Not ProcessWorkflows(DITCITEM, DITCITEM.PDFFile, strDestinFile, doctype, workflowDataSet) Then
                RejectFile(DITCITEM, DITCITEM.sourcefile, strError, "WorkflowTask Problems")
            Else
                ' On success the document row is marked Completed with the page count passed in,
                ' and any .completed marker beside the source file is removed.
                dbUpdateDocumentStatus(DITCITEM.GUIID, "Completed", "Finished Auditing", intpagecount)
                If File.Exists(DITCITEM.sourcefile & ".completed") Then File.Delete(DITCITEM.sourcefile & ".completed")

                Dim MyEmailBody As String = "Hello " & DITCITEM.EmailTo & "<BR></BR>" &
                    "Congratulations, your document " & Path.GetFileName(DITCITEM.infilename) & ", has been captured and processed using MobileBot Capture and the ZenroRenS Services." &
                    " We have performed the workflow tasks you requested using the app." &
                    " <BR><BR>&emsp;<b> TWAIN Direct Scanner:</b>" & DITCITEM.ScannerSelected &
                    " <BR>&emsp;<b> Resolution:</b>" & DITCITEM.ScannerResolution &
                    " <BR>&emsp;<b> Profile:</b>" & MiningProps(_ThreadId).DocumentType &
                    "<BR>&emsp;<b> Privacy Redactions:</b>" & DITCITEM.redacttasks &
                    "<BR><BR>The attached PDF file describes the MobileBot application and administration console, which brings cloud services to your iOS or Android mobile devices."
                DITCITEM.Success = True
                If File.Exists(strDestinFile) Then
                    strDestinFile = GetSequFileName(strDestinFile)
                End If
            End If
        Catch ex As Exception
            ' Any exception is logged against the document GUID and swallowed, so the item is left
            ' as it was at the point of failure.
            dbAddException(DITCITEM.GUIID, "PrivacyAudit", "ThreadProcessAudit", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Merges two OCR engines' per-field text for one page into the pipe-delimited strings
    ''' RegexResults and Confidence, one entry per zoned field. The four source strings come from
    ''' threadPages(pageid) and are split by position with the ModDB helpers. infields is read at
    ''' indexes 1 to 10, and field pos reads entry pos - 1 of each source string. Only fields whose
    ''' zoneLocation is non-null and longer than three characters add an entry, so unzoned positions
    ''' leave no gap: zones on fields 1 and 3 only give "text1|text3|".
    ''' </summary>
    Private Sub GetBestOCRResults(ByRef infields() As structTextMining, ByVal pageid As Integer)
        Try
            Dim TessConfidence(11) As Integer
            Dim LanmeRixConfidence(11) As Integer
            Dim FinalConfidence As String
            Dim FinalOCR As String
            Dim TesseractText(11) As String
            Dim LanmeRixText(11) As String
            ' Both outputs are reset first because the loop only appends; without this, a second
            ' call on the same page would double the entries.
            threadPages(pageid).RegexResults = ""
            threadPages(pageid).Confidence = ""
            For pos = 1 To 10 'each of the searchable field positions
                LanmeRixConfidence(pos) = ModDB.GetDataKeyInt(threadPages(pageid).LanmeRixConfidence, pos - 1)
                FinalOCR = ""
                FinalConfidence = 0
                TessConfidence(pos) = ModDB.GetDataKeyInt(threadPages(pageid).TesseractConfidence, pos - 1)
                LanmeRixText(pos) = ModDB.GetDataKey(threadPages(pageid).LanmeRixOCR, pos - 1, "|")
                TesseractText(pos) = ModDB.GetDataKey(threadPages(pageid).TesseractOCR, pos - 1, "|")
                If Not (IsNothing(infields(pos).zoneLocation)) Then
                    If infields(pos).zoneLocation.Length > 3 Then
                        ' Picks one engine's text per field: the LanmeRix result wins only when
                        ' its confidence is strictly higher and Tesseract scored under 85.
                        ' Otherwise Tesseract wins, ties included. Example: Tesseract 80 and
                        ' LanmeRix 90 gives LanmeRix; Tesseract 90 and LanmeRix 95 gives
                        ' Tesseract.
                        If LanmeRixConfidence(pos) > TessConfidence(pos) And TessConfidence(pos) < 85 Then
                            FinalOCR = LanmeRixText(pos)
                            FinalConfidence = LanmeRixConfidence(pos).ToString
                        Else
                            FinalOCR = TesseractText(pos)
                            FinalConfidence = TessConfidence(pos).ToString
                        End If
                        ' Each chosen value is followed by a pipe, so both strings end with a
                        ' separator, and splitting them on "|" yields an empty last element.
                        threadPages(pageid).RegexResults &= FinalOCR & "|"
                        threadPages(pageid).Confidence &= FinalConfidence & "|"
                    End If
                End If
            Next
        Catch ex As Exception
            ' On error both strings are emptied together, so callers never get a partly built pair
            ' whose entries no longer line up.
            threadPages(pageid).RegexResults = ""
            threadPages(pageid).Confidence = ""
            NotifyError("GetBestOCRResults" & ex.Message)
        End Try
    End Sub
    Private Sub SetOCRProperties()

    End Sub
    ''' <summary>
    ''' Builds a PDF in the temp folder from the item's image file, one JBIG2-compressed page per
    ''' image frame, and returns its path through outFile. Frames 1 through endpage are copied in
    ''' order, and threadPages must have an entry for each of those page numbers. Returns True only
    ''' when the save reports OK.
    ''' </summary>
    Private Function ThreadSaveImagetoPDF(ByVal InDocument As BatchItems, ByVal NamingScript As String, ByVal startPage As Integer, ByVal endpage As Integer, ByRef outFile As String) As Boolean
        Dim hImage As Integer
        Dim mPDF As GdPicturePDF = Nothing
        Dim gdd As GdPictureImaging = Nothing
        Try
            Dim PageStat As GdPictureStatus
            Dim bRes As Boolean
            Dim newImage As Integer
            mPDF = New GdPicturePDF
            Dim AttachmentFile = InDocument.ImageFile

            ' The output name is the item's GUID, so each item gets its own temp PDF name.
            outFile = Temp_Path() & InDocument.GUIID & ".pdf"
            WriteThreadLog("ThreadSaveImagetoPDF:" & outFile, 3)
            gdd = New GdPictureImaging

            ' The results of the metadata setters go into bRes and are not checked, so a failed
            ' setter does not stop the build.
            bRes = mPDF.SetAuthor(CurrentUser.UserName)
            bRes = mPDF.SetTitle("ImageRamp Enhanced PDF")
            bRes = mPDF.SetProducer("LanmeRix LLC")

            ' With SaveToPDFA set, the document is created for PDF/A-1a conformance; otherwise a
            ' plain PDF is started.
            If PDFSettings.SaveToPDFA Then
                bRes = mPDF.NewPDF(PdfConformance.PDF_A_1a)
            Else
                bRes = mPDF.NewPDF()
            End If

            hImage = gdd.CreateGdPictureImageFromFile(AttachmentFile)
            For pgnum As Integer = 1 To endpage
                ' Each frame is selected on the source handle and then cloned. The PDF receives a
                ' single-frame image, and the clone can be released right after it is added while
                ' hImage stays open for the next frame.
                gdd.SelectPage(hImage, pgnum)
                newImage = gdd.CreateClonedGdPictureImage(hImage)
                Dim st = "Page " & pgnum.ToString & " H=" & gdd.GetHeight(newImage).ToString & ",W=" & gdd.GetWidth(newImage).ToString
                NotifyProgress("SavetoPDF" & vbCrLf & " page:" & pgnum.ToString)
                bRes = mPDF.AddImageFromGdPictureImage(newImage, PdfAdvancedImageCompression.PdfAdvancedImageCompressionJBIG2)
                bRes = gdd.ReleaseGdPictureImage(newImage)


                If threadPages(pgnum).RotationAngle <> 0 Then
                    Dim intPages As Integer = mPDF.GetPageCount
                End If
            Next
            PageStat = mPDF.SaveToFile(outFile)
            bRes = gdd.ReleaseGdPictureImage(hImage)
            ' Zeroing the handle after release means the catch block will not release it a second
            ' time if a later step throws.
            hImage = 0
            gdd.Dispose()
            ' A non-zero save status is reported, and the function then returns False.
            If PageStat <> GdPictureStatus.OK Then
                NotifyError("gdSavetoPDF" & PageStat.ToString)
            End If

            mPDF.CloseDocument()
            mPDF.Dispose()
            ' Only the save status decides the result; the bRes values from adding pages are not
            ' consulted.
            Return PageStat = GdPictureStatus.OK
        Catch ex As Exception
            ' The catch releases the source image only if it was created, disposes both objects
            ' that exist, and returns False without reporting the exception.
            If gdd IsNot Nothing Then
                If hImage <> 0 Then gdd.ReleaseGdPictureImage(hImage)
                gdd.Dispose()
            End If
            If mPDF IsNot Nothing Then mPDF.Dispose()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reloads the item's PDF and drops its existing bookmarks. It then adds one bookmark for each
    ''' page whose barcodes expand through BookMarkPattern to non-empty text, and can delete barcode
    ''' pages. It saves to temp, hands the file to ReleaseFile, and records page 1's mined values in
    ''' the database. threadPages must hold data for every page of the loaded PDF, indexed from 1. A
    ''' ReleaseFile failure is reported through NotifyStatus and still returns True; only an
    ''' exception returns False.
    ''' </summary>
    Private Function BookmarkSplits(ByVal inDocument As BatchItems, ByVal BookMarkPattern As String) As Boolean
        Dim bookment As Integer
        Dim destination As Integer
        Dim possearch As Integer
        Try
            Dim mPDF As GdPicturePDF = New GdPicturePDF
            mPDF.LoadFromFile(inDocument.PDFFile, True)
            Dim intpages = mPDF.GetPageCount
            mPDF.RemoveBookmarks()
            ' currpage advances in step with pageNumber, so it always equals the page being
            ' examined.
            Dim currpage As Integer = 1
            Dim codes = ""
            WriteThreadLog("Bookmarksplits:", 3)

            For pageNumber As Integer = 1 To intpages
                If threadPages(pageNumber).Barcodes <> "" Then
                    ' codes is filled only for pages with barcodes and is reset at the end of each
                    ' pass, so a page without barcodes never reuses the previous page's text.
                    codes = GetThreadOutputString(BookMarkPattern, threadPages(pageNumber).Barcodes, threadPages(pageNumber).RegexResults, "|", False, "1")
                End If
                If codes <> "" Then
                    If DocTypeProps.SplitIfContains Then
                        ' In contains mode a bookmark is added only when the page's barcode string
                        ' contains the trimmed configured text, compared without regard to case.
                        ' The bookmark title is the whole expanded text.
                        If InStr(threadPages(pageNumber).Barcodes.ToLower, Trim(DocTypeProps.SplitOnCOntainingString).ToLower, CompareMethod.Text) > 0 Then
                            mPDF.SelectPage(currpage)
                            destination = mPDF.NewActionGoTo(PdfDestinationType.DestinationTypeXYZ, currpage, 0, 0, 0, 0, 1)
                            bookment = mPDF.NewBookmark(possearch, codes)
                            mPDF.SetBookmarkAction(bookment, destination)
                        End If
                    Else
                        mPDF.SelectPage(currpage)
                        ' Otherwise the title is the part of the expanded text before the first
                        ' slash: "INV100/B7" gives "INV100", and text without a slash is used
                        ' whole.
                        Dim strarr() As String = codes.Split("/"c)
                        If strarr.Length > 0 Then
                            Dim s As String = strarr(0)
                            ' When separator pages will be deleted, the bookmark targets the page
                            ' after the barcode page, which is where the retained section starts.
                            If DocTypeProps.RemoveSepPage Then
                                destination = mPDF.NewActionGoTo(PdfDestinationType.DestinationTypeXYZ, currpage + 1, 0, 0, 0, 0, 1)
                            Else
                                destination = mPDF.NewActionGoTo(PdfDestinationType.DestinationTypeXYZ, currpage, 0, 0, 0, 0, 1)
                            End If
                            bookment = mPDF.NewBookmark(0, s)
                            mPDF.SetBookmarkAction(bookment, destination)
                        End If

                    End If

                End If
                codes = ""
                currpage += 1
            Next
            'Remove the barcode sheets
            Dim savedResults = threadPages(1).RegexResults
            Dim savedBarcodes = threadPages(1).Barcodes
            Dim savedconfidence = threadPages(1).Confidence
            If DocTypeProps.RemoveSepPage Then
                ' Deleting from the last page backwards keeps the numbers of pages not yet checked
                ' unchanged. Deleting page 2 of 5 first would move page 5 to position 4 and
                ' misalign it with threadPages.
                For pageNumber As Integer = intpages To 1 Step -1
                    If threadPages(pageNumber).Barcodes <> "" Then
                        threadPages(pageNumber).Barcodes = ""
                        threadPages(pageNumber).BarcodePositions = ""
                        threadPages(pageNumber).BarcodeType = ""
                        threadPages(pageNumber).Confidence = ""
                        mPDF.DeletePage(pageNumber)
                    End If
                Next
            End If
            threadPages(1).RegexResults = savedResults
            threadPages(1).Barcodes = savedBarcodes
            threadPages(1).Confidence = savedconfidence
            Dim toFile = ""
            ' The rebuilt PDF is saved under the GUID in the temp folder, and the GdPicturePDF is
            ' closed and disposed before ReleaseFile takes the file.
            Dim strNewFile = Temp_Path() & "\" & inDocument.GUIID & ".pdf"
            mPDF.SaveToFile(strNewFile, True)
            mPDF.CloseDocument()
            mPDF.Dispose()
            If ReleaseFile(inDocument, strNewFile, toFile, savedBarcodes, savedResults, 1) Then
                ' After a short pause following a successful release, TextMining is checked before
                ' BarcodeMining, so at most one of the two database updates runs, and none if both
                ' are off.
                Thread.Sleep(300)
                If MiningProps(_ThreadId).TextMining Then
                    dbUpdateDocumentOCRMining(inDocument.GUIID, savedResults, savedconfidence, MiningProps(_ThreadId).FileRenameString, MiningProps(_ThreadId).FolderString)
                ElseIf MiningProps(_ThreadId).BarcodeMining Then
                    dbUpdateDocumentBarMining(inDocument.GUIID, savedBarcodes, savedconfidence, MiningProps(_ThreadId).FileRenameString, MiningProps(_ThreadId).FolderString)
                End If
            Else
                NotifyStatus("  Error saving file" & Path.GetFileName(toFile))
            End If

            Return True
        Catch ex As Exception
            NotifyError(ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Filters each page's raw barcode lists (the All* fields) by confidence threshold, then by
    ''' minimum and maximum length, then by a required substring. The survivors are written into the
    ''' page's Barcodes, Confidence, BarcodeType and BarcodePositions, and page 1 is then checked
    ''' against the rename and folder settings. The four lists are pipe-delimited and parallel, with
    ''' entry i of each describing the same barcode. Only page 1 is filtered unless SplitFiles is
    ''' set, in which case pages 1 to iPageCount are. False comes with a reason in strMessage; a
    ''' True result can also carry a warning.
    ''' </summary>
    Private Function ValidateBarcodeExtractions(ByRef strMessage As String, ByVal Page2Barcodes As String, ByVal iPageCount As Integer) As Boolean
        Dim Barcodes() As String
        Try
            Dim Confidences() As String
            Dim BarcodePositions() As String
            Dim BarcodeTypes() As String
            Dim ipg As Integer
            Dim iEndPage As Integer
            ipg = 1
            iEndPage = 1
            WriteLog("ValidateBarcodeExtractions:", 3)
            If MiningPropsArray(_ThreadId).SplitFiles Then
                iEndPage = iPageCount
            End If
            ' This first check uses page 1's Barcodes before filtering. With SplitFiles, a barcode
            ' on any later page lets processing continue unless RejectOnNoFirstPageBardcode is
            ' set.
            If threadPages(1).Barcodes = "" Then ' <--- No Barcodes Found
                If MiningPropsArray(_ThreadId).SplitFiles Then
                    Dim otherbarcodefound As Boolean = False
                    For i = 2 To iPageCount
                        If threadPages(i).Barcodes <> "" Then otherbarcodefound = True
                    Next
                    If otherbarcodefound And DocTypePropsArray(_ThreadId).RejectOnNoFirstPageBardcode = False Then
                        strMessage = "No barcodes found on Page 1, but others were found. Check your Barcode Settings (Type, Confidence, Min, Max, etc.)"
                        Return True
                    End If
                End If
                strMessage = "No valid barcodes found on Page 1.  Check your Barcode Settings (Type, Confidence, Min, Max, etc.)" & vbCrLf & "  Found: " & threadPages(1).AllBarcodes
                Return False
            End If
            For ipg = 1 To iEndPage

                Dim AllBarcodes = threadPages(ipg).AllBarcodes
                Dim AllConfidences = threadPages(ipg).AllConfidence
                Dim AllPositions = threadPages(ipg).AllBarcodePositions
                Dim AllTypes = threadPages(ipg).AllBarcodeType
                WriteLog("   Page" & ipg.ToString & " Barcodes: " & AllBarcodes, 2)
                Barcodes = Split(AllBarcodes, "|")
                Confidences = Split(AllConfidences, "|")
                BarcodePositions = Split(AllPositions, "|")
                BarcodeTypes = Split(AllTypes, "|")

                Dim newBarcodes As String = ""
                Dim newtypes As String = ""
                Dim newConfidence As String = ""
                Dim newPositions As String = ""
                Dim intconfidence = 0
                Dim minmaxReject = 0
                Dim ContainsReject = 0
                ' Each confidence entry must convert with CInt. An empty AllConfidence string
                ' splits into one empty element, CInt throws on it, and the catch returns False.
                For i = 0 To Confidences.Length - 1
                    If CInt(Confidences(i)) >= DocTypePropsArray(_ThreadId).Confidencethreshold Then
                        newBarcodes &= Barcodes(i) & "|"
                        newConfidence &= Confidences(i) & "|"
                        newPositions &= BarcodePositions(i) & "|"
                        newtypes &= BarcodeTypes(i) & "|"
                    Else
                        intconfidence += 1
                    End If
                Next
                'Check to see if there were previous barcodes
                If intconfidence > 0 And newBarcodes = "" Then
                    newBarcodes = threadPages(ipg).AllBarcodes
                    newConfidence = threadPages(ipg).AllConfidence
                    newtypes = threadPages(ipg).AllBarcodeType
                    newPositions = threadPages(ipg).AllBarcodePositions
                End If
                ' Re-splitting rebuilds the parallel arrays from the kept strings. Those strings
                ' end with a pipe, so each split gains a trailing empty element.
                Barcodes = Split(newBarcodes, "|")
                Confidences = Split(newConfidence, "|")
                BarcodePositions = Split(newPositions, "|")
                BarcodeTypes = Split(newtypes, "|")


                If newBarcodes <> "" Then
                    newBarcodes = ""
                    newConfidence = ""
                    newPositions = ""
                    newtypes = ""
                    For i = 0 To Barcodes.Length - 1
                        ' A MaxLength of 0 means no upper limit. With MinLength 3 and MaxLength 0,
                        ' "AB12" is kept and "AB" is dropped. When MinLength is above 0, the
                        ' trailing empty element is also dropped and counted in minmaxReject.
                        If Barcodes(i).Length >= DocTypePropsArray(_ThreadId).MinLength And (DocTypePropsArray(_ThreadId).MaxLength = 0 Or Barcodes(i).Length <= DocTypePropsArray(_ThreadId).MaxLength) Then
                            newBarcodes &= Barcodes(i) & "|"
                            newConfidence &= Confidences(i) & "|"
                            newPositions &= BarcodePositions(i) & "|"
                            newtypes &= BarcodeTypes(i) & "|"
                        Else
                            minmaxReject += 1
                        End If
                    Next
                End If

                'Reject barcodes that do not contain the string requierd for document type (ex. 1=1=4)
                If newBarcodes <> "" Then
                    ' This substring test is case-sensitive, unlike the contains test in
                    ' BookmarkSplits. Barcodes lacking the text are counted in ContainsReject.
                    If DocTypePropsArray(_ThreadId).SplitIfContains And Not IsNothing(DocTypePropsArray(_ThreadId).SplitOnCOntainingString) Then
                        Barcodes = Split(newBarcodes, "|")
                        Confidences = Split(newConfidence, "|")
                        BarcodePositions = Split(newPositions, "|")
                        BarcodeTypes = Split(newtypes, "|")
                        newBarcodes = ""
                        newConfidence = ""
                        newPositions = ""
                        newtypes = ""
                        For i = 0 To Barcodes.Length - 1
                            If Barcodes(i).Contains(DocTypePropsArray(_ThreadId).SplitOnCOntainingString) Then
                                newBarcodes &= Barcodes(i) & "|"
                                newConfidence &= Confidences(i) & "|"
                                newPositions &= BarcodePositions(i) & "|"
                                newtypes &= BarcodeTypes(i) & "|"
                            Else
                                ContainsReject += 1
                            End If
                        Next

                    End If
                End If

                WriteLog("   Rejected Barcodes: Confidence(" & intconfidence.ToString & ") MinMax(" & minmaxReject.ToString & ") Contains(" & ContainsReject.ToString & ")", 2)
                ' Only the working fields are overwritten; the All* fields stay untouched, so
                ' running validation again starts from the same raw data.
                threadPages(ipg).Barcodes = newBarcodes
                threadPages(ipg).Confidence = newConfidence
                threadPages(ipg).BarcodeType = newtypes
                threadPages(ipg).BarcodePositions = newPositions

            Next

            ' The page 1 rules below apply only when the rename or folder string contains "%bar";
            ' otherwise any page 1 result passes.
            If InStr(MiningPropsArray(_ThreadId).FileRenameString, "%bar") > 0 Or InStr(MiningPropsArray(_ThreadId).FolderString, "%bar") > 0 Then
                If threadPages(1).Barcodes = "" Then
                    If MiningPropsArray(_ThreadId).SplitFiles Then
                        Dim otherbarcodefound As Boolean = False
                        For i = 2 To iPageCount
                            If threadPages(i).Barcodes <> "" Then otherbarcodefound = True
                        Next
                        If otherbarcodefound Then
                            strMessage = "No barcodes found on Page 1, but others were found. Check your Barcode Settings (Type, Confidence, Min, Max, etc.)"
                            ' Page 1 is given this marker text, so its Barcodes is no longer empty
                            ' for later steps that test it.
                            threadPages(1).Barcodes = "NoBarcodesFoundOnPage1"
                            Return True
                        End If
                    End If
                    strMessage = "No barcodes found on Page 1.  Check your Barcode Settings (Type, Confidence, Min, Max, etc.)"
                    Return False
                End If
                Barcodes = Split(threadPages(1).Barcodes, "|")
                ' Page 1's kept list ends with a pipe, so the element count compared with
                ' ExpectedBarcodeCount includes one trailing empty element: "A|B|" gives three.
                If DocTypePropsArray(_ThreadId).FindMultiple And DocTypePropsArray(_ThreadId).ExpectedBarcodeCount > Barcodes.Length Then
                    strMessage = "Not enough Barcodes were found on Page 1"
                    Return False
                End If
                ' With TwoPagesExpected, success needs at least two elements on page 1 with the
                ' first two non-empty. Every failing case here reports the cover-sheet message.
                If DocTypePropsArray(_ThreadId).TwoPagesExpected Then
                    If Page2Barcodes = "" And Barcodes.Length <= 1 Then
                        strMessage = "Cover Sheet processing - No barcodes found on Page 2"
                        Return False
                    Else
                        If Barcodes.Length <= 1 OrElse Barcodes(0).Length = 0 OrElse Barcodes(1).Length = 0 Then
                            strMessage = "Cover Sheet processing - No barcodes found on Page 2"
                            Return False
                        End If
                    End If

                End If
                Return True
            End If
            Return True
        Catch ex As Exception
            dbAddException("exception", strMessage, "ValidateBarcodeExtractions", ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Applies the same page 1 rules as ValidateBarcodeExtractions to a barcode string passed in by
    ''' the caller. It does no filtering and rewrites no page lists, except that it may set page 1's
    ''' Barcodes to a marker. Page1barcodes is split on pipes to count entries, and False comes with
    ''' a reason in strMessage.
    ''' </summary>
    Private Function ValidateExtractions(ByRef strMessage As String, ByVal Page1barcodes As String, ByVal Page2Barcodes As String, ByVal iPageCount As Integer) As Boolean
        Try
            WriteThreadLog("ValidateExtractions:", 3)
            Dim Barcodes() As String = Split(Page1barcodes, "|")
            If Page1barcodes = "" Then ' <--- No Barcodes Found
                If MiningPropsArray(_ThreadId).SplitFiles Then
                    Dim otherbarcodefound As Boolean = False
                    For i = 2 To iPageCount
                        If threadPages(i).Barcodes <> "" Then otherbarcodefound = True
                    Next
                    If otherbarcodefound And DocTypePropsArray(_ThreadId).RejectOnNoFirstPageBardcode = False Then
                        strMessage = "No barcodes found on Page 1, but others were found. Check your Barcode Settings (Type, Confidence, Min, Max, etc.)"
                        threadPages(1).Barcodes = "NoBarcodesFoundOnPage1"
                        Return True
                    End If
                End If
                strMessage = "No barcodes found on Page 1.  Check your Barcode Settings (Type, Confidence, Min, Max, etc.)"
                Return False
            End If
            ' An empty Page1barcodes has already returned above, so from here only the count rule
            ' and the two-page rule can fail.
            If InStr(MiningPropsArray(_ThreadId).FileRenameString, "%bar") > 0 Or InStr(MiningPropsArray(_ThreadId).FolderString, "%bar") > 0 Then
                If Page1barcodes = "" Then
                    If MiningPropsArray(_ThreadId).SplitFiles Then
                        Dim otherbarcodefound As Boolean = False
                        For i = 2 To iPageCount
                            If threadPages(i).Barcodes <> "" Then otherbarcodefound = True
                        Next
                        If otherbarcodefound Then
                            strMessage = "No barcodes found on Page 1, but others were found. Check your Barcode Settings (Type, Confidence, Min, Max, etc.)"
                            threadPages(1).Barcodes = "NoBarcodesFoundOnPage1"
                            Return True
                        End If
                    End If
                    strMessage = "No barcodes found on Page 1.  Check your Barcode Settings (Type, Confidence, Min, Max, etc.)"
                    Return False
                End If
                If DocTypePropsArray(_ThreadId).FindMultiple And DocTypePropsArray(_ThreadId).ExpectedBarcodeCount > Barcodes.Length Then
                    strMessage = "Not enough Barcodes found on Page 1"
                    Return False
                End If
                If DocTypePropsArray(_ThreadId).TwoPagesExpected Then
                    If Page2Barcodes = "" And Barcodes.Length <= 1 Then
                        strMessage = "Cover Sheet processing - No barcodes found on Page 2"
                        Return False
                    Else
                        If Barcodes.Length <= 1 OrElse Barcodes(0).Length = 0 OrElse Barcodes(1).Length = 0 Then
                            strMessage = "Cover Sheet processing - No barcodes found on Page 2"
                            Return False
                        End If
                    End If

                End If
                Return True
            End If
            Return True
        Catch ex As Exception
            dbAddException("xxx", strMessage, "ValidateExtractions", ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Records the reason on the document, copies the source file to each enabled target, and
    ''' finally moves or deletes it, so after a normal return infile no longer exists. strrejectFile
    ''' is ByRef and ends as the last target path used. A target gets a sequenced name from
    ''' GetSequFileName when its plain name is taken. An exception is logged and gives False,
    ''' possibly after some copies were made.
    ''' </summary>
    Private Function RejectFile(ByRef inDoc As BatchItems, ByVal infile As String, ByRef strrejectFile As String, ByVal strReason As String) As Boolean
        Dim strGUID = inDoc.GUIID
        Try
            NotifyError(infile & " - rejected: " & strReason)
            dbUpdateDocumentDescription(strGUID, strReason)
            If File.Exists(strrejectFile) Then
                strrejectFile = GetSequFileName(strrejectFile)
            End If

            ' The QA and destination targets are independent copies, so both can be enabled at
            ' once.
            If IRSession.RejectToQA Then
                strrejectFile = QCFolder & "\" & Path.GetFileName(infile)
                If File.Exists(strrejectFile) Then
                    strrejectFile = GetSequFileName(strrejectFile)
                End If
                File.Copy(infile, strrejectFile)
            End If
            If IRSession.RejectToDest Then
                strrejectFile = MiningProps(_ThreadId).DestinationFolder & "\" & Path.GetFileName(infile)
                If File.Exists(strrejectFile) Then
                    strrejectFile = GetSequFileName(strrejectFile)
                End If
                File.Copy(infile, strrejectFile)
            End If
            ' The move to the source folder with a .rejected suffix comes after the copies,
            ' because it removes the file they read from.
            If IRSession.RejectToSource Then
                strrejectFile = MiningProps(_ThreadId).SourceFolder & "\" & Path.GetFileName(infile) & ".rejected"
                If File.Exists(strrejectFile) Then
                    strrejectFile = GetSequFileName(strrejectFile)
                End If
                System.IO.File.Move(infile, strrejectFile)
            End If
            ' When no move happened, the source is deleted, so after a normal return the file no
            ' longer exists under its original name.
            If File.Exists(infile) Then File.Delete(infile)
            inDoc.LastSteps &= "Rejected,"
            Return True
        Catch ex As Exception
            dbAddException(strGUID, "ReleaseRejected", "RejectFile", ex.Message)
            RejectFile = False
        End Try
    End Function

    ''' <summary>
    ''' Loads an HTML file with the SautinSoft DocumentCore library and saves it as PDF at outPDF,
    ''' setting the serial on each call before loading. Errors are logged through dbAddException and
    ''' not returned, so a caller learns of failure only by checking for the output file.
    ''' </summary>
    Public Sub COnvertHTML2PDF(ByVal inFile As String, ByVal outPDF As String)
        Try
            DocumentCore.Serial = "YOUR-SAUTINSOFT-SERIAL"

            Dim document = DocumentCore.Load(inFile, New HtmlLoadOptions())
            document.Save(outPDF, New PdfSaveOptions())
        Catch ex As Exception
            dbAddException("12345", "COnvertHTML2PDF", inFile, ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Converts a DOCX file to PDF with the GdPicture document converter; True requires a clean
    ''' load and save, and an exception becomes False without logging.
    ''' </summary>
    Private Function GDPictureConvertDocxtoPDF(ByVal inFile As String, ByVal outpdf As String) As Boolean
        Try
            Using gpdc As New GdPictureDocumentConverter()
                Dim status As GdPictureStatus = gpdc.LoadFromFile(inFile, DocumentFormat.DocumentFormatDOCX)
                ' True needs both the load and SaveAsPDF to report OK. Using disposes the
                ' converter on every return path.
                If (status = GdPictureStatus.OK) Then
                    'Save the document in PDF 
                    Return gpdc.SaveAsPDF(outpdf) = GdPictureStatus.OK
                End If
                Return False
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Converts an image file to PDF, taking the multipage TIFF route when the image reports more
    ''' than one page and a single-image save otherwise. outPageCount is set before conversion, so
    ''' the caller gets the count even when the save fails. gdD is disposed in Finally on every
    ''' path.
    ''' </summary>
    Public Function ConvertImage2PDF(ByVal inImage As String, OutPDF As String, ByRef outPageCount As Integer) As Boolean
        Dim gdD As GdPicture14.GdPictureImaging = New GdPictureImaging
        Dim imageID As Integer
        Try

            Dim PageCount As Integer
            Dim gdStat As GdPictureStatus
            imageID = gdD.CreateGdPictureImageFromFile(inImage)
            PageCount = gdD.GetPageCount(imageID)
            outPageCount = PageCount
            Dim imHeight As Integer = gdD.GetHeight(imageID)
            Dim imWidth As Integer = gdD.GetWidth(imageID)
            If PageCount > 1 Then
                gdStat = gdD.PdfCreateFromMultipageTIFF(imageID, OutPDF, False, "temp", "", "", "LanmeRix", "ImageRamp")
            Else
                gdStat = gdD.SaveAsPDF(imageID, OutPDF, False, "temp", "", "", "LanmeRix", "ImageRamp")
            End If

            ' The image is released before the status test, so the handle is freed whether or not
            ' the save succeeded.
            gdD.ReleaseGdPictureImage(imageID)
            If gdStat = GdPictureStatus.OK Then
                Return True
            Else
                Return False
            End If


        Catch ex As Exception
            NotifyError("ConvertImage2PDF" & ex.ToString)
            ' The handle is released only if the image was created; a failure inside
            ' CreateGdPictureImageFromFile leaves imageID at 0.
            If imageID <> 0 Then gdD.ReleaseGdPictureImage(imageID)
            Return False
        Finally
            gdD.Dispose()
        End Try

    End Function
End Class
