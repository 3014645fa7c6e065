' Document workflows for the watch-folder form live here: a PDF is OCRed when needed, then
' searched for each workflow rule's pattern hits, which are redacted, highlighted and logged as
' privacy details, and the result is saved to a destination path. Failed files are renamed with a
' .rejected suffix, and files for review are moved into the QC folder. Each move updates the
' document's status in the database and the counter text on the matching metro tile. The tile
' click handlers query the DocsProcessed table, filtered by the optional date picker, into
' DataGridAudit, and the start button toggles the watch timer through StartProcess and StopWatch.
Imports System.IO
Imports System.Data.OleDb
Imports System.Threading
Imports Microsoft.Win32
Imports System.Drawing.Printing

Imports DevComponents.DotNetBar.Controls


Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar

Imports RestSharp
Imports Newtonsoft.Json
Partial Public Class frmWatchFolder
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Opens filename, runs every row of wfDataSet.Tables(0) as a rule against it, and saves the
    ''' result to strdestfile; returns True when the dataset is empty or the run completes, and
    ''' False when an exception ends it. Each rule's hits go into lvInfractions as well as the PDF
    ''' and audit tables, so the list view keeps growing across files unless it is cleared
    ''' elsewhere.
    ''' </summary>
    <Obsolete>
    Private Function ProcessWorkflows(ByVal guid As String, ByVal filename As String, ByVal strdestfile As String, ByVal inDocType As String, ByVal wfDataSet As DataSet) As Boolean
        Dim gpImage As GdPicture14.GdPicturePDF = Nothing
        Try
            ' A missing dataset or one with no tables counts as success, and filename is never
            ' opened or copied to strdestfile.
            If IsNothing(wfDataSet) Then Return True
            If wfDataSet.Tables.Count = 0 Then Return True


            Dim thisRow As DataRow
            Dim strTaskName As String
            Dim strWFtaskType As String
            Dim strRedactionMethod As String
            Dim strRegex As String

            Dim totalRegexHits As Integer = 0
            ' Both arrays have 1000 slots (indexes 0 to 999); PDFFindinPDF fills arrRegexFound
            ' from index 0.
            Dim arrRegexFound(999) As String
            Dim arrPageNumInfraction(999) As Integer

            Dim fileTotalInfractions As Integer = 0
            Dim nextAvailRow As Integer = 0

            Dim taskHits As Integer = 0
            ' foundItem is the 1-based occurrence index given to SearchText, so 1 means the first
            ' match of a string.
            Dim foundItem As Integer = 1
            Dim j As Integer
            Dim strAllSplitStarts As String = ""
            Dim nextinfraction As Integer = 0
            Dim strFoundInfractions As String = ""
            Dim gpStat As GdPicture14.GdPictureStatus

            gpImage = New GdPicture14.GdPicturePDF()
            gpImage.LoadFromFile(filename, True)

            ' Only "pdfimage" and "image" documents, in any letter case, are OCRed, because text
            ' searching needs a text layer on the pages. OCR failure is logged as an exception,
            ' and the rules still run on the un-OCRed document.
            If inDocType.ToLower() = "pdfimage" Or inDocType.ToLower() = "image" Then
                rtbLogging.Text &= "  OCRing File" & vbCrLf
                If OCRPDF(gpImage) Then
                    dbUpdateDocumentLastStep(guid, "OCR")
                Else
                    DBAddException(guid, "OCRPDF", "OCRAllPages", "Problem OCRING File.")
                End If
            End If
            ' The four column reads below assign to String, so a DBNull in Tasktype, TaskName,
            ' RedactionMethod or TaskParams throws, and the outer Catch turns that into a False
            ' return.
            For idx = 0 To wfDataSet.Tables(0).Rows.Count - 1
                thisRow = wfDataSet.Tables(0).Rows(idx)
                strWFtaskType = thisRow("Tasktype")
                strTaskName = thisRow("TaskName")

                strRedactionMethod = thisRow("RedactionMethod")
                strRegex = thisRow("TaskParams")
                rtbLogging.Text &= "  -Processing Workflow rule: " & strTaskName & vbCrLf
                ' Taken before this rule's hits are added to lvInfractions. Hit idy is then read
                ' back from row nextinfraction + idy - 1, and the value is never below 0.
                nextinfraction = lvInfractions.Items.Count
                If nextinfraction < 0 Then nextinfraction = 0

                ' The task type is matched in lower case, so "RedactAudit" selects the same branch
                ' as "redactaudit"; types matching no Case fall through to the hit totals below.
                Select Case strWFtaskType.ToLower
                    Case "redact", "audit", "redactaudit"
                        If inDocType.ToLower() = "pdfimage" Or inDocType.ToLower() = "image" Then
                            ' For image documents the helper adds its hits to lvInfractions itself
                            ' and returns their count, so the loop below reads each hit back from
                            ' the rows it appended after nextinfraction.
                            totalRegexHits = IRServices.PDFImageGetRegexHitCount(gpImage, strTaskName, strRegex, 1, lvInfractions, True, True)
                            For idy As Integer = 1 To totalRegexHits
                                foundItem = 1
                                gpImage.SelectPage(1)
                                Dim Sleft As Single
                                Dim [STop] As Single
                                Dim sRight As Single
                                Dim sBottom As Single

                                ' Every occurrence of the hit text is visited by raising foundItem
                                ' until SearchText returns False. Page 1 is the page selected and
                                ' passed to the helpers.
                                Do While gpImage.SearchText(lvInfractions.Items(nextinfraction + (idy) - 1).Text, foundItem, False, True, True, Sleft, [STop], sRight, sBottom)
                                    ' Contains rather than equality lets "redactaudit" run both
                                    ' the redaction and the audit record for the same occurrence.
                                    If strWFtaskType.ToLower.Contains("redact") Then IRServices.PDFImageAddRedactRegion(gpImage, strRedactionMethod, strTaskName, 1, foundItem, Sleft, [STop], sRight, sBottom, True)
                                    ' The region is stored as left|top|right|bottom, e.g.
                                    ' "10|20|110|35", together with the user's email, rule name,
                                    ' matched text, page 1 and occurrence index.
                                    If strWFtaskType.ToLower.Contains("audit") Then DBAddPrivacyDetails(strPrivacyAuditConn, CurrentUser.EmailAddress, strTaskName, lvInfractions.Items(nextinfraction + (idy) - 1).Text, 1, foundItem, Sleft & "|" & [STop] & "|" & sRight & "|" & sBottom, filename, guid)
                                    foundItem += 1
                                Loop

                            Next idy
                        Else


                            foundItem = 1
                            ' For text PDFs the helper returns the hit count and fills
                            ' arrRegexFound, and this branch builds the lvInfractions rows itself.
                            totalRegexHits = IRServices.PDFFindinPDF(strTaskName, strRegex, gpImage, 1, arrRegexFound)
                            For idz As Integer = 1 To totalRegexHits
                                Dim liInfraction As New ListViewItem
                                liInfraction.Text = arrRegexFound(idz - 1)
                                liInfraction.SubItems.Add(strTaskName)
                                ' The columns added are the rule name, the page as "1", and the
                                ' rule's total hit count, repeated on every row of that rule.
                                liInfraction.SubItems.Add(1.ToString)
                                liInfraction.SubItems.Add(totalRegexHits.ToString)
                                lvInfractions.Items.Add(liInfraction)
                                foundItem = 1
                                Dim Sleft As Single
                                Dim [STop] As Single
                                Dim sRight As Single
                                Dim sBottom As Single

                                Do While gpImage.SearchText(liInfraction.Text, foundItem, False, True, True, Sleft, [STop], sRight, sBottom)
                                    If strWFtaskType.ToLower.Contains("redact") Then IRServices.PDFImageAddRedactRegion(gpImage, strRedactionMethod, strTaskName, 1, foundItem, Sleft, [STop], sRight, sBottom, True)
                                    If strWFtaskType.ToLower.Contains("audit") Then
                                        ' Audit hits are also marked with a "highlight" region, so
                                        ' an audit-only rule still marks the match visibly in the
                                        ' saved file.
                                        IRServices.PDFImageAddRedactRegion(gpImage, "highlight", strTaskName, 1, foundItem, Sleft, [STop], sRight, sBottom, True)

                                        DBAddPrivacyDetails(strPrivacyAuditConn, CurrentUser.EmailAddress, strTaskName, liInfraction.Text, 1, foundItem, Sleft & "|" & [STop] & "|" & sRight & "|" & sBottom, filename, guid)
                                    End If
                                    foundItem += 1
                                Loop
                            Next idz
                        End If

                    ' Split and bookmark rules jump past the hit totals, so their rows add nothing
                    ' to the file's infraction count.
                    Case "split"
                        GoTo missingword
                    Case "bookmark"
                        GoTo missingword

                End Select

                If totalRegexHits > 0 Then
                    fileTotalInfractions += totalRegexHits
                    ' Rule names are joined with a trailing pipe. For example, if rule SSN finds 3
                    ' hits and Email finds 0, the total is 3 and the string is "SSN|".
                    strFoundInfractions &= strTaskName & "|"
                End If

missingword:
            Next idx

            ' A failed save is only logged through GetStat; the function still returns True
            ' afterwards.
            gpImage.SaveToFile(strdestfile) 'Save PDF file
            gpStat = gpImage.GetStat()
            If gpStat <> GdPicture14.GdPictureStatus.OK Then
                DBAddException(guid, "ProcessWorkflow", "Saving File", gpStat.ToString)
            End If
            gpImage.CloseDocument()
            ' An infraction row is written with status "qc" only when at least one rule found
            ' hits.
            If fileTotalInfractions > 0 Then
                DBAddPrivacyInfraction(filename, strdestfile, CurrentUser.EmailAddress, fileTotalInfractions, strFoundInfractions, guid, "qc")
            End If

            Return True
        Catch ex As Exception
            ' The document is closed on failure too, so the source file is not left open by the
            ' GdPicture object.
            If gpImage IsNot Nothing Then gpImage.CloseDocument()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Replaces each page of inPDF in place with an OCRed copy and keeps page order and count. A
    ''' page whose TIFF save or OCR fails keeps its original content, and True is still returned;
    ''' only an exception gives False.
    ''' </summary>
    Private Function OCRPDF(ByRef inPDF As GdPicture14.GdPicturePDF) As Boolean
        Dim pdfImage As New GdPicture14.GdPictureImaging
        Dim pdfOCRPage As New GdPicture14.GdPicturePDF
        Try
            Dim OpenPreOCROrig As Integer
            Dim iPGcnt = inPDF.GetPageCount

            For i As Integer = 1 To iPGcnt
                ' DoEvents lets the form repaint between pages, since OCR runs on the UI thread.
                Application.DoEvents()
                inPDF.SelectPage(i)
                OpenPreOCROrig = inPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True, 0)
                pdfImage.ConvertTo1Bpp(OpenPreOCROrig)
                ' The page is rendered at IRSession.RenderDPI, made one-bit and saved as CCITT4, a
                ' bilevel TIFF compression. The same temp file names are overwritten for every page.
                Dim saveStatus As GdPicture14.GdPictureStatus = pdfImage.SaveAsTIFF(OpenPreOCROrig, Temp_Path() & "\ocrClip.tif", GdPicture14.TiffCompression.TiffCompressionCCITT4)
                pdfImage.ReleaseGdPictureImage(OpenPreOCROrig)
                ' The image is released before this check, so skipping a page leaks no rendered
                ' image.
                If saveStatus <> GdPicture14.GdPictureStatus.OK Then Continue For
                ' These OCR settings are shared fields of IRServices and stay set after this call
                ' returns.
                IRServices.OCRThickenCharacters = False
                IRServices.OCRRemUnderlines = False
                IRServices.OCRRemoveGridLines = True
                If IRServices.OCRNicomZone("fullpage", Temp_Path() & "\ocrClip.tif", 1, 1, Temp_Path() & "\ocrpage.pdf") Then
                    pdfOCRPage.LoadFromFile(Temp_Path() & "\ocrpage.pdf", True)
                    ' The OCRed page is appended, swapped into position i, then the original, now
                    ' last, is deleted. With 3 pages and i = 2: [1,2,3,O] becomes [1,O,3,2] after
                    ' the swap, then [1,O,3], so the page count stays iPGcnt and the loop bound
                    ' stays valid.
                    inPDF.ClonePage(pdfOCRPage, 1)
                    inPDF.SwapPages(i, inPDF.GetPageCount)
                    inPDF.DeletePage(inPDF.GetPageCount)
                    pdfOCRPage.CloseDocument()

                End If
            Next
            Return True
        Catch ex As Exception
            Return False
        Finally
            ' pdfOCRPage is closed again here so an exception in the middle of a page still
            ' releases it.
            pdfOCRPage.CloseDocument()
            pdfOCRPage.Dispose()
            pdfImage.Dispose()
        End Try

    End Function

    Private Function ProcessWorkflows(ByVal guid As String, ByVal filename As String) As Boolean
        Try
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Counts the file as an exception, renames it beside itself with a .rejected suffix, and
    ''' records the Rejected status and exception row. If the rename throws, for example because a
    ''' .rejected file of that name already exists, False is returned, no status is written, and
    ''' both counters have already risen.
    ''' </summary>
    Private Function RejectFile(ByVal inGUID As String, ByVal InFile As String, Optional ByVal IntPageCount As Integer = 0) As Boolean
        Try
            mvarExceptionCount += 1
            batchexceptions += 1
            System.IO.File.Move(InFile, InFile & ".rejected")
            WriteLog("MoveFile: Error moving the file " & InFile, 1)
            ' Overwrites the increment above, so the Rejects tile shows mvarExceptionCount, which
            ' rises by 1 per rejected file.
            batchexceptions = mvarExceptionCount
            ' Both branches pass the page count, with 0 when none was given or the value is not
            ' positive.
            If IntPageCount > 0 Then
                dbUpdateDocumentStatus(inGUID, "Rejected", "This file has been rejected.", IntPageCount)
            Else
                dbUpdateDocumentStatus(inGUID, "Rejected", "This file has been rejected.", 0)
            End If
            DBAddException(inGUID, "Rejected", "RejectFile", "This file has been rejected.")
            mtRejects.TileColor = CType(8, DevComponents.DotNetBar.Metro.eMetroTileColor)
            ' The HTML-like markup is DotNetBar text formatting that puts the count in large bold
            ' type on the tile.
            mtRejects.Text = "<b><font size=""+10""> " & batchexceptions.ToString & "</font><br/></b>"
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Moves InFile into QCFolder under the document GUID, keeping the source extension, and sets
    ''' status QC with inDesc. Each successful call raises FileSenttoQA. batchQACount is incremented
    ''' before the move, so a failed move still raises the tile count, although the text only
    ''' refreshes on a success.
    ''' </summary>
    Private Function QAFile(ByVal inGUID As String, ByVal InFile As String, ByVal inDesc As String, Optional ByVal IntPageCount As Integer = 0) As Boolean
        Try
            Dim strMoveDest As String
            batchQACount += 1
            ' For example, a GUID "abc" and source "scan.PDF" give QCFolder\abc.PDF.
            strMoveDest = QCFolder & "\" & inGUID & Path.GetExtension(InFile)
            If File.Exists(strMoveDest) Then
                ' On a name clash the destination comes from GetSequFileName, called with the
                ' source path rather than the QC path.
                strMoveDest = GetSequFileName(InFile)
            End If
            File.Move(InFile, strMoveDest)
            dbUpdateDocumentStatus(inGUID, "QC", inDesc, IntPageCount)
            mtQA.Text = "<b><font size=""+8""> " & batchQACount.ToString & " Total</font><br/></b>"
            RaiseEvent FileSenttoQA(inGUID)

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns every running process that has a loaded module whose path equals strFile, ignoring
    ''' letter case. A process whose modules cannot be read, or that exits while being checked,
    ''' throws and is skipped by the empty Catch.
    ''' </summary>
    Private Function getFileProcesses(ByVal strFile As String) As ArrayList
        Dim arrProcesses As New ArrayList
        arrProcesses.Clear()
        Dim curProcess As Process
        Dim arrAllProcesses() As Process = Process.GetProcesses
        For pidx As Integer = 0 To arrAllProcesses.GetUpperBound(0)
            curProcess = arrAllProcesses(pidx)
            Try
                If curProcess.HasExited = False Then
                    Dim mods As ProcessModuleCollection = curProcess.Modules
                    For i As Integer = 0 To mods.Count - 1

                        If mods(i).FileName.ToLower.CompareTo(strFile.ToLower) = 0 Then
                            arrProcesses.Add(curProcess)
                            ' One match is enough, so each process is added at most once.
                            Exit For
                        End If
                    Next
                End If
            Catch ex As Exception
            End Try

        Next
        Return arrProcesses
    End Function


    ''' <summary>
    ''' Probes with a shared read-only open through the VB file-number functions; any failure to
    ''' open, such as a lock held by another process, is reported as in use. A file that does not
    ''' exist is reported as not in use.
    ''' </summary>
    Public Function FileInUse(ByVal sFile As String) As Boolean
        If File.Exists(sFile) Then
            Try
                Dim F As Short = FreeFile()
                FileOpen(F, sFile, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
                FileClose(F)
                Return False
            Catch
                Return True
            End Try
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' A file named svcstop.txt in the application folder acts as a stop signal: when it exists the
    ''' run is logged and the process ends at once.
    ''' </summary>
    Private Sub checkSvcStatus()
        Try
            Dim svcStopFile As String = App_Path() & "\svcstop.txt"
            If IO.File.Exists(svcStopFile) Then
                WriteLog("   Service Stopped", 1)
                ' End follows Application.Exit so the process stops immediately instead of
                ' returning to the caller.
                Application.Exit()
                End
            End If

        Catch ex As Exception
            WriteLog("   checkSvcStatus Exception " & ex.Message, 1)
        End Try

    End Sub
    ''' <summary>
    ''' Returns origfileName when it is free, otherwise the first free name_N.ext with N from 1 to
    ''' 1000 in the same folder. For example, if report.pdf and report_1.pdf exist, the result is
    ''' report_2.pdf. If all 1000 are taken, the original name is returned even though it exists.
    ''' </summary>
    Private Function getBackupFileName(origfileName As String) As String
        Dim thisCounter As Integer
        Dim directory As String = Path.GetDirectoryName(origfileName)
        Dim filename As String = Path.GetFileNameWithoutExtension(origfileName)
        Dim checkfileAs As String
        Dim extension As String = Path.GetExtension(origfileName)

        If (Not File.Exists(origfileName)) Then
            Return origfileName
        End If
        For thisCounter = 1 To 1000
            checkfileAs = filename & "_" & thisCounter & extension
            checkfileAs = directory & "\" & checkfileAs
            If Not (IO.File.Exists(checkfileAs)) Then
                Return checkfileAs
            End If

        Next
        Return origfileName
    End Function

    ''' <summary>
    ''' The folder is chosen in the profile settings, so this button only shows a desktop alert
    ''' pointing there.
    ''' </summary>
    Private Sub cmdBrowseFolder1_Click(sender As Object, e As EventArgs)
        Dim notifyText = "Please configure your source folder within the selected profile Input/Output settings."
        DevComponents.DotNetBar.Controls.DesktopAlert.Show(notifyText, ChrW(&HF005).ToString(), eSymbolSet.Awesome, Nothing, CType(8, eDesktopAlertColor), CType(2, eAlertPosition), 7, Nothing, AddressOf AlertClicked)

    End Sub

    Private Sub cmdBrowseOut1_Click(sender As Object, e As EventArgs)
        Dim notifyText = "Please configure your output folder within the selected profile Input/Output settings."
        DevComponents.DotNetBar.Controls.DesktopAlert.Show(notifyText, ChrW(&HF005).ToString(), eSymbolSet.Awesome, Nothing, CType(8, eDesktopAlertColor), CType(2, eAlertPosition), 7, Nothing, AddressOf AlertClicked)

    End Sub

    Private Sub LoadProfile()

    End Sub
    Private Sub AlertClicked(ByVal alertId As Long)


    End Sub

    ''' <summary>
    ''' Fills DataGridAudit with completed documents and DataGridAuditDetails with split documents,
    ''' both filtered by the date picker when it has a value. The tile text then shows both counts,
    ''' and any exception is only logged.
    ''' </summary>
    Private Sub mtProcessed_Click(sender As Object, e As EventArgs) Handles mtProcessed.Click
        Try
            Dim strSQL As String
            sTabControlWatching.SelectedTab = tabAudit
            Dim ds As New DataSet()
            Dim ds2 As New DataSet()

            ' "Complete%" matches any status that begins with Complete.
            strSQL = "SELECT  ID, FileName, ProfileName, WorkFlow,  LastStep, ExtractedText, ExtractedBarcodes, CreatedDate, PagesProcessedCount  from DocsProcessed where Status like 'Complete%' "
            If (Not DateInputWatch.IsEmpty) Then
                ' Access needs #date# literals and other databases use quoted strings.
                ' Access literals are written year-month-day; ToShortDateString follows the current culture's format.
                If IRSession.AuditDBType.ToLower = "access" Then
                    strSQL &= " AND CREATEDDATE >= #" & DateInputWatch.Value.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) & "#;"
                Else
                    strSQL &= " AND CREATEDDATE >= '" & DateInputWatch.Value.ToShortDateString & "';"
                End If
            End If
            ds = ModDB.getDataSet(strSQL, strPrivacyAuditConn, IRSession.AuditDBType)
            ' With no result table the handler returns after switching tabs, leaving the grid and
            ' tile as they were.
            If ds.Tables.Count = 0 Then Exit Sub
            DataGridAudit.DataSource = ds.Tables(0)
            ' Widths are set for the first seven of the nine returned columns; the rest keep their
            ' default widths.
            DataGridAudit.Columns(0).Width = 55
            DataGridAudit.Columns(1).Width = 125
            DataGridAudit.Columns(2).Width = 100
            DataGridAudit.Columns(3).Width = 100
            DataGridAudit.Columns(4).Width = 225
            DataGridAudit.Columns(5).Width = 225
            DataGridAudit.Columns(6).Width = 125

            DataGridAudit.Refresh()
            Dim icount As Integer = (ds.Tables(0).Rows.Count)
            mtProcessed.Text = "<b><font size=""+8""> " & icount.ToString & "</font><br/></b>"

            sTabControlWatching.SelectedTab = tabAudit

            '----------------  is there a split?
            If IRSession.AuditDBType.ToLower = "access" Then
                ' Only exact status Split counts here, unlike the prefix match used for completed
                ' files.
                strSQL = "SELECT ID, FileName, ProfileName, WorkFlow, ExtractedText, ExtractedBarcodes, CreatedDate from DocsProcessed where Status='Split' "
                If (Not DateInputWatch.IsEmpty) Then strSQL &= " AND CREATEDDATE >= #" & DateInputWatch.Value.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) & "#;"
            Else
                strSQL = "SELECT ID, FileName, ProfileName, WorkFlow, ExtractedText, ExtractedBarcodes, CreatedDate from DocsProcessed where Status='Split' "
                If (Not DateInputWatch.IsEmpty) Then strSQL &= " AND CREATEDDATE >= '" & DateInputWatch.Value.ToShortDateString & "';"
            End If
            ds2 = ModDB.getDataSet(strSQL, strPrivacyAuditConn, IRSession.AuditDBType)
            ' If the split query yields no table, the tile keeps only the completed count and the
            ' tab captions are not updated.
            If ds2.Tables.Count = 0 Then Exit Sub
            DataGridAuditDetails.DataSource = ds2.Tables(0)
            Dim icount2 As Integer = (ds2.Tables(0).Rows.Count)
            mtProcessed.Text &= "<b><font size=""+2""> " & icount2.ToString & " Splits</font><br/></b>"
            TabItemAuditFiles.Text = "Processed Files"
            TabItemDetails.Text = "Splits Created"
            TabItemDetails.Visible = True

        Catch ex As Exception
            WriteLog("   mtProcessed_Click Exception " & ex.Message, 1)
        End Try


    End Sub

    ''' <summary>
    ''' Shows the error log tab instead of querying the database.
    ''' </summary>
    Private Sub mtExceptions_Click(sender As Object, e As EventArgs) Handles mtExceptions.Click
        sTabControlWatching.SelectedTab = tabItemStatus
        TabControlRight.SelectedTab = TabItemErrorLog

    End Sub


    ''' <summary>
    ''' Pending and Releasing documents are listed together; unlike the processed tile, this handler
    ''' has no Try, so a database error propagates to the caller.
    ''' </summary>
    Private Sub mtPendingTasks_Click(sender As Object, e As EventArgs) Handles mtPendingTasks.Click
        Dim strSQL As String
        sTabControlWatching.SelectedTab = tabAudit
        Dim ds As New DataSet()
        strSQL = "SELECT ID, FileName, ProfileName, WorkFlow, ExtractedText, ExtractedBarcodes, CreatedDate  from DocsProcessed where (Status='Pending' or Status='Releasing') "
        If (Not DateInputWatch.IsEmpty) Then
            If IRSession.AuditDBType.ToLower = "access" Then
                strSQL &= " AND CREATEDDATE >= #" & DateInputWatch.Value.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) & "#;"
            Else
                strSQL &= " AND CREATEDDATE >= '" & DateInputWatch.Value.ToShortDateString & "';"
            End If
        End If
        ds = ModDB.getDataSet(strSQL, strPrivacyAuditConn, IRSession.AuditDBType)
        If ds.Tables.Count = 0 Then Exit Sub
        DataGridAudit.DataSource = ds.Tables(0)
        DataGridAudit.Columns(0).Width = 55
        DataGridAudit.Columns(1).Width = 325
        DataGridAudit.Columns(2).Width = 100
        DataGridAudit.Columns(3).Width = 100
        DataGridAudit.Columns(4).Width = 225
        DataGridAudit.Columns(5).Width = 225
        DataGridAudit.Columns(6).Width = 125


        DataGridAudit.Refresh()
        Dim icount As Integer = (ds.Tables(0).Rows.Count)
        mtPendingTasks.Text = "<br/><b><font size=""+8""> " & icount.ToString & "</font><br/></b>"
        TabItemDetails.Visible = False
        TabItemAuditFiles.Text = "Pending Files"


    End Sub

    Private Sub mtRejects_Click(sender As Object, e As EventArgs) Handles mtRejects.Click
        Dim strSQL As String
        sTabControlWatching.SelectedTab = tabAudit
        Dim ds As New DataSet()
        ' The wildcards on both sides match any status that contains Rejected.
        strSQL = "SELECT ID, FileName, profileName, Status, LastStep, Description, Createddate FROM DocsProcessed WHERE STATUS like '%Rejected%' "
        If (Not DateInputWatch.IsEmpty) Then
            If IRSession.AuditDBType.ToLower = "access" Then
                strSQL &= " AND CREATEDDATE >= #" & DateInputWatch.Value.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) & "#;"
            Else
                strSQL &= " AND CREATEDDATE >= '" & DateInputWatch.Value.ToShortDateString & "';"
            End If
        End If
        ds = ModDB.getDataSet(strSQL, strPrivacyAuditConn, IRSession.AuditDBType)
        If ds.Tables.Count = 0 Then Exit Sub
        DataGridAudit.DataSource = ds.Tables(0)
        DataGridAudit.Columns(0).Width = 55
        DataGridAudit.Columns(1).Width = 220
        DataGridAudit.Columns(2).Width = 125
        DataGridAudit.Columns(3).Width = 125
        DataGridAudit.Columns(4).Width = 125
        DataGridAudit.Columns(5).Width = 425

        DataGridAudit.Refresh()
        Dim icount As Integer = (ds.Tables(0).Rows.Count)
        ' The tile shows the database count and replaces the batch count set by RejectFile.
        mtRejects.Text = "<br/><b><font size=""+8""> " & icount.ToString & "</font><br/></b>"
        TabItemDetails.Visible = False
        TabItemAuditFiles.Text = "Rejected Files"
    End Sub

    ''' <summary>
    ''' Freemium sessions only get a toast. Otherwise the Tag string, compared in lower case,
    ''' decides the direction: "running" stops, and anything else starts. Tag must hold a string,
    ''' because ToLower is called on it late-bound.
    ''' </summary>
    Private Sub btnStart_Click(sender As Object, e As EventArgs)
        If IRSession.isFreemium = True Then
            popupFreemium("This feature is only available with licensed versions of " & Application.ProductName)
            Exit Sub
        End If

        'Stop Watching folder
        If btnStart.Tag.tolower = "running" Then
            btnStart.Tag = "Stopped"
            btnStart.Text = "Stopped"
            btnStart.SymbolColor = Color.OrangeRed
            StopWatch()

            ' The splitter is collapsed while stopped and opened to 270 while running.
            scWatch.SplitterDistance = 0
        Else 'Start watching folder
            sTabControlWatching.SelectedTab = tabWatching
            btnStart.Tag = "Running"
            btnStart.Text = "Running"
            btnStart.SymbolColor = Color.DarkGreen
            scWatch.SplitterDistance = 270
            StartProcess()
        End If
    End Sub
    Private Sub popupFreemium(ByVal inString As String)
        Try
            DevComponents.DotNetBar.ToastNotification.ToastBackColor = Color.MediumPurple
            DevComponents.DotNetBar.ToastNotification.Show(Me, inString, My.Resources._513_light_bulb, 5000, CType(4, DevComponents.DotNetBar.eToastGlowColor), CType(1, DevComponents.DotNetBar.eToastPosition))

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Marks the form as watching and resets mvarExceptionCount, so the count StopWatch reports
    ''' covers only this run, then starts TimerWatch.
    ''' </summary>
    Private Sub StartProcess()
        WriteLog("Start button Selected", 2)
        blnIsWatching = True

        ' The label reflects the session mode, with ProcessFolder showing Processing instead of
        ' Watching.
        If IRSession.ProcessFolder = True Then
            lblStartTitle.Text = "Processing"
        Else
            lblStartTitle.Text = "Watching"
        End If
        lblStartTitle.ForeColor = Color.LightGreen
        RaiseEvent CollapseLeftPanel()
        TimerWatch.Enabled = True
        mvarExceptionCount = 0

        WriteLog("Starting Timer Event" & vbCrLf, 2)
        ' The form is narrowed to 350 pixels once watching starts.
        Me.Width = 350

        TimerWatch.Start()


    End Sub

    ''' <summary>
    ''' Stops TimerWatch and updates the label; when exceptions were counted during the run it shows
    ''' a toast and raises ExceptionsFound with that count.
    ''' </summary>
    Private Sub StopWatch()
        blnIsWatching = False
        TimerWatch.Enabled = False
        TimerWatch.Stop()
        lblStartTitle.Text = "Stopped Watching"
        lblStartTitle.ForeColor = Color.Red
        If mvarExceptionCount > 0 Then
            DevComponents.DotNetBar.ToastNotification.Show(Me, " (" & mvarExceptionCount & ") Exceptions were encountered.  Please review the notifications.", My.Resources._513_light_bulb, 5000, CType(4, DevComponents.DotNetBar.eToastGlowColor), CType(4, DevComponents.DotNetBar.eToastPosition))
            RaiseEvent ExceptionsFound(mvarExceptionCount)
        End If
    End Sub

    ''' <summary>
    ''' Lists documents with status QC and sets batchQACount to that row count, so later QAFile
    ''' calls count up from the database total rather than from zero.
    ''' </summary>
    Private Sub mtQA_Click(sender As Object, e As EventArgs) Handles mtQA.Click
        Dim strSQL As String
        sTabControlWatching.SelectedTab = tabAudit
        Dim ds As New DataSet()
        strSQL = "SELECT ID, ProfileName, SourceFile, LastStep, Description, CreatedDate FROM DocsProcessed WHERE STATUS='QC' "
        If (Not DateInputWatch.IsEmpty) Then
            If IRSession.AuditDBType.ToLower = "access" Then
                strSQL &= " AND CREATEDDATE >= #" & DateInputWatch.Value.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) & "#;"
            Else
                strSQL &= " AND CREATEDDATE >= '" & DateInputWatch.Value.ToShortDateString & "';"
            End If
        End If
        ds = ModDB.getDataSet(strSQL, strPrivacyAuditConn, IRSession.AuditDBType)
        If ds.Tables.Count = 0 Then Exit Sub
        DataGridAudit.DataSource = ds.Tables(0)
        DataGridAudit.Columns(0).Width = 55
        DataGridAudit.Columns(1).Width = 150
        DataGridAudit.Columns(2).Width = 150
        DataGridAudit.Columns(3).Width = 325
        DataGridAudit.Columns(4).Width = 325
        DataGridAudit.Columns(5).Width = 125

        DataGridAudit.Refresh()
        Dim icount As Integer = (ds.Tables(0).Rows.Count)

        mtQA.Text = "<br/><b><font size=""+8""> " & icount.ToString & " Total</font><br/></b>"
        batchQACount = icount

        TabItemAuditFiles.Text = "Quality Control Files"
        TabItemDetails.Visible = False
    End Sub

    ''' <summary>
    ''' Shows the infractions tab and repaints lvInfractions, which ProcessWorkflows fills as rules
    ''' find hits.
    ''' </summary>
    Private Sub btnInfractions_Click(sender As Object, e As EventArgs)
        sTabControlWatching.SelectedTab = sTabItemInfractions
        lvInfractions.Refresh()
    End Sub
End Class
