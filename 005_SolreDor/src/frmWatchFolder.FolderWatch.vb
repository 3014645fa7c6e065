' Runs one processing cycle for a watch profile. It loads the profile's settings, gathers files
' from a folder or cloud source, empties the batch folder, then handles up to maxFiles files in
' turn. Each file gets a GUID and a Pending database record, may be previewed, and is converted by
' extension into PDF and TIF form, then mined for barcodes and OCR zones. Confidence results send
' the file to workflows and release, to QA, or to rejection. The form's counters, log box, viewer
' and MiningProps are shared state, and an exception caught by the outer Try ends the whole cycle.
Imports SolreDor.EldaDorLib
Imports SolreDor.DTO
Imports System.IO
Imports System.Threading
Imports GdPicture14

Partial Public Class frmWatchFolder
    Inherits System.Windows.Forms.Form

#Disable Warning IDE1006 ' Naming Styles
#Enable Warning IDE1006 ' Naming Styles
    ''' <summary>
    ''' The Obsolete attribute makes the compiler warn at every call site, but the method still runs
    ''' normally.
    ''' </summary>
    <Obsolete>
    Private Sub WatchFolder(ByVal ProfileName As String, ByVal inWorkflowDataSet As DataSet)


        ' One Try covers the whole cycle, so an unexpected exception on any file stops the
        ' remaining files and is only written to the log at the Catch.
        Try
            ' checkSvcStatus runs once before the profile is loaded and again before each file in
            ' the loop.
            checkSvcStatus()

            Dim dirinfo As IO.DirectoryInfo
            Dim filePath As String
            Dim BatchActiveFiles As New FileItems

            Dim fileItm As FileItem

            Dim i As Integer
            Dim screenfile As String
            Dim workingFile As String
            Dim docType As String
            Dim docTitle As String
            Dim backupFileName As String
            Dim UniqueID As String
            Dim sString = ""
            Dim nImages As Integer = 0
            Dim extractedFile As String

            Dim FullSourceFolder As String
            Dim fileName As String
            Dim fStream As String = ""
            Dim fStreamDocTypeID As String = ""

            Dim sBarcodeConfidence As String
            Dim sPageConfidence As String
            Dim sBarcode As String
            Dim sRegex As String
            Dim sBarcodeType As String

            Dim objPDFDoc As GdPicturePDF
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
            ' Fills the shared MiningProps with this profile's settings; every folder, mining
            ' flag, workflow name and threshold used below comes from it.
            ModDB.LoadProfileDBSettings(ProfileName, MiningProps)

            FullSourceFolder = MiningProps.SourceFolder

            ' A source beginning with "CloudStorage:" is read through the cloud loader, passing
            ' the key that GetDataKey takes from the source string with index 1 and ":" as
            ' separator; any other value is treated as a local folder path.
            If FullSourceFolder.StartsWith("CloudStorage:") Then
                BatchActiveFiles = OpenCloudStorageToCollection(ModDB.GetDataKey(FullSourceFolder, 1, ":"))

            Else
                BatchActiveFiles = OpenFolderToCollection(FullSourceFolder)

            End If

            ' With no files the method returns before the batch folder is cleared or anything is
            ' logged to the form.
            If BatchActiveFiles.Count = 0 Then
                Exit Sub
            End If
            WriteLog("  " & ProfileName & ":  " & BatchActiveFiles.Count.ToString & " files found", 1)
            Application.DoEvents()

            'Clear the batch folder.
            If Directory.Exists(Batch_Path()) Then
                ' Each delete is tried on its own and failures are ignored, so a locked file stays
                ' and the loop goes on.
                For Each fName As String In Directory.GetFiles(Batch_Path())
                    Try
                        File.Delete(fName)
                    Catch ex As Exception
                    End Try
                Next
            End If

            If Not Directory.Exists(Batch_Path()) Then
                Directory.CreateDirectory(Batch_Path())
            End If

            ' An unauthorized session handles at most 3 files per call; with 5 files found,
            ' maxFiles is 3 and files 4 and 5 are not touched in this call.
            If BatchActiveFiles.Count > 3 And Not IRSession.Authorized Then
                maxFiles = 3
                WriteLog("  Trial version restricted to 3 files per cycle  ", 1)
            Else
                maxFiles = BatchActiveFiles.Count
            End If

            ' An empty profile backup folder falls back to the global BackupFolder, and the value
            ' is written back into MiningProps.
            If MiningProps.BackupFolder = "" Then
                MiningProps.BackupFolder = ModuleStartUp.BackupFolder
            End If

            ' WorkflowDataSet is reloaded only when the profile names a workflow; otherwise it
            ' keeps whatever value it already had.
            If Not MiningProps.WorkflowName = "" Then
                WorkflowDataSet = DBLoadWorkFlowTaskstoDataSet(MiningProps.WorkflowName)
            End If


            'Setup Logging
            mvarExceptionCount = 0

            rtbLogging.Text &= ""
            rtbLogging.Text &= "Watching " & ProfileName & ":  " & BatchActiveFiles.Count.ToString & " files found" & vbCrLf

            For i = 1 To maxFiles

                checkSvcStatus()
                ' Snapshot of the exception counter before this file. Comparing against it later
                ' sees only exceptions raised while this file was handled; for example, a start of
                ' 4 and a count of 5 after conversion means this file is rejected.
                Dim fileExceptionStart As Integer = mvarExceptionCount

                ' The tiles are refreshed before each file, so they show the totals left by the
                ' previous file.
                GdViewerWatch.CloseDocument()
                mtQA.Text = "<b><font size=""+8""> " & batchQACount.ToString() & "</font><br/></b>"
                mtProcessed.Text = "<b><font size=""+8""> " & NumDocsProcessed.ToString() & "</font><br/></b>"
                mtExceptions.Text = "<b><font size=""+8""> " & mvarExceptionCount.ToString() & "</font><br/></b>"

                ' filePath may later be replaced by a converted PDF path, while workingFile keeps
                ' the original source path for RejectFile, QAFile and the .completed rename.
                filePath = BatchActiveFiles.Item(i).FullPath

                rtbLogging.Text &= " Processing " & Path.GetFileName(filePath) & vbCrLf

                workingFile = filePath
                docType = GetDocTypeByFile(filePath)


                docTitle = Path.GetFileName(filePath)

                'each file gets a unique ID

                UniqueID = Guid.NewGuid.ToString
                ' ActiveFile is shared state that this loop and the called helpers read for the
                ' current document.
                ActiveFile.UniqueID = UniqueID

                ' Temp file names are built from the GUID, so files in the same cycle never
                ' overwrite each other's TIF or JPEG.
                extractedFile = Temp_Path() & UniqueID & ".tif"
                screenfile = Temp_Path() & UniqueID & ".jpg"
                WriteLog("  Processing " & Path.GetFileName(docTitle), 1)
                nImages = 0
                ' The Pending row is written before any conversion, so every later exception,
                ' mining result or status update can attach to it through UniqueID.
                DBAddDocumentProcessed(filePath, CurrentUser.EmailAddress, ProfileName, UniqueID, "", nImages, MiningProps.WorkflowName, "", "Pending", "Pending")

                sBarcode = ""
                sBarcodeConfidence = ""
                sRegex = ""
                sPageConfidence = ""
                ' Images and the viewer are released before each file so pages from the previous
                ' document do not stay loaded.
                GdPictureDocumentUtilities.ReleaseAllGdPictureImages()
                GdViewerWatch.CloseDocument()
                GdViewerWatch.Clear()


                If BatchActiveFiles.Count - i > 0 Then
                    docTitle = Path.GetFileName(filePath)
                End If

                GdViewerWatch.SilentMode = True
                lblFile.Text = "Processing: " & Path.GetFileName(filePath)
                Application.DoEvents()
                'Add BackupFolder
                backupFileName = MiningProps.BackupFolder & "\" & Path.GetFileName(filePath)
                getBackupFileName(backupFileName)
                ActiveFile.OriginalFile = filePath

                ' With preview on, a file the viewer cannot open is rejected here before any
                ' conversion. With preview off, such a file goes on to the conversion step.
                If Not chkSkipPreview.Checked Then

                    If GdViewerWatch.DisplayFromFile(filePath) <> GdPicture14.GdPictureStatus.OK Then
                        DBAddException(UniqueID, "Viewer", "Display File", "Invalid File Format")
                        RejectFile(UniqueID, workingFile, 0)

                        Continue For
                    End If

                    ' The first page is saved as a JPEG at quality 80 and that JPEG is shown
                    ' instead of the source, so the viewer no longer holds the original file.
                    GdViewerWatch.SaveDocumentToJPEG(screenfile, 80)
                    GdViewerWatch.CloseDocument()


                    GdViewerWatch.DisplayFromFile(screenfile)
                    GdViewerWatch.DisplayFirstPage()
                    GdViewerWatch.SetZoomFitViewer()
                    dbUpdateDocumentLastStep(ActiveFile.UniqueID, "Viewing")
                    Application.DoEvents()
                End If

                Thread.Sleep(100)

                ' docType is cleared so that only the extension branch below sets it; HTML files
                ' leave it empty.
                docType = ""
                ' The extension is upper-cased, so ".pdf" and ".PDF" match the same case. Any
                ' extension not listed leaves nImages at 0 and is rejected at the check after the
                ' Select.
                Select Case Path.GetExtension(filePath).ToUpper
                    Case ".DOCX", ".RTF"
                        docType = "text"
                        rtbLogging.Text = rtbLogging.Text & "   Converting RTF-Docx to PDF" & vbCrLf
                        ' Word and RTF need two steps: first a conversion to PDF, whose path comes
                        ' back in sString, then a conversion to TIF, whose page count becomes
                        ' nImages.
                        If Not IRServices.ConvertRTFDocxtoPDF(filePath, sString) Then
                            DBAddException(UniqueID, "Word Conversion", "ConvertRTFDocxtoPDF", "The File could not be converted to PDF")
                            ' The conversion failed, so filePath has not been reassigned and still
                            ' holds the original source path.
                            RejectFile(UniqueID, filePath, 0)
                            Continue For
                        Else
                            filePath = sString
                        End If
                        rtbLogging.Text = rtbLogging.Text & "   Converting PDF to TIF" & vbCrLf
                        nImages = IRServices.ConvertPDF2TIF(filePath, extractedFile, False, PBarPage, lblPage)

                        If nImages = 0 Then
                            DBAddException(UniqueID, "PDF Document", "ConvertPDF2TIF", "The File could not be converted to TIF")
                            RejectFile(UniqueID, workingFile, 0)
                            Continue For
                        Else
                            ActiveFile.ActiveImage = extractedFile
                        End If

                    Case ".HTML", ".HTM"
                        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
                        IRServices.ConvertHTMLtoPDF(filePath, sString)
                        Me.Cursor = System.Windows.Forms.Cursors.Default
                        filePath = sString
                        rtbLogging.Text = rtbLogging.Text & "   Converting PDF to TIF" & vbCrLf
                        nImages = IRServices.ConvertPDF2TIF(filePath, extractedFile, False, PBarPage, lblPage)
                        If nImages = 0 Then
                            DBAddException(UniqueID, "PDF Document", "ConvertPDF2TIF", "The File could not be converted to TIF")
                            RejectFile(UniqueID, workingFile, 0)
                            Continue For
                        Else
                            ActiveFile.ActiveImage = extractedFile
                        End If
                    ' Images are converted to PDF only; ActiveImage points at the original image,
                    ' and nImages is then set to 1.
                    Case ".TIF", ".TIFF", ".JPG", ".JPEG", ".PNG"
                        docType = "image"
                        ActiveFile.ActiveImage = filePath
                        rtbLogging.Text = rtbLogging.Text & "   Converting Tif to PDF on " & Path.GetFileName(filePath) & vbCrLf
                        If Not IRServices.ConvertImageToPDF(filePath, sString, IRSession.RenderDPI, nImages) Then
                            DBAddException(UniqueID, "Image Conversion", "ConvertImageToPDF", "The File could not be converted to PDF")
                            RejectFile(UniqueID, filePath, 0)
                            Continue For
                        End If
                        filePath = sString
                        nImages = 1
                    Case ".PDF"  ' Any other file type needs to be converted to PDF so that barcodes and the mining text can be found.
                        ' For a PDF, the page count read here is replaced by the count returned
                        ' from the TIF conversion below. filePath stays the original PDF.
                        objPDFDoc = New GdPicturePDF
                        objPDFDoc.LoadFromFile(filePath, False)
                        objPDFDoc.GetStat()
                        docType = GetDocType(objPDFDoc)
                        nImages = objPDFDoc.GetPageCount()

                        objPDFDoc.GetStat()
                        objPDFDoc.CloseDocument()
                        objPDFDoc.Dispose()
                        rtbLogging.Text = rtbLogging.Text & "  Converting PDF to TIF" & vbCrLf
                        nImages = IRServices.ConvertPDF2TIF(filePath, extractedFile, False, PBarPage, lblPage)
                        ActiveFile.ActiveImage = extractedFile

                        If nImages = 0 Then
                            DBAddException(UniqueID, "PDF Document", "ConvertPDF2TIF", "The File could not be converted to TIF")
                            RejectFile(UniqueID, filePath, 0)
                            Continue For
                        End If
                End Select

                ' The catch-all check for files that reached this point with no pages, which
                ' includes unlisted extensions.
                If nImages = 0 Then
                    DBAddException(UniqueID, "Word Document", "ConvertPDF2TIF", "The File could not be converted to TIF")
                    RejectFile(UniqueID, workingFile, 0)
                Else
                    ' Only an exception counted for this file sends it to RejectFile.
                    If mvarExceptionCount = fileExceptionStart Then
                        ' The processed counter goes up before mining, so a file later sent to QA
                        ' or rejected by a workflow is still counted.
                        NumDocsProcessed += 1
                        Application.DoEvents()

                        Dim FileName1 As String = MiningProps.FileRenameString
                        Dim sFolderString As String = MiningProps.FolderString

                        If MiningProps.BarcodeMining Then
                            rtbLogging.Text &= "   Extracting Barcode data" & vbCrLf
                            lblPage.Text = "   Extracting Barcode data"
                            Application.DoEvents()
                            ' Barcodes are read across pages 1 to nImages of the TIF, but only the
                            ' page 1 values are kept for confidence and naming.
                            IRServices.ReadBarcodes(extractedFile, 1, nImages)
                            sBarcodeConfidence = IRServices.PageConfidence(1)
                            sBarcode = IRServices(1)
                            sBarcodeType = IRServices.PageBarcodeType(1)
                            dbUpdateDocumentBarMining(UniqueID, sBarcode, sBarcodeConfidence, FileName1, sFolderString)

                        End If
                        If MiningProps.TextMining Then
                            rtbLogging.Text &= "   Extracting OCR Zone data" & vbCrLf
                            lblPage.Text = "   Extracting OCR Zone data"
                            Application.DoEvents()
                            SetOCRProperties()

                            ' OCR uses the zone locations of Fields 1 to 3. A result of 0 records
                            ' an exception, but the file is not rejected, because the
                            ' exception-count check has already passed.
                            If IRServices.ReadOCRMiningZones(extractedFile, nImages, MiningProps.Fields(1).zoneLocation, MiningProps.Fields(2).zoneLocation, MiningProps.Fields(3).zoneLocation, PBarPage) = 0 Then
                                DBAddException(UniqueID, "OCRZone Mining", "ReadOCRMiningZones", "Extracting OCR Zones resulted in an error.")
                            Else
                                sRegex = IRServices.PageRegexResults(1)
                                sPageConfidence = IRServices.PageConfidence(1)

                                dbUpdateDocumentOCRMining(UniqueID, sRegex, sPageConfidence, FileName1, sFolderString)
                            End If
                        End If

                        ' The destination PDF is named by the GUID, not by the source file name.
                        fStream = MiningProps.DestinationFolder & "\" & UniqueID & ".pdf"

                        ' When any mining is on, chkDocConfidence decides between workflow and
                        ' release on one side and QA on the other. When no mining is on, the Else
                        ' branch skips the confidence gate.
                        If MiningProps.TextMining = True Or MiningProps.BarcodeMining Then
                            If chkDocConfidence(sPageConfidence, sBarcodeConfidence, sRegex, sBarcode, MiningProps.QAConfidence) Then
                                rtbLogging.Text &= "  -Confidence levels OK: " & sPageConfidence & vbCrLf
                                If Not MiningProps.WorkflowName = "" Then
                                    rtbLogging.Text &= "  -Processing Workflows" & vbCrLf

                                    If Not ProcessWorkflows(UniqueID, workingFile, fStream, docType, WorkflowDataSet) Then
                                        RejectFile(UniqueID, workingFile, 0)
                                        Continue For
                                    End If
                                End If

                                If Not WatchReleaseFile(UniqueID, filePath, fStream, sBarcode, sRegex) Then Continue For
                            Else
                                rtbLogging.Text &= "   -Confidence levels Rejected to QA: " & sPageConfidence & vbCrLf
                                Dim stmp As String = ""

                                If MiningProps.TextMining Then
                                    stmp = "Text confidence (" & sPageConfidence & ")"
                                End If
                                If MiningProps.BarcodeMining Then
                                    stmp = stmp & " Barcode Confidence(" & sBarcodeConfidence & ")"
                                End If

                                ' The QA reason joins the enabled parts. For example, with both
                                ' mining types on, page confidence 80, barcode confidence 90 and
                                ' threshold 95, it reads "Text confidence (80) Barcode
                                ' Confidence(90) is below threshold 95".
                                QAFile(UniqueID, workingFile, stmp & " is below threshold " & MiningProps.QAConfidence, 0)
                                Continue For
                            End If
                        Else
                            ' Without mining but with a workflow, the workflow output replaces
                            ' release, and the source is renamed to ".completed" instead of going
                            ' through WatchReleaseFile.
                            If Not MiningProps.WorkflowName = "" Then
                                rtbLogging.Text &= "  -Processing Workflows no Mining" & vbCrLf
                                fStream = MiningProps.DestinationFolder & "\" & UniqueID & ".pdf"
                                If Not ProcessWorkflows(UniqueID, workingFile, fStream, docType, WorkflowDataSet) Then
                                    RejectFile(UniqueID, workingFile, 0)
                                    Continue For
                                End If
                                filePath = fStream

                                ' An existing ".completed" file is deleted first, because
                                ' File.Move throws when the target already exists.
                                If File.Exists(workingFile & ".completed") Then File.Delete(workingFile & ".completed")
                                File.Move(workingFile, workingFile & ".completed")
                            Else
                                rtbLogging.Text &= "  -Releasing File" & vbCrLf
                                If Not WatchReleaseFile(UniqueID, filePath, fStream, sBarcode, sRegex) Then Continue For
                            End If
                        End If
                    Else
                        ' An exception was recorded for this file since the snapshot, so it is
                        ' rejected with no mining or release.
                        RejectFile(UniqueID, workingFile, 0)
                        Continue For
                    End If

                    Application.DoEvents()
                    ' The pause length comes from the session's SleepWait setting and runs after
                    ' each completed file.
                    Thread.Sleep(IRSession.SleepWait)
                    ' Only files that reach this point are marked Completed. Every Continue For
                    ' above leaves the status to RejectFile, QAFile or WatchReleaseFile.
                    dbUpdateDocumentStatus(UniqueID, "Completed", "", 0)


                    ' Images and the viewer are released again after a completed file; files that
                    ' leave through Continue For are released at the start of the next pass.
                    GdPictureDocumentUtilities.ReleaseAllGdPictureImages()
                    GdViewerWatch.CloseDocument()
                    GdViewerWatch.Clear()

                End If

            Next


            ' A final refresh, so the tiles also include the last file handled.
            mtQA.Text = "<b><font size=""+8""> " & batchQACount.ToString() & "</font><br/></b>"
            mtProcessed.Text = "<b><font size=""+8""> " & NumDocsProcessed.ToString() & "</font><br/></b>"
            mtExceptions.Text = "<b><font size=""+8""> " & mvarExceptionCount.ToString() & "</font><br/></b>"
            lblFile.Text = ""

            GdViewerWatch.CloseDocument()
            Application.DoEvents()
            lblPage.Text = "Watching Folders"

            ' The toast and the ExceptionsFound event use batchexceptions, not mvarExceptionCount,
            ' and fire only when that count is above zero. The toast is shown for 3000
            ' milliseconds.
            If batchexceptions > 0 Then
                DevComponents.DotNetBar.ToastNotification.Show(Me, " (" & batchexceptions & ") Exceptions were encountered",
                                                               My.Resources._513_light_bulb, 3000,
                                                               CType(4, DevComponents.DotNetBar.eToastGlowColor), CType(4, DevComponents.DotNetBar.eToastPosition))
                RaiseEvent ExceptionsFound(batchexceptions)
            End If

        Catch ex As Exception
            ' Only the message is kept; the file being handled and the rest of the batch are
            ' dropped for this call.
            WriteLog("WatchFolder" & ex.Message, 1)
        End Try

    End Sub

End Class
