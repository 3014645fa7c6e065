' Shows processing and privacy-audit status on dashboard tiles, and runs a manual batch of files
' across one, two or four worker threads. The tile methods count rows in the audit database,
' filtered by DateInputWatch when it holds a date. They run when the privacy tile is clicked, when
' the timer ticks or when the date changes. btnStartThreads_Click fills the shared
' clsWorkerThread.files list and starts one clsWorkerThread per ThreadItem in lstThreads. The
' workers report back through the UIUpdate* methods, and each of these takes
' clsWorkerThread.SyncLockObj before it touches shared controls or counters. The caption of
' btnStartThreads ("Start Batch", "Stop", "Please Wait") is the batch state that the start,
' finish, cleanup and close handlers all read.
Imports System.IO
Imports System.Security.Permissions
Imports System.Runtime.CompilerServices
Imports Softek

Imports System.IO.File
Imports System.Threading
Imports nsoftware.CloudStorage
Imports GdPicture14
Imports System.Data.SqlClient
Imports RestSharp
Imports System.Configuration

Partial Public Class frmWatchFolder
    Inherits Form

#Region "Status Monitoring"

    ''' <summary>
    ''' Fills two grids in turn, first files with infractions and then each detailed infraction. If
    ''' the first query returns no tables, the detail grid and the tab captions are left as they
    ''' were. Any exception is swallowed, leaving the grids and tile partly updated.
    ''' </summary>
    Private Sub mtPrivacy_Click(sender As Object, e As EventArgs) Handles mtPrivacy.Click
        Try

            sTabControlWatching.SelectedTab = tabAudit
            Dim DSRegulations As New DataSet
            Dim sql As String = ""

            ' Access needs #...# around date literals, here in year-month-day form; the other
            ' database type gets a quoted string. ToShortDateString follows the current culture,
            ' so the database must accept that format.
            If ModCCP.IRSession.AuditDBType.ToLower = "access" Then
                ' The order of this column list fixes the grid column indices whose widths are set
                ' below.
                sql = "SELECT ID, UserEmail, SourcePath, InfractionCount, InfractionTypes, CreatedDate FROM FileInfractions  "
                If DateInputWatch.IsEmpty = False Then
                    sql = sql & " WHERE CREATEDDATE >= #" & DateInputWatch.Value.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) & "#;"
                End If
            Else
                sql = "SELECT ID, UserEmail, SourcePath, InfractionCount, InfractionTypes, CreatedDate FROM FileInfractions  "
                If DateInputWatch.IsEmpty = False Then
                    sql = sql & " WHERE CREATEDDATE >= '" & DateInputWatch.Value.ToShortDateString & "';"
                End If
            End If

            ' A DataSet with no tables ends the method here, before the detail query runs.
            DSRegulations = ModDB.getDataSet(sql, ModDB.strPrivacyAuditConn, ModCCP.IRSession.AuditDBType)
            If DSRegulations.Tables.Count = 0 Then
                Exit Sub
            End If

            ' Widths go by position: ID 55, UserEmail 125, SourcePath 225, InfractionCount 85,
            ' InfractionTypes 400, CreatedDate 125.
            DataGridAudit.DataSource = DSRegulations.Tables(0)
            DataGridAudit.Columns(0).Width = 55
            DataGridAudit.Columns(1).Width = 125
            DataGridAudit.Columns(2).Width = 225
            DataGridAudit.Columns(3).Width = 85


            DataGridAudit.Columns(4).Width = 400
            DataGridAudit.Columns(5).Width = 125

            DataGridAudit.Refresh()
            ' Each row is one file, so 12 rows show "12 Files". globalfiles keeps the same number
            ' for other code in the form.
            Dim files = DSRegulations.Tables(0).Rows.Count

            ' The tile renders this markup; the text is replaced again once the detail count is
            ' known.
            mtPrivacy.Text = "<br/><b><font size=""+6""> " & files.ToString & " Files</font><br/></b>"

            globalfiles = files

            sTabControlWatching.SelectedTab = tabAudit
            'Get infractions count


            If ModCCP.IRSession.AuditDBType.ToLower = "access" Then
                ' Seven columns come back, but only indices 0 to 5 get widths, so InspectionDate
                ' keeps its default width.
                sql = "SELECT ID, UserEmail, FilePath, PrivScript, InfractionText, PageNumber,  InspectionDate FROM DetailedINfractions  "
                If DateInputWatch.IsEmpty = False Then
                    sql = sql & " WHERE InspectionDate >= #" & DateInputWatch.Value.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) & "#;"
                End If
            Else
                sql = "SELECT ID, UserEmail, FilePath, PrivScript, InfractionText, PageNumber,  InspectionDate FROM DetailedINfractions "
                If DateInputWatch.IsEmpty = False Then
                    sql = sql & " WHERE InspectionDate >= '" & DateInputWatch.Value.ToShortDateString & "';"
                End If
            End If
            DSRegulations = ModDB.getDataSet(sql, ModDB.strPrivacyAuditConn, ModCCP.IRSession.AuditDBType)
            If DSRegulations.Tables.Count = 0 Then
                Exit Sub
            End If

            DataGridAuditDetails.DataSource = DSRegulations.Tables(0)
            DataGridAuditDetails.Columns(0).Width = 55
            DataGridAuditDetails.Columns(1).Width = 125
            DataGridAuditDetails.Columns(2).Width = 225
            DataGridAuditDetails.Columns(3).Width = 85


            DataGridAuditDetails.Columns(4).Width = 400
            DataGridAuditDetails.Columns(5).Width = 125

            DataGridAuditDetails.Refresh()
            ' Hits counts detail rows, not files: one file with three detail rows shows "1 Files"
            ' and "3 Hits".
            Dim Infractions = DSRegulations.Tables(0).Rows.Count


            ' The tile text is rebuilt from scratch as two lines, files on top and hits below.
            mtPrivacy.Text = "<b><font size=""+6""> " & files.ToString & " Files</font></b>"
            mtPrivacy.Text &= "<br/><b><font size=""+4""> " & Infractions.ToString & " Hits</font></b>"
            globalfiles = files
            ' The tab captions change and the detail tab appears only after both queries have
            ' filled their grids.
            TabItemAuditFiles.Text = "Privacy Files"
            TabItemDetails.Visible = True
            TabItemDetails.Text = "Privacy Infractions"

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The periodic refresh reruns every tile count query on each tick.
    ''' </summary>
    Private Sub TimerQuantities_Tick(sender As Object, e As EventArgs) Handles TimerQuantities.Tick
        UpdateTileCounts()
    End Sub

    ''' <summary>
    ''' Runs five count queries in a fixed order and writes each result to its own tile. A query
    ''' that returns no tables ends the method, so later tiles keep their old text. Any exception is
    ''' swallowed, which also skips the refresh calls at the end.
    ''' </summary>
    Private Sub UpdateTileCounts()
        Try
            Dim DSRegulations As New DataSet
            Dim Files As Integer
            Dim sql As String = ""

            ' The base query already has a WHERE clause, so the optional date filter is joined
            ' with AND rather than WHERE.
            sql = "SELECT count(ID) as SearchCount FROM DocsProcessed WHERE STATUS='QC' "
            If DateInputWatch.IsEmpty = False Then
                If ModCCP.IRSession.AuditDBType.ToLower = "access" Then
                    sql = sql & " AND CREATEDDATE >= #" & DateInputWatch.Value.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) & "#;"
                Else
                    sql = sql & " AND CREATEDDATE >= '" & DateInputWatch.Value.ToShortDateString & "';"
                End If
            End If

            DSRegulations = ModDB.getDataSet(sql, ModDB.strPrivacyAuditConn, ModCCP.IRSession.AuditDBType)
            If DSRegulations.Tables.Count = 0 Then
                Exit Sub
            End If
            ' count(ID) gives exactly one row, so row 0 holds the total under the alias
            ' SearchCount.
            Files = DSRegulations.Tables(0).Rows(0).Item("SearchCount")

            mtQA.Text = "<br/><b><font size=""+8""> " & Files.ToString & "</font><br/></b>"

            '-----------------------------------------------------------------------------
            'Completed
            sql = "SELECT count(ID) as SearchCount FROM DocsProcessed WHERE STATUS='Completed' "
            If DateInputWatch.IsEmpty = False Then
                If ModCCP.IRSession.AuditDBType.ToLower = "access" Then
                    sql = sql & " AND CREATEDDATE >= #" & DateInputWatch.Value.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) & "#;"
                Else
                    sql = sql & " AND CREATEDDATE >= '" & DateInputWatch.Value.ToShortDateString & "';"
                End If
            End If
            DSRegulations = ModDB.getDataSet(sql, ModDB.strPrivacyAuditConn, ModCCP.IRSession.AuditDBType)
            If DSRegulations.Tables.Count = 0 Then
                Exit Sub
            End If
            Files = DSRegulations.Tables(0).Rows(0).Item("SearchCount")

            mtProcessed.Text = "<br/><b><font size=""+8""> " & Files.ToString & "</font><br/></b>"


            '-----------------------------------------------------------------------------
            'Rejects
            sql = "SELECT count(ID) as SearchCount FROM DocsProcessed WHERE STATUS LIKE '%Rejected%' "
            ' LIKE with wildcards on both sides counts every status that contains "Rejected"
            ' anywhere in it.
            If DateInputWatch.IsEmpty = False Then
                If ModCCP.IRSession.AuditDBType.ToLower = "access" Then
                    sql = sql & " AND CREATEDDATE >= #" & DateInputWatch.Value.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) & "#;"
                Else
                    sql = sql & " AND CREATEDDATE >= '" & DateInputWatch.Value.ToShortDateString & "';"
                End If
            End If
            DSRegulations = ModDB.getDataSet(sql, ModDB.strPrivacyAuditConn, ModCCP.IRSession.AuditDBType)
            If DSRegulations.Tables.Count = 0 Then
                Exit Sub
            End If
            Files = DSRegulations.Tables(0).Rows(0).Item("SearchCount")

            mtRejects.Text = "<br/><b><font size=""+8""> " & Files.ToString & "</font><br/></b>"

            '-----------------------------------------------------------------------------------
            'Pending
            sql = "SELECT count(ID) as SearchCount FROM DocsProcessed WHERE STATUS='Pending' "
            ' This query has no date clause, so it counts every Pending row whatever
            ' DateInputWatch holds.
            DSRegulations = ModDB.getDataSet(sql, ModDB.strPrivacyAuditConn, ModCCP.IRSession.AuditDBType)
            If DSRegulations.Tables.Count = 0 Then
                Exit Sub
            End If
            Files = DSRegulations.Tables(0).Rows(0).Item("SearchCount")


            mtPendingTasks.Text = "<br/><b><font size=""+8""> " & Files.ToString & "</font><br/></b>"

            'PRIVACY Details
            sql = "SELECT count(ID) as SearchCount FROM FileInfractions  "
            If DateInputWatch.IsEmpty = False Then
                If ModCCP.IRSession.AuditDBType.ToLower = "access" Then
                    sql = sql & " WHERE CREATEDDATE >= #" & DateInputWatch.Value.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) & "#;"
                Else
                    sql = sql & " WHERE CREATEDDATE >= '" & DateInputWatch.Value.ToShortDateString & "';"
                End If
            End If
            DSRegulations = ModDB.getDataSet(sql, ModDB.strPrivacyAuditConn, ModCCP.IRSession.AuditDBType)

            ' No table-count check comes before this read, so an empty DataSet throws here and the
            ' Catch skips the refresh calls below.
            Files = DSRegulations.Tables(0).Rows(0).Item("SearchCount")


            ' Only the file count is written here, replacing the Files/Hits text that
            ' mtPrivacy_Click or UIUpdateInfractions set.
            mtPrivacy.Text = "<br/><b><font size=""+4""> " & Files.ToString & " Files</font><br/></b>"

            ' The panel items and both containers are refreshed so the new tile text is drawn
            ' straight away.
            MetroTilePanel3.RefreshItems()
            MainTilesContainer.Refresh()
            MetroTilePanel3.Refresh()

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Only the tile counts follow a new date; the audit grids reload only when mtPrivacy is
    ''' clicked.
    ''' </summary>
    Private Sub DateInputWatch_ValueChanged(sender As Object, e As EventArgs) Handles DateInputWatch.ValueChanged
        Try

            UpdateTileCounts()
        Catch ex As Exception
        End Try
    End Sub


#End Region

    ''' <summary>
    ''' The button caption holds the state: "Start Batch" validates input and starts workers, and
    ''' any other caption begins a stop. The Obsolete attribute does not stop the Handles clause
    ''' from wiring the event.
    ''' </summary>
    <Obsolete>
    Private Sub btnStartThreads_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStartThreads.Click
        If btnStartThreads.Text = "Start Batch" Then

            ' The reset runs before validation, so even a start that fails its checks has already
            ' cleared the previous logs and counters.
            ResetApp()

            If txtSourceFolder.Text = "" Then
                MsgBox("There must be a source path", MsgBoxStyle.Exclamation, "User Input")
                Exit Sub
            End If

            If Directory.Exists(txtSourceFolder.Text) = False Then
                MsgBox("Source path does not exist", MsgBoxStyle.Exclamation, "User Input")
                Exit Sub
            End If

            If Directory.Exists(txtDestFolder.Text) = False Then
                MsgBox("Destination path does not exist", MsgBoxStyle.Exclamation, "User Input")
                Exit Sub
            End If

            If cboMaxProcesses.SelectedIndex = -1 Then
                MsgBox("You must select how many threads to run", MsgBoxStyle.Exclamation, "User Input")
                Exit Sub
            End If

            ' The paths are saved only after every check has passed.
            My.Settings.LastInPath = txtSourceFolder.Text
            My.Settings.LastOutPath = txtDestFolder.Text
            My.Settings.Save()

            btnStartThreads.Text = "Stop"

            ' Single, Dual and Quad (index 0, 1, 2) start one, two and four workers, as in CollectFolders.
            Dim intThread As Integer = If(cboMaxProcesses.SelectedIndex = 2, 4, cboMaxProcesses.SelectedIndex + 1)

            Dim NewItem As frmWatchFolder.ThreadItem
            Dim NewThread As clsWorkerThread
            Dim Msg As String

            ' Lets the form repaint the new caption before file collection, which may take a
            ' while.
            Application.DoEvents()

            Try
                ' Fills the shared files list using the first MiningPropsArray document type and
                ' the recursive checkbox. FileCount is compared with ProcessedCount in
                ' CleanUpThreads to decide whether the batch finished.
                clsWorkerThread.CollectFiles(txtSourceFolder.Text, txtDestFolder.Text, MiningPropsArray(0).DocumentType, 0, chkRecursive.Checked)
                FileCount = clsWorkerThread.files.Count
            Catch oExcept As Exception
                MsgBox("An exception occured while building a list to process, the error was : " & oExcept.Message, MsgBoxStyle.Exclamation, "Program Error")
                btnStartThreads.Text = "Start Batch"
                Exit Sub
            End Try

            tsProgress.Value = 0
            tsProgress.Minimum = 0
            Application.DoEvents()

            If FileCount = 0 Then
                btnStartThreads.Text = "Start Batch"
                MsgBox("No files found to process", MsgBoxStyle.Information, "Batch Process")
                Exit Sub
            End If

            ' With Maximum set to FileCount, UIUpdateThreads can set Value straight to
            ' ProcessedCount.
            tsProgress.Maximum = FileCount

            ' Worker ids run from 1. UIUpdateThreads uses id minus 1 as the tree node index, and
            ' the log methods send ids 1 to 4 to ListBox1 to ListBox4.
            For intCount As Integer = 1 To intThread
                Msg = "Thread " & intCount & ": IDLE (Waiting for work)"
                NewThread = New clsWorkerThread(intCount)
                NewItem = New frmWatchFolder.ThreadItem(Msg, NewThread, Now.ToString)
                lstThreads.Items.Add(NewItem)
                'start the worker thread
                NewItem.Worker.StartProcessBatch()
            Next
        Else
            'end the threads
            btnStartThreads.Enabled = False
            btnStartThreads.Text = "Please Wait"
            ' Stopping only empties the shared list under the lock. The caption goes back to
            ' "Start Batch" through CleanUpThreads once the last ThreadItem is removed.
            SyncLock (clsWorkerThread.SyncLockObj)
                clsWorkerThread.files.Clear()
            End SyncLock
        End If

    End Sub


    ''' <summary>
    ''' intSet doubles 1, 2, 4 and the loop ends at 8, so the combo gets exactly three entries,
    ''' Single, Dual and Quad, at indices 0, 1 and 2.
    ''' </summary>
    Private Sub BuildMutliProcessList()
        Dim intMaxProcess As Integer = 4

        Dim intSet As Integer = 1
        Dim strProcessingString As String = ""

        While intSet <= intMaxProcess
            If intSet = 1 Then
                strProcessingString = "Single"
            ElseIf intSet = 2 Then
                strProcessingString = "Dual"
            Else
                strProcessingString = "Quad"
            End If
            'Add the current setting to the list
            cboMaxProcesses.Items.Add(strProcessingString)
            intSet *= 2
        End While
        cboMaxProcesses.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Updates the caption and time of the ThreadItem that matches ThreadID, and writes the text to
    ''' the tree node at ThreadID minus 1. That node must exist, so the tree needs one child per
    ''' started worker.
    ''' </summary>
    Public Sub UIUpdateThreads(ByVal ThreadID As Integer, ByVal strText As String)
        SyncLock (clsWorkerThread.SyncLockObj)
            If lstThreads.Items.Count > 0 Then
                For ItemCount As Integer = 0 To lstThreads.Items.Count - 1
                    Dim currentItem As ThreadItem = CType(lstThreads.Items(ItemCount), ThreadItem)
                    If (currentItem.Worker.ThreadId = ThreadID) Then
                        currentItem.Caption = "Thread " & ThreadID & ": " & strText
                        currentItem.StartTime = Now.ToString
                        TreeGXThreads.Nodes(0).Nodes(ThreadID - 1).Text = strText
                        Exit For
                    End If
                Next
            End If
            ' Progress only moves forward and never past Maximum: with Maximum 10, a
            ' ProcessedCount of 11 leaves Value unchanged.
            If clsWorkerThread.ProcessedCount >= tsProgress.Value Then
                If tsProgress.Maximum >= clsWorkerThread.ProcessedCount Then
                    tsProgress.Value = clsWorkerThread.ProcessedCount
                End If

            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Every error goes to lstErrLog, and the tile shows the total. Ids 1 to 4 also get a copy in
    ''' their own list box; other ids appear only in the main log.
    ''' </summary>
    Public Sub UIUpdateErrLog(ByVal ThreadID As Integer, ByVal strText As String)
        SyncLock (clsWorkerThread.SyncLockObj)
            lstErrLog.Items.Add("Thread " & ThreadID & ": " & strText)
            mtExceptions.Text = "<br/><b><font size=""+8"">" & lstErrLog.Items.Count & "</font><br/></b>"

            Select Case ThreadID
                Case 1
                    ListBox1.Items.Add(strText)
                Case 2
                    ListBox2.Items.Add(strText)
                Case 3
                    ListBox3.Items.Add(strText)
                Case 4
                    ListBox4.Items.Add(strText)
            End Select
        End SyncLock
    End Sub
    ''' <summary>
    ''' CInt throws on text that is not numeric, and nothing here catches it. The total builds up
    ''' across calls: reports of 3 and then 2 show 5.
    ''' </summary>
    Public Sub UIUpdateInfractions(ByVal ThreadID As Integer, ByVal strcount As String)
        SyncLock (clsWorkerThread.SyncLockObj)

            globalInfractions += CInt(strcount)

            mtPrivacy.Text = "<b><font size=""+6"">" & globalInfractions.ToString & "</font> </b>"

        End SyncLock
    End Sub
    ''' <summary>
    ''' The worker's text is shown as it is; no count is kept in this form.
    ''' </summary>
    Public Sub UIUpdateProcessedCount(ByVal ThreadID As Integer, ByVal strText As String)
        SyncLock (clsWorkerThread.SyncLockObj)
            mtProcessed.Text = "<br/><b><font size=""+8"">" & strText & "</font><br/></b>"
        End SyncLock

    End Sub
    ''' <summary>
    ''' Like the processed tile, the pending tile shows the worker's text unchanged.
    ''' </summary>
    Public Sub UIUpdatePending(ByVal ThreadID As Integer, ByVal strText As String)
        SyncLock (clsWorkerThread.SyncLockObj)
            mtPendingTasks.Text = "<br/><b><font size=""+8"">" & strText & "</font><br/></b>"
        End SyncLock
    End Sub
    ''' <summary>
    ''' Decides whether watch mode keeps polling or ends, once workers report that they have
    ''' finished. If btnStart reads "Start" or a folder run is in progress, the timer stops and the
    ''' progress display is hidden. Otherwise the title reads "Waiting" and TimerWatch restarts. An
    ''' Exit Sub inside the SyncLock still releases the lock.
    ''' </summary>
    Public Sub UIUpdateFinish(ByVal ThreadID As Integer, ByVal strText As String)
        ' A manual batch's worker (the button reads "Stop" or "Please Wait") is cleaned up. The
        ' watch path sets "Start Batch" before its workers start.
        If btnStartThreads.Text <> "Start Batch" Then CleanUpThreads(ThreadID, strText)
        ' In single mode or a folder run, thread 1 finishing is enough to decide. And/Or here
        ' evaluate both sides, which is harmless for these Boolean reads.
        SyncLock (clsWorkerThread.SyncLockObj)
            ''Enterprise Quantity
            If (ThreadID = 1 And (cboMaxProcesses.SelectedIndex = 0 Or ModCCP.IRSession.ProcessFolder = True)) Then
                CircularProgress1.ProgressColor = Color.White
                If btnStart.Text = "Start" Or ModCCP.IRSession.ProcessFolder Then
                    TimerWatch.Stop()
                    tsProgress.Value = 0
                    tsProgress.Hide()
                    CircularProgress1.IsRunning = False
                    btnProcessFolder.Enabled = False
                    btnStart.Enabled = True
                    CircularProgress1.Visible = False
                Else
                    lblStartTitle.Text = "Waiting"
                    Application.DoEvents()
                    TimerWatch.Start()
                    tsProgress.Value = 0
                    Exit Sub
                End If
            End If


            ''Dual Processing quantity
            If cboMaxProcesses.SelectedIndex = 1 Then
                ' Dual mode decides only when both tree nodes contain "idle", which depends on the
                ' workers reporting such a status through UIUpdateThreads.
                If TreeGXThreads.Nodes(0).Nodes(0).Text.ToLower.Contains("idle") And TreeGXThreads.Nodes(0).Nodes(1).Text.ToLower.Contains("idle") Then
                    If btnStart.Text = "Start" Or ModCCP.IRSession.ProcessFolder Then
                        CircularProgress1.ProgressColor = Color.White
                        TimerWatch.Stop()
                        CircularProgress1.IsRunning = False
                    Else
                        lblStartTitle.Text = "Waiting"
                        Application.DoEvents()
                        CircularProgress1.ProgressColor = Color.White
                        CircularProgress1.IsRunning = True
                        TimerWatch.Start()
                        Exit Sub
                    End If
                End If
            End If

            If cboMaxProcesses.SelectedIndex = 2 Then

                ' Quad mode leaves at the first node that is not idle. The Start/Waiting decision
                ' is made once all four nodes read idle.
                For ItemCount As Integer = 0 To 3
                    If TreeGXThreads.Nodes(0).Nodes(ItemCount).Text.ToLower.Contains("idle") = False Then
                        Exit Sub
                    End If
                    ' Nodes 0 to 2 are only checked, so the Start/Waiting branch below runs once,
                    ' at node 3.
                    If ItemCount < 3 Then Continue For
                    If btnStart.Text = "Start" Or ModCCP.IRSession.ProcessFolder Then
                        CircularProgress1.ProgressColor = Color.White
                        TimerWatch.Stop()
                        CircularProgress1.IsRunning = False
                    Else
                        lblStartTitle.Text = "Waiting"
                        Application.DoEvents()
                        CircularProgress1.ProgressColor = Color.White
                        CircularProgress1.IsRunning = True
                        TimerWatch.Start()
                        Exit Sub

                    End If
                Next
            End If

        End SyncLock
    End Sub

    ''' <summary>
    ''' Text that is Nothing is dropped. Everything else goes to the main process log, the log tile
    ''' count and, for ids 1 to 4, the worker's own list box.
    ''' </summary>
    Public Sub UIUpdateProcessLog(ByVal ThreadID As Integer, ByVal strText As String)
        SyncLock (clsWorkerThread.SyncLockObj)
            If IsNothing(strText) Then
                Exit Sub
            End If

            lstProcessLog.Items.Add("Thread " & ThreadID & ": " & strText)
            mtLogs.Text = "<br/><b><font size=""+8"">" & lstProcessLog.Items.Count.ToString & "</font><br/></b>"

            Select Case ThreadID
                Case 1
                    ListBox1.Items.Add(strText)
                Case 2
                    ListBox2.Items.Add(strText)
                Case 3
                    ListBox3.Items.Add(strText)
                Case 4
                    ListBox4.Items.Add(strText)
            End Select
        End SyncLock
    End Sub

    ''' <summary>
    ''' batchQACount goes up once per logged document. A Nothing text leaves before the event, so
    ''' FileSenttoQA is raised only for logged entries.
    ''' </summary>
    Public Sub UIUpdateQALog(ByVal ThreadID As Integer, ByVal strText As String)
        SyncLock (clsWorkerThread.SyncLockObj)
            If IsNothing(strText) Then
                Exit Sub
            End If

            lstQALog.Items.Add("Thread " & ThreadID & ": " & strText)
            batchQACount += 1
            mtQA.Text = "<br/><b><font size=""+8"">" & batchQACount.ToString & " Total</font><br/></b>"

            Select Case ThreadID
                Case 1
                    ListBox1.Items.Add(strText)
                Case 2
                    ListBox2.Items.Add(strText)
                Case 3
                    ListBox3.Items.Add(strText)
                Case 4
                    ListBox4.Items.Add(strText)
            End Select
        End SyncLock
        ' A worker has sent a document to QA: the host refreshes its QA queue.
        RaiseEvent FileSenttoQA(strText)
    End Sub

    ''' <summary>
    ''' Removes the ThreadItem of the finished worker, scanning from the end so RemoveAt does not
    ''' shift indices still to be checked. When none remain, the button is re-enabled and the
    ''' completion message shows only if every collected file was processed: stopping at 40 of 100
    ''' shows nothing.
    ''' </summary>
    Public Sub CleanUpThreads(ByVal ThreadNo As Integer, ByVal strText As String)
        SyncLock (clsWorkerThread.SyncLockObj)
            For intCount As Integer = (lstThreads.Items.Count - 1) To 0 Step -1
                Dim currentItem As ThreadItem = CType(lstThreads.Items(intCount), ThreadItem)
                If (currentItem.Worker.ThreadId = ThreadNo) Then
                    lstThreads.Items.RemoveAt(intCount)
                    Exit For
                End If
            Next
            If lstThreads.Items.Count = 0 Then
                btnStartThreads.Enabled = True
                btnStartThreads.Text = "Start Batch"
                If clsWorkerThread.ProcessedCount = FileCount Then
                    MsgBox("Batch Complete, please check the error log for any errors", MsgBoxStyle.Information, "Batch Complete")
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Clears the counters and logs used by a manual batch; the QA log and batchQACount are not
    ''' touched here.
    ''' </summary>
    Private Sub ResetApp()
        clsWorkerThread.ProcessedCount = 0
        lstThreads.Items.Clear()
        lstErrLog.Items.Clear()
        lstProcessLog.Items.Clear()
        ListBox1.Items.Clear()
        ListBox2.Items.Clear()
        ListBox3.Items.Clear()
        ListBox4.Items.Clear()

        mtExceptions.Text = ""

        mtLogs.Text = ""

        FileCount = 0
    End Sub

    Private Sub cmdBrowseSource_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBrowseSource.Click
        ' IIf evaluates both branches; the dialog starts in the current directory when the box is
        ' empty.
        FldBrowse.SelectedPath = IIf(String.IsNullOrEmpty(txtSourceFolder.Text), IO.Directory.GetCurrentDirectory, txtSourceFolder.Text)
        If FldBrowse.ShowDialog = DialogResult.OK Then
            txtSourceFolder.Text = FldBrowse.SelectedPath
        End If
    End Sub

    Private Sub cmdBrowseDest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdBrowseDest.Click
        FldBrowse.SelectedPath = IIf(String.IsNullOrEmpty(txtDestFolder.Text), IO.Directory.GetCurrentDirectory, txtDestFolder.Text)
        If FldBrowse.ShowDialog = DialogResult.OK Then
            txtDestFolder.Text = FldBrowse.SelectedPath
        End If
    End Sub


    ''' <summary>
    ''' Enabled by FormClosing during a stop. Once CleanUpThreads sets "Start Batch", End terminates
    ''' the whole process.
    ''' </summary>
    Private Sub tmrCloseTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrCloseTimer.Tick
        'make sure no threads remain running
        If btnStartThreads.Text = "Start Batch" Then
            End
        End If
    End Sub
#Region "Form Events"

    ''' <summary>
    ''' Closing is cancelled while a batch runs. From "Stop" it starts the same stop as the button
    ''' and arms the close timer; from "Please Wait" it only cancels, because a stop is already
    ''' under way.
    ''' </summary>
    Private Sub frmWatchFolder_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If btnStartThreads.Text <> "Start Batch" Then
            e.Cancel = True
        End If
        If btnStartThreads.Text = "Stop" Then
            btnStartThreads.Text = "Please Wait"
            btnStartThreads.Enabled = False
            clsWorkerThread.files.Clear()
            tmrCloseTimer.Enabled = True
        End If


    End Sub
    ''' <summary>
    ''' The paths are saved on every close attempt, including ones that FormClosing cancels.
    ''' </summary>
    Private Sub frmWatchFolder_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        'save the current settings

        My.Settings.LastInPath = txtSourceFolder.Text
        My.Settings.LastOutPath = txtDestFolder.Text
        My.Settings.Save()
    End Sub
    ''' <summary>
    ''' The viewer's document is closed before the application exits; this method has no Handles
    ''' clause.
    ''' </summary>
    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        GdViewerWatch.CloseDocument()
        Application.Exit()

    End Sub


    ''' <summary>
    ''' Opens the status tab with the log page in front.
    ''' </summary>
    Private Sub mtLogs_Click(sender As Object, e As EventArgs) Handles mtLogs.Click
        sTabControlWatching.SelectedTab = tabItemStatus
        TabControlRight.SelectedTab = TabItemLog
    End Sub


#End Region


End Class
