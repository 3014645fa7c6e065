' Drives the watch-folder form's dashboard and its batch-worker display. Tile counts and the two
' audit grids come from count and select queries against the privacy audit database, filtered by
' DateInputWatch's date when one is set. The UIUpdate* methods each take a thread ID and some
' text, and they lock clsWorkerThread.SyncLockObj before they touch any control. The text on
' btnStartThreads doubles as batch state: "Start Batch" means idle, "Stop" means running and
' "Please Wait" means stopping, and the start/stop handler, CleanUpThreads, FormClosing and
' tmrCloseTimer all read or set it. Stopping empties the shared clsWorkerThread.files list under
' that same lock.
Imports GdPicture14
Imports System.IO
Imports System
Imports System.Threading
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Linq
Imports System.Collections.Generic
Imports System.Security.Cryptography
Imports System.ComponentModel
Imports System.Data
Imports nsoftware.CloudStorage


Partial Public Class frmWatchFolder
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Fills DataGridAudit with one row per FileInfractions record, then DataGridAuditDetails with
    ''' the DetailedINfractions rows. Both queries use the same date filter. If the first query
    ''' returns no tables, the second is never run. Every exception is swallowed, so a failure
    ''' partway through leaves any grid or tile text that was already set.
    ''' </summary>
    Private Sub mtPrivacy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mtPrivacy.Click
        Try
            sTabControlWatching.SelectedTab = tabAudit

            Dim ValDataset As New DataSet
            Dim strSQL As String = ""
            ' Access needs date literals wrapped in #, here in year-month-day form; the other
            ' database types get a quoted string in the current culture's short date format.
            If (ModCCP.IRSession.AuditDBType.ToLower = "access") Then
                strSQL = "SELECT ID, UserEmail, SourcePath, InfractionCount, InfractionTypes, CreatedDate FROM FileInfractions  "
                If DateInputWatch.IsEmpty = False Then
                    strSQL = strSQL & " WHERE CREATEDDATE >= #" & DateInputWatch.Value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) & "#;"
                End If
            Else
                strSQL = "SELECT ID, UserEmail, SourcePath, InfractionCount, InfractionTypes, CreatedDate FROM FileInfractions  "
                If DateInputWatch.IsEmpty = False Then
                    strSQL = strSQL & " WHERE CREATEDDATE >= '" & DateInputWatch.Value.ToShortDateString & "';"
                End If
            End If
            ' A result with no tables is treated as nothing to show, and the handler leaves at
            ' once with the grids unchanged.
            ValDataset = ModDB.getDataSet(strSQL, ModDB.strPrivacyAuditConn, ModCCP.IRSession.AuditDBType)

            If ValDataset.Tables.Count = 0 Then
                Exit Sub
            Else
                DataGridAudit.DataSource = ValDataset.Tables(0)
                ' Widths are set by position and follow the column order of the SELECT. Reordering
                ' the selected columns moves the widths with them, and a result with fewer than
                ' six columns throws here, which the catch hides.
                DataGridAudit.Columns(0).Width = 55
                DataGridAudit.Columns(1).Width = 125
                DataGridAudit.Columns(2).Width = 225
                DataGridAudit.Columns(3).Width = 85
                DataGridAudit.Columns(4).Width = 400
                DataGridAudit.Columns(5).Width = 125
                DataGridAudit.Refresh()

                Dim counter As Integer
                Dim docCount As Integer
                docCount = ValDataset.Tables(0).Rows.Count
                ' This first text shows only the file count. It is replaced once the hit count is
                ' known, so if the detail query yields no tables the tile keeps showing files
                ' alone.
                mtPrivacy.Text = "<br/><b><font size=""+6""> " & docCount.ToString & " Files</font><br/></b>"
                globalfiles = docCount
                sTabControlWatching.SelectedTab = tabAudit
                If (ModCCP.IRSession.AuditDBType.ToLower = "access") Then
                    strSQL = "SELECT ID, UserEmail, FilePath, PrivScript, InfractionText, PageNumber,  InspectionDate FROM DetailedINfractions  "
                    If DateInputWatch.IsEmpty = False Then
                        strSQL = strSQL & " WHERE InspectionDate >= #" & DateInputWatch.Value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) & "#;"
                    End If
                Else
                    strSQL = "SELECT ID, UserEmail, FilePath, PrivScript, InfractionText, PageNumber,  InspectionDate FROM DetailedINfractions "
                    If DateInputWatch.IsEmpty = False Then
                        strSQL = strSQL & " WHERE InspectionDate >= '" & DateInputWatch.Value.ToShortDateString & "';"
                    End If
                End If
                ValDataset = ModDB.getDataSet(strSQL, ModDB.strPrivacyAuditConn, ModCCP.IRSession.AuditDBType)
                If ValDataset.Tables.Count = 0 Then
                    Exit Sub
                Else
                    DataGridAuditDetails.DataSource = ValDataset.Tables(0)
                    DataGridAuditDetails.Columns(0).Width = 55
                    DataGridAuditDetails.Columns(1).Width = 125
                    DataGridAuditDetails.Columns(2).Width = 225
                    DataGridAuditDetails.Columns(3).Width = 85
                    DataGridAuditDetails.Columns(4).Width = 400
                    DataGridAuditDetails.Columns(5).Width = 125
                    DataGridAuditDetails.Refresh()


                    ' One hit per detail row. For example, 12 file rows and 40 detail rows give a
                    ' tile reading "12 Files" above "40 Hits".
                    counter = ValDataset.Tables(0).Rows.Count
                    mtPrivacy.Text = "<b><font size=""+6""> " & docCount.ToString & " Files</font></b>"
                    mtPrivacy.Text += "<br/><b><font size=""+4""> " & counter.ToString & " Hits</font></b>"

                    globalfiles = docCount
                    TabItemAuditFiles.Text = "Privacy Files"
                    TabItemDetails.Visible = True
                    TabItemDetails.Text = "Privacy Infractions"
                End If
            End If

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Each tick reruns every count query, and the tile texts are fully replaced each time.
    ''' </summary>
    Private Sub TimerQuantities_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerQuantities.Tick
        UpdateTileCounts()
    End Sub
    ''' <summary>
    ''' Runs five count queries in a fixed order: QC, Completed, any status containing Rejected,
    ''' Pending, and then FileInfractions. Each result goes to its own tile. The first three stop
    ''' the method if they return no tables, which leaves the later tiles showing stale values.
    ''' </summary>
    Private Sub UpdateTileCounts()
        Try

            Dim ValDataset As New DataSet
            ' Despite its name this holds an Integer. The field value is converted implicitly, so
            ' a DBNull count would throw and be silently swallowed.
            Dim strCount As Integer = 0
            Dim strSQL As String = "SELECT count(ID) as SearchCount FROM DocsProcessed WHERE STATUS='QC' "
            Dim counters As DataRow
            If DateInputWatch.IsEmpty = False Then
                If (ModCCP.IRSession.AuditDBType.ToLower = "access") Then
                    strSQL = strSQL & " AND CREATEDDATE >= #" & DateInputWatch.Value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) & "#;"
                Else
                    strSQL = strSQL & " AND CREATEDDATE >= '" & DateInputWatch.Value.ToShortDateString & "';"
                End If
            End If
            ValDataset = ModDB.getDataSet(strSQL, ModDB.strPrivacyAuditConn, ModCCP.IRSession.AuditDBType)
            If ValDataset.Tables.Count = 0 Then
                Exit Sub
            Else
                ' A count query returns a single aggregate row, so row 0 is the only row.
                counters = ValDataset.Tables(0).Rows(0)
                strCount = counters("SearchCount")
                mtQA.Text = "<br/><b><font size=""+8""> " & strCount.ToString & "</font><br/></b>"

                strSQL = "SELECT count(ID) as SearchCount FROM DocsProcessed WHERE STATUS='Completed' "
                If DateInputWatch.IsEmpty = False Then
                    If (ModCCP.IRSession.AuditDBType.ToLower = "access") Then
                        strSQL = strSQL & " AND CREATEDDATE >= #" & DateInputWatch.Value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) & "#;"
                    Else
                        strSQL = strSQL & " AND CREATEDDATE >= '" & DateInputWatch.Value.ToShortDateString & "';"
                    End If
                End If
                ValDataset = ModDB.getDataSet(strSQL, ModDB.strPrivacyAuditConn, ModCCP.IRSession.AuditDBType)
                If ValDataset.Tables.Count = 0 Then
                    Exit Sub
                Else
                    counters = ValDataset.Tables(0).Rows(0)
                    strCount = counters("SearchCount")
                    mtProcessed.Text = "<br/><b><font size=""+8""> " & strCount.ToString & "</font><br/></b>"
                End If

                ' LIKE with wildcards on both sides counts every status whose text contains
                ' Rejected anywhere, not only an exact match.
                strSQL = "SELECT count(ID) as SearchCount FROM DocsProcessed WHERE STATUS LIKE '%Rejected%' "
                If DateInputWatch.IsEmpty = False Then
                    If (ModCCP.IRSession.AuditDBType.ToLower = "access") Then
                        strSQL = strSQL & " AND CREATEDDATE >= #" & DateInputWatch.Value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) & "#;"
                    Else
                        strSQL = strSQL & " AND CREATEDDATE >= '" & DateInputWatch.Value.ToShortDateString & "';"
                    End If
                End If
                ValDataset = ModDB.getDataSet(strSQL, ModDB.strPrivacyAuditConn, ModCCP.IRSession.AuditDBType)
                If ValDataset.Tables.Count = 0 Then
                    Exit Sub
                Else
                    counters = ValDataset.Tables(0).Rows(0)
                    strCount = counters("SearchCount")
                    mtRejects.Text = "<br/><b><font size=""+8""> " & strCount.ToString & "</font><br/></b>"
                End If
                ' No date clause is added here, so the pending tile counts all dates whatever
                ' DateInputWatch holds.
                strSQL = "SELECT count(ID) as SearchCount FROM DocsProcessed WHERE STATUS='Pending' "
                ValDataset = ModDB.getDataSet(strSQL, ModDB.strPrivacyAuditConn, ModCCP.IRSession.AuditDBType)
                If ValDataset.Tables.Count = 0 Then
                    Exit Sub
                Else
                    counters = ValDataset.Tables(0).Rows(0)
                    strCount = counters("SearchCount")
                    mtPendingTasks.Text = "<br/><b><font size=""+8""> " & strCount.ToString & "</font><br/></b>"
                End If
                strSQL = "SELECT count(ID) as SearchCount FROM FileInfractions  "
                If DateInputWatch.IsEmpty = False Then
                    If (ModCCP.IRSession.AuditDBType.ToLower = "access") Then
                        strSQL = strSQL & " WHERE CREATEDDATE >= #" & DateInputWatch.Value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) & "#;"
                    Else
                        strSQL = strSQL & " WHERE CREATEDDATE >= '" & DateInputWatch.Value.ToShortDateString & "';"
                    End If
                End If
                ValDataset = ModDB.getDataSet(strSQL, ModDB.strPrivacyAuditConn, ModCCP.IRSession.AuditDBType)

                ' Unlike the earlier queries there is no table-count check here. An empty result
                ' throws, and the catch then skips the panel refreshes below.
                counters = ValDataset.Tables(0).Rows(0)
                strCount = counters("SearchCount")
                ' Writes only a file count to the tile, replacing any Files/Hits text left by
                ' mtPrivacy_Click or any total left by UIUpdateInfractions.
                mtPrivacy.Text = "<br/><b><font size=""+4""> " & strCount.ToString & " Files</font><br/></b>"


                MetroTilePanel3.RefreshItems()
                MainTilesContainer.Refresh()
                MetroTilePanel3.Refresh()
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Recounts the tiles as soon as the filter date changes rather than waiting for the timer. The
    ''' audit grids are only reloaded when the privacy tile is clicked.
    ''' </summary>
    Private Sub DateInputWatch_ValueChanged(sender As Object, e As EventArgs) Handles DateInputWatch.ValueChanged
        Try
            UpdateTileCounts()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The same button starts and stops a batch, and its current text picks the branch.
    ''' </summary>
    <Obsolete>
    Private Sub btnStartThreads_Click(sender As System.Object, e As System.EventArgs) Handles btnStartThreads.Click
        ' ResetApp runs before validation, so the previous batch's logs are cleared even when the
        ' input then turns out to be invalid.
        If (btnStartThreads.Text = "Start Batch") Then
            ResetApp()

            ' The checks run in order: empty source, missing source, missing destination, then no
            ' thread count. An empty destination fails the Directory.Exists check.
            If txtSourceFolder.Text = "" Then

                MsgBox("There must be a source path", MsgBoxStyle.Exclamation, "User Input")
                Exit Sub
            ElseIf Directory.Exists(txtSourceFolder.Text) = False Then
                MsgBox("Source path does not exist", MsgBoxStyle.Exclamation, "User Input")
                Exit Sub
            ElseIf Directory.Exists(txtDestFolder.Text) = False Then
                MsgBox("Destination path does not exist", MsgBoxStyle.Exclamation, "User Input")
                Exit Sub
            ElseIf cboMaxProcesses.SelectedIndex = -1 Then
                MsgBox("You must select how many threads to run", MsgBoxStyle.Exclamation, "User Input")
                Exit Sub
            End If
            ' The paths are saved only once every check has passed.
            My.Settings.LastInPath = txtSourceFolder.Text
            My.Settings.LastOutPath = txtDestFolder.Text
            My.Settings.Save()


            btnStartThreads.Text = "Stop"

            Dim intThreads As Integer
            Dim sThreads() As String
            sThreads = Split(cboMaxProcesses.SelectedItem, " ")

            ' The thread count is 2 raised to the list index. Index 0 (Single) gives 1, index 1
            ' (Dual) gives 2 and index 2 (Quad) gives 4, matching the entries that
            ' BuildMutliProcessList adds.
            intThreads = CInt(2 ^ cboMaxProcesses.SelectedIndex)

            Application.DoEvents()
            Try
                ' CollectFiles fills the shared clsWorkerThread.files list, and FileCount is read
                ' back from it. On failure the button goes back to idle so a new batch can be
                ' started.
                Call clsWorkerThread.CollectFiles(txtSourceFolder.Text, txtDestFolder.Text, 1, chkRecursive.Checked, False)
                FileCount = clsWorkerThread.files.Count
            Catch ex As System.Exception
                MsgBox("An exception occured while building a list to process, the error was : " & ex.Message, MsgBoxStyle.Exclamation, "Program Error")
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

            ' The bar's maximum is the number of files found, and UIUpdateThreads moves the bar up
            ' toward it as ProcessedCount grows.
            tsProgress.Maximum = FileCount
            Dim x As Integer
            ' Workers are numbered from 1. UIUpdateThreads matches on this ID, uses node ID - 1 of
            ' TreeGXThreads, and the log methods send text to ListBox1 through ListBox4 by the
            ' same ID.
            For x = 1 To intThreads
                Dim objItem As ThreadItem = New ThreadItem("Thread " & x & ": IDLE (Waiting for work)", New clsWorkerThread(x), Now.ToString)

                lstThreads.Items.Add(objItem)

                objItem.Worker.StartProcessBatch()

            Next x

        Else

            ' The button stays disabled until CleanUpThreads removes the last thread item and
            ' restores "Start Batch". The file list is cleared under the lock the workers share.
            btnStartThreads.Enabled = False
            btnStartThreads.Text = "Please Wait"
            SyncLock clsWorkerThread.SyncLockObj

                clsWorkerThread.files.Clear()

            End SyncLock

        End If

    End Sub

    ''' <summary>
    ''' Fills cboMaxProcesses by doubling i. The values 1, 2 and 4 add Single, Dual and Quad; i then
    ''' becomes 8, which is above 4 and ends the loop, leaving three entries with Single selected.
    ''' </summary>
    Private Sub BuildMutliProcessList()
        Dim TotalCoreCount As Integer
        TotalCoreCount = 4
        Dim i As Integer
        Dim szCoreList As String = ""
        i = 1
        Do While i <= TotalCoreCount

            If i = 1 Then
                szCoreList = "Single"
            ElseIf i = 2 Then
                szCoreList = "Dual"
            Else
                szCoreList = "Quad"
            End If
            cboMaxProcesses.Items.Add(szCoreList)
            i = i * 2
        Loop
        cboMaxProcesses.SelectedIndex = 0
        If ModCCP.IRSession.EntEdition = True Then


        End If
        If (ModCCP.IRSession.featureSet1 And 128) Then


        End If

    End Sub

    ''' <summary>
    ''' Finds the list item whose worker ID matches and updates its caption, its start time and its
    ''' tree node, then advances the progress bar. IDs with no matching item change only the bar.
    ''' </summary>
    Public Sub UIUpdateThreads(ByVal ThreadID As Integer, ByVal strText As String)

        SyncLock clsWorkerThread.SyncLockObj
            If (lstThreads.Items.Count > 0) Then
                For i As Integer = 0 To lstThreads.Items.Count - 1 Step 1

                    Dim item As ThreadItem = lstThreads.Items(i)
                    If (item.Worker.ThreadId = ThreadID) Then

                        item.Caption = "Thread " & ThreadID & ": " & strText
                        item.StartTime = Now.ToString
                        ' Node ThreadID - 1 of the tree belongs to this thread.
                        ' UIUpdateFinish reads the word "idle" from this text.
                        TreeGXThreads.Nodes(0).Nodes(ThreadID - 1).Text = strText
                        Exit For
                    End If

                Next i
            End If

            ' The bar only moves forward and never past its maximum. For example, with a maximum
            ' of 10, a ProcessedCount of 12 leaves the bar where it is.
            If (clsWorkerThread.ProcessedCount >= tsProgress.Value) Then

                If (tsProgress.Maximum >= clsWorkerThread.ProcessedCount) Then

                    tsProgress.Value = clsWorkerThread.ProcessedCount

                End If
            End If

        End SyncLock

    End Sub

    ''' <summary>
    ''' Adds the text to the combined error list and to the per-thread list box. IDs above 4 reach
    ''' only the combined list. The tile shows how many entries the combined error list holds.
    ''' </summary>
    Public Sub UIUpdateErrLog(ByVal ThreadID As Integer, ByVal strText As String)

        SyncLock clsWorkerThread.SyncLockObj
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
    ''' Adds the count to a running total that persists across calls. CInt throws on text that is
    ''' not numeric.
    ''' </summary>
    Public Sub UIUpdateInfractions(ByVal ThreadID As Integer, ByVal strcount As String)

        SyncLock clsWorkerThread.SyncLockObj
            globalInfractions += CInt(strcount)
            mtPrivacy.Text = "<b><font size=""+6"">" & globalInfractions.ToString & "</font> </b>"


        End SyncLock

    End Sub
    ''' <summary>
    ''' The text is shown exactly as given, with no parsing.
    ''' </summary>
    Public Sub UIUpdateProcessedCount(ByVal ThreadID As Integer, ByVal strText As String)

        SyncLock clsWorkerThread.SyncLockObj

            mtProcessed.Text = "<br/><b><font size=""+8"">" & strText & "</font><br/></b>"
        End SyncLock

    End Sub

    ''' <summary>
    ''' The text is shown exactly as given, with no parsing.
    ''' </summary>
    Public Sub UIUpdatePending(ByVal ThreadID As Integer, ByVal strText As String)

        SyncLock clsWorkerThread.SyncLockObj
            mtPendingTasks.Text = "<br/><b><font size=""+8"">" & strText & "</font><br/></b>"
        End SyncLock

    End Sub

    ''' <summary>
    ''' Decides whether the run has finished by the selected thread count. With Single or a folder
    ''' run, only thread 1 triggers this. With Dual or Quad, every thread's tree node text must
    ''' contain "idle". When btnStart reads "Start" or ProcessFolder is set, the run ends; otherwise
    ''' lblStartTitle shows "Waiting" and TimerWatch is restarted.
    ''' </summary>
    Public Sub UIUpdateFinish(ByVal ThreadID As Integer, ByVal strText As String)

        SyncLock clsWorkerThread.SyncLockObj

            ' And and Or here evaluate both sides. When this block does not exit, execution goes
            ' on into the checks for Dual and Quad below.
            If ThreadID = 1 And (cboMaxProcesses.SelectedIndex = 0 Or ModCCP.IRSession.ProcessFolder = True) Then
                CircularProgress1.ProgressColor = Color.White

                If btnStart.Text = "Start" Or ModCCP.IRSession.ProcessFolder = True Then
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

                    ' Leaving the Sub inside SyncLock still releases the lock.
                    Exit Sub
                End If

            End If

            ' With Dual selected, both of the first two thread nodes must read idle; otherwise the
            ' method returns and waits for a later call.
            If cboMaxProcesses.SelectedIndex = 1 Then

                If TreeGXThreads.Nodes(0).Nodes(0).Text.ToLower.Contains("idle") And TreeGXThreads.Nodes(0).Nodes(1).Text.ToLower.Contains("idle") Then
                    If btnStart.Text = "Start" Or ModCCP.IRSession.ProcessFolder = True Then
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
                Else
                    Exit Sub
                End If


            ElseIf cboMaxProcesses.SelectedIndex = 2 Then

                ' With Quad selected, the first node that does not contain "idle" ends the method
                ' early.
                For i As Integer = 0 To 3 Step 1

                    If Not TreeGXThreads.Nodes(0).Nodes(i).Text.ToLower.Contains("idle") Then
                        Exit Sub
                    End If

                Next i

                If btnStart.Text = "Start" Or ModCCP.IRSession.ProcessFolder = True Then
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

        End SyncLock

    End Sub


    ''' <summary>
    ''' Text that is Nothing is ignored entirely: no list entry is added and the tile is not
    ''' updated.
    ''' </summary>
    Public Sub UIUpdateProcessLog(ByVal ThreadID As Integer, ByVal strText As String)

        SyncLock clsWorkerThread.SyncLockObj
            If IsNothing(strText) Then
            Else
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
            End If


        End SyncLock

    End Sub
    ''' <summary>
    ''' batchQACount grows with each QA entry, and ResetApp does not set it back to zero.
    ''' </summary>
    Public Sub UIUpdateQALog(ByVal ThreadID As Integer, ByVal strText As String)

        SyncLock clsWorkerThread.SyncLockObj
            If IsNothing(strText) Then
            Else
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
            End If


        End SyncLock

    End Sub

    ''' <summary>
    ''' Scans backward and removes the first item whose worker ID matches. Once no items remain, the
    ''' button returns to idle. The completion message appears only when ProcessedCount equals
    ''' FileCount, so a batch that was stopped ends without it.
    ''' </summary>
    Public Sub CleanUpThreads(ByVal ThreadNo As Integer, ByVal strText As String)

        SyncLock clsWorkerThread.SyncLockObj

            Dim x As Integer
            For x = lstThreads.Items.Count - 1 To 0 Step -1

                Dim item As ThreadItem = lstThreads.Items(x)
                If (item.Worker.ThreadId = ThreadNo) Then

                    lstThreads.Items.RemoveAt(x)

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
    ''' Clears the counters and the error, process and per-thread lists. It leaves lstQALog,
    ''' batchQACount and globalInfractions as they are.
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

    Private Sub cmdBrowseSource_Click(sender As Object, e As EventArgs) Handles cmdBrowseSource.Click
        ' IIf evaluates both branches. An empty path field starts the dialog in the current
        ' directory.
        FldBrowse.SelectedPath = IIf(String.IsNullOrEmpty(txtSourceFolder.Text), Directory.GetCurrentDirectory(), txtSourceFolder.Text)

        If (FldBrowse.ShowDialog() = DialogResult.OK) Then
            txtSourceFolder.Text = FldBrowse.SelectedPath
        End If
    End Sub

    Private Sub cmdBrowseDest_Click(sender As Object, e As EventArgs) Handles cmdBrowseDest.Click
        FldBrowse.SelectedPath = IIf(String.IsNullOrEmpty(txtDestFolder.Text), Directory.GetCurrentDirectory(), txtDestFolder.Text)

        If (FldBrowse.ShowDialog() = DialogResult.OK) Then
            txtDestFolder.Text = FldBrowse.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' Once CleanUpThreads has put the button back to "Start Batch", End terminates the process at
    ''' once. FormClosing enables this timer.
    ''' </summary>
    Private Sub tmrCloseTimer_Tick(sender As Object, e As EventArgs) Handles tmrCloseTimer.Tick
        If (btnStartThreads.Text = "Start Batch") Then
            End
        End If

    End Sub

    ''' <summary>
    ''' Closing is cancelled whenever a batch is not idle. A running batch is stopped the same way
    ''' the button stops it, and the close timer then ends the application. In the "Please Wait"
    ''' state the close is cancelled without starting the timer again.
    ''' </summary>
    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        If (btnStartThreads.Text <> "Start Batch") Then
            'Lets handle closing
            e.Cancel = True
        End If

        If (btnStartThreads.Text = "Stop") Then
            btnStartThreads.Text = "Please Wait"
            btnStartThreads.Enabled = False
            SyncLock clsWorkerThread.SyncLockObj
                clsWorkerThread.files.Clear()
            End SyncLock
            tmrCloseTimer.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' Saves the last-used source and destination paths each time this event is raised.
    ''' </summary>
    Private Sub frmWatchFolder_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing

        My.Settings.LastInPath = txtSourceFolder.Text
        My.Settings.LastOutPath = txtDestFolder.Text
        My.Settings.Save()
    End Sub
    ''' <summary>
    ''' Closes the document in the viewer before exiting the application.
    ''' </summary>
    Private Sub btnExit_Click(sender As Object, e As EventArgs)
        GdViewerWatch.CloseDocument()
        Application.Exit()
    End Sub
    ''' <summary>
    ''' Shows the status tab with the log page selected on the right-hand tab control.
    ''' </summary>
    Private Sub mtLogs_Click(sender As Object, e As EventArgs) Handles mtLogs.Click
        sTabControlWatching.SelectedTab = tabItemStatus
        TabControlRight.SelectedTab = TabItemLog
    End Sub
End Class
