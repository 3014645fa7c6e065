' Runs the watch-folder screen of the form: a start/stop button drives a timed run over every
' document type, a second button runs the one profile selected in the tree, and tree clicks,
' edition checks and a database-watch checkbox adjust the controls and session flags. Work begins
' by starting TimerWatch, after settings are loaded into MiningPropsArray and ProcessPropsArray at
' the same index as each node in AdvTreeDocTypes. The button's Tag and
' ModCCP.IRSession.ProcessFolder are shared state that the handlers read and set to tell which
' mode is active. ThreadItem pairs a worker with a caption, start time and profile.
Imports System.Data.SqlClient
Imports System.Deployment.Application
Imports System.Diagnostics.Process

Imports System.ServiceProcess
Imports DevComponents.DotNetBar
Imports DevComponents.Tree
Imports DevComponents.DotNetBar.Metro

Partial Public Class frmWatchFolder
    Inherits System.Windows.Forms.Form


#Region "Watch Folder"

    'THIS CLASS CONTAINS THE CODE FOR THE WATCH FOLDER MODULE

    Public Delegate Sub CollapseLeftPanelEventHandler()
    ''' <summary>
    ''' These delegate types give the parameter lists for the form's events, such as an exception
    ''' count, a file ID, or a folder number with a profile name.
    ''' </summary>
    Public Delegate Sub ExceptionsFoundEventHandler(ExcCount As Integer)
    Public Delegate Sub ExpandLeftPanelEventHandler()
    Public Delegate Sub FileSenttoQAEventHandler(FileID As String)
    Public Delegate Sub ProfileChangedEventHandler(FolderNum As Integer, ProfileName As String)

    ''' <summary>
    ''' ToString returns the caption, so an instance can be listed directly in a control. Profile is
    ''' not set by the constructor and stays Nothing until assigned.
    ''' </summary>
    Private Class ThreadItem
        Private _Caption As String
        Private _Profile As String
        Private _Worker As clsWorkerThread

        Private _startTime As String

        ''' <summary>
        ''' Assigning through the properties applies their checks, so a bad caption throws before
        ''' the worker or start time is stored.
        ''' </summary>
        Public Sub New(Caption As String, Worker As clsWorkerThread, StarTime As String)
            Me.Caption = Caption
            Me.Worker = Worker
            StartTime = StarTime
        End Sub

        Public Overrides Function ToString() As String
            Return _Caption
        End Function

        Public Property StartTime() As String
            Get
                Return _startTime
            End Get
            Set(ByVal Value As String)
                ' IsNullOrEmpty means an empty string is rejected the same way as Nothing, with
                ' ArgumentNullException rather than ArgumentException. Profile and Caption use the
                ' same check.
                If String.IsNullOrEmpty(Value) Then
                    Throw New ArgumentNullException("StartTime")
                End If
                _startTime = Value
            End Set
        End Property


        Public Property Profile() As String
            Get
                Return _Profile
            End Get
            Set(ByVal Value As String)
                If String.IsNullOrEmpty(Value) Then
                    Throw New ArgumentNullException("Profile")
                End If
                _Profile = Value
            End Set
        End Property


        Public Property Caption() As String
            Get
                Return _Caption
            End Get
            Set(ByVal Value As String)
                If String.IsNullOrEmpty(Value) Then
                    Throw New ArgumentNullException("Caption")
                End If
                _Caption = Value
            End Set
        End Property


        Public Property Worker() As clsWorkerThread
            Get
                Return _Worker
            End Get
            Set(ByVal Value As clsWorkerThread)
                If Value Is Nothing Then
                    Throw New ArgumentNullException("Worker")
                End If
                _Worker = Value
            End Set
        End Property

    End Class


    ''' <summary>
    ''' Acts as a toggle: the button's Tag holds "running" or "stopped", and each click takes the
    ''' other branch and flips it.
    ''' </summary>
    Private Sub btnStartCollection_Click(sender As Object, e As EventArgs) Handles btnStart.Click
        Try

            tsProgress.Show()
            Dim bCancelThread As Boolean = False
            ' Clearing ProcessFolder here marks a full run. The title later reads "Watching"
            ' unless a call in between sets the flag again.
            btnProcessFolder.Enabled = False 'if timer starts this is set twice. set it off for now.
            ModCCP.IRSession.ProcessFolder = False

            ' ToLower makes the comparison case-insensitive, so a Tag of "Running" also stops.
            If btnStart.Tag.tolower = "running" Then 'this is the running flag to show if collection is running. set to no to stop, yes to start collection / processing

                ' Stop branch: halts the timer and puts back the idle layout. Setting the splitter
                ' to 270 shows the left panel again, undoing the 0 set when the run started.
                TimerWatch.Stop()
                btnStart.Tag = "stopped"
                btnStart.Text = "Start"
                btnStart.Enabled = True
                btnStart.SymbolColor = Color.White
                CircularProgress1.Visible = False
                TimerWatch.Enabled = False
                lblStartTitle.Text = "Press Start to" & vbNewLine & "Process"
                Application.DoEvents()
                cboMaxProcesses.Enabled = True
                scWatch.SplitterDistance = 270

                CircularProgress1.ProgressColor = Color.White


            Else

                ' Index -1 means no thread count was chosen. The exit comes before the Tag
                ' changes, so the button stays in the stopped state.
                If cboMaxProcesses.SelectedIndex = -1 Then
                    MsgBox("You must select how many threads to run", vbExclamation + vbOKOnly, "User Input")
                    Exit Sub
                End If

                btnStart.Tag = "running"
                btnStart.Text = "Stop"

                RaiseEvent CollapseLeftPanel()

                mtExplore.Visible = False
                cboMaxProcesses.Enabled = False

                reloadCurrentDBDocTypes()

                ' Only children of the first root node are read. Their positions are used as
                ' indexes into MiningPropsArray and ProcessPropsArray, so both arrays must hold at
                ' least that many entries, in tree order.
                Dim totalDocTypes As Integer = AdvTreeDocTypes.Nodes(0).Nodes.Count
                Dim docTypeName As String

                For idx As Integer = 0 To totalDocTypes - 1

                    docTypeName = AdvTreeDocTypes.Nodes(0).Nodes(idx).Text

                    ' A missing type only shows a popup, without loading processing settings. The
                    ' loop goes on to the remaining types.
                    If LoadProfileDBSettings(docTypeName, MiningPropsArray(idx)) = False Then
                        popupFreemium("The document type " & docTypeName & " does not exist")
                    Else
                        ' Uses the DocumentType held in MiningPropsArray(idx), so it depends on
                        ' LoadProfileDBSettings having succeeded for that entry, which the If
                        ' guarantees.
                        ProcessPropsArray(idx) = LoadProcessingSettings(MiningPropsArray(idx).DocumentType) ' reload for every run
                    End If


                Next

                ' A splitter distance of 0 hides the left panel while the run is active.
                scWatch.SplitterDistance = 0
                CircularProgress1.Visible = True

                If ModCCP.IRSession.ProcessFolder = True Then
                    lblStartTitle.Text = "Processing"
                Else
                    lblStartTitle.Text = "Watching"
                End If

                Application.DoEvents()

                sTabControlWatching.SelectedTab = tabItemStatus
                ' The file count starts from zero on every run.
                FileCount = 0
                TimerWatch.Enabled = True
                ' 6000 ms, so the timer ticks every six seconds during a full run.
                TimerWatch.Interval = 6000
                btnStart.SymbolColor = Color.Red

                CircularProgress1.ProgressColor = Color.White
                CircularProgress1.IsRunning = True
                TimerWatch.Start()

            End If
        Catch ex As Exception
            ' Puts the button back to stopped so the next click takes the start branch again. The
            ' error message is then shown to the user.
            TimerWatch.Stop()
            btnStart.Tag = "stopped"
            btnStart.Text = "Start"
            cboMaxProcesses.Enabled = True
            MsgBox(ex.Message)
        End Try


    End Sub


    Private Sub Label2_Click(sender As Object, e As EventArgs) Handles Label2.Click

    End Sub

    Private Sub btnWatchUnselect_Click(sender As Object, e As EventArgs)
        DeselectALlFolders()

    End Sub

    Private Sub btnResetDemoFiles_Click(sender As Object, e As EventArgs)
        Try
            ' Opens the guide in the application's startup folder with its default handler. A
            ' missing file or absent handler ends in the message box.
            Dim doc As String = Application.StartupPath & "\BrileVanBatch_GettingStartedGuide.pdf"
            Process.Start(doc)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub



    Private Sub TreeWatchDocTypes_NodeClick(sender As Object, e As TreeGXNodeMouseEventArgs) Handles TreeWatchDocTypes.NodeClick

        Try

            ' The TryCast result is replaced at once by the tree's own selected node. If nothing
            ' is selected, reading Text throws and the empty Catch leaves the controls unchanged.
            Dim SelectedNode As Node = TryCast(sender, Node)
            SelectedNode = TreeWatchDocTypes.SelectedNode

            If Not SelectedNode.Text Is Nothing Then

                btnProcessFolder.Enabled = True
                ModCCP.IRSession.ProcessFolder = True
                btnProcessFolder.Text = "Process" & vbNewLine & SelectedNode.Text

            Else

            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnProcessFolder_Click(sender As Object, e As EventArgs) Handles btnProcessFolder.Click

        ' Without a selected node the click does nothing. From here on, the node's Index picks the
        ' array slots and its Text picks the profile.
        If AdvTreeDocTypes.SelectedNode Is Nothing Then Exit Sub
        tsProgress.Show()
        CircularProgress1.Visible = True
        ModCCP.IRSession.ProcessFolder = True ' get files in folder and sort into doctype folders to be picked up by full collection.
        lblStartTitle.Text = "Processing " & AdvTreeDocTypes.SelectedNode.Text

        Application.DoEvents()

        sTabControlWatching.SelectedTab = tabItemStatus
        FileCount = 0

        TimerWatch.Enabled = True
        ' A zero delay is raised to 2 so the session always carries a nonzero value during this
        ' run.
        If ModCCP.IRSession.TimerWatchDelay = 0 Then ModCCP.IRSession.TimerWatchDelay = 2

        CircularProgress1.ProgressColor = Color.White
        CircularProgress1.IsRunning = True

        ' Clearing every check and then checking only the selected node leaves exactly one profile
        ' marked for this run.
        DeselectALlFolders()

        AdvTreeDocTypes.SelectedNode.Checked = True

        ' Processing settings are reloaded only when the profile's database settings load. Unlike
        ' the full run, they are looked up by the node text, not by DocumentType.
        If LoadProfileDBSettings(AdvTreeDocTypes.SelectedNode.Text, MiningPropsArray(AdvTreeDocTypes.SelectedNode.Index)) Then
            ProcessPropsArray(AdvTreeDocTypes.SelectedNode.Index) = LoadProcessingSettings(AdvTreeDocTypes.SelectedNode.Text)
        End If

        ' 3000 ms: a single-profile run ticks every three seconds, twice as often as a full run.
        ' The start button's Tag is not changed here.
        TimerWatch.Interval = 3000
        TimerWatch.Start()


    End Sub

    Private Sub btnRefreshDocTypes_Click(sender As Object, e As EventArgs) Handles btnRefreshTree.Click

        ' Profile settings are reloaded first, then the document types.
        LoadProfileSettings()
        reloadCurrentDBDocTypes()

    End Sub

    Private Sub chkWatchDB_CheckedChanged(sender As Object, e As EventArgs) Handles chkWatchDB.CheckedChanged

        ' The sender is read late-bound as a checkbox. Its state goes to the session flag, and the
        ' title label shows which mode is on.
        ModCCP.IRSession.watchDITC = sender.checked

        If sender.checked Then
            lblAuditTitle.Text = "ZenroRenS" & vbNewLine & "Watching"
        Else
            lblAuditTitle.Text = "EldaDor Batch"
        End If
    End Sub

    Private Sub cboMaxProcesses_MouseClick(sender As Object, e As MouseEventArgs) Handles cboMaxProcesses.MouseClick

        ' Without the Enterprise edition, any click on the combo shows the notice and forces index
        ' 0, a single thread.
        If Not ModCCP.IRSession.EntEdition Then
            popupFreemium("This feature is only available with the Enterprise version of " & Application.ProductName)
            cboMaxProcesses.SelectedIndex = 0
        Else
        End If


    End Sub

    Private Sub cboMaxProcesses_SelectedValueChanged(sender As Object, e As EventArgs) Handles cboMaxProcesses.SelectedValueChanged

        ' Indexes 1 and 2 are pushed back to 0 for non-Enterprise sessions. Setting SelectedIndex
        ' here raises this event again, and that pass shows only the first thread tab.
        If cboMaxProcesses.SelectedIndex = 1 Then
            If Not ModCCP.IRSession.EntEdition Then
                cboMaxProcesses.SelectedIndex = 0
            End If
        End If

        If cboMaxProcesses.SelectedIndex = 2 Then
            If Not ModCCP.IRSession.EntEdition Then
                cboMaxProcesses.SelectedIndex = 0
            End If
        End If


        ' Maps the choice to visible thread tabs: 0 shows one tab, 1 shows two, and 2 shows all
        ' four. Any other index, including -1, leaves visibility as it was.
        Select Case cboMaxProcesses.SelectedIndex
            Case 0
                TabItemThread1.Visible = True
                TabItemThread2.Visible = False
                TabItemThread3.Visible = False
                TabItemThread4.Visible = False
            Case 1
                TabItemThread1.Visible = True
                TabItemThread2.Visible = True
                TabItemThread3.Visible = False
                TabItemThread4.Visible = False
            Case 2
                TabItemThread1.Visible = True
                TabItemThread2.Visible = True
                TabItemThread3.Visible = True
                TabItemThread4.Visible = True
        End Select
    End Sub

    Private Sub AdvTreeDocTypes_NodeClick(sender As Object, e As DevComponents.AdvTree.TreeNodeMouseEventArgs) Handles AdvTreeDocTypes.NodeClick

        Try


            Dim SelectedNode As DevComponents.AdvTree.Node = TryCast(sender, DevComponents.AdvTree.Node)
            SelectedNode = AdvTreeDocTypes.SelectedNode

            If Not SelectedNode.Text Is Nothing Then
                btnProcessFolder.Enabled = True

                ModCCP.IRSession.ProcessFolder = True ' get files in folder and sort into doctype folders to be picked up by full collection.
                btnProcessFolder.Text = "Process" & vbNewLine & SelectedNode.Text

                AdvTreeDocTypes.SelectedNode = SelectedNode
                SelectedNode.Checked = True

                mtExplore.Visible = True
                mtExplore.Enabled = True

                ' The explore tile's Tag takes the part of the node's pipe-separated DataKeyString
                ' chosen by 2. mtExplore_Click later passes that value to Start.
                mtExplore.Tag = GetDataKey(SelectedNode.DataKeyString, 2, "|")

            Else

            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub cmbSettingsSelector_SelectedIndexChanged(sender As Object, e As EventArgs)

    End Sub

    Private Sub popupWarning(inString As String)


        Try

            ' ToastBackColor is shared by later toasts, so it is set to red only for this
            ' five-second message and then set to light blue. Any failure is swallowed.
            ToastNotification.ToastBackColor = Color.Red
            ToastNotification.Show(Me, inString, My.Resources._513_light_bulb, 5000, eToastGlowColor.Orange, eToastPosition.MiddleCenter)
            ToastNotification.ToastBackColor = Color.LightBlue
        Catch ex As Exception

        End Try


    End Sub


    Private Sub mtExplore_Click(sender As Object, e As EventArgs) Handles mtExplore.Click
        If Not IsNothing(mtExplore.Tag) Then
            ' Start resolves to Process.Start through the Imports of System.Diagnostics.Process,
            ' and the Tag is passed late-bound. With no Tag set, nothing is opened.
            Start(mtExplore.Tag)
        End If


    End Sub

    Private Sub btnProcessFolder_MouseHover(sender As Object, e As EventArgs) Handles btnProcessFolder.MouseHover
        ' The hover hint goes to the console, not to a tooltip on screen.
        Console.WriteLine("Process the selected profile to test settings. Original files are preserved.")

    End Sub

    Private Sub AdvTreeDocTypes_MouseEnter(sender As Object, e As EventArgs) Handles AdvTreeDocTypes.MouseEnter
        If Not CircularProgress1.Visible Then
        Else
        End If
    End Sub

#End Region
End Class
