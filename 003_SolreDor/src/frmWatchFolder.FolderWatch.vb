' Runs one polling cycle for a watch profile. It loads the profile's settings into MiningProps and
' lists the source folder, which may be a local folder or a cloud provider. It empties the batch
' folder and then takes each file in turn through preview, conversion to PDF and TIF, optional
' barcode and OCR-zone mining, a confidence check, workflows and release. Each file gets a new
' GUID that links its database record, its temporary images and its output PDF. Any failure sends
' the file to RejectFile or QAFile and moves on to the next file, and the on-screen counters and
' exception toast are updated at the end.
Imports System.Drawing.Printing
Imports System.IO
Imports System.Threading
Imports GdPicture14


Partial Public Class frmWatchFolder
    Inherits System.Windows.Forms.Form
#Disable Warning IDE1006 ' Naming Styles
#Disable Warning BC40050 ' Unused 'Public' event
#Enable Warning IDE1006 ' Naming Styles
#Enable Warning BC40050 ' Unused 'Public' event

    ''' <summary>
    ''' Marked Obsolete, so any call to WatchFolder gives a compiler warning. The whole cycle runs
    ''' on the UI thread and uses Application.DoEvents to keep the form responsive.
    ''' </summary>
    <Obsolete>
    Private Sub WatchFolder(ByVal ProfileName As String, ByVal inWorkflowDataSet As System.Data.DataSet)
        ' The outer Try covers the whole cycle, so one unhandled error stops the files that remain
        ' and is only logged.
        Try
            checkSvcStatus()

            Dim MiningFolderList As New FileItems
            Dim FileName As String
            Dim NewFilePath As String
            Dim X As Integer
            Dim tmpPath As String = ""
            Dim CNVTPDFFile As String = ""
            Dim numpages As Integer = 0
            Dim tmpUUID As String
            Dim rl As Integer = 0
            Dim ContentType As String = ""
            Dim docINOCRZoneConfidence As String = ""
            Dim docBarcodeType As String = ""
            Dim docBarcodeValue As String = ""
            Dim docINOCRZoneConf As String = ""
            Dim docOCRZoneRegexValue As String = ""
            Dim PDFFile As String = ""

            Dim SourceFolder As String = ""
            ' The profile's settings are loaded into the shared MiningProps, and every later step
            ' reads its folders, mining flags and thresholds from there.
            ModDB.LoadProfileDBSettings(ProfileName, MiningProps)
            SourceFolder = MiningProps.SourceFolder

            ' A source setting with the "CloudStorage:" prefix is read through a storage provider
            ' whose name GetDataKey takes from the setting, splitting on ":". Any other value is
            ' treated as a local folder path.
            If SourceFolder.StartsWith("CloudStorage:") Then
                Dim tmpProviderName As String = ModDB.GetDataKey(SourceFolder, 1, ":")
                MiningFolderList = OpenCloudStorageToCollection(tmpProviderName)
            Else
                MiningFolderList = OpenFolderToCollection(SourceFolder)
            End If

            ' With no files the cycle ends here, before the batch folder is cleaned and before
            ' anything is logged.
            If MiningFolderList.Count = 0 Then Exit Sub

            WriteLog("  " & ProfileName & ":  " & MiningFolderList.Count.ToString & " files found", 1)
            Application.DoEvents()


            'Delete all regular files
            If Directory.Exists(Batch_Path) Then
                ' Failed deletes are swallowed, so a locked file stays in Batch_Path and the cycle
                ' goes on.
                Dim filess() = Directory.GetFiles(Batch_Path)
                Dim batchFile As String
                For Each batchFile In filess
                    Try
                        File.Delete(batchFile)
                    Catch ex As Exception

                    End Try
                Next
            End If


            If Not Directory.Exists(Batch_Path) Then
                Directory.CreateDirectory(Batch_Path)
            End If


            ' Without authorization a cycle is capped at three files. For example, with 5 files
            ' found, maxFiles is 3 and only items 1 to 3 are handled in this call.
            If MiningFolderList.Count > 3 And IRSession.Authorized = False Then
                maxFiles = 3
                WriteLog("  Trial version restricted to 3 files per cycle  ", 1)
            Else
                maxFiles = MiningFolderList.Count
            End If

            ' A profile with no backup folder falls back to the form-level BackupFolder.
            If MiningProps.BackupFolder = "" Then
                MiningProps.BackupFolder = BackupFolder
            End If

            If MiningProps.WorkflowName <> "" Then
                ' The workflow task set is loaded once per cycle and shared by every file in the
                ' loop.
                WorkflowDataSet = ModDB.DBLoadWorkFlowTaskstoDataSet(MiningProps.WorkflowName)
            End If
            ' The exception counter is cleared here, so the exceptions tile shows the total for
            ' this cycle only.
            mvarExceptionCount = 0

            rtbLogging.Text &= ""
            rtbLogging.Text &= "Watching " & ProfileName & ":  " & MiningFolderList.Count.ToString & " files found" & System.Environment.NewLine



            ' MiningFolderList is indexed from 1, matching the loop from 1 to maxFiles.
            For X = 1 To maxFiles
                checkSvcStatus()
                ' The counter is saved before this file is handled, so the later check can tell
                ' whether this file added any exceptions.
                Dim fileExceptionStart As Integer = mvarExceptionCount
                GdViewerWatch.CloseDocument()
                ' The three tiles are refreshed before each file. For a QA count of 4, the text
                ' becomes <b><font size="+8"> 4</font><br/></b>, where Chr(34) supplies the
                ' quotes.
                mtQA.Text = "<b><font size=" & Chr(34) & "+8" & Chr(34) & "> " & batchQACount.ToString & "</font><br/></b>"
                mtProcessed.Text = "<b><font size=" & Chr(34) & "+8" & Chr(34) & "> " & NumDocsProcessed.ToString & "</font><br/></b>"
                mtExceptions.Text = "<b><font size=" & Chr(34) & "+8" & Chr(34) & "> " & mvarExceptionCount.ToString & "</font><br/></b>"


                NewFilePath = MiningFolderList(X).FullPath

                rtbLogging.Text &= " Processing " & System.IO.Path.GetFileName(NewFilePath) & System.Environment.NewLine
                ' SourceFilePath keeps the original input path, while NewFilePath is later
                ' replaced with the converted PDF path. Rejection, QA and the .completed rename
                ' use the original.
                Dim SourceFilePath As String = NewFilePath
                FileName = LCase(System.IO.Path.GetExtension(NewFilePath))
                ContentType = GetDocTypeByFIle(NewFilePath)
                Dim OriginalFileName As String = Path.GetFileName(NewFilePath)

                ' The new GUID names the database record, the temporary TIF and JPG in Temp_Path,
                ' and the output PDF in the destination folder.
                tmpUUID = System.Guid.NewGuid.ToString
                ActiveFile.UniqueID = tmpUUID


                Dim SDSImagepath As String = Temp_Path() & tmpUUID & ".tif"
                Dim SDSImageViewerPath As String = Temp_Path() & tmpUUID & ".jpg"


                WriteLog("  Processing " & Path.GetFileName(OriginalFileName), 1)
                numpages = 0
                ' A Pending record is written before any conversion, so even a file that is
                ' rejected later has a row to attach exceptions to.
                ModDB.DBAddDocumentProcessed(NewFilePath, CurrentUser.EmailAddress, ProfileName, tmpUUID, "", numpages, MiningProps.WorkflowName, "", "Pending", "Pending")

                docBarcodeValue = ""
                docINOCRZoneConf = ""
                docOCRZoneRegexValue = ""
                docINOCRZoneConfidence = ""

                'clear Gd and show file
                GdPicture14.GdPictureDocumentUtilities.ReleaseAllGdPictureImages()
                GdViewerWatch.CloseDocument()
                GdViewerWatch.Clear()

                If rl > 0 Then
                    OriginalFileName = Path.GetFileName(NewFilePath)
                End If
                GdViewerWatch.SilentMode = True
                lblFile.Text = "Processing: " & System.IO.Path.GetFileName(NewFilePath)
                Application.DoEvents()


                'display file in viewer 
                Dim BackupName As String = MiningProps.BackupFolder & "\" & Path.GetFileName(NewFilePath)
                Dim BkName As String = getBackupFileName(BackupName)

                ActiveFile.OriginalFile = NewFilePath
                If chkSkipPreview.Checked = False Then
                    ' A file the viewer cannot open is rejected here, before any conversion, but
                    ' only when the preview is enabled.
                    Dim lStat As GdPictureStatus = GdViewerWatch.DisplayFromFile(NewFilePath)
                    If (lStat = GdPictureStatus.OK) Then

                    Else
                        ModDB.DBAddException(tmpUUID, "Viewer", "Display File", "Invalid File Format")
                        RejectFile(tmpUUID, SourceFilePath, 0)
                        Continue For
                    End If

                    'Need to convert the File to view it here.
                    GdViewerWatch.SaveDocumentToJPEG(SDSImageViewerPath, 80)
                    GdViewerWatch.CloseDocument()
                    GdViewerWatch.DisplayFromFile(SDSImageViewerPath)
                    GdViewerWatch.DisplayFirstPage()
                    GdViewerWatch.SetZoomFitViewer()

                    ModDB.dbUpdateDocumentLastStep(ActiveFile.UniqueID, "Viewing")
                    Application.DoEvents()
                End If

                Thread.Sleep(100)

                'Convert File
                ContentType = ""
                Dim pdf As GdPicture14.GdPicturePDF = Nothing


                ' The uppercased extension picks the conversion path, so ".pdf" and ".PDF" take
                ' the same branch. Every branch that succeeds leaves numpages above zero.
                Select Case Path.GetExtension(NewFilePath).ToUpper
                    Case ".DOCX", ".RTF"
                        ContentType = "text"
                        rtbLogging.Text &= "   Converting RTF-Docx to PDF" & System.Environment.NewLine
                        ' On success NewFilePath points to the converted PDF. The PDF is then
                        ' split into SDSImagepath, and that TIF is what mining reads.
                        If IRServices.ConvertRTFDocxtoPDF(NewFilePath, tmpPath) Then
                            NewFilePath = tmpPath
                            rtbLogging.Text &= "   Converting PDF to TIF" & System.Environment.NewLine
                            numpages = IRServices.ConvertPDF2TIF(NewFilePath, SDSImagepath, False, PBarPage, lblPage)
                            If numpages = 0 Then
                                ModDB.DBAddException(tmpUUID, "PDF Document", "ConvertPDF2TIF", "The File could not be converted to TIF")
                                RejectFile(tmpUUID, SourceFilePath, 0)
                                Continue For
                            End If
                            ActiveFile.ActiveImage = SDSImagepath
                        Else
                            ModDB.DBAddException(tmpUUID, "Word Conversion", "ConvertRTFDocxtoPDF", "The File could not be converted to PDF")
                            ' NewFilePath still holds the source path here, because it is only
                            ' replaced after a conversion succeeds.
                            RejectFile(tmpUUID, NewFilePath, 0)
                            Continue For
                        End If
                    ' HTML is turned into a PDF and then into the TIF that mining reads.
                    ' ContentType is not set, and the PDF conversion result is not checked.
                    Case ".HTML", ".HTM"

                        Me.Cursor = Cursors.WaitCursor
                        IRServices.COnvertHTMLtoPDF(NewFilePath, tmpPath)
                        Me.Cursor = Cursors.Default
                        NewFilePath = tmpPath
                        rtbLogging.Text &= "   Converting PDF to TIF" & System.Environment.NewLine
                        numpages = IRServices.ConvertPDF2TIF(NewFilePath, SDSImagepath, False, PBarPage, lblPage)
                        If numpages = 0 Then
                            ModDB.DBAddException(tmpUUID, "PDF Document", "ConvertPDF2TIF", "The File could not be converted to TIF")
                            RejectFile(tmpUUID, SourceFilePath, 0)
                            Continue For
                        End If
                        ActiveFile.ActiveImage = SDSImagepath
                    Case ".TIF", ".TIFF", ".JPG", ".JPEG", ".PNG"
                        ContentType = "image"
                        ' ActiveImage is set to the source image before NewFilePath is replaced
                        ' with the converted PDF.
                        ActiveFile.ActiveImage = NewFilePath
                        rtbLogging.Text &= "   Converting Tif to PDF on " & System.IO.Path.GetFileName(NewFilePath) & System.Environment.NewLine
                        If IRServices.ConvertImageToPDF(NewFilePath, tmpPath, IRSession.RenderDPI, numpages) = True Then
                            NewFilePath = tmpPath
                            ' After a successful image conversion the page count is fixed at 1,
                            ' whatever ConvertImageToPDF reported through numpages.
                            numpages = 1
                        Else
                            ModDB.DBAddException(tmpUUID, "Image Conversion", "ConvertImageToPDF", "The File could not be converted to PDF")
                            RejectFile(tmpUUID, NewFilePath, 0)
                            Continue For
                        End If
                    Case ".PDF"


                        ' The PDF is opened only to classify its content and count its pages. It
                        ' is closed and disposed before ConvertPDF2TIF reads the same file, and
                        ' that page count is then replaced by the count the conversion returns.
                        pdf = New GdPicture14.GdPicturePDF
                        pdf.LoadFromFile(NewFilePath, False)
                        Dim lStat As GdPictureStatus = pdf.GetStat()
                        ContentType = GetDocType(pdf)
                        numpages = pdf.GetPageCount()
                        lStat = pdf.GetStat()
                        pdf.CloseDocument()
                        pdf.Dispose()
                        rtbLogging.Text &= "  Converting PDF to TIF" & System.Environment.NewLine
                        numpages = IRServices.ConvertPDF2TIF(NewFilePath, SDSImagepath, False, PBarPage, lblPage)
                        ActiveFile.ActiveImage = SDSImagepath
                        If numpages = 0 Then
                            ModDB.DBAddException(tmpUUID, "PDF Document", "ConvertPDF2TIF", "The File could not be converted to TIF")
                            RejectFile(tmpUUID, NewFilePath, 0)
                            Continue For
                        End If
                End Select

                ' An extension that matches no case leaves numpages at 0. For example, a .txt file
                ' skips every branch and is rejected here with the "Word Document" exception.
                If numpages = 0 Then
                    ModDB.DBAddException(tmpUUID, "Word Document", "ConvertPDF2TIF", "The File could not be converted to TIF")
                    RejectFile(tmpUUID, SourceFilePath, 0)
                Else
                    ' Runs only while no exception has been counted for this file; otherwise the
                    ' file goes to RejectFile. mvarExceptionCount is reset only at the start of
                    ' the cycle.
                    If mvarExceptionCount = fileExceptionStart Then
                        NumDocsProcessed += 1
                        Application.DoEvents()
                        Dim FileRenameString As String = MiningProps.FileRenameString
                        Dim FolderString As String = MiningProps.FolderString

                        'Save the file if there were no exceptions encountered


                        If MiningProps.BarcodeMining = True Then
                            rtbLogging.Text &= "   Extracting Barcode data" & System.Environment.NewLine
                            lblPage.Text = "   Extracting Barcode data"
                            Application.DoEvents()

                            ' Barcodes are read from every page of the TIF, but only the values
                            ' for page 1 are stored on the document record.
                            IRServices.ReadBarcodes(SDSImagepath, 1, numpages)

                            docINOCRZoneConf = IRServices.PageConfidence(1)
                            docBarcodeValue = IRServices.Pagebarcodes(1)
                            docBarcodeType = IRServices.PageBarcodeType(1)

                            ModDB.dbUpdateDocumentBarMining(tmpUUID, docBarcodeValue, docINOCRZoneConf, FileRenameString, FolderString)
                        End If

                        If MiningProps.TextMining = True Then
                            rtbLogging.Text &= "   Extracting OCR Zone data" & System.Environment.NewLine
                            lblPage.Text = "   Extracting OCR Zone data"
                            Application.DoEvents()
                            SetOCRProperties()
                            Dim mvarWatchFolderLayoutDeskew As Boolean = False

                            ' OCR zones come from the first three mining fields. A result of 0
                            ' records an exception, but processing of the file goes on.
                            Dim exOCR As Integer = IRServices.ReadOCRMiningZones(SDSImagepath, numpages, MiningProps.Fields(1).zoneLocation, MiningProps.Fields(2).zoneLocation, MiningProps.Fields(3).zoneLocation, PBarPage)

                            If exOCR = 0 Then
                                ModDB.DBAddException(tmpUUID, "OCRZone Mining", "ReadOCRMiningZones", "Extracting OCR Zones resulted in an error.")
                            Else
                                docOCRZoneRegexValue = IRServices.PageRegexResults(1)
                                docINOCRZoneConfidence = IRServices.PageConfidence(1)
                                ModDB.dbUpdateDocumentOCRMining(tmpUUID, docOCRZoneRegexValue, docINOCRZoneConfidence, FileRenameString, FolderString)
                            End If
                        End If


                        ' The output PDF is named after the GUID. For example, a destination of
                        ' D:\Out gives D:\Out\<guid>.pdf.
                        PDFFile = MiningProps.DestinationFolder & "\" & tmpUUID & ".pdf"

                        ' When either kind of mining is on, a file that passes the confidence
                        ' check goes through the workflows and is then released. A file that fails
                        ' the check goes to QA instead.
                        If MiningProps.TextMining = True Or MiningProps.BarcodeMining = True Then

                            If chkDocConfidence(docINOCRZoneConfidence, docINOCRZoneConf, docOCRZoneRegexValue, docBarcodeValue, MiningProps.QAConfidence) Then

                                rtbLogging.Text &= "  -Confidence levels OK: " & docINOCRZoneConfidence & System.Environment.NewLine

                                If MiningProps.WorkflowName <> "" Then
                                    rtbLogging.Text &= "  -Processing Workflows" & System.Environment.NewLine
                                    ' The Then branch is empty on purpose. Only a False result
                                    ' matters, and it rejects the file.
                                    If ProcessWorkflows(tmpUUID, SourceFilePath, PDFFile, ContentType, WorkflowDataSet) Then
                                    Else
                                        RejectFile(tmpUUID, SourceFilePath, 0)
                                        Continue For
                                    End If
                                End If
                                ' When the release fails, the loop moves to the next file, and
                                ' this file never gets the Completed status or the cleanup below.
                                If Not WatchReleaseFile(tmpUUID, NewFilePath, PDFFile, docBarcodeValue, docOCRZoneRegexValue) Then Continue For
                            Else
                                rtbLogging.Text &= "   -Confidence levels Rejected to QA: " & docINOCRZoneConfidence & System.Environment.NewLine
                                Dim details1 = ""
                                If MiningProps.TextMining = True Then
                                    details1 = "Text confidence (" & docINOCRZoneConfidence & ")"
                                End If
                                If MiningProps.BarcodeMining = True Then
                                    details1 &= " Barcode Confidence(" & docINOCRZoneConf & ")"
                                End If

                                ' With both mining types on, text confidence 72, barcode
                                ' confidence 90 and a threshold of 80, the reason reads "Text
                                ' confidence (72) Barcode Confidence(90) is below threshold 80".
                                QAFile(tmpUUID, SourceFilePath, details1 & " is below threshold " & CStr(MiningProps.QAConfidence), 0)

                                Continue For
                            End If

                        Else

                            ' Without mining, a file with a workflow is handled only by
                            ' ProcessWorkflows and is not released through WatchReleaseFile.
                            If MiningProps.WorkflowName <> "" Then
                                rtbLogging.Text &= "  -Processing Workflows no Mining" & System.Environment.NewLine
                                PDFFile = MiningProps.DestinationFolder & "\" & tmpUUID & ".pdf"
                                If ProcessWorkflows(tmpUUID, SourceFilePath, PDFFile, ContentType, WorkflowDataSet) Then
                                Else
                                    RejectFile(tmpUUID, SourceFilePath, 0)
                                    Continue For
                                End If

                                NewFilePath = PDFFile

                                ' File.Move throws if the target already exists, so an earlier
                                ' .completed copy is deleted before the source is renamed.
                                If File.Exists(SourceFilePath & ".completed") Then
                                    File.Delete(SourceFilePath & ".completed")
                                End If

                                File.Move(SourceFilePath, SourceFilePath & ".completed")
                            Else
                                rtbLogging.Text &= "  -Releasing File" & System.Environment.NewLine
                                If Not WatchReleaseFile(tmpUUID, NewFilePath, PDFFile, docBarcodeValue, docOCRZoneRegexValue) Then Continue For
                            End If


                        End If
                    Else
                        RejectFile(tmpUUID, SourceFilePath, 0)

                        Continue For
                    End If


                    Application.DoEvents()
                    ' Completed is written only after the pause of IRSession.SleepWait
                    ' milliseconds. Every rejection, QA hand-off or failed release returns to the
                    ' loop before this point.
                    Thread.Sleep(IRSession.SleepWait)
                    ModDB.dbUpdateDocumentStatus(tmpUUID, "Completed", "", 0)


                    GdPicture14.GdPictureDocumentUtilities.ReleaseAllGdPictureImages()
                    GdViewerWatch.CloseDocument()
                    GdViewerWatch.Clear()
                End If
            Next
            ' The tiles are refreshed once more after the loop, so they include the results of the
            ' last file.
            mtQA.Text = "<b><font size=" & Chr(34) & "+8" & Chr(34) & "> " & batchQACount.ToString & "</font><br/></b>"
            mtProcessed.Text = "<b><font size=" & Chr(34) & "+8" & Chr(34) & "> " & NumDocsProcessed.ToString & "</font><br/></b>"
            mtExceptions.Text = "<b><font size=" & Chr(34) & "+8" & Chr(34) & "> " & mvarExceptionCount.ToString & "</font><br/></b>"


            lblFile.Text = ""
            GdViewerWatch.CloseDocument()
            Application.DoEvents()
            lblPage.Text = "Watching Folders"

            ' The toast and the ExceptionsFound event depend on batchexceptions, which this method
            ' does not reset, and not on the per-cycle mvarExceptionCount. The toast stays visible
            ' for 3000 ms.
            If batchexceptions > 0 Then

                DevComponents.DotNetBar.ToastNotification.Show(Me, " (" & batchexceptions & ") Exceptions were encountered",
                    My.Resources.Resources._513_light_bulb, 3000,
                       DevComponents.DotNetBar.eToastGlowColor.Red, DevComponents.DotNetBar.eToastPosition.MiddleCenter)

                RaiseEvent ExceptionsFound(batchexceptions)
            End If

        Catch ex As Exception
            ' Only the message is logged, added straight after "WatchFolder" with no separator,
            ' and the remaining files wait for the next cycle.
            WriteLog("WatchFolder" & ex.Message, 1)
        End Try


    End Sub

End Class
