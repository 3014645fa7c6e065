Partial Class frmWatchFolder
    Inherits System.Windows.Forms.Form

    Friend WithEvents TimerWatch As System.Windows.Forms.Timer
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents FolderBrowserDialog2 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents FolderBrowserDialog3 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents lblFile As System.Windows.Forms.Label
    Friend WithEvents GdViewerWatch As GdPicture14.GdViewer
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents PBarPage As System.Windows.Forms.ProgressBar
    Friend WithEvents lblPage As System.Windows.Forms.Label
    Friend WithEvents chkSkipPreview As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents TreeWatchDocTypes As DevComponents.Tree.TreeGX
    Friend WithEvents RootNode As DevComponents.Tree.Node
    Friend WithEvents NodeConnector20 As DevComponents.Tree.NodeConnector
    Friend WithEvents ElementStyle36 As DevComponents.Tree.ElementStyle
    Friend WithEvents ElementStyle37 As DevComponents.Tree.ElementStyle
    Friend WithEvents ElementStyle38 As DevComponents.Tree.ElementStyle
    Friend WithEvents NodeConnector21 As DevComponents.Tree.NodeConnector
    Friend WithEvents ElementStyle39 As DevComponents.Tree.ElementStyle
    Friend WithEvents ElementStyle40 As DevComponents.Tree.ElementStyle
    Friend WithEvents ElementStyle35 As DevComponents.Tree.ElementStyle
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents Node1 As DevComponents.Tree.Node
    Friend WithEvents scWatch As System.Windows.Forms.SplitContainer
    Friend WithEvents scRight As System.Windows.Forms.SplitContainer
    Friend WithEvents MetroTilePanel3 As DevComponents.DotNetBar.Metro.MetroTilePanel
    Friend WithEvents MainTilesContainer As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents mtProcessed As DevComponents.DotNetBar.Metro.MetroTileItem
    Friend WithEvents mtExceptions As DevComponents.DotNetBar.Metro.MetroTileItem
    Friend WithEvents mtPendingTasks As DevComponents.DotNetBar.Metro.MetroTileItem
    Friend WithEvents mtRejects As DevComponents.DotNetBar.Metro.MetroTileItem
    Friend WithEvents Panel8 As System.Windows.Forms.Panel
    Friend WithEvents lblAuditTitle As System.Windows.Forms.Label
    Friend WithEvents sTabControlWatching As DevComponents.DotNetBar.SuperTabControl
    Friend WithEvents SuperTabControlPanel1 As DevComponents.DotNetBar.SuperTabControlPanel
    Friend WithEvents tabWatching As DevComponents.DotNetBar.SuperTabItem
    Friend WithEvents SuperTabControlPanel3 As DevComponents.DotNetBar.SuperTabControlPanel
    Friend WithEvents tabAudit As DevComponents.DotNetBar.SuperTabItem
    Friend WithEvents SuperTabControlPanel2 As DevComponents.DotNetBar.SuperTabControlPanel
    Friend WithEvents sTabExceptions As DevComponents.DotNetBar.SuperTabItem
    Friend WithEvents DataGridAudit As DevComponents.DotNetBar.Controls.DataGridViewX
    Friend WithEvents exPanelLogging As DevComponents.DotNetBar.ExpandablePanel
    Friend WithEvents rtbLogging As DevComponents.DotNetBar.Controls.RichTextBoxEx
    Friend WithEvents mtQA As DevComponents.DotNetBar.Metro.MetroTileItem
    Friend WithEvents SuperTabControlPanel4 As DevComponents.DotNetBar.SuperTabControlPanel
    Friend WithEvents lvInfractions As System.Windows.Forms.ListView
    Friend WithEvents sTabItemInfractions As DevComponents.DotNetBar.SuperTabItem
    Friend WithEvents ColumnHeader1 As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents ColumnHeader2 As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents ColumnHeader3 As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents ColumnHeader4 As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents mtPrivacy As DevComponents.DotNetBar.Metro.MetroTileItem
    Friend WithEvents scWatchLeft As SplitContainer
    Friend WithEvents lblSinceDate As Label
    Friend WithEvents DateInputWatch As DevComponents.Editors.DateTimeAdv.DateTimeInput
    Friend WithEvents TimerQuantities As System.Windows.Forms.Timer
    Friend WithEvents prgProgress As ProgressBar
    Friend WithEvents SuperTabControlPanel5 As DevComponents.DotNetBar.SuperTabControlPanel
    Friend WithEvents Panel3 As Panel
    Friend WithEvents lstProcessLog As ListBox
    Friend WithEvents btnStartThreads As DevComponents.DotNetBar.ButtonX
    Friend WithEvents cboMaxProcesses As ComboBox


    Public Sub New()
        InitializeComponent()
    End Sub

    <DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' components may be Nothing, so it is checked first; base disposal runs either way.
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.TimerWatch = New System.Windows.Forms.Timer()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.FolderBrowserDialog2 = New System.Windows.Forms.FolderBrowserDialog()
        Me.FolderBrowserDialog3 = New System.Windows.Forms.FolderBrowserDialog()
        Me.lblFile = New System.Windows.Forms.Label()
        Me.GdViewerWatch = New GdPicture14.GdViewer()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.PBarPage = New System.Windows.Forms.ProgressBar()
        Me.lblPage = New System.Windows.Forms.Label()
        Me.chkSkipPreview = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.TreeWatchDocTypes = New DevComponents.Tree.TreeGX()
        Me.RootNode = New DevComponents.Tree.Node()
        Me.NodeConnector20 = New DevComponents.Tree.NodeConnector()
        Me.ElementStyle36 = New DevComponents.Tree.ElementStyle()
        Me.ElementStyle37 = New DevComponents.Tree.ElementStyle()
        Me.ElementStyle38 = New DevComponents.Tree.ElementStyle()
        Me.NodeConnector21 = New DevComponents.Tree.NodeConnector()
        Me.ElementStyle39 = New DevComponents.Tree.ElementStyle()
        Me.ElementStyle40 = New DevComponents.Tree.ElementStyle()
        Me.ElementStyle35 = New DevComponents.Tree.ElementStyle()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.Node1 = New DevComponents.Tree.Node()
        Me.scWatch = New System.Windows.Forms.SplitContainer()
        Me.scRight = New System.Windows.Forms.SplitContainer()
        Me.MetroTilePanel3 = New DevComponents.DotNetBar.Metro.MetroTilePanel()
        Me.MainTilesContainer = New DevComponents.DotNetBar.ItemContainer()
        Me.mtProcessed = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.mtExceptions = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.mtPendingTasks = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.mtRejects = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.Panel8 = New System.Windows.Forms.Panel()
        Me.lblAuditTitle = New System.Windows.Forms.Label()
        Me.sTabControlWatching = New DevComponents.DotNetBar.SuperTabControl()
        Me.SuperTabControlPanel1 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.tabWatching = New DevComponents.DotNetBar.SuperTabItem()
        Me.SuperTabControlPanel3 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.tabAudit = New DevComponents.DotNetBar.SuperTabItem()
        Me.SuperTabControlPanel2 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.sTabExceptions = New DevComponents.DotNetBar.SuperTabItem()
        Me.DataGridAudit = New DevComponents.DotNetBar.Controls.DataGridViewX()
        Me.exPanelLogging = New DevComponents.DotNetBar.ExpandablePanel()
        Me.rtbLogging = New DevComponents.DotNetBar.Controls.RichTextBoxEx()
        Me.mtQA = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.SuperTabControlPanel4 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.lvInfractions = New System.Windows.Forms.ListView()
        Me.sTabItemInfractions = New DevComponents.DotNetBar.SuperTabItem()
        Me.ColumnHeader1 = New DevComponents.AdvTree.ColumnHeader()
        Me.ColumnHeader2 = New DevComponents.AdvTree.ColumnHeader()
        Me.ColumnHeader3 = New DevComponents.AdvTree.ColumnHeader()
        Me.ColumnHeader4 = New DevComponents.AdvTree.ColumnHeader()
        Me.mtPrivacy = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.scWatchLeft = New SplitContainer()
        Me.lblSinceDate = New Label()
        Me.DateInputWatch = New DevComponents.Editors.DateTimeAdv.DateTimeInput()
        Me.TimerQuantities = New System.Windows.Forms.Timer()
        Me.prgProgress = New ProgressBar()
        Me.SuperTabControlPanel5 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.Panel3 = New Panel()
        Me.lstProcessLog = New ListBox()
        Me.btnStartThreads = New DevComponents.DotNetBar.ButtonX()
        Me.cboMaxProcesses = New ComboBox()
        Me.lblThreads = New System.Windows.Forms.Label()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.CheckBoxX1 = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.tabItemStatus = New DevComponents.DotNetBar.SuperTabItem()
        Me.cmdBrowseDest = New System.Windows.Forms.Button()
        Me.cmdBrowseSource = New System.Windows.Forms.Button()
        Me.txtDestFolder = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtSourceFolder = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.chkRecursive = New System.Windows.Forms.CheckBox()
        Me.mtLogs = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.FldBrowse = New System.Windows.Forms.FolderBrowserDialog()
        Me.tmrCloseTimer = New System.Windows.Forms.Timer()
        Me.TreeGXThreads = New DevComponents.Tree.TreeGX()
        Me.Thread1 = New DevComponents.Tree.Node()
        Me.Thread01 = New DevComponents.Tree.Node()
        Me.Thread2 = New DevComponents.Tree.Node()
        Me.Thread3 = New DevComponents.Tree.Node()
        Me.Thread4 = New DevComponents.Tree.Node()
        Me.NodeConnector2 = New DevComponents.Tree.NodeConnector()
        Me.ElementStyle1 = New DevComponents.Tree.ElementStyle()
        Me.NodeConnector1 = New DevComponents.Tree.NodeConnector()
        Me.SuperTabControlPanel6 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.tabItemLogs = New DevComponents.DotNetBar.SuperTabItem()
        Me.TabControlRight = New DevComponents.DotNetBar.TabControl()
        Me.TabControlPanel3 = New DevComponents.DotNetBar.TabControlPanel()
        Me.TabItemLog = New DevComponents.DotNetBar.TabItem()
        Me.TabControlPanel1 = New DevComponents.DotNetBar.TabControlPanel()
        Me.lstErrLog = New System.Windows.Forms.ListBox()
        Me.TabItemErrorLog = New DevComponents.DotNetBar.TabItem()
        Me.TabControlPanel2 = New DevComponents.DotNetBar.TabControlPanel()
        Me.lstQALog = New System.Windows.Forms.ListBox()
        Me.TabItemQALog = New DevComponents.DotNetBar.TabItem()
        Me.TabControlPanel4 = New DevComponents.DotNetBar.TabControlPanel()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.TabItemFolder = New DevComponents.DotNetBar.TabItem()
        Me.Node2 = New DevComponents.Tree.Node()
        Me.scStatus = New System.Windows.Forms.SplitContainer()
        Me.SplitContainer3 = New System.Windows.Forms.SplitContainer()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.TabControlPrivacy = New DevComponents.DotNetBar.TabControl()
        Me.TabControlPanel5 = New DevComponents.DotNetBar.TabControlPanel()
        Me.TabItemAuditFiles = New DevComponents.DotNetBar.TabItem()
        Me.TabControlPanel6 = New DevComponents.DotNetBar.TabControlPanel()
        Me.DataGridDetails = New DevComponents.DotNetBar.Controls.DataGridViewX()
        Me.TabItemDetails = New DevComponents.DotNetBar.TabItem()
        Me.chkWatchDB = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.lblStartTitle = New Label()
        Me.btnRefreshTree = New DevComponents.DotNetBar.ButtonX()
        Me.TabControlPanel10 = New DevComponents.DotNetBar.TabControlPanel()
        Me.ListBox4 = New System.Windows.Forms.ListBox()
        Me.TabItemThread4 = New DevComponents.DotNetBar.TabItem()
        Me.TabControlPanel9 = New DevComponents.DotNetBar.TabControlPanel()
        Me.ListBox3 = New System.Windows.Forms.ListBox()
        Me.TabItemThread3 = New DevComponents.DotNetBar.TabItem()
        Me.TabControlPanel8 = New DevComponents.DotNetBar.TabControlPanel()
        Me.ListBox2 = New System.Windows.Forms.ListBox()
        Me.TabItemThread2 = New DevComponents.DotNetBar.TabItem()
        Me.TabControlPanel7 = New DevComponents.DotNetBar.TabControlPanel()
        Me.ListBox1 = New System.Windows.Forms.ListBox()
        Me.TabItemThread1 = New DevComponents.DotNetBar.TabItem()
        Me.TabItem1 = New DevComponents.DotNetBar.TabItem()
        Me.DataGridAuditDetails = New DevComponents.DotNetBar.Controls.DataGridViewX()
        Me.DataGridViewX1 = New DevComponents.DotNetBar.Controls.DataGridViewX()
        Me.TabControlPanel11 = New DevComponents.DotNetBar.TabControlPanel()
        Me.lstThreads = New ListBox()
        Me.tabItemThreadManager = New DevComponents.DotNetBar.TabItem()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.PictureBox3 = New System.Windows.Forms.PictureBox()
        Me.CircularProgress1 = New DevComponents.DotNetBar.Controls.CircularProgress()
        Me.btnProcessFolder = New DevComponents.DotNetBar.ButtonX()
        Me.btnStart = New DevComponents.DotNetBar.ButtonX()
        Me.lblEdition = New System.Windows.Forms.Label()
        Me.AdvTreeDocTypes = New DevComponents.AdvTree.AdvTree()
        Me.Node3 = New DevComponents.AdvTree.Node()
        Me.NodeConnector3 = New DevComponents.AdvTree.NodeConnector()
        Me.ElementStyle2 = New DevComponents.DotNetBar.ElementStyle()
        Me.mtExplore = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.ElementStyle3 = New DevComponents.DotNetBar.ElementStyle()
        Me.tsProgress = New System.Windows.Forms.ProgressBar()
        Dim flp1 As New FlowLayoutPanel()
        Dim flp2 As New FlowLayoutPanel()
        Dim flp3 As New FlowLayoutPanel()
        Dim flp4 As New FlowLayoutPanel()
        Dim flp5 As New FlowLayoutPanel()
        Me.SplitContainer1.SuspendLayout()
        Me.SuperTabControlPanel1.SuspendLayout()
        Me.scWatch.SuspendLayout()
        Me.scRight.SuspendLayout()
        Me.Panel8.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuperTabControlPanel2.SuspendLayout()
        Me.exPanelLogging.SuspendLayout()
        Me.SuperTabControlPanel4.SuspendLayout()
        Me.scWatchLeft.SuspendLayout()
        Me.SuperTabControlPanel5.SuspendLayout()
        Me.TabControlPanel3.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.scStatus.SuspendLayout()
        Me.SuperTabControlPanel6.SuspendLayout()
        Me.TabControlPanel1.SuspendLayout()
        Me.TabControlPanel2.SuspendLayout()
        Me.TabControlPanel4.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.SuperTabControlPanel3.SuspendLayout()
        Me.SplitContainer3.SuspendLayout()
        Me.TabControlPanel6.SuspendLayout()
        Me.TabControlPanel10.SuspendLayout()
        Me.TabControlPanel9.SuspendLayout()
        Me.TabControlPanel8.SuspendLayout()
        Me.TabControlPanel7.SuspendLayout()
        Me.TabControlPanel5.SuspendLayout()
        Me.TabControlPanel11.SuspendLayout()
        Me.SuspendLayout()
        Me.TimerWatch.Interval = 1000
        Me.lblFile.Name = "lblFile"
        Me.lblFile.Text = "File"
        Me.lblFile.AutoSize = True
        Me.GdViewerWatch.Name = "GdViewerWatch"
        Me.PictureBox1.Name = "PictureBox1"
        Me.PBarPage.Name = "PBarPage"
        Me.lblPage.Name = "lblPage"
        Me.lblPage.Text = "Page"
        Me.lblPage.AutoSize = True
        Me.chkSkipPreview.Name = "chkSkipPreview"
        Me.chkSkipPreview.Text = "Skip Preview"
        Me.chkSkipPreview.AutoSize = True
        Me.TreeWatchDocTypes.Name = "TreeWatchDocTypes"
        Me.TreeWatchDocTypes.Nodes.Add(Me.RootNode)
        Me.RootNode.Nodes.Add(Me.Node1)
        Me.TreeWatchDocTypes.Styles.Add(Me.ElementStyle36)
        Me.TreeWatchDocTypes.Styles.Add(Me.ElementStyle37)
        Me.TreeWatchDocTypes.Styles.Add(Me.ElementStyle38)
        Me.TreeWatchDocTypes.Styles.Add(Me.ElementStyle39)
        Me.TreeWatchDocTypes.Styles.Add(Me.ElementStyle40)
        Me.TreeWatchDocTypes.Styles.Add(Me.ElementStyle35)
        Me.RootNode.Name = "RootNode"
        Me.RootNode.Text = "Root Node"
        Me.ElementStyle36.Name = "ElementStyle36"
        Me.ElementStyle37.Name = "ElementStyle37"
        Me.ElementStyle38.Name = "ElementStyle38"
        Me.ElementStyle39.Name = "ElementStyle39"
        Me.ElementStyle40.Name = "ElementStyle40"
        Me.ElementStyle35.Name = "ElementStyle35"
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.TreeWatchDocTypes.Dock = DockStyle.Fill
        Me.SplitContainer1.Panel1.Controls.Add(Me.TreeWatchDocTypes)
        Me.GdViewerWatch.Dock = DockStyle.Fill
        Me.SplitContainer1.Panel2.Controls.Add(Me.GdViewerWatch)
        flp1.Name = "flp1"
        flp1.Dock = DockStyle.Top
        flp1.AutoSize = True
        flp1.Controls.Add(Me.lblFile)
        flp1.Controls.Add(Me.PictureBox1)
        flp1.Controls.Add(Me.PBarPage)
        flp1.Controls.Add(Me.lblPage)
        flp1.Controls.Add(Me.chkSkipPreview)
        Me.SplitContainer1.Panel2.Controls.Add(flp1)
        Me.Node1.Name = "Node1"
        Me.scWatch.Name = "scWatch"
        Me.scWatch.Size = New Size(1100, 700)
        Me.scWatch.SplitterDistance = 270
        Me.scWatchLeft.Dock = DockStyle.Fill
        Me.scWatch.Panel1.Controls.Add(Me.scWatchLeft)
        Me.scRight.Dock = DockStyle.Fill
        Me.scWatch.Panel2.Controls.Add(Me.scRight)
        Me.scRight.Name = "scRight"
        Me.scRight.Size = New Size(820, 700)
        Me.scRight.Orientation = Orientation.Horizontal
        Me.scRight.SplitterDistance = 150
        Me.MetroTilePanel3.Dock = DockStyle.Fill
        Me.MetroTilePanel3.AutoScroll = True
        Me.scRight.Panel1.Controls.Add(Me.MetroTilePanel3)
        Me.Panel8.Dock = DockStyle.Top
        Me.scRight.Panel1.Controls.Add(Me.Panel8)
        Me.sTabControlWatching.Dock = DockStyle.Fill
        Me.scRight.Panel2.Controls.Add(Me.sTabControlWatching)
        Me.MetroTilePanel3.Name = "MetroTilePanel3"
        Me.MetroTilePanel3.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.MainTilesContainer})
        Me.MainTilesContainer.Name = "MainTilesContainer"
        Me.MainTilesContainer.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.mtProcessed, Me.mtExceptions, Me.mtPendingTasks, Me.mtRejects, Me.mtQA, Me.mtPrivacy, Me.mtLogs, Me.mtExplore})
        Me.mtProcessed.Name = "mtProcessed"
        Me.mtProcessed.TitleText = "Processed"
        Me.mtExceptions.Name = "mtExceptions"
        Me.mtExceptions.TitleText = "Exceptions"
        Me.mtPendingTasks.Name = "mtPendingTasks"
        Me.mtPendingTasks.TitleText = "Pending Tasks"
        Me.mtRejects.Name = "mtRejects"
        Me.mtRejects.TitleText = "Rejects"
        Me.Panel8.Name = "Panel8"
        flp2.Name = "flp2"
        flp2.Dock = DockStyle.Fill
        flp2.AutoScroll = True
        flp2.Controls.Add(Me.lblAuditTitle)
        Me.Panel8.Controls.Add(flp2)
        Me.lblAuditTitle.Name = "lblAuditTitle"
        Me.lblAuditTitle.Text = "Audit Title"
        Me.lblAuditTitle.AutoSize = True
        Me.sTabControlWatching.Name = "sTabControlWatching"
        Me.SuperTabControlPanel1.Name = "SuperTabControlPanel1"
        Me.SplitContainer1.Dock = DockStyle.Fill
        Me.SuperTabControlPanel1.Controls.Add(Me.SplitContainer1)
        Me.tabWatching.Name = "tabWatching"
        Me.tabWatching.Text = "Watching"
        Me.SuperTabControlPanel3.Name = "SuperTabControlPanel3"
        Me.SplitContainer3.Dock = DockStyle.Fill
        Me.SuperTabControlPanel3.Controls.Add(Me.SplitContainer3)
        Me.tabAudit.Name = "tabAudit"
        Me.tabAudit.Text = "Audit"
        Me.SuperTabControlPanel2.Name = "SuperTabControlPanel2"
        Me.DataGridViewX1.Dock = DockStyle.Fill
        Me.SuperTabControlPanel2.Controls.Add(Me.DataGridViewX1)
        Me.exPanelLogging.Dock = DockStyle.Bottom
        Me.SuperTabControlPanel2.Controls.Add(Me.exPanelLogging)
        Me.sTabExceptions.Name = "sTabExceptions"
        Me.sTabExceptions.Text = "Exceptions"
        Me.DataGridAudit.Name = "DataGridAudit"
        Me.exPanelLogging.Name = "exPanelLogging"
        Me.exPanelLogging.TitleText = "Logging"
        Me.exPanelLogging.Size = New Size(600, 160)
        Me.rtbLogging.Dock = DockStyle.Fill
        Me.exPanelLogging.Controls.Add(Me.rtbLogging)
        Me.rtbLogging.Name = "rtbLogging"
        Me.mtQA.Name = "mtQA"
        Me.mtQA.TitleText = "QA"
        Me.SuperTabControlPanel4.Name = "SuperTabControlPanel4"
        Me.lvInfractions.Dock = DockStyle.Fill
        Me.SuperTabControlPanel4.Controls.Add(Me.lvInfractions)
        Me.lvInfractions.Name = "lvInfractions"
        Me.lvInfractions.View = System.Windows.Forms.View.Details
        Me.sTabItemInfractions.Name = "sTabItemInfractions"
        Me.sTabItemInfractions.Text = "Infractions"
        Me.ColumnHeader1.Name = "ColumnHeader1"
        Me.ColumnHeader1.Text = "Column Header 1"
        Me.ColumnHeader2.Name = "ColumnHeader2"
        Me.ColumnHeader2.Text = "Column Header 2"
        Me.ColumnHeader3.Name = "ColumnHeader3"
        Me.ColumnHeader3.Text = "Column Header 3"
        Me.ColumnHeader4.Name = "ColumnHeader4"
        Me.ColumnHeader4.Text = "Column Header 4"
        Me.mtPrivacy.Name = "mtPrivacy"
        Me.mtPrivacy.TitleText = "Privacy"
        Me.scWatchLeft.Name = "scWatchLeft"
        Me.scWatchLeft.Size = New Size(270, 700)
        Me.scWatchLeft.Orientation = Orientation.Horizontal
        Me.scWatchLeft.SplitterDistance = 260
        flp3.Name = "flp3"
        flp3.Dock = DockStyle.Fill
        flp3.AutoScroll = True
        flp3.Controls.Add(Me.lblSinceDate)
        flp3.Controls.Add(Me.DateInputWatch)
        flp3.Controls.Add(Me.prgProgress)
        flp3.Controls.Add(Me.cboMaxProcesses)
        flp3.Controls.Add(Me.lblThreads)
        flp3.Controls.Add(Me.chkWatchDB)
        flp3.Controls.Add(Me.lblStartTitle)
        flp3.Controls.Add(Me.btnRefreshTree)
        flp3.Controls.Add(Me.Label4)
        flp3.Controls.Add(Me.PictureBox3)
        flp3.Controls.Add(Me.CircularProgress1)
        flp3.Controls.Add(Me.btnProcessFolder)
        flp3.Controls.Add(Me.btnStart)
        flp3.Controls.Add(Me.lblEdition)
        flp3.Controls.Add(Me.tsProgress)
        Me.scWatchLeft.Panel1.Controls.Add(flp3)
        Me.AdvTreeDocTypes.Dock = DockStyle.Fill
        Me.scWatchLeft.Panel2.Controls.Add(Me.AdvTreeDocTypes)
        Me.lblSinceDate.Name = "lblSinceDate"
        Me.lblSinceDate.Text = "Since Date"
        Me.lblSinceDate.AutoSize = True
        Me.DateInputWatch.Name = "DateInputWatch"
        Me.DateInputWatch.Size = New Size(200, 21)
        Me.TimerQuantities.Interval = 5000
        Me.prgProgress.Name = "prgProgress"
        Me.SuperTabControlPanel5.Name = "SuperTabControlPanel5"
        Me.Panel3.Dock = DockStyle.Fill
        Me.SuperTabControlPanel5.Controls.Add(Me.Panel3)
        Me.Panel3.Name = "Panel3"
        Me.scStatus.Dock = DockStyle.Fill
        Me.Panel3.Controls.Add(Me.scStatus)
        Me.lstProcessLog.Name = "lstProcessLog"
        Me.btnStartThreads.Name = "btnStartThreads"
        Me.btnStartThreads.Text = "Start Batch"
        Me.btnStartThreads.AutoSize = True
        Me.cboMaxProcesses.Name = "cboMaxProcesses"
        Me.cboMaxProcesses.Size = New Size(200, 21)
        Me.lblThreads.Name = "lblThreads"
        Me.lblThreads.Text = "Threads"
        Me.lblThreads.AutoSize = True
        Me.PictureBox2.Name = "PictureBox2"
        Me.CheckBoxX1.Name = "CheckBoxX1"
        Me.CheckBoxX1.AutoSize = True
        Me.tabItemStatus.Name = "tabItemStatus"
        Me.tabItemStatus.Text = "Status"
        Me.cmdBrowseDest.Name = "cmdBrowseDest"
        Me.cmdBrowseDest.Text = "Browse Dest"
        Me.cmdBrowseDest.AutoSize = True
        Me.cmdBrowseSource.Name = "cmdBrowseSource"
        Me.cmdBrowseSource.Text = "Browse Source"
        Me.cmdBrowseSource.AutoSize = True
        Me.txtDestFolder.Name = "txtDestFolder"
        Me.txtDestFolder.Size = New Size(200, 21)
        Me.Label2.Name = "Label2"
        Me.Label2.AutoSize = True
        Me.txtSourceFolder.Name = "txtSourceFolder"
        Me.txtSourceFolder.Size = New Size(200, 21)
        Me.Label1.Name = "Label1"
        Me.Label1.AutoSize = True
        Me.chkRecursive.Name = "chkRecursive"
        Me.chkRecursive.Text = "Recursive"
        Me.chkRecursive.AutoSize = True
        Me.mtLogs.Name = "mtLogs"
        Me.mtLogs.TitleText = "Logs"
        Me.tmrCloseTimer.Interval = 1000
        Me.TreeGXThreads.Name = "TreeGXThreads"
        Me.TreeGXThreads.Nodes.Add(Me.Thread1)
        Me.Thread1.Nodes.Add(Me.Thread01)
        Me.Thread1.Nodes.Add(Me.Thread2)
        Me.Thread1.Nodes.Add(Me.Thread3)
        Me.Thread1.Nodes.Add(Me.Thread4)
        Me.Thread1.Nodes.Add(Me.Node2)
        Me.TreeGXThreads.Styles.Add(Me.ElementStyle1)
        Me.Thread1.Name = "Thread1"
        Me.Thread1.Text = "Thread 1"
        Me.Thread01.Name = "Thread01"
        Me.Thread01.Text = "Thread 01"
        Me.Thread2.Name = "Thread2"
        Me.Thread2.Text = "Thread 2"
        Me.Thread3.Name = "Thread3"
        Me.Thread3.Text = "Thread 3"
        Me.Thread4.Name = "Thread4"
        Me.Thread4.Text = "Thread 4"
        Me.ElementStyle1.Name = "ElementStyle1"
        Me.SuperTabControlPanel6.Name = "SuperTabControlPanel6"
        Me.TabControlRight.Dock = DockStyle.Fill
        Me.SuperTabControlPanel6.Controls.Add(Me.TabControlRight)
        Me.tabItemLogs.Name = "tabItemLogs"
        Me.tabItemLogs.Text = "Logs"
        Me.TabControlRight.Name = "TabControlRight"
        Me.TabControlPanel3.Name = "TabControlPanel3"
        Me.lstProcessLog.Dock = DockStyle.Fill
        Me.TabControlPanel3.Controls.Add(Me.lstProcessLog)
        Me.TabItemLog.Name = "TabItemLog"
        Me.TabItemLog.Text = "Log"
        Me.TabControlPanel1.Name = "TabControlPanel1"
        Me.lstErrLog.Dock = DockStyle.Fill
        Me.TabControlPanel1.Controls.Add(Me.lstErrLog)
        Me.lstErrLog.Name = "lstErrLog"
        Me.TabItemErrorLog.Name = "TabItemErrorLog"
        Me.TabItemErrorLog.Text = "Error Log"
        Me.TabControlPanel2.Name = "TabControlPanel2"
        Me.lstQALog.Dock = DockStyle.Fill
        Me.TabControlPanel2.Controls.Add(Me.lstQALog)
        Me.lstQALog.Name = "lstQALog"
        Me.TabItemQALog.Name = "TabItemQALog"
        Me.TabItemQALog.Text = "QA Log"
        Me.TabControlPanel4.Name = "TabControlPanel4"
        Me.Panel4.Dock = DockStyle.Fill
        Me.TabControlPanel4.Controls.Add(Me.Panel4)
        Me.Panel4.Name = "Panel4"
        flp4.Name = "flp4"
        flp4.Dock = DockStyle.Fill
        flp4.AutoScroll = True
        flp4.Controls.Add(Me.cmdBrowseDest)
        flp4.Controls.Add(Me.cmdBrowseSource)
        flp4.Controls.Add(Me.txtDestFolder)
        flp4.Controls.Add(Me.Label2)
        flp4.Controls.Add(Me.txtSourceFolder)
        flp4.Controls.Add(Me.Label1)
        flp4.Controls.Add(Me.chkRecursive)
        Me.Panel4.Controls.Add(flp4)
        Me.TabItemFolder.Name = "TabItemFolder"
        Me.TabItemFolder.Text = "Folder"
        Me.Node2.Name = "Node2"
        Me.scStatus.Name = "scStatus"
        Me.scStatus.Orientation = Orientation.Horizontal
        Me.Panel2.Dock = DockStyle.Fill
        Me.scStatus.Panel1.Controls.Add(Me.Panel2)
        Me.TreeGXThreads.Dock = DockStyle.Fill
        Me.scStatus.Panel2.Controls.Add(Me.TreeGXThreads)
        Me.SplitContainer3.Name = "SplitContainer3"
        Me.SplitContainer3.Orientation = Orientation.Horizontal
        Me.Panel1.Dock = DockStyle.Fill
        Me.SplitContainer3.Panel1.Controls.Add(Me.Panel1)
        Me.TabControlPrivacy.Dock = DockStyle.Fill
        Me.SplitContainer3.Panel2.Controls.Add(Me.TabControlPrivacy)
        Me.Panel1.Name = "Panel1"
        Me.DataGridAudit.Dock = DockStyle.Fill
        Me.Panel1.Controls.Add(Me.DataGridAudit)
        Me.Panel2.Name = "Panel2"
        flp5.Name = "flp5"
        flp5.Dock = DockStyle.Fill
        flp5.AutoScroll = True
        flp5.Controls.Add(Me.btnStartThreads)
        flp5.Controls.Add(Me.PictureBox2)
        flp5.Controls.Add(Me.CheckBoxX1)
        Me.Panel2.Controls.Add(flp5)
        Me.TabControlPrivacy.Name = "TabControlPrivacy"
        Me.TabControlPanel5.Name = "TabControlPanel5"
        Me.DataGridAuditDetails.Dock = DockStyle.Fill
        Me.TabControlPanel5.Controls.Add(Me.DataGridAuditDetails)
        Me.TabItemAuditFiles.Name = "TabItemAuditFiles"
        Me.TabItemAuditFiles.Text = "Audit Files"
        Me.TabControlPanel6.Name = "TabControlPanel6"
        Me.DataGridDetails.Dock = DockStyle.Fill
        Me.TabControlPanel6.Controls.Add(Me.DataGridDetails)
        Me.DataGridDetails.Name = "DataGridDetails"
        Me.TabItemDetails.Name = "TabItemDetails"
        Me.TabItemDetails.Text = "Details"
        Me.chkWatchDB.Name = "chkWatchDB"
        Me.chkWatchDB.Text = "Watch DB"
        Me.chkWatchDB.AutoSize = True
        Me.lblStartTitle.Name = "lblStartTitle"
        Me.lblStartTitle.Text = "Start Title"
        Me.lblStartTitle.AutoSize = True
        Me.btnRefreshTree.Name = "btnRefreshTree"
        Me.btnRefreshTree.Text = "Refresh Tree"
        Me.btnRefreshTree.AutoSize = True
        Me.TabControlPanel10.Name = "TabControlPanel10"
        Me.ListBox4.Dock = DockStyle.Fill
        Me.TabControlPanel10.Controls.Add(Me.ListBox4)
        Me.ListBox4.Name = "ListBox4"
        Me.TabItemThread4.Name = "TabItemThread4"
        Me.TabItemThread4.Text = "Thread 4"
        Me.TabControlPanel9.Name = "TabControlPanel9"
        Me.ListBox3.Dock = DockStyle.Fill
        Me.TabControlPanel9.Controls.Add(Me.ListBox3)
        Me.ListBox3.Name = "ListBox3"
        Me.TabItemThread3.Name = "TabItemThread3"
        Me.TabItemThread3.Text = "Thread 3"
        Me.TabControlPanel8.Name = "TabControlPanel8"
        Me.ListBox2.Dock = DockStyle.Fill
        Me.TabControlPanel8.Controls.Add(Me.ListBox2)
        Me.ListBox2.Name = "ListBox2"
        Me.TabItemThread2.Name = "TabItemThread2"
        Me.TabItemThread2.Text = "Thread 2"
        Me.TabControlPanel7.Name = "TabControlPanel7"
        Me.ListBox1.Dock = DockStyle.Fill
        Me.TabControlPanel7.Controls.Add(Me.ListBox1)
        Me.ListBox1.Name = "ListBox1"
        Me.TabItemThread1.Name = "TabItemThread1"
        Me.TabItemThread1.Text = "Thread 1"
        Me.TabItem1.Name = "TabItem1"
        Me.TabItem1.Text = "TabItem1"
        Me.DataGridAuditDetails.Name = "DataGridAuditDetails"
        Me.DataGridViewX1.Name = "DataGridViewX1"
        Me.TabControlPanel11.Name = "TabControlPanel11"
        Me.lstThreads.Dock = DockStyle.Fill
        Me.TabControlPanel11.Controls.Add(Me.lstThreads)
        Me.lstThreads.Name = "lstThreads"
        Me.tabItemThreadManager.Name = "tabItemThreadManager"
        Me.tabItemThreadManager.Text = "Thread Manager"
        Me.Label4.Name = "Label4"
        Me.Label4.AutoSize = True
        Me.PictureBox3.Name = "PictureBox3"
        Me.CircularProgress1.Name = "CircularProgress1"
        Me.btnProcessFolder.Name = "btnProcessFolder"
        Me.btnProcessFolder.Text = "Process Folder"
        Me.btnProcessFolder.AutoSize = True
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Text = "Start"
        Me.btnStart.Tag = "stopped"
        Me.btnStart.AutoSize = True
        Me.lblEdition.Name = "lblEdition"
        Me.lblEdition.Text = "Edition"
        Me.lblEdition.AutoSize = True
        Me.AdvTreeDocTypes.Name = "AdvTreeDocTypes"
        Me.AdvTreeDocTypes.Nodes.Add(Me.Node3)
        Me.AdvTreeDocTypes.Styles.Add(Me.ElementStyle2)
        Me.AdvTreeDocTypes.Styles.Add(Me.ElementStyle3)
        Me.Node3.Name = "Node3"
        Me.ElementStyle2.Name = "ElementStyle2"
        Me.mtExplore.Name = "mtExplore"
        Me.mtExplore.TitleText = "Explore"
        Me.ElementStyle3.Name = "ElementStyle3"
        Me.tsProgress.Name = "tsProgress"
        Me.sTabControlWatching.Controls.Add(Me.SuperTabControlPanel5)
        Me.sTabControlWatching.Controls.Add(Me.SuperTabControlPanel1)
        Me.sTabControlWatching.Controls.Add(Me.SuperTabControlPanel3)
        Me.sTabControlWatching.Controls.Add(Me.SuperTabControlPanel2)
        Me.sTabControlWatching.Controls.Add(Me.SuperTabControlPanel4)
        Me.sTabControlWatching.Controls.Add(Me.SuperTabControlPanel6)
        Me.sTabControlWatching.Tabs.Add(Me.tabItemStatus)
        Me.tabItemStatus.AttachedControl = Me.SuperTabControlPanel5
        Me.sTabControlWatching.Tabs.Add(Me.tabWatching)
        Me.tabWatching.AttachedControl = Me.SuperTabControlPanel1
        Me.sTabControlWatching.Tabs.Add(Me.tabAudit)
        Me.tabAudit.AttachedControl = Me.SuperTabControlPanel3
        Me.sTabControlWatching.Tabs.Add(Me.sTabExceptions)
        Me.sTabExceptions.AttachedControl = Me.SuperTabControlPanel2
        Me.sTabControlWatching.Tabs.Add(Me.sTabItemInfractions)
        Me.sTabItemInfractions.AttachedControl = Me.SuperTabControlPanel4
        Me.sTabControlWatching.Tabs.Add(Me.tabItemLogs)
        Me.tabItemLogs.AttachedControl = Me.SuperTabControlPanel6
        Me.SuperTabControlPanel5.TabItem = Me.tabItemStatus
        Me.SuperTabControlPanel1.TabItem = Me.tabWatching
        Me.SuperTabControlPanel3.TabItem = Me.tabAudit
        Me.SuperTabControlPanel2.TabItem = Me.sTabExceptions
        Me.SuperTabControlPanel4.TabItem = Me.sTabItemInfractions
        Me.SuperTabControlPanel6.TabItem = Me.tabItemLogs
        Me.TabControlRight.Controls.Add(Me.TabControlPanel3)
        Me.TabControlRight.Controls.Add(Me.TabControlPanel1)
        Me.TabControlRight.Controls.Add(Me.TabControlPanel2)
        Me.TabControlRight.Controls.Add(Me.TabControlPanel4)
        Me.TabControlRight.Controls.Add(Me.TabControlPanel11)
        Me.TabControlRight.Controls.Add(Me.TabControlPanel7)
        Me.TabControlRight.Controls.Add(Me.TabControlPanel8)
        Me.TabControlRight.Controls.Add(Me.TabControlPanel9)
        Me.TabControlRight.Controls.Add(Me.TabControlPanel10)
        Me.TabControlRight.Tabs.Add(Me.TabItemLog)
        Me.TabItemLog.AttachedControl = Me.TabControlPanel3
        Me.TabControlRight.Tabs.Add(Me.TabItemErrorLog)
        Me.TabItemErrorLog.AttachedControl = Me.TabControlPanel1
        Me.TabControlRight.Tabs.Add(Me.TabItemQALog)
        Me.TabItemQALog.AttachedControl = Me.TabControlPanel2
        Me.TabControlRight.Tabs.Add(Me.TabItemFolder)
        Me.TabItemFolder.AttachedControl = Me.TabControlPanel4
        Me.TabControlRight.Tabs.Add(Me.tabItemThreadManager)
        Me.tabItemThreadManager.AttachedControl = Me.TabControlPanel11
        Me.TabControlRight.Tabs.Add(Me.TabItemThread1)
        Me.TabItemThread1.AttachedControl = Me.TabControlPanel7
        Me.TabControlRight.Tabs.Add(Me.TabItemThread2)
        Me.TabItemThread2.AttachedControl = Me.TabControlPanel8
        Me.TabControlRight.Tabs.Add(Me.TabItemThread3)
        Me.TabItemThread3.AttachedControl = Me.TabControlPanel9
        Me.TabControlRight.Tabs.Add(Me.TabItemThread4)
        Me.TabItemThread4.AttachedControl = Me.TabControlPanel10
        Me.TabControlRight.Tabs.Add(Me.TabItem1)
        Me.TabControlPanel3.TabItem = Me.TabItemLog
        Me.TabControlPanel1.TabItem = Me.TabItemErrorLog
        Me.TabControlPanel2.TabItem = Me.TabItemQALog
        Me.TabControlPanel4.TabItem = Me.TabItemFolder
        Me.TabControlPanel11.TabItem = Me.tabItemThreadManager
        Me.TabControlPanel7.TabItem = Me.TabItemThread1
        Me.TabControlPanel8.TabItem = Me.TabItemThread2
        Me.TabControlPanel9.TabItem = Me.TabItemThread3
        Me.TabControlPanel10.TabItem = Me.TabItemThread4
        Me.TabControlPrivacy.Controls.Add(Me.TabControlPanel5)
        Me.TabControlPrivacy.Controls.Add(Me.TabControlPanel6)
        Me.TabControlPrivacy.Tabs.Add(Me.TabItemAuditFiles)
        Me.TabItemAuditFiles.AttachedControl = Me.TabControlPanel5
        Me.TabControlPrivacy.Tabs.Add(Me.TabItemDetails)
        Me.TabItemDetails.AttachedControl = Me.TabControlPanel6
        Me.TabControlPanel5.TabItem = Me.TabItemAuditFiles
        Me.TabControlPanel6.TabItem = Me.TabItemDetails
        Me.scWatch.Dock = DockStyle.Fill
        Me.Controls.Add(Me.scWatch)
        Me.TabControlPanel11.ResumeLayout(False)
        Me.TabControlPanel5.ResumeLayout(False)
        Me.TabControlPanel7.ResumeLayout(False)
        Me.TabControlPanel8.ResumeLayout(False)
        Me.TabControlPanel9.ResumeLayout(False)
        Me.TabControlPanel10.ResumeLayout(False)
        Me.TabControlPanel6.ResumeLayout(False)
        Me.SplitContainer3.ResumeLayout(False)
        Me.SuperTabControlPanel3.ResumeLayout(False)
        Me.Panel3.ResumeLayout(False)
        Me.TabControlPanel4.ResumeLayout(False)
        Me.TabControlPanel2.ResumeLayout(False)
        Me.TabControlPanel1.ResumeLayout(False)
        Me.SuperTabControlPanel6.ResumeLayout(False)
        Me.scStatus.ResumeLayout(False)
        Me.Panel4.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.TabControlPanel3.ResumeLayout(False)
        Me.SuperTabControlPanel5.ResumeLayout(False)
        Me.scWatchLeft.ResumeLayout(False)
        Me.SuperTabControlPanel4.ResumeLayout(False)
        Me.exPanelLogging.ResumeLayout(False)
        Me.SuperTabControlPanel2.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel8.ResumeLayout(False)
        Me.scRight.ResumeLayout(False)
        Me.scWatch.ResumeLayout(False)
        Me.SuperTabControlPanel1.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.AutoScaleDimensions = New SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.ClientSize = New Size(1100, 700)
        Me.Name = "frmWatchFolder"
        Me.Text = "Watch Folders"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
End Class
