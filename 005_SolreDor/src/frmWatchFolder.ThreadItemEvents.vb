' Drives the watch-folder screen: starting and stopping timed watching, processing one selected
' document type, picking the thread count and reacting to clicks in the document-type trees.
' btnStart.Tag holds "running" or "stopped", so the same button both starts and stops. On start,
' each document type's profile and processing settings are loaded into MiningPropsArray and
' ProcessPropsArray, which are indexed by the node's position in the tree. TimerWatch is started
' only after that loading. IRSession.ProcessFolder is shared between these handlers to tell a
' one-off folder run from ongoing watching.
Imports System.Data.SqlClient
Imports GdPicture14
Imports System.Drawing.Imaging
Imports System.ComponentModel.Design
Imports System.Threading
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar.Metro

Partial Public Class frmWatchFolder
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds a caption, a start time and a worker. Every setter rejects Nothing (and empty
    ''' strings), so the constructor throws ArgumentNullException for an empty caption or start time
    ''' or a missing worker. Profile is not set by the constructor and stays Nothing until assigned.
    ''' </summary>
    Private Class ThreadItem
        Private _Caption As String
        Private _Profile As String
        Private _Worker As clsWorkerThread
        Private _startTime As String

        Public Sub New(ByVal Caption As String, ByVal Worker As clsWorkerThread, StarTime As String)
            Me.Caption = Caption
            Me.Worker = Worker
            Me.StartTime = StarTime
        End Sub

        ''' <summary>
        ''' List-style controls show an item through ToString, so the caption is what appears.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return _Caption
        End Function

        Public Property StartTime() As String
            Get
                Return _startTime
            End Get
            Set(ByVal value As String)
                If String.IsNullOrEmpty(value) Then
                    Throw New ArgumentNullException("Profile")
                End If
                _startTime = value
            End Set
        End Property

        Public Property Profile() As String
            Get
                Return _Profile
            End Get
            Set(ByVal value As String)
                If String.IsNullOrEmpty(value) Then
                    Throw New ArgumentNullException("Profile")
                End If
                _Profile = value
            End Set
        End Property


        Public Property Caption() As String
            Get
                Return _Caption
            End Get
            Set(ByVal value As String)
                If String.IsNullOrEmpty(value) Then
                    Throw New ArgumentNullException("Caption")
                End If
                _Caption = value
            End Set
        End Property

        Public Property Worker() As clsWorkerThread
            Get
                Return _Worker
            End Get
            Set(ByVal value As clsWorkerThread)
                If value Is Nothing Then
                    Throw New ArgumentNullException("Worker")
                End If
                _Worker = value
            End Set
        End Property

    End Class
    ''' <summary>
    ''' Signatures for the form's events. CollapseLeftPanel is raised when watching starts.
    ''' </summary>
    Public Delegate Sub CollapseLeftPanelEventHandler()
    Public Delegate Sub ExpandLeftPanelEventHandler()
    Public Delegate Sub ExceptionsFoundEventHandler(ExcCount As Integer)
    Public Delegate Sub ProfileChangedEventHandler(FolderNum As Integer, ProfileName As String)
    Public Delegate Sub FileSenttoQAEventHandler(FileID As String)


    ''' <summary>
    ''' Any exception ends this handler with a message box and returns the button to the stopped
    ''' state.
    ''' </summary>
    Private Sub btnStartCollection_Click(sender As Object, e As EventArgs) Handles btnStart.Click
        'Initializes the settings for the processing packages besed on the watch types selected

        Try
            tsProgress.Show()
            btnProcessFolder.Enabled = False
            IRSession.ProcessFolder = False
            ' The Tag is lower-cased before the comparison, so "Running" also counts as running.
            ' This branch stops the timer, restores the Start look and the 270-pixel splitter, and
            ' returns before any settings are loaded.
            If btnStart.Tag.tolower = "running" Then
                TimerWatch.Stop()

                btnStart.Tag = "stopped"
                btnStart.Text = "Start"
                btnStart.Enabled = True
                btnStart.SymbolColor = Color.White
                CircularProgress1.Visible = False
                TimerWatch.Enabled = False
                lblStartTitle.Text = "Press Start to" & vbCrLf & "Process"
                ' Lets the label and button repaint before the handler carries on.
                Application.DoEvents()
                cboMaxProcesses.Enabled = True
                scWatch.SplitterDistance = 270
                CircularProgress1.ProgressColor = Color.White
                Exit Sub
            End If
            ' SelectedIndex -1 means no thread count was chosen. The Tag has not changed yet, so
            ' the button stays in the stopped state.
            If cboMaxProcesses.SelectedIndex = -1 Then
                MsgBox("You must select how many threads to run", MsgBoxStyle.Exclamation, "User Input")
                Exit Sub
            End If

            ' The Tag is set before the settings loop. If the loop throws, the Catch puts the
            ' button back to stopped.
            btnStart.Tag = "running"
            btnStart.Text = "Stop"
            Dim DocType As String
            RaiseEvent CollapseLeftPanel()
            mtExplore.Visible = False
            cboMaxProcesses.Enabled = False
            reloadCurrentDBDocTypes()
            ' Walks the children of the first root node, and slot i of both arrays belongs to
            ' child i. For example, the third child fills MiningPropsArray(2) and
            ' ProcessPropsArray(2). When a profile fails to load, a popup is shown and
            ' ProcessPropsArray(i) keeps whatever it held before.
            For i As Integer = 0 To AdvTreeDocTypes.Nodes(0).Nodes.Count - 1
                DocType = AdvTreeDocTypes.Nodes(0).Nodes(i).Text
                If Not LoadProfileDBSettings(DocType, MiningPropsArray(i)) Then
                    popupFreemium("The document type " & DocType & " does not exist")
                Else
                    ' This runs only when the profile load succeeds.
                    ProcessPropsArray(i) = LoadProcessingSettings(MiningPropsArray(i).DocumentType)
                End If
            Next
            ' A splitter distance of 0 hides the left pane while watching runs. Stopping sets it
            ' back to 270.
            scWatch.SplitterDistance = 0


            CircularProgress1.Visible = True
            ' ProcessFolder is cleared at the top of this handler, so "Processing" appears only if
            ' the settings load set it again.
            If IRSession.ProcessFolder Then
                lblStartTitle.Text = "Processing"
            Else
                lblStartTitle.Text = "Watching"
            End If
            Application.DoEvents()
            sTabControlWatching.SelectedTab = tabItemStatus
            FileCount = 0


            ' An interval of 6000 ms gives one tick every six seconds.
            TimerWatch.Enabled = True
            TimerWatch.Interval = 6000

            btnStart.SymbolColor = Color.Red
            CircularProgress1.ProgressColor = Color.White
            CircularProgress1.IsRunning = True
            TimerWatch.Start()
        Catch ex As Exception
            ' Resets only the Tag, the button text and the thread picker. The splitter and
            ' progress display stay as they were when the error happened.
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
        DeselectAllFolders()
    End Sub

    ''' <summary>
    ''' Opens the guide from the application folder with its associated program. A failure, such as
    ''' a missing file, is shown as a message.
    ''' </summary>
    Private Sub btnResetDemoFiles_Click(sender As Object, e As EventArgs)
        Try
            Process.Start(Application.StartupPath & "\IRampBatch_GettingStartedGuide.pdf")
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The TryCast result is replaced by the tree's selected node right away. The empty Catch
    ''' swallows any error, such as a click with no node selected.
    ''' </summary>
    Private Sub TreeWatchDocTypes_NodeClick(sender As Object, e As DevComponents.Tree.TreeGXNodeMouseEventArgs) Handles TreeWatchDocTypes.NodeClick

        Try
            Dim Item As DevComponents.Tree.Node = TryCast(sender, DevComponents.Tree.Node)
            Item = TreeWatchDocTypes.SelectedNode

            If Item.Text IsNot Nothing Then
                Me.btnProcessFolder.Enabled = True
                IRSession.ProcessFolder = True
                btnProcessFolder.Text = "Process" & vbCrLf & Item.Text
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Processes only the selected document type and returns silently when none is selected. Every
    ''' other folder is unchecked first, so only this node ends up checked. Its settings go into the
    ''' array slot given by the node's index within its parent, the same slot the Start loop uses.
    ''' </summary>
    Private Sub btnProcessFolder_Click(sender As Object, e As EventArgs) Handles btnProcessFolder.Click
        If AdvTreeDocTypes.SelectedNode Is Nothing Then Exit Sub
        tsProgress.Show()
        CircularProgress1.Visible = True
        IRSession.ProcessFolder = True
        lblStartTitle.Text = "Processing " & AdvTreeDocTypes.SelectedNode.Text
        Application.DoEvents()
        sTabControlWatching.SelectedTab = tabItemStatus
        FileCount = 0

        TimerWatch.Enabled = True
        ' A delay of 0 is replaced with 2 before the timer runs.
        If IRSession.TimerWatchDelay = 0 Then IRSession.TimerWatchDelay = 2
        CircularProgress1.ProgressColor = Color.White
        CircularProgress1.IsRunning = True
        DeselectAllFolders()
        AdvTreeDocTypes.SelectedNode.Checked = True
        If LoadProfileDBSettings(AdvTreeDocTypes.SelectedNode.Text, MiningPropsArray(AdvTreeDocTypes.SelectedNode.Index)) Then ProcessPropsArray(AdvTreeDocTypes.SelectedNode.Index) = LoadProcessingSettings(AdvTreeDocTypes.SelectedNode.Text)


        ' Ticks every three seconds, twice as often as in watch mode.
        TimerWatch.Interval = 3000
        TimerWatch.Start()
    End Sub


    ''' <summary>
    ''' Profiles are reloaded before the document-type tree is rebuilt from them.
    ''' </summary>
    Private Sub btnRefreshDocTypes_Click(sender As Object, e As EventArgs) Handles btnRefreshTree.Click
        LoadProfileSettings()
        reloadCurrentDBDocTypes()
    End Sub

    Private Sub chkWatchDB_CheckedChanged(sender As Object, e As EventArgs) Handles chkWatchDB.CheckedChanged
        ' Reads Checked through late binding on sender. The audit title shows which mode is
        ' active.
        IRSession.watchDITC = sender.checked
        If sender.checked Then
            lblAuditTitle.Text = "DocsInTheCloudS" & vbCrLf & "Watching"
        Else
            lblAuditTitle.Text = "ImageRamp Batch"
        End If
    End Sub

    ''' <summary>
    ''' Without the Enterprise edition, any click on the picker shows the upgrade popup and forces
    ''' the first choice.
    ''' </summary>
    Private Sub cboMaxProcesses_MouseClick(sender As Object, e As MouseEventArgs) Handles cboMaxProcesses.MouseClick
        If Not IRSession.EntEdition Then

            popupFreemium("This feature is only available with the Enterprise version of " & Application.ProductName)
            cboMaxProcesses.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Choices 1 and 2 fall back to 0 without the Enterprise edition. Changing SelectedIndex raises
    ''' this event again, and that second pass takes the case 0 branch.
    ''' </summary>
    Private Sub cboMaxProcesses_SelectedValueChanged(sender As Object, e As EventArgs) Handles cboMaxProcesses.SelectedValueChanged
        If cboMaxProcesses.SelectedIndex = 1 Then
            If Not IRSession.EntEdition Then
                cboMaxProcesses.SelectedIndex = 0
            End If
        End If
        If cboMaxProcesses.SelectedIndex = 2 Then
            If Not IRSession.EntEdition Then
                cboMaxProcesses.SelectedIndex = 0
            End If
        End If
        ' Index 0 shows one thread tab, 1 shows two and 2 shows all four. Any other index, such as
        ' -1, leaves the tabs as they are.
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

    ''' <summary>
    ''' Clicking a node enables single-folder processing for it, checks it and shows the explore
    ''' tile. Errors such as a missing selection are swallowed.
    ''' </summary>
    Private Sub AdvTreeDocTypes_NodeClick(sender As Object, e As TreeNodeMouseEventArgs) Handles AdvTreeDocTypes.NodeClick


        Try
            Dim Item As Node = TryCast(sender, Node)
            Item = AdvTreeDocTypes.SelectedNode
            If Item.Text IsNot Nothing Then
                Me.btnProcessFolder.Enabled = True
                IRSession.ProcessFolder = True
                btnProcessFolder.Text = "Process" & vbCrLf & Item.Text
                AdvTreeDocTypes.SelectedNode = Item
                Item.Checked = True
                mtExplore.Visible = True
                mtExplore.Enabled = True
                ' Stores what ModDB.GetDataKey returns for position 2 of the pipe-separated
                ' DataKeyString. mtExplore_Click later passes this value to Process.Start.
                mtExplore.Tag = ModDB.GetDataKey(Item.DataKeyString, 2, "|")

            End If
        Catch ex As Exception

        End Try


    End Sub

    Private Sub cmbSettingsSelector_SelectedIndexChanged(sender As Object, e As EventArgs)


    End Sub

    ''' <summary>
    ''' Shows a red toast in the middle of the form for 5000 ms. The shared back colour is then set
    ''' back to light blue so later toasts don't come up red.
    ''' </summary>
    Private Sub popupWarning(inString As String)
        Try
            ToastNotification.ToastBackColor = Color.Red
            ToastNotification.Show(Me, inString,
                        My.Resources._513_light_bulb, 5000,
                        eToastGlowColor.Orange, eToastPosition.MiddleCenter)
            ToastNotification.ToastBackColor = Color.LightBlue
        Catch ex As Exception

        End Try
    End Sub

    Private Sub mtExplore_Click(sender As Object, e As EventArgs) Handles mtExplore.Click
        ' Opens the stored value with its associated program. Nothing here catches a failure from
        ' Process.Start.
        If Not IsNothing(mtExplore.Tag) Then Process.Start(mtExplore.Tag)
    End Sub

    Private Sub btnProcessFolder_MouseHover(sender As Object, e As EventArgs) Handles btnProcessFolder.MouseHover
        ' The hint goes only to the console, not to a tooltip.
        Console.WriteLine("Process the selected profile to test settings. Original files are preserved.")
    End Sub

    Private Sub AdvTreeDocTypes_MouseEnter(sender As Object, e As EventArgs) Handles AdvTreeDocTypes.MouseEnter
        Dim removed As Boolean = CircularProgress1.Visible

    End Sub

End Class
