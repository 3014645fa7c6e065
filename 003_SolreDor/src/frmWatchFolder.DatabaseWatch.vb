' Reads the Pending rows of the audit database's DocsProcessed table and takes each document
' through preview, conversion to PDF and TIF, optional barcode and OCR-zone mining, a confidence
' check, workflows and release to the destination folder. WatchDatabase runs the loop.
' chkDocConfidence decides between release and QA, and WatchReleaseFile builds the output path
' from the profile templates and moves the file. All three share form-level state: MiningProps,
' which is reloaded from each row's profile, ActiveFile, and the counters mvarExceptionCount and
' batchexceptions. The loop compares mvarExceptionCount against a per-document snapshot to decide
' whether a document may go on.
Imports System.IO
Imports SolreDor.EldaDorLib

Partial Public Class frmWatchFolder
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Old Sub where data was stored in the AuditTrail database
    ''' </summary>
    ''' <remarks></remarks>
    <Obsolete()> _
    Private Sub WatchDatabase()
        Try
            checkSvcStatus()
            Dim FileName As String
            Dim FileExt As String
            Dim i As Integer
            Dim y As Integer

            Dim selectionProfileName As String = ""
            Dim ProfileName As String = ""
            Dim DocType As String
            Dim ReleaseFileName As String
            Dim ReleaseFolder As String = ""
            Dim backupFile As String
            Dim backupFileName As String
            Dim ViewerDisplayResult As GdPicture14.GdPictureStatus

            Dim newFileName As String = ""
            Dim xIMGNumPages As Integer = 0
            Dim CurrentFile As String
            Dim tiffFile As String = ""
            Dim DestString As String = ""
            Dim BarConf As String
            Dim OCRConf As String
            Dim BarResults As String
            Dim OCRResults As String
            Dim BarCode As String = ""
            Dim TableDataset As DataSet
            Dim dr As DataRow
            Dim strSQL As String
            Dim pdfdoc As GdPicture14.GdPicturePDF
            Dim pdfStat As GdPicture14.GdPictureStatus

            'search the batch path folder and delete any left over jobs in the batch folder
            If System.IO.Directory.Exists(Batch_Path) Then
                ' Only files directly in the batch folder are deleted, since GetFiles is not
                ' recursive. A failed delete is ignored so that one locked file does not stop the
                ' run.
                Dim batchFiles() As String = IO.Directory.GetFiles(Batch_Path)
                For Each batchFileName In batchFiles
                    Try
                        System.IO.File.Delete(batchFileName)
                    Catch ex As Exception
                    End Try
                Next
            End If

            ' This runs after the cleanup, so a missing batch folder is created empty.
            If System.IO.Directory.Exists(Batch_Path) = False Then
                System.IO.Directory.CreateDirectory(Batch_Path)
            End If

            TableDataset = New DataSet
            If IRSession.AuditDBType.ToLower = "sql" Then
                ' The SQL Server connection string is built from the session's audit settings, and
                ' any other type uses the Access string. The result is stored in
                ' ModDB.strAuditConn, which is the connection the Pending query below uses.
                ModDB.strAuditConn = "Server=" & IRSession.AuditSQLServer & ";Database=" & IRSession.AuditSQLDBName & ";User ID=" & IRSession.AuditUserName & ";Password=" & IRSession.AuditUserPWD & ";"
            Else
                ModDB.strAuditConn = ModDB.strAuditAccessConn
            End If
            strSQL = "SELECT * FROM DocsProcessed WHERE STATUS='Pending' "
            TableDataset = ModDB.getDataSet(strSQL, ModDB.strAuditConn, IRSession.AuditDBType)

            ' With no table or no pending rows, the method returns before the label, the counters
            ' or the tiles are touched.
            If TableDataset.Tables.Count = 0 Then Exit Sub
            If TableDataset.Tables(0).Rows.Count = 0 Then Exit Sub

            lblStartTitle.Text = "Processing " & vbCrLf & TableDataset.Tables(0).Rows.Count.ToString & " Pending Jobs."

            If MiningProps.BackupFolder = "" Then
                MiningProps.BackupFolder = BackupFolder
            End If

            ' The count is reset for the batch. Each document then takes a snapshot of it, so that
            ' only exceptions raised during that document are judged.
            mvarExceptionCount = 0
            rtbLogging.Text &= ""

            ' The loop is 1-based, so the row index is i - 1.
            For i = 1 To TableDataset.Tables(0).Rows.Count
                checkSvcStatus()

                GdViewerWatch.CloseDocument()

                dr = TableDataset.Tables(0).Rows(i - 1)

                'Set New profile
                ProfileName = dr("ProfileName")
                ' The profile is reloaded for every row, so each document is mined with its own
                ' settings. WorkflowDataSet is replaced only when the profile names a workflow,
                ' and it is only used when WorkflowName is non-empty.
                LoadProfileDBSettings(ProfileName, MiningProps)
                If MiningProps.WorkflowName <> "" Then
                    WorkflowDataSet = DBLoadWorkFlowTaskstoDataSet(MiningProps.WorkflowName)
                End If

                FileName = dr("SourceFile")
                rtbLogging.Text &= " Processing " & Path.GetFileName(FileName) & vbCrLf

                ' tiffFile keeps the original source path for the whole iteration. RejectFile,
                ' QAFile, ProcessWorkflows and the .completed rename act on it, while FileName may
                ' be replaced by a converted PDF.
                tiffFile = FileName
                FileExt = LCase(Path.GetExtension(FileName))
                DocType = dr("DocType")

                CurrentFile = Path.GetFileName(FileName)

                Dim fileGUID As String = dr("UniqueID")
                ' If mvarExceptionCount is still equal to this snapshot at checkerrors, the
                ' document goes on to mining. Otherwise it is rejected there.
                Dim docExceptionStart As Integer = mvarExceptionCount
                ' The temp names are made from the row's UniqueID, and Temp_Path is joined without
                ' a separator, so it must already end with one.
                Dim tempOCRFile As String = Temp_Path & fileGUID & ".tif"
                Dim tempViewerFile As String = Temp_Path & fileGUID & ".jpg"

                BarConf = ""
                BarResults = ""
                OCRResults = ""
                OCRConf = ""

                'close any current files being viewed
                GdPicture14.GdPictureDocumentUtilities.ReleaseAllGdPictureImages()
                GdViewerWatch.CloseDocument()
                GdViewerWatch.Clear()
                GdViewerWatch.SilentMode = True

                lblFile.Text = "Processing: " & Path.GetFileName(FileName)
                Application.DoEvents()
                backupFile = MiningProps.BackupFolder & "\" & Path.GetFileName(FileName)
                backupFileName = getBackupFileName(backupFile)

                ActiveFile.OriginalFile = FileName

                If chkSkipPreview.Checked = False Then
                    'display file
                    ViewerDisplayResult = GdViewerWatch.DisplayFromFile(FileName)
                    ' A file the viewer cannot open is rejected before any conversion is tried.
                    If ViewerDisplayResult <> GdPicture14.GdPictureStatus.OK Then
                        'unable to view file - reject it
                        DBAddException(fileGUID, "Viewer", "Display File", "Invalid File Format")
                        RejectFile(fileGUID, tiffFile, 0)
                        Continue For
                    End If

                    ' The preview is saved as a JPEG at quality 80. The source is closed, and the
                    ' viewer then shows the JPEG copy.
                    GdViewerWatch.SaveDocumentToJPEG(tempViewerFile, 80)
                    GdViewerWatch.CloseDocument()

                    'Now display from the temp jpg file
                    GdViewerWatch.DisplayFromFile(tempViewerFile)
                    GdViewerWatch.DisplayFirstPage()
                    GdViewerWatch.SetZoomFitViewer()

                    dbUpdateDocumentLastStep(fileGUID, "Viewing")
                    Application.DoEvents()
                End If 'show preview option
                System.Threading.Thread.Sleep(100)

                ' The DocType read from the row is discarded and set again by extension: "text"
                ' for docx and rtf, "image" for images, GetDocType's result for PDF, and empty for
                ' HTML and unknown types. This value is passed to ProcessWorkflows.
                DocType = ""

                If FileExt = ".docx" OrElse FileExt = ".rtf" Then
                    DocType = "text"
                    rtbLogging.Text &= "   Converting RTF-Docx to PDF" & vbCrLf
                    If IRServices.ConvertRTFDocxtoPDF(FileName, newFileName) = False Then
                        DBAddException(fileGUID, "Word Conversion", "ConvertRTFDocxtoPDF", "The File could not be converted to PDF")
                        RejectFile(fileGUID, FileName, 0)
                        Continue For
                    End If
                    FileName = newFileName

                    rtbLogging.Text &= "   -Converting PDF to TIF" & vbCrLf
                    ' ConvertPDF2TIF returns the number of pages it wrote, so a result of 0 is
                    ' treated as a failed conversion.
                    xIMGNumPages = IRServices.ConvertPDF2TIF(FileName, tempOCRFile, False, PBarPage, lblPage)
                    If xIMGNumPages = 0 Then
                        DBAddException(fileGUID, "PDF Document", "ConvertPDF2TIF", "The File could not be converted to TIF")
                        RejectFile(fileGUID, tiffFile, 0)
                        Continue For
                    End If
                    ActiveFile.ActiveImage = tempOCRFile

                ElseIf FileExt = ".htm" OrElse FileExt = ".html" Then
                    ' The wait cursor is restored on both the failure path and the success path.
                    Cursor = Cursors.WaitCursor
                    If IRServices.COnvertHTMLtoPDF(FileName, newFileName) = False Then
                        Cursor = Cursors.Default
                        DBAddException(fileGUID, "HTML Conversion", "COnvertHTMLtoPDF", "The File could not be converted to PDF")
                        RejectFile(fileGUID, FileName, 0)
                        Continue For
                    End If
                    Cursor = Cursors.Default
                    FileName = newFileName
                    rtbLogging.Text &= "   -Converting PDF to TIF" & vbCrLf
                    xIMGNumPages = IRServices.ConvertPDF2TIF(FileName, tempOCRFile, False, PBarPage, lblPage)
                    If xIMGNumPages = 0 Then
                        DBAddException(fileGUID, "PDF Document", "ConvertPDF2TIF", "The File could not be converted to TIF")
                        RejectFile(fileGUID, tiffFile, 0)
                        Continue For
                    End If
                    ActiveFile.ActiveImage = tempOCRFile
                ElseIf FileExt = ".tif" OrElse FileExt = ".tiff" OrElse FileExt = ".jpg" OrElse FileExt = ".jpeg" OrElse FileExt = ".png" Then
                    DocType = "image"
                    ActiveFile.ActiveImage = FileName
                    ' An image is its own OCR source, so no temp TIF is made and tempOCRFile
                    ' points at the original file.
                    tempOCRFile = FileName

                    rtbLogging.Text &= "   -Converting Tif to PDF on " & Path.GetFileName(FileName) & vbCrLf
                    If IRServices.ConvertImageToPDF(FileName, newFileName, IRSession.RenderDPI, xIMGNumPages) = False Then
                        DBAddException(fileGUID, "Image Conversion", "ConvertImageToPDF", "The File could not be converted to PDF")
                        RejectFile(fileGUID, FileName, 0)
                        Continue For
                    End If
                    FileName = newFileName
                    ' Whatever count ConvertImageToPDF returned, the page count is forced to 1.
                    ' The barcode read below then receives 1 as its page-count argument.
                    xIMGNumPages = 1
                ElseIf FileExt = ".pdf" Then
                    'just get the doc type and continue
                    pdfdoc = New GdPicture14.GdPicturePDF
                    ' The PDF is opened only to get its doc type. The page count read here is
                    ' overwritten by the count that ConvertPDF2TIF returns.
                    pdfStat = pdfdoc.LoadFromFile(FileName, False)
                    DocType = GetDocType(pdfdoc)
                    xIMGNumPages = pdfdoc.GetPageCount
                    pdfStat = pdfdoc.GetStat
                    pdfdoc.CloseDocument()
                    pdfdoc.Dispose()

                    rtbLogging.Text &= "  -Converting PDF to TIF" & vbCrLf
                    xIMGNumPages = IRServices.ConvertPDF2TIF(FileName, tempOCRFile, False, PBarPage, lblPage)
                    ' ActiveImage is set before the conversion result is checked.
                    ActiveFile.ActiveImage = tempOCRFile
                    If xIMGNumPages = 0 Then
                        DBAddException(fileGUID, "PDF Document", "ConvertPDF2TIF", "The File could not be converted to TIF")
                        RejectFile(fileGUID, FileName, 0)
                        Continue For
                    End If
                Else : GoTo checkerrors
                End If

' Files with other extensions get no conversion and reach this label with FileName still set to
' the source path.
checkerrors:
                If mvarExceptionCount = docExceptionStart Then

                    ' NumDocsProcessed grows whenever a document gets past conversion, even if it
                    ' is later sent to QA or rejected.
                    NumDocsProcessed += 1
                    Application.DoEvents()
                    dbUpdateDocumentLastStep(fileGUID, "Converted")

                    ' The raw rename and folder templates are stored with the mining results. They
                    ' are resolved only later, in WatchReleaseFile.
                    ReleaseFileName = MiningProps.FileRenameString
                    ReleaseFolder = MiningProps.FolderString

                    If MiningProps.BarcodeMining = True Then
                        rtbLogging.Text &= "   -Extracting Barcode data" & vbCrLf
                        'readBarcodes
                        Dim retBarcodes As Integer = IRServices.ReadBarcodes(tempOCRFile, 1, xIMGNumPages)
                        BarConf = IRServices.PageConfidence(1)
                        BarResults = IRServices.PageBarcode(1)
                        BarCode = IRServices.PageBarcodeType(1)

                        dbUpdateDocumentBarMining(fileGUID, BarResults, BarConf, ReleaseFileName, ReleaseFolder)
                    End If

                    If MiningProps.TextMining = True Then
                        rtbLogging.Text &= "   -Extracting OCR Zone data" & vbCrLf
                        SetOCRProperties()
                        ' A failed OCR read adds an exception, but the document still goes on to
                        ' the confidence check with an empty OCRConf.
                        If IRServices.ReadOCRZones(tempOCRFile, MiningProps, OCRResults, OCRConf) = False Then
                            DBAddException(fileGUID, "OCRZone Mining", "ReadOCRZones", "Extracting OCR Zones resulted in an error.")
                        Else
                            dbUpdateDocumentOCRMining(fileGUID, OCRResults, OCRConf, ReleaseFileName, ReleaseFolder)
                        End If
                    End If

                    ' This GUID-based path is only a default. WatchReleaseFile takes it ByRef and
                    ' replaces it with the templated path.
                    DestString = MiningProps.DestinationFolder & "\" & fileGUID & ".pdf"

                    If MiningProps.TextMining = True Or MiningProps.BarcodeMining = True Then
                        ' Release happens only when the confidence check passes. If a workflow is
                        ' named, it must also succeed first, and a failed workflow rejects the
                        ' document.
                        If chkDocConfidence(OCRConf, BarConf, OCRResults, BarResults, MiningProps.QAConfidence) Then
                            'release file
                            rtbLogging.Text &= "  -Confidence levels OK: " & OCRConf & vbCrLf
                            If MiningProps.WorkflowName <> "" Then
                                rtbLogging.Text &= "  -Processing Workflows" & vbCrLf
                                If ProcessWorkflows(fileGUID, tiffFile, DestString, DocType, WorkflowDataSet) = False Then
                                    RejectFile(fileGUID, tiffFile, 0)
                                    Continue For
                                End If
                            End If
                            ' When the release fails, the loop moves on without setting the
                            ' Completed status and without the viewer cleanup at the end of the
                            ' iteration.
                            If WatchReleaseFile(fileGUID, FileName, DestString, BarResults, OCRResults) = False Then Continue For
                        Else
                            'reject file
                            rtbLogging.Text &= "   -Confidence levels Rejected to QA: " & OCRConf & vbCrLf
                            ' For example, with both mining types on, OCRConf "80|60", BarConf "3"
                            ' and a threshold of 90, the QA note reads "Text confidence (80|60)
                            ' Barcode Confidence(3) is below threshold 90". With barcode mining
                            ' only, the note starts with a space.
                            Dim ConfAlert As String = ""
                            If MiningProps.TextMining Then
                                ConfAlert = "Text confidence (" & OCRConf & ")"
                            End If
                            If MiningProps.BarcodeMining Then
                                ConfAlert &= " Barcode Confidence(" & BarConf & ")"
                            End If
                            QAFile(fileGUID, tiffFile, ConfAlert & " is below threshold " & MiningProps.QAConfidence, 0)
                            Continue For
                        End If
                    Else    'if text mining is used we start linking with workflows there
                        'check if there is a workflow
                        If MiningProps.WorkflowName <> "" Then
                            rtbLogging.Text &= "  -Processing Workflows no Mining" & vbCrLf
                            ' When there is no mining, the workflow gets the GUID-based path. The
                            ' source is then renamed to .completed instead of being released
                            ' through WatchReleaseFile.
                            DestString = MiningProps.DestinationFolder & "\" & fileGUID & ".pdf"
                            If ProcessWorkflows(fileGUID, tiffFile, DestString, DocType, WorkflowDataSet) = False Then
                                RejectFile(fileGUID, tiffFile, 0)
                                Continue For
                            End If
                            FileName = DestString
                            ' File.Move throws if the target already exists, so an older
                            ' .completed file is deleted first.
                            If IO.File.Exists(tiffFile & ".completed") Then
                                System.IO.File.Delete(tiffFile & ".completed")
                            End If
                            System.IO.File.Move(tiffFile, tiffFile & ".completed")
                        Else
                            rtbLogging.Text &= "  -Releasing File" & vbCrLf
                            If WatchReleaseFile(fileGUID, FileName, DestString, BarResults, OCRResults) = False Then Continue For
                        End If

                    End If
                Else
                    ' At least one exception was recorded for this document during preview or
                    ' conversion.
                    RejectFile(fileGUID, tiffFile, 0)
                    Continue For
                End If
                Application.DoEvents()
                ' IRSession.SleepWait sets the pause between documents.
                System.Threading.Thread.Sleep(IRSession.SleepWait)

                ' Only documents that reach this point are marked Completed here. Rejected, QA and
                ' failed-release documents skip this step through Continue For.
                dbUpdateDocumentStatus(fileGUID, "Completed", "", 0)

                GdPicture14.GdPictureDocumentUtilities.ReleaseAllGdPictureImages()
                GdViewerWatch.CloseDocument()
                GdViewerWatch.Clear()
            Next
            ' The tiles take markup, so each count is wrapped in bold text at size +8.
            mtQA.Text = "<b><font size=""+8""> " & batchQACount.ToString & "</font><br/></b>"
            mtProcessed.Text = "<b><font size=""+8""> " & NumDocsProcessed.ToString & "</font><br/></b>"
            mtExceptions.Text = "<b><font size=""+8""> " & mvarExceptionCount.ToString & "</font><br/></b>"

            lblFile.Text = ""
            GdViewerWatch.CloseDocument()
            Application.DoEvents()

            lblPage.Text = "Watching Folders"

            ' The toast shows for 3000 ms at the top centre with a red glow. ExceptionsFound is
            ' then raised with the batch count.
            If batchexceptions > 0 Then
                DevComponents.DotNetBar.ToastNotification.Show(Me, " (" & batchexceptions & ") Exceptions were encountered", My.Resources._513_light_bulb, 3000, DevComponents.DotNetBar.eToastGlowColor.Red, DevComponents.DotNetBar.eToastPosition.TopCenter)
                RaiseEvent ExceptionsFound(batchexceptions)
            End If
            Exit Sub
        Catch ex As Exception
            ' Any exception not caught inside the loop ends the whole batch here. The remaining
            ' rows, the tiles and the toast are skipped, and only the message is logged.
            WriteLog("WatchFolder" & ex.Message, 1)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when every checked field of each enabled mining type has a result and enough
    ''' confidence. OCR confidences are compared with ConfThreshold, and barcode confidences with
    ''' ConfThreshold / 20. Any exception gives False, which sends the document to QA.
    ''' </summary>
    Private Function chkDocConfidence(inOCRConfidence As String, inBarConfidence As String, inocrresults As String, inbarresults As String, ConfThreshold As Integer) As Boolean
        Try
            ' An empty confidence string is skipped, so that mining type does not block release.
            If IsNothing(inBarConfidence) Then inBarConfidence = ""
            If IsNothing(inOCRConfidence) Then inOCRConfidence = ""
            ' The declared sizes do not matter, because Split replaces both arrays.
            Dim tmpConfAry(5) As String
            Dim tmpResults(5) As String

            If MiningProps.TextMining Then
                tmpConfAry = inOCRConfidence.Split("|")
                tmpResults = inocrresults.Split("|")

                'Check each fields result to see if there was any results and if the confidence is high enough.
                For i = 0 To 2
                    ' A field is checked when the split gives a non-empty part at its index. For
                    ' example, "95|40" and "95|40|" both check fields 0 and 1. At most the first
                    ' three fields are checked.
                    If tmpConfAry.Length > i AndAlso tmpConfAry(i) <> "" Then
                        ' If the results string has fewer parts than the confidence string, this
                        ' indexing throws and the catch returns False. For example, confidences
                        ' "90|80" with results "A" fail at field 1.
                        If tmpResults(i).Length = 0 Then
                            Return False
                        ElseIf IsNumeric(tmpConfAry(i)) Then
                            If CDbl(tmpConfAry(i)) < ConfThreshold Then
                                Return False
                            End If
                        End If
                    End If
                Next i

            End If

            If MiningProps.BarcodeMining Then
                tmpConfAry = inBarConfidence.Split("|")
                tmpResults = inbarresults.Split("|")
                'Check each fields result to see if there was any results and if the confidence is high enough.
                For i = 0 To 2
                    If tmpConfAry.Length > i AndAlso tmpConfAry(i) <> "" Then
                        If tmpResults(i).Length = 0 Then
                            Return False
                        ElseIf IsNumeric(tmpConfAry(i)) Then
                            ' Barcode confidences use a scaled threshold. With ConfThreshold 90
                            ' the limit is 4.5, so "4" fails and "5" passes.
                            If CDbl(tmpConfAry(i)) < ConfThreshold / 20 Then
                                Return False
                            End If
                        End If
                    End If
                Next i

            End If
            ' If neither mining type is enabled, nothing is checked and the document passes.
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds the release path as DestinationFolder, then the optional resolved subfolder, then the
    ''' resolved name with ".pdf". It then backs up and moves InFile there. The final path is
    ''' returned through outDestPath, which is cleared first, so an early failure leaves it empty.
    ''' </summary>
    Private Function WatchReleaseFile(inGUID As String, InFile As String, ByRef outDestPath As String, strBarcodes As String, strTextmined As String) As Boolean
        Try
            Dim OutFileName As String = ""
            Dim ReleaseSubFolder As String = ""
            outDestPath = ""
            Dim backupFileName As String = ""
            ' GetFileName is given the rename template, the barcode and OCR value strings with "|"
            ' as their separator, and 1 as its last argument.
            OutFileName = GetFileName(MiningProps.FileRenameString, strBarcodes, "|", OutFileName, strTextmined, 1)
            ' An empty resolved name is replaced with a new GUID, so the released file always has
            ' a name.
            If OutFileName = "" Then OutFileName = System.Guid.NewGuid.ToString
            ' ----------------PREPARE FILENAME and DESTINATION PATH --------------------
            If OutFileName.ToLower.Contains("%split") Then
                ' Both %split and %seq are replaced with the same ActiveFile.SplitNumber.
                OutFileName = OutFileName.Replace("%split", ActiveFile.SplitNumber.ToString)
            End If
            If OutFileName.ToLower.Contains("%seq") Then
                OutFileName = OutFileName.Replace("%seq", ActiveFile.SplitNumber.ToString)
            End If

            ' Special characters are cleaned after the tokens are replaced, so the inserted
            ' numbers are cleaned too.
            OutFileName = ReplaceSpecialCharacters(OutFileName, True)

            If MiningProps.FolderString <> "" Then
                ' The already resolved file name is passed in when the folder template is
                ' resolved. The folder is cleaned before its tokens are replaced.
                ReleaseSubFolder = GetFileName(MiningProps.FolderString, strBarcodes, "|", OutFileName, strTextmined, 1)
                ReleaseSubFolder = ReplaceSpecialCharacters(ReleaseSubFolder, True)
                If ReleaseSubFolder.ToLower.Contains("%split") Then
                    ReleaseSubFolder = ReleaseSubFolder.Replace("%split", ActiveFile.SplitNumber.ToString)
                End If
                If ReleaseSubFolder.ToLower.Contains("%seq") Then
                    ReleaseSubFolder = ReleaseSubFolder.Replace("%seq", ActiveFile.SplitNumber.ToString)
                End If
                outDestPath = ReleaseSubFolder & "\" & OutFileName & ".pdf"
            Else
                outDestPath = OutFileName & ".pdf"
            End If

            ' For example, DestinationFolder "D:\Out", a folder result of "INV" and a name of
            ' "123" give "D:\Out\INV\123.pdf".
            outDestPath = MiningProps.DestinationFolder & "\" & outDestPath
            'Check that directory exists
            If System.IO.Directory.Exists(IO.Path.GetDirectoryName(outDestPath)) = False Then
                ' A failure here is counted and recorded, and the method returns False.
                Try
                    System.IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(outDestPath))
                Catch ex As Exception
                    'directories could not be built
                    mvarExceptionCount += 1
                    ' batchexceptions is kept equal to the count so that the end-of-batch toast
                    ' and the event report this failure.
                    batchexceptions = mvarExceptionCount
                    dbUpdateDocumentStatus(inGUID, "Rejected", "Problem creating destination directory.", 0)
                    DBAddException(inGUID, "CreateDirectory", "CreateDirectory", "Problem creating destination directory.")
                    Return False
                End Try
            End If

            ' A busy file is checked a second time. If it is still busy, an exception is counted
            ' and the file is not moved, and the function returns False.
            If FileInUse(InFile) Then
                If FileInUse(InFile) Then
                    mvarExceptionCount += 1

                    DBAddException(inGUID, "FileInUse", "Open File", "File is in use by another process")
                    Return False
                Else
                    ' When the second check finds the file free, it is moved without the collision
                    ' check, the backup copy, the log line or the "Split" step that the normal
                    ' path performs.
                    MoveFile(InFile, outDestPath)
                End If
            Else
                ' An existing file at the target gets a sequenced name from GetSequFileName
                ' instead of being overwritten.
                If System.IO.File.Exists(outDestPath) Then
                    outDestPath = GetSequFileName(outDestPath)
                End If
                If MiningProps.BackupFolder <> "" Then
                    backupFileName = MiningProps.BackupFolder & "\" & Path.GetFileName(InFile)
                    ' The backup copy is made before the move, while InFile still exists. A name
                    ' clash in the backup folder is sequenced the same way.
                    If IO.File.Exists(backupFileName) Then backupFileName = GetSequFileName(backupFileName)
                    System.IO.File.Copy(InFile, backupFileName)
                End If

                MoveFile(InFile, outDestPath)
                rtbLogging.Text &= "   File Released OK" & vbCrLf
                ' The document's last step is recorded as "Split" once the move has been made.
                dbUpdateDocumentLastStep(inGUID, "Split")
            End If

            Return True
        Catch ex As Exception
            ' Any failure in naming, backup or move lands here. It is recorded with the same
            ' destination-directory message and sets the document to Rejected.
            mvarExceptionCount += 1
            batchexceptions = mvarExceptionCount
            dbUpdateDocumentStatus(inGUID, "Rejected", "Problem creating destination directory.", 0)
            DBAddException(inGUID, "CreateDirectory", "CreateDirectory", "Problem creating destination directory.")

            Return False
        End Try
    End Function

End Class
