' Validates and routes documents handled by a worker thread. It picks per-zone OCR text from two
' engines and filters barcode readings by confidence, length and required substring, then decides
' whether a document passes or is rejected and writes PDFs through GdPicture or SautinSoft.
' Per-page state lives in threadPages, indexed from 1, which these methods read and overwrite in
' place; BookmarkSplits and the page-1 checks rely on the Barcodes, Confidence and RegexResults
' that ValidateBarcodeExtractions and GetBestOCRResults leave there. Settings come from
' MiningProps, DocTypeProps and DocTypePropsArray keyed by _ThreadId, and failures go through
' RejectFile, which copies or moves the source according to the session's reject switches.
Imports System.IO
Imports GdPicture14
Imports SautinSoft.Document

Partial Public Class clsWorkerThread

    ''' <summary>
    ''' Builds the output PDF path from the thread's rename and folder templates, loads a workflow
    ''' task set and runs ProcessWorkflows on the item's PDF; a False result sends the source file
    ''' through RejectFile. Exceptions are logged against the item's GUIID and not rethrown, so the
    ''' caller sees no failure from this method.
    ''' </summary>
    Private Sub ThreadProcessAudit(ByRef DITCITEM As BatchItems, doctype As String, intpagecount As Integer)
        Try
            Dim strRejectPath As String = "", strsaveasname As String = ""
            Dim strFolder As String = ""
            Dim outputName As String = ""
            Dim strPDFOutFilename As String = ""
            Dim MultipageTif As Boolean = False
            Dim extractAllPages As Boolean = True
            outputName = GetThreadOutputString(MiningProps(_ThreadId).FileRenameString, "", "", "|", False, "1")

            ' VB Replace compares case-sensitively by default, so each capitalisation of the token
            ' gets its own call. For example, if the template comes back as "%FileName_out" and
            ' the source is C:\in\scan01.tif, outputName becomes "scan01_out".
            outputName = Replace(outputName, "%filename", System.IO.Path.GetFileNameWithoutExtension(DITCITEM.sourcefile))
            outputName = Replace(outputName, "%Filename", System.IO.Path.GetFileNameWithoutExtension(DITCITEM.sourcefile))
            outputName = Replace(outputName, "%FileName", System.IO.Path.GetFileNameWithoutExtension(DITCITEM.sourcefile))

            ' With a folder template set, the PDF goes into a subfolder of DestinationFolder that
            ' is created on demand; with no template it goes straight into DestinationFolder.
            If MiningProps(_ThreadId).FolderString <> "" Then
                strFolder = GetThreadOutputString(MiningProps(_ThreadId).FolderString, "", "", "|", False, "1")
                If Directory.Exists(MiningProps(_ThreadId).DestinationFolder & "\" & strFolder) = False Then
                    Directory.CreateDirectory(MiningProps(_ThreadId).DestinationFolder & "\" & strFolder)
                End If
                strPDFOutFilename = MiningProps(_ThreadId).DestinationFolder & "\" & strFolder & "\" & outputName & ".pdf"

            Else
                strPDFOutFilename = MiningProps(_ThreadId).DestinationFolder & "\" & outputName & ".pdf"
            End If

            ' LastSteps gathers comma-terminated step names as a trail of what has run on this
            ' item; it is ByRef, so the caller sees the addition.
            DITCITEM.LastSteps += "ProcessWorkflow,"

            ' An item that carries its own redacttasks string gets a dataset built from that
            ' string; otherwise the thread's named workflow is loaded from the database.
            If DITCITEM.redacttasks <> "" Then
                workflowDataSet = DBCreateWorkFlowDataset(DITCITEM.redacttasks)
            Else
                workflowDataSet = DBLoadWorkFlowTaskstoDataSet(MiningProps(_ThreadId).WorkflowName)
                NotifyStatus("   Processing Privacy Workflow: " & MiningProps(_ThreadId).WorkflowName)
            End If
            ' Cleared after use, and DITCITEM is ByRef, so any later call with this item falls
            ' back to the thread's named workflow.
            DITCITEM.redacttasks = ""


            ' ProcessWorkflows reads the item's current PDF and writes to the path computed above.
            If Not ProcessWorkflows(DITCITEM, DITCITEM.PDFFile, strPDFOutFilename, doctype, workflowDataSet) Then
                RejectFile(DITCITEM, DITCITEM.sourcefile, strRejectPath, "WorkflowTask Problems")
            End If


        Catch ex As Exception
            DBAddException(DITCITEM.GUIID, "PrivacyAudit", "ThreadProcessAudit", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the page's RegexResults and Confidence with one "|"-terminated entry per usable zone,
    ''' choosing for each zone the text of one of two OCR outputs. Field i (1 to 10) reads entry i-1
    ''' of each per-page source list, so slot 0 of the 11-element arrays stays unused. Zones whose
    ''' zoneLocation is Nothing or has three characters or fewer add nothing, so positions in the
    ''' output follow the usable zones, not the field numbers.
    ''' </summary>
    Private Sub GetBestOCRResults(ByRef infields() As ModuleStartUp.structTextMining, pageid As Integer)

        Try

            Dim numocr(11) As Integer
            Dim docuficonfarray(11) As Integer
            Dim strmaxconf As String
            Dim strocr As String

            Dim strArrTess(11) As String
            Dim strArrLANMERIX(11) As String

            ' Both outputs are reset first so that a repeated call does not append to earlier
            ' results.
            threadPages(pageid).RegexResults = ""
            threadPages(pageid).Confidence = ""

            For i = 1 To 10

                docuficonfarray(i) = ModDB.GetDataKeyInt(threadPages(pageid).LanmeRixConfidence, i - 1)
                strmaxconf = ""
                strocr = 0

                numocr(i) = ModDB.GetDataKeyInt(threadPages(pageid).TesseractConfidence, i - 1)
                strArrLANMERIX(i) = ModDB.GetDataKey(threadPages(pageid).LanmeRixOCR, i - 1, "|")
                strArrTess(i) = ModDB.GetDataKey(threadPages(pageid).TesseractOCR, i - 1, "|")

                If IsNothing(infields(i).zoneLocation) = False Then
                    If infields(i).zoneLocation.Length > 3 Then

                        ' The Tesseract reading is kept unless the other engine scored higher and
                        ' Tesseract scored under 85. Example: other 90, Tesseract 80 gives the
                        ' other text with "90"; other 90, Tesseract 88 keeps Tesseract because 88
                        ' is not under 85; other 70, Tesseract 60 keeps Tesseract because the
                        ' other is not higher.
                        If (docuficonfarray(i) > numocr(i)) And (numocr(i) < 85) Then
                            strmaxconf = strArrLANMERIX(i)
                            strocr = docuficonfarray(i).ToString
                        Else
                            strmaxconf = strArrTess(i)
                            strocr = numocr(i).ToString
                        End If
                        threadPages(pageid).RegexResults += strmaxconf & "|"
                        threadPages(pageid).Confidence += strocr & "|"

                    End If
                End If

            Next

        Catch ex As Exception
            ' On any error both outputs are emptied, so later steps never see a half-built list.
            threadPages(pageid).RegexResults = ""
            threadPages(pageid).Confidence = ""
            NotifyError("GetBestOCRResults" & ex.Message)
        End Try
    End Sub

    Private Sub SetOCRProperties()

    End Sub


    ''' <summary>
    ''' Renders pages startPage to endpage of the item's image file into a new PDF in the temp
    ''' folder named after the GUIID, returning that path through outFile. The multipage source
    ''' stays loaded for the whole loop; each page is selected, cloned, added with JBIG2 compression
    ''' and the clone released at once, so only one page copy is held at a time. PDF/A-1a
    ''' conformance is used when PDFSettings.SaveToPDFA is set.
    ''' </summary>
    Private Function ThreadSaveImagetoPDF(InDocument As BatchItems, NamingScript As String, startPage As Integer, endpage As Integer, ByRef outFile As String) As Boolean

        Dim gdStatus As GdPictureStatus
        Dim gdpdfout As GdPicturePDF, gdimage As GdPictureImaging, gdPDFImage As Integer, gdPageImage As Integer
        Dim i As Integer
        Dim datestr As String, tempstr As String
        Dim PreviousForm As String

        Try

            Dim strGUIDD As String = InDocument.GUIID
            Dim iPageCount As Integer = InDocument.PageCount
            Dim psFileName As String = InDocument.PDFFile
            Dim profilename As String = InDocument.ProfileName

            gdimage = New GdPictureImaging
            Dim strPostImage As String = InDocument.ImageFile
            gdpdfout = New GdPicturePDF
            ' outFile is assigned before any work, so the caller receives the path even when
            ' saving later fails.
            outFile = Temp_Path() & InDocument.GUIID & ".pdf"

            WriteThreadLog("   ThreadSaveImagetoPDF:" & outFile, 3)
            gdpdfout.SetAuthor(CurrentUser.UserName)

            gdpdfout.SetTitle("ImageRamp Enhanced PDF")
            gdpdfout.SetProducer("LanmeRix LLC")

            If PDFSettings.SaveToPDFA = True Then
                gdpdfout.NewPDF(GdPicture14.PdfConformance.PDF_A_1a)
            Else
                gdpdfout.NewPDF()
            End If

            gdPDFImage = gdimage.CreateGdPictureImageFromFile(strPostImage)
            ' Process the image.
            For i = startPage To endpage

                ' GdPicture page numbers start at 1, matching threadPages, which the loop indexes
                ' with the same i.
                gdimage.SelectPage(gdPDFImage, i)
                gdPageImage = gdimage.CreateClonedGdPictureImage(gdPDFImage)
                tempstr = "Page " & i.ToString & " H=" & gdimage.GetHeight(gdPageImage).ToString & ",W=" & gdimage.GetWidth(gdPageImage).ToString
                NotifyProgress("SavetoPDF" & vbCrLf & " page:" & i.ToString)

                gdpdfout.AddImageFromGdPictureImage(gdPageImage, GdPicture14.PdfAdvancedImageCompression.PdfAdvancedImageCompressionJBIG2)
                gdimage.ReleaseGdPictureImage(gdPageImage)

                If threadPages(i).RotationAngle <> 0 Then

                    Dim idx As Integer = gdpdfout.GetPageCount()

                    If threadPages(i).RotationAngle = 90 Then

                    ElseIf threadPages(i).RotationAngle = 180 Then

                    ElseIf threadPages(i).RotationAngle = 270 Then

                    End If

                End If
            Next
            ' All pages are added before the single save, so a failure on any page means no file
            ' is written.
            gdStatus = gdpdfout.SaveToFile(outFile)

            ' The source image handle is released and the imaging object disposed before the
            ' status is checked; the PDF object is closed and disposed afterwards.
            gdimage.ReleaseGdPictureImage(gdPDFImage)
            gdPDFImage = 0

            gdimage.Dispose()
            ' A failed save is reported through NotifyError, and the function then returns False.
            If gdStatus <> GdPicture14.GdPictureStatus.OK Then
                NotifyError("gdSavetoPDF" & gdStatus.ToString())
            End If

            gdpdfout.CloseDocument()
            gdpdfout.Dispose()
            Return gdStatus = GdPicture14.GdPictureStatus.OK

        Catch ex As Exception
            ' gdPDFImage is still 0 if the exception came before the image loaded, so only a
            ' created image is released.
            If gdimage IsNot Nothing Then
                If gdPDFImage <> 0 Then gdimage.ReleaseGdPictureImage(gdPDFImage)
                gdimage.Dispose()
            End If
            If gdpdfout IsNot Nothing Then gdpdfout.Dispose()
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Rebuilds the item's PDF bookmarks from per-page barcodes, optionally deletes pages that
    ''' carry barcodes, saves the result to the temp folder and passes it to ReleaseFile with page
    ''' 1's barcodes, OCR text and confidence. After a successful release the page-1 values are
    ''' stored in the database, as OCR mining when TextMining is on, otherwise as barcode mining
    ''' when BarcodeMining is on. A failed release is only reported through NotifyStatus and the
    ''' function still returns True; False comes only from an exception.
    ''' </summary>
    Private Function BookmarkSplits(inDocument As BatchItems, BookMarkPattern As String) As Boolean

        Dim gdStatus As GdPictureStatus

        Try

            Dim strGUIDD As String = inDocument.GUIID
            Dim iPageCount As Integer = inDocument.PageCount
            Dim psFileName As String = inDocument.PDFFile
            Dim profilename As String = inDocument.ProfileName
            Dim idx As Integer

            Dim gdPDF As New GdPicturePDF
            Dim gdpdfout As GdPicturePDF
            Dim actionID As Integer, bookmarkID As Integer, bookParent As Integer

            gdPDF.LoadFromFile(inDocument.PDFFile, True)
            idx = gdPDF.GetPageCount

            ' Existing bookmarks are removed first, so the outline holds only those created below.
            gdPDF.RemoveBookmarks()
            Dim bookParentStr() As String

            Dim bpage As Integer = 1
            Dim strBook As String = ""
            WriteThreadLog("Bookmarksplits:", 3)

            For i = 1 To idx

                ' A bookmark title is built only on pages that kept accepted barcodes; strBook is
                ' reset at the end of every pass, so a page without barcodes adds no bookmark.
                If threadPages(i).Barcodes <> "" Then
                    strBook = GetThreadOutputString(BookMarkPattern, threadPages(i).Barcodes, threadPages(i).RegexResults, "|", False, "1")

                End If

                Dim okok As Boolean = True
                If strBook <> "" Then
                    If DocTypeProps.SplitIfContains Then
                        ' Both strings are lowered and compared with CompareMethod.Text, so this
                        ' match ignores case, unlike the String.Contains filter in
                        ' ValidateBarcodeExtractions.
                        If InStr(threadPages(i).Barcodes.ToLower, Trim(DocTypeProps.SplitOnCOntainingString).ToLower, CompareMethod.Text) > 0 Then

                            gdPDF.SelectPage(bpage)
                            actionID = gdPDF.NewActionGoTo(GdPicture14.PdfDestinationType.PdfDestinationTypeXYZ, bpage, 0, 0, 0, 0, 1)
                            bookmarkID = gdPDF.NewBookmark(bookParent, strBook)
                            gdPDF.SetBookmarkAction(bookmarkID, actionID)
                        End If
                    Else

                        gdPDF.SelectPage(bpage)
                        ' Only the text before the first "/" becomes the top-level title; for
                        ' example "Section/Sub" gives "Section". Split always returns at least one
                        ' element, so this block runs whenever strBook is non-empty.
                        bookParentStr = strBook.Split("/"c)
                        bookParent = 0
                        If bookParentStr.Length > 0 Then
                            Dim sectionname As String = bookParentStr(0)

                            If DocTypeProps.RemoveSepPage Then
                                ' bpage rises in step with i, so bpage + 1 is the page after the
                                ' barcode page; that is the page meant to remain once barcode
                                ' pages are deleted below.
                                actionID = gdPDF.NewActionGoTo(GdPicture14.PdfDestinationType.PdfDestinationTypeXYZ, bpage + 1, 0, 0, 0, 0, 1)
                            Else
                                actionID = gdPDF.NewActionGoTo(GdPicture14.PdfDestinationType.PdfDestinationTypeXYZ, bpage, 0, 0, 0, 0, 1)
                            End If

                            bookmarkID = gdPDF.NewBookmark(0, sectionname)
                            gdPDF.SetBookmarkAction(bookmarkID, actionID)
                            bookParent = bookmarkID

                        End If

                    End If
                End If
                strBook = ""
                bpage += 1
            Next

            ' Page 1's values are saved because the deletion loop clears Barcodes and Confidence
            ' on every barcode page, page 1 included; they are restored after the loop so
            ' ReleaseFile and the database receive the original page-1 data.
            Dim p1reg As String = threadPages(1).RegexResults
            Dim p1Bar As String = threadPages(1).Barcodes
            Dim p1Con As String = threadPages(1).Confidence

            If DocTypeProps.RemoveSepPage Then
                Dim cnt As Integer = 0
                ' Pages are deleted from the last one backward, so lower page numbers stay valid.
                ' Example: with barcodes on pages 1 and 4 of 5, page 4 is deleted and then page 1,
                ' leaving the original pages 2, 3 and 5.
                For j = idx To 1 Step -1

                    If threadPages(j).Barcodes <> "" Then
                        threadPages(j).Barcodes = ""
                        threadPages(j).BarcodePositions = ""
                        threadPages(j).BarcodeType = ""
                        threadPages(j).Confidence = ""
                        gdPDF.DeletePage(j)
                    End If
                Next
            End If


            threadPages(1).RegexResults = p1reg
            threadPages(1).Barcodes = p1Bar
            threadPages(1).Confidence = p1Con
            Dim tempFilex As String = ""
            Dim bookmarkTemp As String = Temp_Path() & "\" & inDocument.GUIID & ".pdf"
            gdPDF.SaveToFile(bookmarkTemp, True)

            gdPDF.CloseDocument()
            gdPDF.Dispose()

            ' The final argument 1 and the page-1 values tie the release to the first page's data;
            ' the thread pauses 300 ms before the database update.
            If Me.ReleaseFile(inDocument, bookmarkTemp, tempFilex, p1Bar, p1reg, 1) Then
                System.Threading.Thread.Sleep(300)

                ' When both mining modes are on, only the OCR mining update runs.
                If MiningProps(_ThreadId).TextMining Then
                    dbUpdateDocumentOCRMining(inDocument.GUIID, p1reg, p1Con, MiningProps(_ThreadId).FileRenameString, MiningProps(_ThreadId).FolderString)
                ElseIf MiningProps(_ThreadId).BarcodeMining Then
                    dbUpdateDocumentBarMining(inDocument.GUIID, p1Bar, p1Con, MiningProps(_ThreadId).FileRenameString, MiningProps(_ThreadId).FolderString)
                End If

            Else
                NotifyStatus("  Error saving file" & Path.GetFileName(tempFilex))
            End If

            Return True


        Catch ex As Exception

            NotifyError(ex.Message)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Filters each tested page's raw readings through three passes, confidence threshold, then
    ''' length limits, then a required substring, and stores the survivors in Barcodes, Confidence,
    ''' BarcodeType and BarcodePositions. The four All* fields are parallel "|"-separated lists, so
    ''' index i in each refers to the same barcode. Only page 1 is tested unless SplitFiles is on,
    ''' when all pages are. Page-1 rules then decide the result: True accepts the document, False
    ''' rejects it with strMessage set.
    ''' </summary>
    Private Function ValidateBarcodeExtractions(ByRef strMessage As String, Page2Barcodes As String, iPageCount As Integer) As Boolean

        Dim strArr() As String, strArrConf() As String, strArrBarLocations() As String, strArrBarType() As String
        Dim i As Integer
        Dim istart As Integer
        Dim strAllBar As String, strAllConf As String, strAllbarLocations As String, strAllBarType As String

        Try

            Dim validpageneed As Integer = 1
            Dim pageT As Integer = 1

            WriteLog("ValidateBarcodeExtractions:", 3)
            If MiningProps(_ThreadId).SplitFiles Then
                '**************ALL PAGES ARE TESTED FOR BARCODE RULES**********************
                pageT = iPageCount

            End If
            ' This check reads page 1's Barcodes as stored before this call's filtering. With
            ' SplitFiles on, barcodes on any later page let the document pass unless
            ' RejectOnNoFirstPageBardcode is set; otherwise it is rejected and the message lists
            ' page 1's raw readings.
            If threadPages(1).Barcodes = "" Then
                '***********IF NO BARCODES FOUND ON PAGE 1 AND PAGE1 IS NOT REJECTED, THEN REJECT FILE
                If MiningProps(_ThreadId).SplitFiles Then

                    Dim foundp2 As Boolean = False
                    For rr = 2 To iPageCount

                        If threadPages(rr).Barcodes <> "" Then
                            foundp2 = True
                        End If
                    Next

                    If (foundp2 = True) And (DocTypePropsArray(_ThreadId).RejectOnNoFirstPageBardcode = False) Then
                        strMessage = "No barcodes found on Page 1, but others were found. Check your Barcode Settings (Type, Confidence, Min, Max, etc.)"
                        Return True
                    End If

                End If

                strMessage = "No valid barcodes found on Page 1.  Check your Barcode Settings (Type, Confidence, Min, Max, etc.)" & vbCrLf & "  Found: " & threadPages(1).AllBarcodes
                Return False
            End If
            '************************************************************************************
            For validpageneed = 1 To pageT

                strAllBar = threadPages(validpageneed).AllBarcodes
                strAllConf = threadPages(validpageneed).AllConfidence
                strAllbarLocations = threadPages(validpageneed).AllBarcodePositions
                strAllBarType = threadPages(validpageneed).AllBarcodeType

                WriteLog("   Page" & validpageneed.ToString & " Barcodes: " & strAllBar, 2)

                strArr = Split(strAllBar, "|")
                strArrConf = Split(strAllConf, "|")
                strArrBarLocations = Split(strAllbarLocations, "|")
                strArrBarType = Split(strAllBarType, "|")

                Dim straccepbar As String = "", straccepConf As String = "", straccepLoc As String = "", straccepType As String = ""
                Dim CNTconfidence As Integer = 0, CNTminmax As Integer = 0, cntsplit As Integer = 0

                ' CInt throws on a non-numeric confidence entry, and the Catch then turns the
                ' whole call into False.
                For i = 0 To strArrConf.Length - 1
                    If CInt(strArrConf(i)) >= DocTypePropsArray(_ThreadId).Confidencethreshold Then
                        straccepbar += strArr(i) & "|"
                        straccepConf += strArrConf(i) & "|"
                        straccepLoc += strArrBarLocations(i) & "|"
                        straccepType += strArrBarType(i) & "|"
                    Else
                        CNTconfidence += 1
                    End If
                Next
                ' If every reading fails the threshold, the unfiltered lists are restored, so this
                ' pass never empties a page that had readings. Example: threshold 80 and
                ' confidences "40|60" leave nothing accepted and CNTconfidence at 2, so both
                ' readings go on to the length check.
                If (CNTconfidence > 0) And (straccepbar = "") Then
                    straccepbar = threadPages(validpageneed).AllBarcodes
                    straccepConf = threadPages(validpageneed).AllConfidence
                    straccepType = threadPages(validpageneed).AllBarcodeType
                    straccepLoc = threadPages(validpageneed).AllBarcodePositions

                End If
                ' Lists built above end in "|", so splitting gives a trailing empty piece; with
                ' MinLength above 0 that piece fails the length test and is counted in CNTminmax.
                strArr = Split(straccepbar, "|")
                strArrConf = Split(straccepConf, "|")
                strArrBarLocations = Split(straccepLoc, "|")
                strArrBarType = Split(straccepType, "|")

                Dim strminmaxbar As String = "", strminmaxconf As String = "", strminmaxLoc As String = "", strminmaxtype As String = ""

                If straccepbar <> "" Then

                    straccepbar = "" : straccepConf = "" : straccepLoc = "" : straccepType = ""
                    For i = 0 To strArr.Length - 1
                        ' A MaxLength of 0 means no upper limit. Example: "A1|B22|" with MinLength
                        ' 3 and MaxLength 0 keeps "B22" and rejects "A1" and the empty piece, so
                        ' CNTminmax becomes 2.
                        If (strArr(i).Length >= DocTypePropsArray(_ThreadId).MinLength And (DocTypePropsArray(_ThreadId).MaxLength = 0 Or strArr(i).Length <= DocTypePropsArray(_ThreadId).MaxLength)) Then
                            straccepbar += strArr(i) & "|"
                            straccepConf += strArrConf(i) & "|"
                            straccepLoc += strArrBarLocations(i) & "|"
                            straccepType += strArrBarType(i) & "|"
                        Else
                            CNTminmax += 1
                        End If
                    Next

                End If

                If straccepbar <> "" Then
                    ' String.Contains is case-sensitive; every entry without the required text,
                    ' including the trailing empty piece, adds to cntsplit.
                    If DocTypePropsArray(_ThreadId).SplitIfContains And IsNothing(DocTypePropsArray(_ThreadId).SplitOnCOntainingString) = False Then

                        strArr = Split(straccepbar, "|")
                        strArrConf = Split(straccepConf, "|")
                        strArrBarLocations = Split(straccepLoc, "|")
                        strArrBarType = Split(straccepType, "|")
                        straccepbar = "" : straccepConf = "" : straccepLoc = "" : straccepType = ""
                        For i = 0 To strArr.Length - 1
                            If strArr(i).Contains(DocTypePropsArray(_ThreadId).SplitOnCOntainingString) Then

                                straccepbar += strArr(i) & "|"
                                straccepConf += strArrConf(i) & "|"
                                straccepLoc += strArrBarLocations(i) & "|"
                                straccepType += strArrBarType(i) & "|"
                            Else
                                cntsplit = cntsplit + 1
                            End If
                        Next
                    End If
                End If
                WriteLog("   Rejected Barcodes: Confidence(" & CNTconfidence.ToString & ") MinMax(" & CNTminmax.ToString & ") Contains(" & cntsplit.ToString & ")", 2)
                ' These fields are overwritten even when empty, and later checks treat an empty
                ' Barcodes as no barcode on that page.
                threadPages(validpageneed).Barcodes = straccepbar
                threadPages(validpageneed).Confidence = straccepConf
                threadPages(validpageneed).BarcodeType = straccepType
                threadPages(validpageneed).BarcodePositions = straccepLoc
            Next

            ' The checks below apply only when the rename or folder template uses %bar; otherwise
            ' the document passes.
            If InStr(MiningProps(_ThreadId).FileRenameString, "%bar") > 0 Or InStr(MiningProps(_ThreadId).FolderString, "%bar") > 0 Then

                If threadPages(1).Barcodes = "" Then
                    If MiningProps(_ThreadId).SplitFiles Then

                        Dim foundp2 As Boolean = False
                        For rr = 2 To iPageCount

                            If threadPages(rr).Barcodes <> "" Then
                                foundp2 = True
                            End If
                        Next

                        If foundp2 = True Then
                            strMessage = "No barcodes found on Page 1, but others were found. Check your Barcode Settings (Type, Confidence, Min, Max, etc.)"
                            ' Page 1 gets a fixed marker instead of staying empty, so later tests
                            ' for an empty page-1 barcode see a value.
                            threadPages(1).Barcodes = "NoBarcodesFoundOnPage1"
                            Return True
                        End If
                    End If


                    strMessage = "No barcodes found on Page 1.  Check your Barcode Settings (Type, Confidence, Min, Max, etc.)"
                    Return False
                Else

                    ' The checks split page 1's accepted list. Accepted lists end in "|", so a split
                    ' Length is usually one more than the number of barcodes kept.
                    strArr = Split(threadPages(1).Barcodes, "|")
                    ' Because of the trailing piece, ExpectedBarcodeCount 3 with "X|Y|" gives
                    ' Length 3 and is not rejected.
                    If DocTypePropsArray(_ThreadId).FindMultiple And (DocTypePropsArray(_ThreadId).ExpectedBarcodeCount > strArr.Length) Then
                        strMessage = "Not enough Barcodes were found on Page 1"
                        Return False
                    End If


                    ' Either branch rejects when the list splits into one piece or fewer; "X|"
                    ' splits into "X" and "" and fails the second test, while "X|Y|" passes.
                    If DocTypePropsArray(_ThreadId).TwoPagesExpected = True Then
                        '*****************THIS SECTION IS USED FOR COVER SHEET PROCESSING ONLY************************************
                        If (Page2Barcodes = "") And (strArr.Length <= 1) Then
                            strMessage = "Cover Sheet processing - No barcodes found on Page 2"
                            Return False
                        ElseIf strArr.Length <= 1 OrElse strArr(0).Length = 0 OrElse strArr(1).Length = 0 Then
                            strMessage = "Cover Sheet processing - No barcodes found on Page 2"
                            Return False
                        End If


                    End If
                    '******************END OF COVER SHEET SPLITS***********************************************************

                    Return True

                End If
            End If
            Return True

        Catch ex As Exception
            ' The current strMessage is logged with the exception, and the document is treated as
            ' failed.
            DBAddException("exception", strMessage, "ValidateBarcodeExtractions", ex.Message)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Applies the same page-1 rules as the end of ValidateBarcodeExtractions, but to the
    ''' Page1barcodes string passed in, without the confidence, length or substring filters. Counts
    ''' come from splitting Page1barcodes, while barcodes on later pages are read from threadPages.
    ''' </summary>
    Private Function ValidateExtractions(ByRef strMessage As String, Page1barcodes As String, Page2Barcodes As String, iPageCount As Integer) As Boolean

        Dim strArr() As String, strArrConf() As String, strArrBarLocations() As String, strArrBarType() As String
        Dim i As Integer
        Dim strAllBar As String, strAllConf As String, strAllbarLocations As String, strAllBarType As String


        Try

            WriteThreadLog("   ValidateExtractions:", 3)
            strArr = Split(Page1barcodes, "|")

            If Page1barcodes = "" Then
                If MiningProps(_ThreadId).SplitFiles = True Then
                    Dim FoundExistsOnPage2 As Boolean = False
                    For i = 2 To iPageCount
                        If threadPages(i).Barcodes <> "" Then
                            FoundExistsOnPage2 = True
                        End If
                    Next
                    ' The pass clears page 1's stored Barcodes, so later steps see no page-1
                    ' barcode.
                    If (FoundExistsOnPage2 = True And (DocTypePropsArray(_ThreadId).RejectOnNoFirstPageBardcode = False)) Then
                        strMessage = "No barcodes found on Page 1, but others were found. Check your Barcode Settings (Type, Confidence, Min, Max, etc.)"
                        threadPages(1).Barcodes = ""
                        Return True
                    End If
                End If

                ' This tests the stored page-1 Barcodes, not Page1barcodes; with
                ' RejectOnNoFirstPageBardcode off the code falls through to the %bar rules.
                If (threadPages(1).Barcodes = "") And (DocTypePropsArray(_ThreadId).RejectOnNoFirstPageBardcode = True) Then
                    strMessage = "No barcodes found on Page 1.  Check your Barcode Settings (Type, Confidence, Min, Max, etc.)"
                    Return False
                End If
            End If

            If InStr(MiningProps(_ThreadId).FileRenameString, "%bar") > 0 Or InStr(MiningProps(_ThreadId).FolderString, "%bar") > 0 Then

                If Page1barcodes = "" Then
                    If MiningProps(_ThreadId).SplitFiles = True Then
                        Dim FoundExistsOnPage2 As Boolean = False
                        For i = 2 To iPageCount
                            If threadPages(i).Barcodes <> "" Then
                                FoundExistsOnPage2 = True
                            End If
                        Next
                        If FoundExistsOnPage2 = True Then
                            strMessage = "No barcodes found on Page 1, but others were found. Check your Barcode Settings (Type, Confidence, Min, Max, etc.)"
                            threadPages(1).Barcodes = "NoBarcodesFoundOnPage1"
                            Return True
                        End If
                    End If

                    ' With %bar in use and no barcode on any page, there is nothing to name the
                    ' file with, so the document fails.
                    strMessage = "No barcodes found.  Check your Barcode Settings (Type, Confidence, Min, Max, etc.)"
                    Return False
                Else
                    ' strArr was split from Page1barcodes at the top of the method, so the count
                    ' includes any empty piece that the string's format produces.
                    If DocTypePropsArray(_ThreadId).FindMultiple And (DocTypePropsArray(_ThreadId).ExpectedBarcodeCount > strArr.Length) Then
                        strMessage = "Not enough Barcodes found on Page 1"
                        Return False
                    End If

                    '*****************THIS SECTION IS USED FOR COVER SHEET PROCESSING ONLY************************************
                    If DocTypePropsArray(_ThreadId).TwoPagesExpected = True Then
                        If Page2Barcodes = "" And strArr.Length <= 1 Then
                            strMessage = "Cover Sheet processing - No barcodes found on Page 2"
                            Return False
                        ElseIf strArr.Length <= 1 OrElse strArr(0).Length = 0 OrElse strArr(1).Length = 0 Then
                            strMessage = "Cover Sheet processing - No barcodes found on Page 2"
                            Return False
                        End If
                    End If
                    '******************END OF COVER SHEET SPLITS***********************************************************

                    Return True

                End If

            End If

            Return True
        Catch ex As Exception
            DBAddException("xxx", strMessage, "ValidateExtractions", ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Move rejected file to the rejected folder based on the rejected setup
    ''' </summary>
    Private Function RejectFile(ByRef inDoc As BatchItems, infile As String, ByRef strrejectFile As String, strReason As String) As Boolean

        ' Reports the reason, stores it as the document description, then applies each reject
        ' switch that is on, in order: copy to the QC folder, copy to the destination folder, move
        ' back to the source folder. Each target that already exists is replaced by
        ' GetSequFileName's name, and strrejectFile returns the last path used. An IO exception
        ' stops the remaining steps, skips the LastSteps entry and gives False.
        Dim strGUID As String = inDoc.GUIID
        Try

            NotifyError(infile & " - rejected: " & strReason)
            dbUpdateDocumentDescription(strGUID, strReason)

            ' The incoming path is only checked for a clash; every enabled switch below overwrites
            ' it.
            If File.Exists(strrejectFile) Then
                strrejectFile = GetSequFileName(strrejectFile)
            End If
            '---------------------QA copy----------------------------------------------
            If IRSession.RejectToQA Then
                strrejectFile = QCFolder & "\" & Path.GetFileName(infile)
                If File.Exists(strrejectFile) Then
                    strrejectFile = GetSequFileName(strrejectFile)
                End If
                File.Copy(infile, strrejectFile)
            End If
            '------------------------------------export to dest-------------------------
            If IRSession.RejectToDest Then
                strrejectFile = MiningProps(_ThreadId).DestinationFolder & "\" & Path.GetFileName(infile)
                If File.Exists(strrejectFile) Then
                    strrejectFile = GetSequFileName(strrejectFile)
                End If
                File.Copy(infile, strrejectFile)
            End If
            '--------------------export rejected copy back to source with extent of rejected---------------
            If IRSession.RejectToSource Then
                ' ".rejected" is added to the full file name, so "scan01.tif" becomes
                ' "scan01.tif.rejected" in SourceFolder.
                strrejectFile = MiningProps(_ThreadId).SourceFolder & "\" & Path.GetFileName(infile) & ".rejected"
                If File.Exists(strrejectFile) Then
                    strrejectFile = GetSequFileName(strrejectFile)
                End If
                File.Move(infile, strrejectFile)
            End If

            ' This runs even when no switch is on, so the input file is removed in every
            ' successful case.
            If File.Exists(infile) Then
                File.Delete(infile)
            End If

            inDoc.LastSteps += "Rejected,"

            Return True
        Catch ex As Exception
            DBAddException(strGUID, "ReleaseRejected", "RejectFile", ex.Message)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Converts an HTML file to PDF with SautinSoft DocumentCore; errors are only logged, so a
    ''' caller can detect failure only by checking whether outPDF exists.
    ''' </summary>
    Public Sub COnvertHTML2PDF(inFile As String, outPDF As String)
        Try

            SautinSoft.Document.DocumentCore.Serial = "YOUR_SAUTINSOFT_SERIAL"
            Dim dc As DocumentCore = DocumentCore.Load(inFile, New HtmlLoadOptions())
            ' Save the document to PDF format.
            dc.Save(outPDF, New PdfSaveOptions())
        Catch ex As Exception
            DBAddException("12345", "COnvertHTML2PDF", inFile, ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Converts a DOCX file to a plain PDF without PDF/A conformance; the Using block disposes the
    ''' converter on every path, and any exception becomes False.
    ''' </summary>
    Private Function GDPictureConvertDocxtoPDF(inFile As String, outpdf As String) As Boolean
        Try

            Using converter As New GdPictureDocumentConverter
                Dim status As GdPictureStatus
                status = converter.LoadFromFile(inFile, GdPicture14.DocumentFormat.DocumentFormatDOCX)

                ' True means the DOCX loaded and SaveAsPDF reported OK.
                If status = GdPictureStatus.OK Then
                    status = converter.SaveAsPDF(outpdf, GdPicture14.PdfConformance.PDF)
                    Return status = GdPictureStatus.OK
                Else
                    Return False
                End If
            End Using

        Catch ex As Exception
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Loads an image, reports its page count, optionally stamps text on it, and writes a PDF:
    ''' multipage images go through PdfCreateFromMultipageTIFF, single pages through SaveAsPDF. The
    ''' Finally block disposes the imaging object on every path, and the image handle is released on
    ''' both the success path and the error path.
    ''' </summary>
    Function ConvertImage2PDF(inImage As String, OutPDF As String, ByRef outPageCount As Integer) As Boolean

        Dim imageID As Integer, gdStatus As GdPictureStatus, gdimage As GdPictureImaging, PageCount As Integer
        Dim pageHeight As Integer, pageWidth As Integer

        Try

            gdimage = New GdPictureImaging
            gdStatus = GdPictureStatus.OK
            imageID = gdimage.CreateGdPictureImageFromFile(inImage)

            PageCount = gdimage.GetPageCount(imageID)
            ' The count is returned as soon as the image loads, so the caller receives it even
            ' when PDF creation later fails.
            outPageCount = PageCount
            pageHeight = gdimage.GetHeight(imageID)
            pageWidth = gdimage.GetWidth(imageID)

            ' For an unauthorized user, red bold text is drawn at y = 100 and again 150 pixels
            ' above the bottom edge; a 3300-pixel-high image gets the second line at y = 3150.
            If CurrentUser.Authorized = False Then

                Dim Transparency As Integer = 10234
                Dim a As System.Drawing.FontStyle = System.Drawing.FontStyle.Bold
                Dim res As GdPictureStatus = gdimage.DrawText(imageID, "ImageRamp Trial",
                                          50, 100, 50, a, System.Drawing.Color.Red, "Arial", False)
                Dim trialyloc As Integer = gdimage.GetHeight(imageID) - 150
                res = gdimage.DrawText(imageID, "ImageRamp Trial",
                                          50, trialyloc, 50, a, System.Drawing.Color.Red, "Arial", False)
            End If

            If PageCount > 1 Then
                gdStatus = gdimage.PdfCreateFromMultipageTIFF(imageID, OutPDF, False, "temp", "", "", "LanmeRix", "ImageRamp")
            Else
                gdStatus = gdimage.SaveAsPDF(imageID, OutPDF, False, "temp", "", "", "LanmeRix", "ImageRamp")
            End If

            gdimage.ReleaseGdPictureImage(imageID)

            ' The result reflects the status of the PDF creation call.
            If gdStatus = GdPictureStatus.OK Then Return True
            Return False

        Catch ex As Exception

            NotifyError("ConvertImage2PDF" & ex.ToString)
            ' imageID is still 0 if loading threw, so only a loaded image is released.
            If gdimage IsNot Nothing AndAlso imageID <> 0 Then gdimage.ReleaseGdPictureImage(imageID)
            Return False
        Finally
            If gdimage IsNot Nothing Then gdimage.Dispose()
        End Try

    End Function

End Class
