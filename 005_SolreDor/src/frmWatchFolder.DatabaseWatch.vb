' Works through the audit database's queue of Pending documents. Each row's file is previewed,
' converted by its extension into a PDF and a TIF, and mined for barcodes and OCR zones. It is
' then released to the destination folder, handed to a workflow, sent to QA or rejected.
' WatchDatabase drives the loop, asks chkDocConfidence whether the mined values are good enough to
' skip QA, and calls WatchReleaseFile to name, back up and move the result. The three methods
' share the form's MiningProps, ActiveFile, mvarExceptionCount and batchexceptions, so each row's
' profile must be loaded into MiningProps before conversion and mining read it.
Imports System.Data.SqlClient
Imports System.Drawing.Imaging
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Threading

Imports GdPicture14
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Metro
Imports DevComponents.Editors
Imports DevComponents.Editors.DateTimeAdv
Imports DevComponents.DotNetBar.Controls
Imports System.Security.Permissions
Imports System.Runtime.InteropServices

Imports SolreDor.EldaDorLib

Partial Public Class frmWatchFolder
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Runs one pass over every Pending row in DocsProcessed. Each row ends in one of four ways:
    ''' Completed, rejected, sent to QA, or skipped after WatchReleaseFile fails. Any exception that
    ''' escapes a row stops the rest of the batch and is only written to the log.
    ''' </summary>
    <Obsolete>
    Private Sub WatchDatabase()
        Try
            Dim DocumentGUID As String
            Dim sourcefile As String
            Dim strSourceExt As String
            Dim DocType As String
            Dim ProcessPath As String
            Dim barType As String
            Dim PageCount As Integer
            Dim barresults As String
            Dim barConfidence As String
            Dim strOCRConfidence As String
            Dim strOCRResults As String
            Dim strBakupFileName As String

            checkSvcStatus()

            ' The batch folder is emptied at the start of each pass. A file that cannot be deleted
            ' is left in place and does not stop the pass.
            If Directory.Exists(Batch_Path()) Then
                For Each FileName As String In Directory.GetFiles(Batch_Path())
                    Try

                        File.Delete(FileName)
                    Catch ex As Exception

                    End Try

                Next
            End If

            If Not Directory.Exists(Batch_Path()) Then
                Directory.CreateDirectory(Batch_Path())
            End If

            'Check if there are any pending files to process
            Dim WFSet As DataSet
            Dim rownum As Integer
            Dim i As Integer
            Dim tifname As String
            Dim jpgname As String

            WFSet = New DataSet()
            ' Only "sql" (in any letter case) builds a SQL Server connection string from the
            ' session's audit settings; any other type falls back to the Access connection string.
            If IRSession.AuditDBType.ToLower = "sql" Then
                strAuditConn = "Server=" & IRSession.AuditSQLServer & ";Database=" & IRSession.AuditSQLDBName & ";User ID=" & IRSession.AuditUserName & ";Password=" & IRSession.AuditUserPWD & ";"
            Else
                strAuditConn = strAuditAccessConn
            End If
            WFSet = getDataSet("SELECT * FROM DocsProcessed WHERE STATUS='Pending' ", strAuditConn, IRSession.AuditDBType)

            ' With no table or no Pending rows the method returns here, before any label, tile or
            ' toast is touched.
            If WFSet.Tables.Count = 0 Then
                Exit Sub
            End If
            rownum = WFSet.Tables(0).Rows.Count

            If rownum = 0 Then
                Exit Sub
            End If
            lblStartTitle.Text = "Processing " & vbCrLf & rownum.ToString & " Pending Jobs."

            Dim newFileName As String = ""
            Dim strFolderName As String

            Dim strFileDestinationPath As String
            Dim activeImageFileName As String = ""


            ' An empty profile backup folder is replaced with the form-level BackupFolder, so the
            ' backup steps below always have a folder to work with.
            If MiningProps.BackupFolder = "" Then
                MiningProps.BackupFolder = BackupFolder
            End If

            ' mvarExceptionCount is reset only here, before the loop; the gate below compares it
            ' with its value at the start of each row.
            mvarExceptionCount = 0
            rtbLogging.Text = rtbLogging.Text & ""

            ' Rows are counted from 1, so each row is read at index i - 1.
            For i = 1 To rownum
                checkSvcStatus()
                GdViewerWatch.CloseDocument()

                With WFSet.Tables(0).Rows(i - 1)

                    ' The row's profile is loaded first, so WorkflowDataSet follows its workflow.
                    LoadProfileDBSettings(.Item("ProfileName"), MiningProps)
                    ' The workflow task set is reloaded only when the profile names a workflow,
                    ' and it is read below only under that same condition.
                    If MiningProps.WorkflowName <> "" Then
                        WorkflowDataSet = DBLoadWorkFlowTaskstoDataSet(MiningProps.WorkflowName)
                    End If

                    sourcefile = .Item("SourceFile")
                    rtbLogging.Text = rtbLogging.Text & " Processing " & Path.GetFileName(sourcefile) & vbCrLf

                    ' ProcessPath keeps the original path even after sourcefile is replaced by a
                    ' converted PDF. Rejects, QA, workflows and the ".completed" rename all act on
                    ' the original file through it.
                    ProcessPath = sourcefile
                    strSourceExt = LCase(Path.GetExtension(sourcefile))
                    ' This value from the row is replaced: DocType is cleared before the extension
                    ' branch, which alone sets it ("text", "image" or the PDF's own type; HTML
                    ' leaves it empty).
                    DocType = .Item("DocType")
                    DocumentGUID = .Item("UniqueID")

                    'info cant be published till it goes thru workflow engine

                    tifname = Temp_Path() & DocumentGUID & ".tif"
                    jpgname = Temp_Path() & DocumentGUID & ".jpg"
                    ' Snapshot for the gate after conversion: any exception counted from here on
                    ' makes this row be rejected instead of mined.
                    Dim docExceptionStart As Integer = mvarExceptionCount

                    barresults = ""
                    barConfidence = ""
                    strOCRResults = ""
                    strOCRConfidence = ""
                    ' Viewer images and any open document are released before the new file is
                    ' loaded, and silent mode is set for the viewer.
                    GdPictureDocumentUtilities.ReleaseAllGdPictureImages()
                    GdViewerWatch.CloseDocument()
                    GdViewerWatch.Clear()

                    GdViewerWatch.SilentMode = True

                    lblFile.Text = "Processing: " & Path.GetFileName(sourcefile)
                    Application.DoEvents()

                    'Check if we need to backup the file
                    strBakupFileName = MiningProps.BackupFolder & "\" & Path.GetFileName(sourcefile)

                    getBackupFileName(strBakupFileName)

                    ActiveFile.OriginalFile = sourcefile

                    ' When previews are on, a file the viewer cannot display is rejected at once.
                    ' Otherwise it is saved as a JPEG in the temp folder, and that JPEG, not the
                    ' source, is what the viewer shows.
                    If chkSkipPreview.Checked = False Then

                        If GdViewerWatch.DisplayFromFile(sourcefile) <> GdPicture14.GdPictureStatus.OK Then
                            DBAddException(DocumentGUID, "Viewer", "Display File", "Invalid File Format")
                            RejectFile(DocumentGUID, ProcessPath, 0)
                            Continue For
                        End If

                        GdViewerWatch.SaveDocumentToJPEG(jpgname, 80)
                        GdViewerWatch.CloseDocument()

                        GdViewerWatch.DisplayFromFile(jpgname)
                        GdViewerWatch.DisplayFirstPage()
                        GdViewerWatch.SetZoomFitViewer()

                        dbUpdateDocumentLastStep(DocumentGUID, "Viewing")
                        Application.DoEvents()

                    End If
                    ' A short pause between the preview and the conversion steps.
                    Thread.Sleep(100)

                    DocType = ""

                    Dim pdf As GdPicturePDF = Nothing

                    ' The extension was lower-cased earlier and is upper-cased here, so ".Pdf",
                    ' ".PDF" and ".pdf" all match. An extension outside these lists matches no
                    ' branch and reaches the gate with sourcefile unchanged.
                    Select Case strSourceExt.ToUpper
                        Case ".RTF", ".DOCX"
                            DocType = "text"
                            rtbLogging.Text = rtbLogging.Text & "   Converting RTF-Docx to PDF" & vbCrLf
                            ' newFileName receives the converted PDF's path, and that PDF then
                            ' becomes sourcefile. A page count of 0 from the PDF-to-TIF step
                            ' counts as a failed conversion.
                            If IRServices.ConvertRTFDocxtoPDF(sourcefile, newFileName) = False Then
                                DBAddException(DocumentGUID, "Word Conversion", "ConvertRTFDocxtoPDF", "The File could not be converted to PDF")
                                RejectFile(DocumentGUID, sourcefile, 0)
                                Continue For
                            Else

                                sourcefile = newFileName

                                rtbLogging.Text = rtbLogging.Text & "   -Converting PDF to TIF" & vbCrLf
                                PageCount = IRServices.ConvertPDF2TIF(sourcefile, tifname, False, PBarPage, lblPage)
                                If PageCount = 0 Then
                                    DBAddException(DocumentGUID, "PDF Document", "ConvertPDF2TIF", "The File could not be converted to TIF")
                                    RejectFile(DocumentGUID, ProcessPath, 0)
                                    Continue For
                                End If
                                ActiveFile.ActiveImage = tifname
                            End If

                        ' The HTML branch converts to PDF and then to the TIF that mining reads.
                        ' A failed conversion rejects the file.
                        Case ".HTML", ".HTM"
                            Me.Cursor = Cursors.WaitCursor
                            If IRServices.ConvertHTMLtoPDF(sourcefile, newFileName) = False Then
                                Me.Cursor = Cursors.Default
                                DBAddException(DocumentGUID, "HTML Conversion", "COnvertHTMLtoPDF", "The File could not be converted to PDF")
                                RejectFile(DocumentGUID, ProcessPath, 0)
                                Continue For
                            End If
                            Me.Cursor = Cursors.Default
                            sourcefile = newFileName
                            rtbLogging.Text = rtbLogging.Text & "   -Converting PDF to TIF" & vbCrLf
                            PageCount = IRServices.ConvertPDF2TIF(sourcefile, tifname, False, PBarPage, lblPage)
                            If PageCount = 0 Then
                                DBAddException(DocumentGUID, "PDF Document", "ConvertPDF2TIF", "The File could not be converted to TIF")
                                RejectFile(DocumentGUID, ProcessPath, 0)
                                Continue For
                            End If
                            ActiveFile.ActiveImage = tifname

                        ' Images are mined directly: tifname points at the source file itself, and
                        ' only a PDF copy is produced for release.
                        Case ".TIF", ".TIFF", ".JPG", ".JPEG", ".PNG"
                            DocType = "image"
                            ActiveFile.ActiveImage = sourcefile
                            tifname = sourcefile
                            rtbLogging.Text = rtbLogging.Text & "   -Converting Tif to PDF on " & Path.GetFileName(sourcefile) & vbCrLf
                            If IRServices.ConvertImageToPDF(sourcefile, newFileName, IRSession.RenderDPI, PageCount) = False Then
                                DBAddException(DocumentGUID, "Image Conversion", "ConvertImageToPDF", "The File could not be converted to PDF")
                                RejectFile(DocumentGUID, sourcefile, 0)
                                Continue For
                            End If
                            sourcefile = newFileName
                            ' PageCount is set to 1 after conversion, so a three-page TIF has
                            ' barcodes read from page 1 only.
                            PageCount = 1

                        Case ".PDF"
                            ' The PDF is opened only to read its document type and page count,
                            ' then closed before rasterising. ConvertPDF2TIF's return value then
                            ' replaces PageCount.
                            pdf = New GdPicturePDF()
                            pdf.LoadFromFile(sourcefile, False)
                            pdf.GetStat()
                            DocType = GetDocType(pdf)
                            PageCount = pdf.GetPageCount
                            pdf.GetStat()
                            pdf.CloseDocument()
                            pdf.Dispose()

                            rtbLogging.Text = rtbLogging.Text & "  -Converting PDF to TIF" & vbCrLf
                            PageCount = IRServices.ConvertPDF2TIF(sourcefile, tifname, False, PBarPage, lblPage)
                            ' ActiveImage is set before the page count is checked, so it names the
                            ' temp TIF even when the row is rejected on the next line.
                            ActiveFile.ActiveImage = tifname
                            If PageCount = 0 Then
                                DBAddException(DocumentGUID, "PDF Document", "ConvertPDF2TIF", "The File could not be converted to TIF")
                                RejectFile(DocumentGUID, sourcefile, 0)
                                Continue For
                            End If
                    End Select

                    ' Mining goes ahead only if no exception was counted since this row began;
                    ' otherwise the row is rejected in the Else branch.
                    If mvarExceptionCount = docExceptionStart Then

                        NumDocsProcessed += 1
                        Application.DoEvents()
                        dbUpdateDocumentLastStep(DocumentGUID, "Converted")
                        ' The rename and folder templates are stored with the mining results so
                        ' the database holds what the release will be named from.
                        strFileDestinationPath = MiningProps.FileRenameString
                        strFolderName = MiningProps.FolderString

                        If MiningProps.BarcodeMining Then
                            rtbLogging.Text = rtbLogging.Text & "   -Extracting Barcode data" & vbCrLf

                            'Extract the barcodes
                            IRServices.ReadBarcodes(tifname, 1, PageCount)
                            barConfidence = IRServices.PageConfidence(1)
                            barresults = IRServices(1)
                            barType = IRServices.PageBarcodeType(1)
                            'Update database with mining results
                            dbUpdateDocumentBarMining(DocumentGUID, barresults, barConfidence, strFileDestinationPath, strFolderName)
                        End If

                        If MiningProps.TextMining Then
                            rtbLogging.Text = rtbLogging.Text & "   -Extracting OCR Zone data" & vbCrLf

                            ' SetOCRProperties runs before every zone read. A failed read is
                            ' logged as an exception but does not end the row: it goes on to the
                            ' confidence check with empty OCR results.
                            SetOCRProperties()
                            'extract the OCR Zones
                            If Not IRServices.ReadOCRZones(tifname, MiningProps, strOCRResults, strOCRConfidence) Then
                                DBAddException(DocumentGUID, "OCRZone Mining", "ReadOCRZones", "Extracting OCR Zones resulted in an error.")
                            Else
                                'Update the database with mining results
                                dbUpdateDocumentOCRMining(DocumentGUID, strOCRResults, strOCRConfidence, strFileDestinationPath, strFolderName)
                            End If
                        End If
                        ' Default release path; WatchReleaseFile takes this variable ByRef and
                        ' overwrites it with the real destination it builds.
                        activeImageFileName = MiningProps.DestinationFolder & "\" & DocumentGUID & ".pdf"


                        ' Example of the confidence check: with text mining on, OCR confidence
                        ' "92|55" and threshold 80, the 55 falls below 80. The file goes to QA and
                        ' is neither sent to a workflow nor released.
                        If MiningProps.TextMining Or MiningProps.BarcodeMining Then
                            'Check the confidence values
                            If chkDocConfidence(strOCRConfidence, barConfidence, strOCRResults, barresults, MiningProps.QAConfidence) Then

                                rtbLogging.Text = rtbLogging.Text & "  -Confidence levels OK: " & strOCRConfidence & vbCrLf

                                If MiningProps.WorkflowName <> "" Then
                                    rtbLogging.Text = rtbLogging.Text & "  -Processing Workflows" & vbCrLf
                                    ' In the mining path a successful workflow is followed by a
                                    ' release as well. When WatchReleaseFile returns False the row
                                    ' is skipped without being marked Completed, and its status is
                                    ' whatever that call recorded.
                                    If ProcessWorkflows(DocumentGUID, ProcessPath, activeImageFileName, DocType, WorkflowDataSet) = False Then
                                        RejectFile(DocumentGUID, ProcessPath, 0)
                                        Continue For
                                    End If
                                End If

                                'No QA required release the file
                                If WatchReleaseFile(DocumentGUID, sourcefile, activeImageFileName, barresults, strOCRResults) = False Then Continue For
                            Else

                                rtbLogging.Text = rtbLogging.Text & "   -Confidence levels Rejected to QA: " & strOCRConfidence & vbCrLf

                                ' Builds the QA reason from whichever mining kinds are on. For
                                ' example, with both on it reads "Text confidence (92|55) Barcode
                                ' Confidence(3) is below threshold 80".
                                Dim strQAMessage = ""
                                If MiningProps.TextMining = True Then
                                    strQAMessage = "Text confidence (" & strOCRConfidence & ")"
                                End If
                                If MiningProps.BarcodeMining = True Then
                                    strQAMessage = strQAMessage & " Barcode Confidence(" & barConfidence & ")"
                                End If
                                QAFile(DocumentGUID, ProcessPath, strQAMessage + " is below threshold " & MiningProps.QAConfidence, 0)
                                Continue For
                            End If
                        Else

                            ' Without mining, a workflow replaces the release. The original file
                            ' is then renamed with a ".completed" suffix instead of being moved to
                            ' the destination folder.
                            If MiningProps.WorkflowName <> "" Then
                                rtbLogging.Text = rtbLogging.Text & "  -Processing Workflows no Mining" & vbCrLf
                                activeImageFileName = MiningProps.DestinationFolder & "\" & DocumentGUID & ".pdf"

                                If ProcessWorkflows(DocumentGUID, ProcessPath, activeImageFileName, DocType, WorkflowDataSet) = False Then
                                    RejectFile(DocumentGUID, ProcessPath, 0)
                                    Continue For
                                End If
                                sourcefile = activeImageFileName
                                ' An older ".completed" file is deleted first, since File.Move
                                ' throws when the target already exists.
                                If File.Exists(ProcessPath & ".completed") Then File.Delete(ProcessPath & ".completed")
                                File.Move(ProcessPath, ProcessPath & ".completed")
                            Else
                                rtbLogging.Text = rtbLogging.Text & "  -Releasing File" & vbCrLf
                                'no workflow just release the file to the destination Folder
                                If WatchReleaseFile(DocumentGUID, sourcefile, activeImageFileName, barresults, strOCRResults) = False Then Continue For

                            End If

                        End If

                    Else
                        RejectFile(DocumentGUID, ProcessPath, 0)
                        Continue For
                    End If

                    Application.DoEvents()
                    ' Waits the session's configured SleepWait between documents.
                    Thread.Sleep(IRSession.SleepWait)

                    ' Marked Completed after a workflow or a successful release.
                    dbUpdateDocumentStatus(DocumentGUID, "Completed", "", 0)

                    ' The viewer is cleared after each Completed row, so the next row starts from
                    ' an empty viewer.
                    GdPictureDocumentUtilities.ReleaseAllGdPictureImages()
                    GdViewerWatch.CloseDocument()
                    GdViewerWatch.Clear()

                End With

            Next


            ' mvarExceptionCount covers the whole pass, since it is reset only once before the
            ' loop. The Processed tile shows NumDocsProcessed, which this method increases but
            ' never resets.
            mtQA.Text = "<b><font size=""+8""> " & batchQACount.ToString & "</font><br/></b>"
            mtProcessed.Text = "<b><font size=""+8""> " & NumDocsProcessed.ToString & "</font><br/></b>"
            mtExceptions.Text = "<b><font size=""+8""> " & mvarExceptionCount.ToString & "</font><br/></b>"

            lblFile.Text = ""
            GdViewerWatch.CloseDocument()
            Application.DoEvents()
            lblPage.Text = "Watching Folders"

            ' batchexceptions is set only inside WatchReleaseFile, so the toast and the
            ' ExceptionsFound event reflect the count as of the last failed release. The toast is
            ' shown for 3000 ms.
            If batchexceptions > 0 Then

                DevComponents.DotNetBar.ToastNotification.Show(Me, " (" & batchexceptions & ") " & "Exceptions were encountered", My.Resources._513_light_bulb, 3000, CType(4, DevComponents.DotNetBar.eToastGlowColor), CType(4, DevComponents.DotNetBar.eToastPosition))
                RaiseEvent ExceptionsFound(batchexceptions)
            End If
        Catch ex As Exception
            WriteLog("WatchFolder" & ex.Message, 1)
        End Try


    End Sub


    ''' <summary>
    ''' Returns True when every checked confidence reaches the threshold and every checked position
    ''' has a mined value. When neither mining kind is on, nothing is checked and it returns True.
    ''' </summary>
    Private Function chkDocConfidence(ByVal inOCRConfidence As String, ByVal inBarConfidence As String, ByVal inocrresults As String, ByVal inbarresults As String, ConfThreshold As Integer) As Boolean
        Dim bardata() As String
        Dim ocrdata() As String
        Dim i As Integer
        Try

            ' Only the confidence strings are defaulted; a Nothing results string makes Split
            ' throw and ends in the Catch, which returns False.
            If IsNothing(inBarConfidence) Then inBarConfidence = ""
            If IsNothing(inOCRConfidence) Then inOCRConfidence = ""

            ' These sizes have no effect, since both arrays are replaced by the Split results
            ' below.
            ReDim bardata(5)
            ReDim ocrdata(5)

            If MiningProps.TextMining Then
                ' In the text pass, bardata holds the OCR confidences and ocrdata the OCR values,
                ' both split on "|".
                bardata = inOCRConfidence.Split("|")
                ocrdata = inocrresults.Split("|")
                For i = 0 To 2
                    ' A position is checked when the split has a non-empty field there, so "92|55"
                    ' and "92|55|" both check 92 and 55, and a lone "92" checks 92. At most the
                    ' first three positions are looked at.
                    If bardata.Length > i AndAlso bardata(i) <> "" Then
                        ' A confidence with no matching value fails the check. If the values
                        ' string has fewer fields than the confidences, the index throws and the
                        ' Catch returns False.
                        If ocrdata(i).Length = 0 Then
                            Return False
                        Else
                            ' A confidence that is not numeric is not compared, so it never fails
                            ' the check on its own.
                            If IsNumeric(bardata(i)) Then
                                If CDbl(bardata(i)) < ConfThreshold Then Return False
                            End If
                        End If

                    End If
                Next
            End If

            ' The barcode pass uses the same position rules on the barcode confidence and result
            ' strings.
            If MiningProps.BarcodeMining Then
                bardata = inBarConfidence.Split("|")
                ocrdata = inbarresults.Split("|")

                For i = 0 To 2
                    If bardata.Length > i AndAlso bardata(i) <> "" Then
                        If ocrdata(i).Length = 0 Then
                            Return False
                        Else
                            If IsNumeric(bardata(i)) Then

                                ' Barcode confidences are compared against one twentieth of the
                                ' threshold. For example, threshold 80 gives 4, so a confidence of
                                ' 3 fails and 5 passes.
                                If CDbl(bardata(i)) < ConfThreshold / 20 Then
                                    Return False
                                End If
                            End If
                        End If
                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Builds the destination path from the profile's rename and folder templates, creates its
    ''' folder, keeps a backup copy and moves InFile there. The final path is returned through
    ''' outDestPath. Every failure path returns False; the directory and general failures also mark
    ''' the document Rejected.
    ''' </summary>
    Private Function WatchReleaseFile(ByVal inGUID As String, ByVal InFile As String, ByRef outDestPath As String, ByVal strBarcodes As String, ByVal strTextmined As String) As Boolean

        Dim strDestFileName As String
        Dim strFolderName As String
        Dim strBackupFileName As String

        Try
            strDestFileName = ""
            strFolderName = ""
            outDestPath = ""
            strBackupFileName = ""

            ' The file name is built from the rename template with the barcode and text values
            ' separated by "|". An empty result falls back to a new GUID, so a name always exists.
            strDestFileName = GetFileName(MiningProps.FileRenameString, strBarcodes, "|", strDestFileName, strTextmined, 1)

            If strDestFileName = "" Then strDestFileName = System.Guid.NewGuid.ToString

            ' Both placeholders are filled with the same split number.
            If strDestFileName.ToLower.Contains("%split") Then
                strDestFileName = strDestFileName.Replace("%split", ActiveFile.SplitNumber.ToString)
            End If
            If strDestFileName.ToLower.Contains("%seq") Then
                strDestFileName = strDestFileName.Replace("%seq", ActiveFile.SplitNumber.ToString)
            End If

            ' The file name is cleaned before the folder template is built, and the cleaned name
            ' is what the folder template receives.
            strDestFileName = ReplaceSpecialCharacters(strDestFileName, True)
            'folder name:
            If MiningProps.FolderString <> "" Then
                strFolderName = GetFileName(MiningProps.FolderString, strBarcodes, "|", strDestFileName, strTextmined, 1)
                strFolderName = ReplaceSpecialCharacters(strFolderName, True)

                If strFolderName.ToLower.Contains("%split") Then
                    strFolderName = strFolderName.Replace("%split", ActiveFile.SplitNumber.ToString)
                End If
                If strFolderName.ToLower.Contains("%seq") Then
                    strFolderName = strFolderName.Replace("%seq", ActiveFile.SplitNumber.ToString)
                End If

                ' Example: destination "D:\Out", folder "ACME" and name "INV1" give
                ' "D:\Out\ACME\INV1.pdf"; with no folder template the result is "D:\Out\INV1.pdf".
                outDestPath = strFolderName & "\" & strDestFileName & ".pdf"

            Else
                'there is no folder location specified
                outDestPath = strDestFileName & ".pdf"
            End If

            outDestPath = MiningProps.DestinationFolder & "\" & outDestPath

            'create the Directory

            If Not Directory.Exists(Path.GetDirectoryName(outDestPath)) Then
                Try
                    Directory.CreateDirectory(Path.GetDirectoryName(outDestPath))
                Catch ex As Exception
                    ' A directory failure rejects the document and returns False.
                    mvarExceptionCount += 1
                    batchexceptions = mvarExceptionCount
                    dbUpdateDocumentStatus(inGUID, "Rejected", "Problem creating destination directory.", 0)
                    DBAddException(inGUID, "CreateDirectory", "CreateDirectory", "Problem creating destination directory.")
                    Return False
                End Try
            End If

            ' FileInUse is asked a second time. If the file has become free in between, it is
            ' moved at once, without the name-collision and backup steps in the Else branch.
            If FileInUse(InFile) Then
                If FileInUse(InFile) Then
                    mvarExceptionCount += 1
                    DBAddException(inGUID, "FileInUse", "Open File", "File is in use by another process")
                    Return False
                Else
                    MoveFile(InFile, outDestPath)
                End If
            Else
                ' An existing file at the destination is not overwritten; GetSequFileName supplies
                ' a different path.
                If File.Exists(outDestPath) Then
                    outDestPath = GetSequFileName(outDestPath)
                End If

                ' The backup copy is taken before the move, and a backup name that already exists
                ' is likewise replaced through GetSequFileName.
                If MiningProps.BackupFolder <> "" Then
                    strBackupFileName = MiningProps.BackupFolder & "\" & Path.GetFileName(InFile)
                    If File.Exists(strBackupFileName) Then strBackupFileName = GetSequFileName(strBackupFileName)
                    File.Copy(InFile, strBackupFileName)
                End If

                MoveFile(InFile, outDestPath)

                rtbLogging.Text = rtbLogging.Text & "   File Released OK" & vbCrLf

                ' The last step is recorded as "Split" after a successful release.
                dbUpdateDocumentLastStep(inGUID, "Split")
            End If

            Return True

        Catch ex As Exception
            ' Any other failure in the steps above is recorded with the same Rejected status and
            ' directory message as a failed CreateDirectory.
            mvarExceptionCount += 1
            batchexceptions = mvarExceptionCount
            dbUpdateDocumentStatus(inGUID, "Rejected", "Problem creating destination directory.", 0)
            DBAddException(inGUID, "CreateDirectory", "CreateDirectory", "Problem creating destination directory.")

            Return False
        End Try

    End Function

End Class
