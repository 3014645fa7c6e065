' Handles per-document steps for one worker thread. It builds an output path and runs the privacy
' workflow, and it merges two OCR result sets zone by zone. It also renders image pages into a
' PDF, adds barcode bookmarks and drops separator pages, and filters extracted barcodes against
' the thread's document-type limits. Further steps check that page 1 carries what the naming
' patterns need, reject files, and convert HTML, DOCX and image files to PDF. The methods share
' the threadPages array, indexed by page number from 1, with per-thread settings read through
' MiningProps(_ThreadId) and DocTypePropsArray(_ThreadId). ValidateBarcodeExtractions rebuilds
' each page's Barcodes, Confidence, BarcodeType and BarcodePositions from the All* fields, and
' those are the fields BookmarkSplits and ValidateExtractions read.
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports GdPicture14
Imports Newtonsoft.Json.Linq
Imports SoftekBarcodeNet
Imports System.Data
Imports System.Threading
Imports SautinSoft
Imports Microsoft.VisualBasic.FileIO

Imports SolreDor.Common
Imports Newtonsoft.Json

Imports System.Windows.Forms

Imports System.Drawing.Printing
Imports RestSharp
Imports System.Net.Mail
Imports System.Net.Http
Imports System.Net.Http.Headers

Imports System.Text.Encoding
Imports Microsoft.VisualBasic.CompilerServices
Imports DevComponents.Editors.DateTimeAdv
Imports DevComponents.DotNetBar.Controls
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports SolreDor.clsWorkerThread
Imports GdPicture14.GdPictureImaging
Partial Public Class clsWorkerThread


    ''' <summary>
    ''' Builds the destination PDF path from the thread's rename and folder patterns, chooses the
    ''' workflow task set, and hands the document's PDFFile to ProcessWorkflows; a False result
    ''' sends the item to RejectFile, and any exception is only logged against the document GUID, so
    ''' the caller gets no failure signal.
    ''' </summary>
    Private Sub ThreadProcessAudit(ByRef DITCITEM As clsWorkerThread.BatchItems, ByVal doctype As String, ByVal intpagecount As Integer)
        Try

            Dim inFile As String = ""

            'Rename the file - pakage1761.pdf

            Dim strDocSubFolder As String = ""
            Dim strOutFile As String = ""
            Dim strNewFileName As String = ""


            ' The rename pattern is expanded with empty barcode and regex inputs. VB Replace
            ' compares case-sensitively by default, so three spellings of %filename are replaced
            ' separately and any other casing, such as %FILENAME, stays as literal text. Example:
            ' source C:\in\pakage1761.pdf with pattern "%filename_out" gives "pakage1761_out".
            strNewFileName = GetThreadOutputString(MiningProps(_ThreadId).FileRenameString, "", "", "|", False, "1")


            strNewFileName = Replace(strNewFileName, "%filename", Path.GetFileNameWithoutExtension(DITCITEM.sourcefile))
            strNewFileName = Replace(strNewFileName, "%Filename", Path.GetFileNameWithoutExtension(DITCITEM.sourcefile))
            strNewFileName = Replace(strNewFileName, "%FileName", Path.GetFileNameWithoutExtension(DITCITEM.sourcefile))

            ' With a folder pattern, the expanded subfolder is created under DestinationFolder
            ' before the path is built, so the later write has a directory; without one the file
            ' lands directly in DestinationFolder. The extension is .pdf whatever the source type.
            If MiningProps(_ThreadId).FolderString <> "" Then
                strDocSubFolder = GetThreadOutputString(MiningProps(_ThreadId).FolderString, "", "", "|", False, "1")
                If Not Directory.Exists(MiningProps(_ThreadId).DestinationFolder & "\" & strDocSubFolder) Then
                    Directory.CreateDirectory(MiningProps(_ThreadId).DestinationFolder & "\" & strDocSubFolder)
                End If
                strOutFile = MiningProps(_ThreadId).DestinationFolder & "\" & strDocSubFolder & "\" & strNewFileName & ".pdf"
            Else
                strOutFile = MiningProps(_ThreadId).DestinationFolder & "\" & strNewFileName & ".pdf"
            End If

            ' LastSteps is a comma-terminated trail of the steps this item has passed through.
            DITCITEM.LastSteps += "ProcessWorkflow,"
            ' Tasks attached to the item take precedence over the thread's named workflow. They
            ' are cleared afterwards, and because DITCITEM is ByRef the caller's item no longer
            ' carries them into a later pass. Only the named-workflow branch reports a status
            ' line.
            If DITCITEM.redacttasks <> "" Then
                workflowDataSet = ModDB.DBCreateWorkFlowDataset(DITCITEM.redacttasks)
            Else
                workflowDataSet = ModDB.DBLoadWorkFlowTaskstoDataSet(MiningProps(_ThreadId).WorkflowName)
                NotifyStatus("   Processing Privacy Workflow: " + MiningProps(_ThreadId).WorkflowName)
            End If
            DITCITEM.redacttasks = ""

            ' inFile is still an empty string here, so RejectFile starts without a preset reject
            ' path and builds one from the session reject flags.
            If ProcessWorkflows(DITCITEM, DITCITEM.PDFFile, strOutFile, doctype, workflowDataSet) = False Then
                RejectFile(DITCITEM, DITCITEM.sourcefile, inFile, "WorkflowTask Problems")
            End If
        Catch ex As Exception
            ModDB.DBAddException(DITCITEM.GUIID, "PrivacyAudit", "ThreadProcessAudit", ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' For zones 1 to 10 of one page, picks either the Tesseract result or the second engine's
    ''' result by confidence and appends the chosen text and confidence to the page's RegexResults
    ''' and Confidence as pipe-terminated lists. Zone n reads entry n-1 of each stored list, and
    ''' infields must reach index 10.
    ''' </summary>
    Private Sub GetBestOCRResults(ByRef infields() As structTextMining, pageid As Integer)
        Try

            ' Arrays are sized 0 to 11, but only slots 1 to 10 are filled and read.
            Dim ocrconf() As Integer = New Integer(11) {}
            Dim ADAconf() As Integer = New Integer(11) {}
            Dim useOCRText As String
            Dim useconf As String
            Dim counter As Integer
            Dim ocrtext() As String = New String(11) {}
            Dim adatext() As String = New String(11) {}

            ' Both lists are reset first so they hold only this call's choices; the Catch block
            ' clears them again so a half-built list is not left behind.
            threadPages(pageid).RegexResults = ""
            threadPages(pageid).Confidence = ""
            For counter = 1 To 10
                ADAconf(counter) = GetDataKeyInt(threadPages(pageid).LanmeRixConfidence, counter - 1)
                useOCRText = ""
                ' useconf is a String, so this stores "0"; it is overwritten in either branch
                ' before being appended.
                useconf = 0
                ocrconf(counter) = GetDataKeyInt(threadPages(pageid).TesseractConfidence, counter - 1)
                adatext(counter) = GetDataKey(threadPages(pageid).LanmeRixOCR, counter - 1, "|")
                ocrtext(counter) = GetDataKey(threadPages(pageid).TesseractOCR, counter - 1, "|")
                ' Zones with no location, or a location of three characters or fewer, add nothing,
                ' not even a separator, so list positions follow only the defined zones. Example:
                ' if zones 1 and 3 are defined and zone 2 is not, RegexResults becomes
                ' "text1|text3|".
                If Not IsNothing(infields(counter).zoneLocation) Then
                    If infields(counter).zoneLocation.Length > 3 Then
                        ' Tesseract text is kept unless the LanmeRix confidence is higher and
                        ' Tesseract is below 85. For example, Tesseract 80 and LanmeRix 90 takes
                        ' LanmeRix, while Tesseract 85 and LanmeRix 99 keeps Tesseract. Ties
                        ' always go to Tesseract.
                        If ADAconf(counter) > ocrconf(counter) And ocrconf(counter) < 85 Then
                            useOCRText = adatext(counter)
                            useconf = ADAconf(counter).ToString
                        Else
                            useOCRText = ocrtext(counter)
                            useconf = ocrconf(counter).ToString
                        End If

                        threadPages(pageid).RegexResults += useOCRText + "|"
                        threadPages(pageid).Confidence += useconf + "|"
                    End If
                End If
            Next
        Catch ex As Exception
            threadPages(pageid).RegexResults = ""
            threadPages(pageid).Confidence = ""
            NotifyError("GetBestOCRResults" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' set up the ocr seetings in the dll for the specific doctype
    ''' </summary>
    Private Sub SetOCRProperties()
        Try

        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Opens the document's ImageFile as one multipage GdPicture image and, for each page from
    ''' startPage to endpage, adds a single-page copy to a new PDF. It saves that PDF as the
    ''' document GUID under the temp path. outFile is set to that path before any work, so the
    ''' caller sees it even when the save fails; the return value is True only for an OK save
    ''' status.
    ''' </summary>
    Private Function ThreadSaveImagetoPDF(ByVal InDocument As clsWorkerThread.BatchItems, ByVal NamingScript As String, ByVal startPage As Integer, ByVal endpage As Integer, ByRef outFile As String) As Boolean
        Dim gdpic2 As GdPictureImaging = Nothing
        Dim gdpicp As GdPicturePDF = Nothing
        Dim gdImageID As Integer = 0
        Try
            gdpic2 = New GdPictureImaging()
            Dim gdstat2 As GdPictureStatus
            Dim sourceImage As String

            sourceImage = InDocument.ImageFile

            gdpicp = New GdPicturePDF()
            outFile = Temp_Path() & InDocument.GUIID & ".pdf"

            WriteThreadLog("   ThreadSaveImagetoPDF:" & outFile, 3)

            gdpicp.SetAuthor(CurrentUser.UserName)
            gdpicp.SetTitle("ImageRamp Enhanced PDF")
            gdpicp.SetProducer("LanmeRix LLC")
            ' PDF/A-1a conformance is requested only when the global PDF settings ask for it;
            ' otherwise a plain PDF is started.
            If PDFSettings.SaveToPDFA = True Then
                gdpicp.NewPDF(PdfConformance.PDF_A_1a)
            Else
                gdpicp.NewPDF()
            End If

            ' One image handle covers all pages; SelectPage moves which page the following clone
            ' copies.
            gdImageID = gdpic2.CreateGdPictureImageFromFile(sourceImage)

            For pagecounter = startPage To endpage
                gdpic2.SelectPage(gdImageID, pagecounter)

                ' The clone isolates the selected page for AddImageFromGdPictureImage and is
                ' released straight away, while the source handle stays open for the next page.
                Dim gdpicClonedImageID As Integer = gdpic2.CreateClonedGdPictureImage(gdImageID)
                Dim s As String = ""
                s = "Page " & pagecounter.ToString & " H=" & gdpic2.GetHeight(gdpicClonedImageID).ToString & ",W=" & gdpic2.GetWidth(gdpicClonedImageID).ToString
                NotifyProgress("SavetoPDF" & vbCrLf & " page:" & pagecounter.ToString)
                gdpicp.AddImageFromGdPictureImage(gdpicClonedImageID, PdfAdvancedImageCompression.PdfAdvancedImageCompressionAuto)
                gdpic2.ReleaseGdPictureImage(gdpicClonedImageID)

                If threadPages(pagecounter).RotationAngle <> 0 Then
                    Dim i As Integer = gdpicp.GetPageCount
                    Select Case threadPages(pagecounter).RotationAngle
                        Case 90
                        Case 180
                        Case 270
                    End Select
                End If
            Next

            ' The source handle is released and zeroed before disposal, so the Catch block's
            ' nonzero check does not release it a second time.
            gdstat2 = gdpicp.SaveToFile(outFile)
            gdpic2.ReleaseGdPictureImage(gdImageID)
            gdImageID = 0
            gdpic2.Dispose()
            ' A failed save is reported but the PDF is still closed and disposed before the status
            ' is returned.
            If gdstat2 <> GdPictureStatus.[OK] Then
                NotifyError("gdSavetoPDF" & gdstat2.ToString)
            End If

            gdpicp.CloseDocument()
            gdpicp.Dispose()

            ThreadSaveImagetoPDF = (gdstat2 = GdPictureStatus.OK)

        Catch ex As Exception
            If gdpic2 IsNot Nothing Then
                If gdImageID <> 0 Then
                    gdpic2.ReleaseGdPictureImage(gdImageID)
                End If
                gdpic2.Dispose()
            End If
            If gdpicp IsNot Nothing Then
                gdpicp.Dispose()
            End If
            ThreadSaveImagetoPDF = False
        End Try
    End Function


    ''' <summary>
    ''' Reloads the document's PDFFile and replaces its bookmarks with one per barcode page, titled
    ''' through BookMarkPattern. Separator pages can optionally be deleted. The result is saved as
    ''' the GUID file under the temp path and passed to ReleaseFile with page 1's barcode data, and
    ''' the mining results are then recorded. It returns True unless an exception occurs, even when
    ''' ReleaseFile fails.
    ''' </summary>
    Private Function BookmarkSplits(ByVal inDocument As clsWorkerThread.BatchItems, ByVal BookMarkPattern As String) As Boolean
        Try
            Dim pgCount As Integer
            Dim P1barcodes As String
            Dim P1RegexResults As String
            Dim P1confidence As String
            Dim l As Integer

            Dim gdpicb As New GdPicturePDF()

            gdpicb.LoadFromFile(inDocument.PDFFile, True)

            Dim BarItem As Integer
            Dim BookMarkAction As Integer
            Dim BookmarkParent As Integer
            pgCount = gdpicb.GetPageCount()
            ' Existing bookmarks are removed so the saved file carries only the bookmarks added
            ' below.
            gdpicb.RemoveBookmarks()
            Dim bookMarkNumber As Integer = 1
            Dim barCodeValue As String = ""

            WriteThreadLog("Bookmarksplits:", 3)

            ' pg and bookMarkNumber advance together, so each bookmark targets the page being
            ' inspected.
            For pg As Integer = 1 To pgCount
                ' This code is investigating the properties of each page in the PDF document.
                If threadPages(pg).Barcodes <> "" Then
                    ' The title is derived only for pages with barcodes, and barCodeValue is reset
                    ' at the end of each pass, so a page without barcodes does not reuse the
                    ' previous page's title.
                    barCodeValue = GetThreadOutputString(BookMarkPattern, threadPages(pg).Barcodes, threadPages(pg).RegexResults, "|", False, "1")
                End If

                If barCodeValue <> "" Then
                    ' In contains mode a bookmark is added only when the page's barcode string
                    ' includes SplitOnContainingString, compared after trimming and lowering both
                    ' sides. BookmarkParent is never assigned, so it stays 0, the same top-level
                    ' parent the other branch passes.
                    If DocTypeProps.SplitIfContains Then
                        If InStr(threadPages(pg).Barcodes.ToLower, Trim(DocTypeProps.SplitOnContainingString).ToLower, CompareMethod.Text) > 0 Then
                            gdpicb.SelectPage(bookMarkNumber)
                            BookMarkAction = gdpicb.NewActionGoTo(PdfDestinationType.PdfDestinationTypeFit, bookMarkNumber, 0.0, 0.0, 0.0, 0.0, 1.0)
                            BarItem = gdpicb.NewBookmark(BookmarkParent, barCodeValue)
                            gdpicb.SetBookmarkAction(BarItem, BookMarkAction)
                        End If

                    Else
                        gdpicb.SelectPage(bookMarkNumber)

                        ' The title is the text before the first "/". Example: "INV123/2" gives
                        ' "INV123", and a value with no slash is used whole.
                        Dim a As String() = barCodeValue.Split(New Char() {"/"c})
                        If a.Length > 0 Then
                            Dim bookmarkTitle As String = a(0)
                            ' When separator pages are to be removed, the bookmark targets the
                            ' page number after the separator rather than the separator itself.
                            If DocTypeProps.RemoveSepPage Then
                                BookMarkAction = gdpicb.NewActionGoTo(PdfDestinationType.PdfDestinationTypeFit, bookMarkNumber + 1, 0.0, 0.0, 0.0, 0.0, 1.0)
                            Else
                                BookMarkAction = gdpicb.NewActionGoTo(PdfDestinationType.PdfDestinationTypeFit, bookMarkNumber, 0.0, 0.0, 0.0, 0.0, 1.0)
                            End If

                            BarItem = gdpicb.NewBookmark(0, bookmarkTitle)
                            gdpicb.SetBookmarkAction(BarItem, BookMarkAction)
                        End If
                    End If
                End If
                barCodeValue = ""
                bookMarkNumber += 1
            Next

            ' Page 1's values are saved before separator deletion clears barcode fields and then
            ' restored, so ReleaseFile and the database update still receive page 1's data even if
            ' page 1 was a separator.
            P1RegexResults = threadPages(1).RegexResults
            P1barcodes = threadPages(1).Barcodes
            P1confidence = threadPages(1).Confidence

            'Delete all seperator pages in the page array
            If DocTypeProps.RemoveSepPage Then
                ' Pages are deleted from last to first so removing one does not renumber pages
                ' still to be checked. Example: with separators on pages 2 and 4, deleting 4 first
                ' leaves page 2 at index 2.
                For l = pgCount To 1 Step -1
                    If threadPages(l).Barcodes <> "" Then
                        threadPages(l).Barcodes = ""
                        threadPages(l).BarcodePositions = ""
                        threadPages(l).BarcodeType = ""
                        threadPages(l).Confidence = ""
                        gdpicb.DeletePage(l)
                    End If
                Next
            End If

            threadPages(1).RegexResults = P1RegexResults
            threadPages(1).Barcodes = P1barcodes
            threadPages(1).Confidence = P1confidence

            Dim strrejectMsg As String = ""
            Dim strNewOutFile As String = Temp_Path() & "\" & inDocument.GUIID & ".pdf"
            gdpicb.SaveToFile(strNewOutFile, True)
            gdpicb.CloseDocument()
            gdpicb.Dispose()

            ' TextMining takes precedence over BarcodeMining, so at most one of the two database
            ' updates runs after a successful release.
            If ReleaseFile(inDocument, strNewOutFile, strrejectMsg, P1barcodes, P1RegexResults, 1) = True Then
                System.Threading.Thread.Sleep(300)
                If MiningProps(_ThreadId).TextMining Then
                    ModDB.dbUpdateDocumentOCRMining(inDocument.GUIID, P1RegexResults, P1confidence, MiningProps(_ThreadId).FileRenameString, MiningProps(_ThreadId).FolderString)
                ElseIf MiningProps(_ThreadId).BarcodeMining Then
                    ModDB.dbUpdateDocumentBarMining(inDocument.GUIID, P1barcodes, P1confidence, MiningProps(_ThreadId).FileRenameString, MiningProps(_ThreadId).FolderString)
                End If
            Else
                NotifyStatus("  Error saving file" & Path.GetFileName(strrejectMsg))
            End If

            BookmarkSplits = True

        Catch ex As Exception
            NotifyError(ex.Message)
            BookmarkSplits = False
        End Try
    End Function


    ''' <summary>
    ''' Filters each page's raw barcode lists in three stages, each keeping the four pipe lists
    ''' index-aligned: confidence threshold, minimum and maximum length, then required substring.
    ''' Only page 1 is filtered, or every page up to iPageCount when SplitFiles is on. The survivors
    ''' are written into the page's working fields. When a naming pattern uses %bar, it then applies
    ''' the page-1 count and cover-sheet rules and returns False with strMessage set on failure.
    ''' </summary>
    Private Function ValidateBarcodeExtractions(ByRef strMessage As String, Page2Barcodes As String, iPageCount As Integer) As Boolean
        Try
            Dim newPage1barcodes() As String
            Dim barrptr As Integer = 1
            Dim newbarcodeConf() As String
            Dim newbarcodepositions() As String

            Dim newbarcodes2 As String
            Dim confirmedbarcodes As String
            Dim confirmedConf As String
            Dim confirmedbarcodeType As String
            Dim confirmedbarcodepositions As String

            Dim newbarcodesType() As String
            Dim rejectedConfidence As Integer = 0 'less than minimum threshold
            Dim rejectedMaxMinLen As Integer = 0
            Dim rejectedcontains As Integer = 0

            Dim BarcodeFoundOnAnyPage As Boolean

            Dim MaxPageToProcess As Integer = 1

            WriteLog("ValidateBarcodeExtractions:", 3)

            If MiningProps(_ThreadId).SplitFiles Then
                MaxPageToProcess = iPageCount
            End If

            ' All filtering is skipped when page 1 has no working barcodes on entry, and the
            ' method goes straight to the no-barcode handling at the end.
            If Not threadPages(1).Barcodes = "" Then

                While barrptr <= MaxPageToProcess

                    newbarcodes2 = threadPages(barrptr).AllBarcodes
                    Dim newbarcodeconf2 As String = threadPages(barrptr).AllConfidence
                    Dim newbarcodepositions2 As String = threadPages(barrptr).AllBarcodePositions
                    Dim newbarcodesType2 As String = threadPages(barrptr).AllBarcodeType

                    WriteLog("   Page" & barrptr.ToString & " Barcodes: " & newbarcodes2, 2)

                    ' Entry i of each of the four lists describes the same barcode, so every stage
                    ' must add or drop all four entries together.
                    newPage1barcodes = Split(newbarcodes2, "|")
                    newbarcodeConf = Split(newbarcodeconf2, "|")
                    newbarcodepositions = Split(newbarcodepositions2, "|")
                    newbarcodesType = Split(newbarcodesType2, "|")

                    'validate through the settings
                    confirmedbarcodes = ""
                    confirmedConf = ""
                    confirmedbarcodepositions = ""
                    confirmedbarcodeType = ""
                    rejectedConfidence = 0
                    rejectedMaxMinLen = 0
                    rejectedcontains = 0

                    ' Example: threshold 70 with confidences "90|50" keeps the first barcode and
                    ' counts one confidence rejection.
                    For i As Integer = 0 To newbarcodeConf.Length - 1
                        If CInt(newbarcodeConf(i)) >= DocTypePropsArray(_ThreadId).Confidencethreshold Then
                            confirmedbarcodes += newPage1barcodes(i) & "|"
                            confirmedConf += newbarcodeConf(i) & "|"
                            confirmedbarcodepositions += newbarcodepositions(i) & "|"
                            confirmedbarcodeType += newbarcodesType(i) & "|"
                        Else
                            rejectedConfidence += 1
                        End If
                    Next

                    ' If no barcode reaches the threshold, the full unfiltered lists are restored,
                    ' so the confidence test removes barcodes only when at least one passes it;
                    ' the length and contains tests still run on the restored lists.
                    If rejectedConfidence > 0 And confirmedbarcodes = "" Then
                        'no barcodes make it through the confidence threshold - so keep them if no other test
                        confirmedbarcodes = threadPages(barrptr).AllBarcodes
                        confirmedConf = threadPages(barrptr).AllConfidence
                        confirmedbarcodeType = threadPages(barrptr).AllBarcodeType
                        confirmedbarcodepositions = threadPages(barrptr).AllBarcodePositions
                    End If


                    'take the confirmed list into the barcode string for minlen and maxlen
                    newPage1barcodes = Split(confirmedbarcodes, "|")
                    newbarcodeConf = Split(confirmedConf, "|")
                    newbarcodepositions = Split(confirmedbarcodepositions, "|")
                    newbarcodesType = Split(confirmedbarcodeType, "|")

                    'Test for Max and Min lenths
                    If Not confirmedbarcodes = "" Then
                        confirmedbarcodes = ""
                        confirmedConf = ""
                        confirmedbarcodepositions = ""
                        confirmedbarcodeType = ""
                        For i As Integer = 0 To newPage1barcodes.Length - 1
                            ' A MaxLength of 0 means no upper limit. Example: MinLength 5 and
                            ' MaxLength 8 reject "1234" and "123456789" and keep "123456".
                            If newPage1barcodes(i).Length >= DocTypePropsArray(_ThreadId).MinLength And (DocTypePropsArray(_ThreadId).MaxLength = 0 Or newPage1barcodes(i).Length <= DocTypePropsArray(_ThreadId).MaxLength) Then
                                confirmedbarcodes += newPage1barcodes(i) & "|"
                                confirmedConf += newbarcodeConf(i) & "|"
                                confirmedbarcodepositions += newbarcodepositions(i) & "|"
                                confirmedbarcodeType += newbarcodesType(i) & "|"
                            Else
                                rejectedMaxMinLen += 1
                            End If
                        Next
                    End If

                    'contains
                    If Not confirmedbarcodes = "" And DocTypePropsArray(_ThreadId).SplitIfContains And Not IsNothing(DocTypePropsArray(_ThreadId).SplitOnContainingString) Then
                        newPage1barcodes = Split(confirmedbarcodes, "|")
                        newbarcodeConf = Split(confirmedConf, "|")
                        newbarcodepositions = Split(confirmedbarcodepositions, "|")
                        newbarcodesType = Split(confirmedbarcodeType, "|")
                        confirmedbarcodes = ""
                        confirmedConf = ""
                        confirmedbarcodepositions = ""
                        confirmedbarcodeType = ""
                        For i As Integer = 0 To newPage1barcodes.Length - 1
                            If newPage1barcodes(i).Contains(DocTypePropsArray(_ThreadId).SplitOnContainingString) Then
                                confirmedbarcodes += newPage1barcodes(i) & "|"
                                confirmedConf += newbarcodeConf(i) & "|"
                                confirmedbarcodepositions += newbarcodepositions(i) & "|"
                                confirmedbarcodeType += newbarcodesType(i) & "|"
                            Else
                                rejectedcontains += 1
                            End If
                        Next
                    End If

                    WriteLog("   Rejected Barcodes: Confidence(" & rejectedConfidence.ToString & ") MinMax(" & rejectedMaxMinLen.ToString & ") Contains(" & rejectedcontains.ToString & ")", 2)

                    ' Only the working fields are replaced; the All* fields stay as extracted, so
                    ' the filter can be run again from the same raw data.
                    threadPages(barrptr).Barcodes = confirmedbarcodes
                    threadPages(barrptr).Confidence = confirmedConf
                    threadPages(barrptr).BarcodeType = confirmedbarcodeType
                    threadPages(barrptr).BarcodePositions = confirmedbarcodepositions

                    barrptr += 1

                End While        'For each page in the docs

                ' InStr compares case-sensitively here, so the page-1 rules apply only when a
                ' pattern contains "%bar" in lowercase; otherwise validation passes.
                If InStr(MiningProps(_ThreadId).FileRenameString, "%bar") > 0 Or InStr(MiningProps(_ThreadId).FolderString, "%bar") > 0 Then
                    If Not threadPages(1).Barcodes = "" Then
                        newPage1barcodes = Split(threadPages(1).Barcodes, "|")
                        ' The count includes the trailing empty entry left by the final "|".
                        ' Example: "A|B|" splits into three entries, so an expected count of 3
                        ' passes with two barcodes.
                        If DocTypePropsArray(_ThreadId).FindMultiple And DocTypePropsArray(_ThreadId).ExpectedBarcodeCount > newPage1barcodes.Length Then
                            strMessage = "Not enough Barcodes were found on Page 1"
                            ValidateBarcodeExtractions = False
                            Exit Function
                        End If

                        ' For cover sheets, the first two entries of page 1 must both be
                        ' non-empty. Example: "A|B|" passes, while "A|" yields "A" and an empty
                        ' second entry and fails.
                        If DocTypePropsArray(_ThreadId).TwoPagesExpected Then
                            'Cover Pages - Two valid barcodes on Page 2
                            If Page2Barcodes = "" And newPage1barcodes.Length <= 1 Then
                                strMessage = "Cover Sheet processing - No barcodes found on Page 2"
                                ValidateBarcodeExtractions = False
                                Exit Function
                            Else
                                If newPage1barcodes(0).Length = 0 Or newPage1barcodes(1).Length = 0 Then
                                    strMessage = "Cover Sheet processing - No barcodes found on Page 2"
                                    ValidateBarcodeExtractions = False
                                    Exit Function
                                End If
                            End If
                        End If
                        ValidateBarcodeExtractions = True
                    Else
                        ' When filtering removed every page-1 barcode, a later page with barcodes
                        ' lets the file pass. The placeholder written into page 1 gives the %bar
                        ' naming a value to use.
                        If MiningProps(_ThreadId).SplitFiles Then
                            BarcodeFoundOnAnyPage = False
                            For i As Integer = 2 To iPageCount
                                If Not threadPages(i).Barcodes = "" Then
                                    BarcodeFoundOnAnyPage = True
                                End If
                            Next
                            If BarcodeFoundOnAnyPage Then
                                strMessage = "No barcodes found on Page 1, but others were found. Check your Barcode Settings (Type, Confidence, Min, Max, etc.)"
                                threadPages(1).Barcodes = "NoBarcodesFoundOnPage1"
                                ValidateBarcodeExtractions = True
                            Else
                                strMessage = "No barcodes found on Page 1.  Check your Barcode Settings (Type, Confidence, Min, Max, etc.)"
                                ValidateBarcodeExtractions = False
                            End If
                        Else
                            strMessage = "No barcodes found on Page 1.  Check your Barcode Settings (Type, Confidence, Min, Max, etc.)"
                            ValidateBarcodeExtractions = False
                        End If
                    End If
                Else
                    ValidateBarcodeExtractions = True
                End If

            Else
                ' This path runs when page 1 had nothing before filtering, so later pages were not
                ' filtered in this call and their existing Barcodes are what is checked.
                ' Acceptance needs SplitFiles, a barcode on some later page, and
                ' RejectOnNoFirstPageBardcode turned off.
                If MiningProps(_ThreadId).SplitFiles Then
                    BarcodeFoundOnAnyPage = False
                    For i As Integer = 2 To iPageCount
                        If Not threadPages(i).Barcodes = "" Then
                            BarcodeFoundOnAnyPage = True
                        End If
                    Next
                    If BarcodeFoundOnAnyPage And Not DocTypePropsArray(_ThreadId).RejectOnNoFirstPageBardcode Then
                        strMessage = "No barcodes found on Page 1, but others were found. Check your Barcode Settings (Type, Confidence, Min, Max, etc.)"
                        ValidateBarcodeExtractions = True
                        Exit Function
                    End If
                End If
                ' The failure message lists page 1's raw AllBarcodes so the user can see what was
                ' read before filtering.
                strMessage = "No valid barcodes found on Page 1.  Check your Barcode Settings (Type, Confidence, Min, Max, etc.)" & vbCrLf & "  Found: " & threadPages(1).AllBarcodes
                ValidateBarcodeExtractions = False
            End If

        Catch ex As Exception
            ModDB.DBAddException("exception", strMessage, "ValidateBarcodeExtractions", ex.Message)
            ValidateBarcodeExtractions = False
        End Try
    End Function


    ''' <summary>
    ''' Applies the page-1 acceptance rules to a supplied barcode string without any filtering,
    ''' changing only page 1's Barcodes field. Unlike ValidateBarcodeExtractions, an empty page 1
    ''' can be accepted before the %bar check, and in that case page 1's Barcodes is left blank
    ''' instead of holding a placeholder.
    ''' </summary>
    Private Function ValidateExtractions(ByRef strMessage As String, ByVal Page1barcodes As String, Page2Barcodes As String, iPageCount As Integer) As Boolean

        Try
            Dim newbarcodes() As String
            Dim BarcodeFoundOnAnyPage As Boolean

            WriteThreadLog("   ValidateExtractions:", 3)

            newbarcodes = Split(Page1barcodes, "|")

            If Page1barcodes = "" Then
                If MiningProps(_ThreadId).SplitFiles Then
                    BarcodeFoundOnAnyPage = False
                    For i As Integer = 2 To iPageCount
                        If Not threadPages(i).Barcodes = "" Then
                            BarcodeFoundOnAnyPage = True
                        End If
                    Next
                    If BarcodeFoundOnAnyPage And Not DocTypePropsArray(_ThreadId).RejectOnNoFirstPageBardcode Then
                        strMessage = "No barcodes found on Page 1, but others were found. Check your Barcode Settings (Type, Confidence, Min, Max, etc.)"
                        threadPages(1).Barcodes = ""
                        ValidateExtractions = True
                        Exit Function
                    End If
                End If
                ' This test reads page 1's stored Barcodes, not the Page1barcodes argument, and
                ' rejects only when the document type demands a page-1 barcode; otherwise control
                ' falls through to the %bar rules.
                If threadPages(1).Barcodes = "" And DocTypePropsArray(_ThreadId).RejectOnNoFirstPageBardcode Then
                    strMessage = "No barcodes found on Page 1.  Check your Barcode Settings (Type, Confidence, Min, Max, etc.)"
                    ValidateExtractions = False
                    Exit Function
                End If
            End If

            If InStr(MiningProps(_ThreadId).FileRenameString, "%bar") > 0 Or InStr(MiningProps(_ThreadId).FolderString, "%bar") > 0 Then
                If Page1barcodes = "" Then
                    'No barcodes on Page 1
                    If MiningProps(_ThreadId).SplitFiles Then
                        BarcodeFoundOnAnyPage = False
                        For i As Integer = 2 To iPageCount
                            If Not threadPages(i).Barcodes = "" Then
                                BarcodeFoundOnAnyPage = True
                            End If
                        Next
                        If BarcodeFoundOnAnyPage Then
                            strMessage = "No barcodes found on Page 1, but others were found. Check your Barcode Settings (Type, Confidence, Min, Max, etc.)"
                            ' Under %bar naming, a missing page-1 barcode is replaced with a
                            ' placeholder so the name can still be built when later pages carry
                            ' barcodes.
                            threadPages(1).Barcodes = "NoBarcodesFoundOnPage1"
                            ValidateExtractions = True
                            Exit Function
                        End If
                    End If
                    strMessage = "No barcodes found.  Check your Barcode Settings (Type, Confidence, Min, Max, etc.)"
                    ValidateExtractions = False
                    Exit Function
                Else
                    If DocTypePropsArray(_ThreadId).FindMultiple And DocTypePropsArray(_ThreadId).ExpectedBarcodeCount > newbarcodes.Length Then
                        strMessage = "Not enough Barcodes found on Page 1"
                        ValidateExtractions = False
                        Exit Function
                    End If
                    If DocTypePropsArray(_ThreadId).TwoPagesExpected Then
                        'Cover Pages - Two valid barcodes on Page 2
                        If Page2Barcodes = "" And newbarcodes.Length <= 1 Then
                            strMessage = "Cover Sheet processing - No barcodes found on Page 2"
                            ValidateExtractions = False
                            Exit Function
                        Else
                            ' OrElse stops before index 1 is read when the split produced a single
                            ' entry.
                            If newbarcodes.Length <= 1 OrElse newbarcodes(0).Length = 0 OrElse newbarcodes(1).Length = 0 Then
                                strMessage = "Cover Sheet processing - No barcodes found on Page 2"
                                ValidateExtractions = False
                                Exit Function
                            End If
                        End If

                    End If
                    ValidateExtractions = True
                    Exit Function
                End If
            Else
                ValidateExtractions = True
            End If

        Catch ex As Exception
            ModDB.DBAddException("xxx", strMessage, "ValidateExtractions", ex.Message)
            ValidateExtractions = False
        End Try
    End Function

    ''' <summary>
    ''' Reports and records the reason as the document description, then places the input according
    ''' to the session flags: a copy to the QC folder, a copy to the destination, and a move to the
    ''' source folder with a ".rejected" suffix. Each target that already exists is replaced by a
    ''' sequenced name. strrejectFile comes back holding the last path chosen.
    ''' </summary>
    Private Function RejectFile(ByRef inDoc As clsWorkerThread.BatchItems, ByVal infile As String,
                              ByRef strrejectFile As String, ByVal strReason As String) As Boolean

        Dim thisGUID As String = inDoc.GUIID
        Try

            'Action on Fail - Send to Source Folder.rejected / Save Source file to QA Form / Append Barcode to FileName / Store in SQL
            'QA Form - Indicate "This file was rejected due to: <Reason>" and launch the Audit/SOS Form

            NotifyError(infile & " - rejected: " & strReason)

            dbUpdateDocumentDescription(thisGUID, strReason)

            ' This sequencing of the incoming path only matters when no reject flag is set,
            ' because each flag below overwrites strrejectFile.
            If File.Exists(strrejectFile) Then 'if the destination already has the file - then mode it with a number
                strrejectFile = GetSequFileName(strrejectFile)
            End If

            If IRSession.RejectToQA Then
                strrejectFile = QCFolder & "\" & Path.GetFileName(infile)
                If File.Exists(strrejectFile) Then 'if the destination already has the file - then mode it with a number
                    strrejectFile = GetSequFileName(strrejectFile)
                End If
                ' Both copies run before the move because the move removes the input file; with
                ' all three flags set, the QC and destination copies exist before the
                ' source-folder move.
                File.Copy(infile, strrejectFile)
            End If
            If IRSession.RejectToDest Then
                strrejectFile = MiningProps(_ThreadId).DestinationFolder & "\" & Path.GetFileName(infile)
                If File.Exists(strrejectFile) Then 'if the destination already has the file - then mode it with a number
                    strrejectFile = GetSequFileName(strrejectFile)
                End If
                File.Copy(infile, strrejectFile)
            End If
            If IRSession.RejectToSource Then
                strrejectFile = MiningProps(_ThreadId).SourceFolder & "\" & Path.GetFileName(infile) & ".rejected"
                If File.Exists(strrejectFile) Then 'if the destination already has the file - then mode it with a number
                    strrejectFile = GetSequFileName(strrejectFile)
                End If
                File.Move(infile, strrejectFile)
            End If

            ' A successful run leaves nothing at the input path; with only copy flags, or with no
            ' flag at all, the input is deleted here.
            If File.Exists(infile) Then
                File.Delete(infile)
            End If

            inDoc.LastSteps += "Rejected,"

            RejectFile = True

        Catch ex As Exception
            ModDB.DBAddException(thisGUID, "ReleaseRejected", "RejectFile", ex.Message)
            RejectFile = False
        End Try
    End Function


    ''' <summary>
    ''' Loads an HTML file with the SautinSoft document library and saves it as PDF after setting
    ''' the library serial; errors are logged, and the caller receives no result.
    ''' </summary>
    Public Sub ConvertHTML2PDF(ByVal inFile As String, outPDF As String)
        Try
            Dim number As String = "YOUR_SAUTINSOFT_SERIAL"
            SautinSoft.Document.DocumentCore.Serial = number

            'Open HTML file, convert to PDF and save.
            Dim dc2 As SautinSoft.Document.DocumentCore = SautinSoft.Document.DocumentCore.Load(inFile, New SautinSoft.Document.HtmlLoadOptions())
            dc2.Save(outPDF, New SautinSoft.Document.PdfSaveOptions())

        Catch ex As Exception
            ModDB.DBAddException("12345", "COnvertHTML2PDF", inFile, ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The Using block disposes the converter on every return, including the early False. Success
    ''' needs both the DOCX load and the PDF save to return OK, and PdfConformance.PDF requests a
    ''' plain PDF rather than PDF/A.
    ''' </summary>
    Private Function GDPictureConvertDocxtoPDF(inFile As String, outpdf As String) As Boolean
        Try
            Using gdpicconvert As GdPictureDocumentConverter = New GdPictureDocumentConverter()

                Dim result As GdPictureStatus = gdpicconvert.LoadFromFile(inFile, DocumentFormat.DocumentFormatDOCX)

                If result = GdPictureStatus.OK Then
                    Return gdpicconvert.SaveAsPDF(outpdf, PdfConformance.PDF) = GdPictureStatus.OK
                Else
                    Return False
                End If
            End Using

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads an image file and reports its page count through outPageCount before conversion, so
    ''' the caller has it even if the save fails. Multipage images go through the multipage TIFF
    ''' route and single pages through SaveAsPDF. Finally disposes the imaging object on every path.
    ''' </summary>
    Public Function ConvertImage2PDF(ByVal inImage As String, ByVal OutPDF As String, ByRef outPageCount As Integer) As Boolean
        Dim gdpictemp As New GdPictureImaging()
        Dim i As Integer
        Try
            Dim pgCnt As Integer
            Dim gdStat As GdPictureStatus
            i = gdpictemp.CreateGdPictureImageFromFile(inImage)
            pgCnt = gdpictemp.GetPageCount(i)
            outPageCount = pgCnt

            Dim h As Integer = gdpictemp.GetHeight(i)
            Dim w As Integer = gdpictemp.GetWidth(i)
            ' Unauthorized users get a bold red label drawn twice, 100 pixels from the top and 150
            ' from the bottom. Example: an image 3300 pixels high gets the second label at y 3150.
            If CurrentUser.Authorized = False Then
                Dim fStyle As FontStyle = FontStyle.Bold
                gdpictemp.DrawText(i, "ImageRamp Trial", 50, 100, 50, fStyle, Color.Red, "Arial", False)
                Dim t As Integer = gdpictemp.GetHeight(i) - 150
                gdpictemp.DrawText(i, "ImageRamp Trial", 50, t, 50, fStyle, Color.Red, "Arial", False)
            End If

            If pgCnt > 1 Then
                gdStat = gdpictemp.PdfCreateFromMultipageTIFF(i, OutPDF, False, "temp", "", "", "LanmeRix", "ImageRamp")
            Else
                gdStat = gdpictemp.SaveAsPDF(i, OutPDF, False, "temp", "", "", "LanmeRix", "ImageRamp")
            End If

            gdpictemp.ReleaseGdPictureImage(i)

            If gdStat = GdPictureStatus.OK Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            NotifyError("ConvertImage2PDF" & ex.ToString)
            ' i stays 0 when the image was never created, so release is attempted only for a real
            ' handle.
            If i <> 0 Then gdpictemp.ReleaseGdPictureImage(i)
            Return False
        Finally
            gdpictemp.Dispose()
        End Try
    End Function

End Class
