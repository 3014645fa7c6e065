Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents nodeStyle As DevComponents.Tree.ElementStyle
    Friend WithEvents SuperTooltip1 As DevComponents.DotNetBar.SuperTooltip
    Friend WithEvents FlyoutDocThumb As DevComponents.DotNetBar.Controls.Flyout
    Friend WithEvents thumbDocs As GdPicture14.ThumbnailEx
    Friend WithEvents TabControlPanel11 As DevComponents.DotNetBar.TabControlPanel
    Friend WithEvents TabSettingsRight As DevComponents.DotNetBar.TabItem
    Friend WithEvents Node8 As DevComponents.Tree.Node
    Friend WithEvents Node9 As DevComponents.Tree.Node
    Friend WithEvents Node10 As DevComponents.Tree.Node
    Friend WithEvents Node11 As DevComponents.Tree.Node
    Friend WithEvents Node12 As DevComponents.Tree.Node
    Friend WithEvents Node13 As DevComponents.Tree.Node
    Friend WithEvents Node14 As DevComponents.Tree.Node
    Friend WithEvents Node15 As DevComponents.Tree.Node
    Friend WithEvents Node16 As DevComponents.Tree.Node
    Friend WithEvents Node17 As DevComponents.Tree.Node
    Friend WithEvents Node18 As DevComponents.Tree.Node
    Friend WithEvents Node19 As DevComponents.Tree.Node
    Friend WithEvents Node20 As DevComponents.Tree.Node
    Friend WithEvents Node21 As DevComponents.Tree.Node
    Friend WithEvents Node22 As DevComponents.Tree.Node
    Friend WithEvents Node23 As DevComponents.Tree.Node
    Friend WithEvents Node24 As DevComponents.Tree.Node
    Friend WithEvents Node25 As DevComponents.Tree.Node
    Friend WithEvents Node26 As DevComponents.Tree.Node
    Friend WithEvents tbDynamicStamp As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents FlyStructure As DevComponents.DotNetBar.Controls.Flyout
    Friend WithEvents lblSettingsENcryptionType As DevComponents.DotNetBar.LabelX
    Friend WithEvents comboPDFEncryption As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents ComboPDE256AES As DevComponents.Editors.ComboItem
    Friend WithEvents ComboPDE128AES As DevComponents.Editors.ComboItem
    Friend WithEvents ComboPDF128RC4 As DevComponents.Editors.ComboItem
    Friend WithEvents FlyoutNLP As DevComponents.DotNetBar.Controls.Flyout
    Private WithEvents circularProgressItem2 As DevComponents.DotNetBar.CircularProgressItem
    Friend WithEvents FlyDocsNLP As DevComponents.DotNetBar.Controls.Flyout
    Friend WithEvents FontDialog1 As FontDialog
    Friend WithEvents TabEnhance As DevComponents.DotNetBar.TabItem
    Private WithEvents btnItems As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnHome2 As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnDocAssembly As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnPages2 As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnBookmarks2 As DevComponents.DotNetBar.ButtonItem
    Private WithEvents btnSave As DevComponents.DotNetBar.ButtonItem
    Private WithEvents btnPrint1 As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnSearch2 As DevComponents.DotNetBar.ButtonItem
    Private WithEvents btnSettings As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnInfo2 As DevComponents.DotNetBar.ButtonItem
    Private WithEvents btnClose As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnDocStructureZoomIn As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btnSizing As DevComponents.DotNetBar.ButtonX
    Friend WithEvents pbInfoLogo As PictureBox
    Friend WithEvents BarcodeOrder As GroupBox
    Friend WithEvents optRL As RadioButton
    Friend WithEvents optLR As RadioButton
    Friend WithEvents optTB As RadioButton
    Friend WithEvents GroupBox14 As GroupBox
    Friend WithEvents cmbLIneJump As NumericUpDown
    Friend WithEvents numReduceNoise As NumericUpDown
    Friend WithEvents Label50 As Label
    Friend WithEvents chkUseOversampling As CheckBox
    Friend WithEvents chkMedianFilter As CheckBox
    Friend WithEvents Label51 As Label
    Friend WithEvents Label52 As Label
    Friend WithEvents grp2DBarcodes As GroupBox


    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.nodeStyle = New DevComponents.Tree.ElementStyle()
        Me.SuperTooltip1 = New DevComponents.DotNetBar.SuperTooltip()
        Me.FlyoutDocThumb = New DevComponents.DotNetBar.Controls.Flyout()
        Me.thumbDocs = New GdPicture14.ThumbnailEx()
        Me.TabControlPanel11 = New DevComponents.DotNetBar.TabControlPanel()
        Me.TabSettingsRight = New DevComponents.DotNetBar.TabItem()
        Me.Node8 = New DevComponents.Tree.Node()
        Me.Node9 = New DevComponents.Tree.Node()
        Me.Node10 = New DevComponents.Tree.Node()
        Me.Node11 = New DevComponents.Tree.Node()
        Me.Node12 = New DevComponents.Tree.Node()
        Me.Node13 = New DevComponents.Tree.Node()
        Me.Node14 = New DevComponents.Tree.Node()
        Me.Node15 = New DevComponents.Tree.Node()
        Me.Node16 = New DevComponents.Tree.Node()
        Me.Node17 = New DevComponents.Tree.Node()
        Me.Node18 = New DevComponents.Tree.Node()
        Me.Node19 = New DevComponents.Tree.Node()
        Me.Node20 = New DevComponents.Tree.Node()
        Me.Node21 = New DevComponents.Tree.Node()
        Me.Node22 = New DevComponents.Tree.Node()
        Me.Node23 = New DevComponents.Tree.Node()
        Me.Node24 = New DevComponents.Tree.Node()
        Me.Node25 = New DevComponents.Tree.Node()
        Me.Node26 = New DevComponents.Tree.Node()
        Me.tbDynamicStamp = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.FlyStructure = New DevComponents.DotNetBar.Controls.Flyout()
        Me.lblSettingsENcryptionType = New DevComponents.DotNetBar.LabelX()
        Me.comboPDFEncryption = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.ComboPDE256AES = New DevComponents.Editors.ComboItem()
        Me.ComboPDE128AES = New DevComponents.Editors.ComboItem()
        Me.ComboPDF128RC4 = New DevComponents.Editors.ComboItem()
        Me.FlyoutNLP = New DevComponents.DotNetBar.Controls.Flyout()
        Me.circularProgressItem2 = New DevComponents.DotNetBar.CircularProgressItem()
        Me.FlyDocsNLP = New DevComponents.DotNetBar.Controls.Flyout()
        Me.FontDialog1 = New FontDialog()
        Me.TabEnhance = New DevComponents.DotNetBar.TabItem()
        Me.btnItems = New DevComponents.DotNetBar.ButtonItem()
        Me.btnHome2 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnDocAssembly = New DevComponents.DotNetBar.ButtonItem()
        Me.btnPages2 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnBookmarks2 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnSave = New DevComponents.DotNetBar.ButtonItem()
        Me.btnPrint1 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnSearch2 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnSettings = New DevComponents.DotNetBar.ButtonItem()
        Me.btnInfo2 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnClose = New DevComponents.DotNetBar.ButtonItem()
        Me.btnDocStructureZoomIn = New DevComponents.DotNetBar.ButtonX()
        Me.btnSizing = New DevComponents.DotNetBar.ButtonX()
        Me.pbInfoLogo = New PictureBox()
        Me.BarcodeOrder = New GroupBox()
        Me.optRL = New RadioButton()
        Me.optLR = New RadioButton()
        Me.optTB = New RadioButton()
        Me.GroupBox14 = New GroupBox()
        Me.cmbLIneJump = New NumericUpDown()
        Me.numReduceNoise = New NumericUpDown()
        Me.Label50 = New Label()
        Me.chkUseOversampling = New CheckBox()
        Me.chkMedianFilter = New CheckBox()
        Me.Label51 = New Label()
        Me.Label52 = New Label()
        Me.grp2DBarcodes = New GroupBox()
        Me.bcQRCodes = New System.Windows.Forms.CheckBox()
        Me.BCPDF417 = New System.Windows.Forms.CheckBox()
        Me.BCDataMatrix = New System.Windows.Forms.CheckBox()
        Me.GroupLinearBarcodes = New System.Windows.Forms.GroupBox()
        Me.chkExtendedCode39 = New System.Windows.Forms.CheckBox()
        Me.chkBarcodeIsNumeric = New System.Windows.Forms.CheckBox()
        Me.chk39NoStartStop = New System.Windows.Forms.CheckBox()
        Me.BCPatch = New System.Windows.Forms.CheckBox()
        Me.BCCodabar = New System.Windows.Forms.CheckBox()
        Me.BC25Int = New System.Windows.Forms.CheckBox()
        Me.BC128 = New System.Windows.Forms.CheckBox()
        Me.BC39 = New System.Windows.Forms.CheckBox()
        Me.Label44 = New System.Windows.Forms.Label()
        Me.BarcodeMaxLength = New DevComponents.Editors.IntegerInput()
        Me.lblMinimallength = New System.Windows.Forms.Label()
        Me.BarcodeMinLength = New DevComponents.Editors.IntegerInput()
        Me.cmbSKewTolerance = New System.Windows.Forms.NumericUpDown()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.PictureBox3 = New System.Windows.Forms.PictureBox()
        Me.PictureBox4 = New System.Windows.Forms.PictureBox()
        Me.PictureBox5 = New System.Windows.Forms.PictureBox()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.GalleryContainer1 = New DevComponents.DotNetBar.GalleryContainer()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.chkAutoInvert = New System.Windows.Forms.CheckBox()
        Me.chkPDFISMono = New System.Windows.Forms.CheckBox()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.TabControlSettings = New DevComponents.DotNetBar.TabControl()
        Me.TabControlPanel8 = New DevComponents.DotNetBar.TabControlPanel()
        Me.PanelSplitting = New System.Windows.Forms.Panel()
        Me.tabSettingsBarcodes = New DevComponents.DotNetBar.TabItem()
        Me.TabControlPanel14 = New DevComponents.DotNetBar.TabControlPanel()
        Me.PanelIO = New System.Windows.Forms.Panel()
        Me.tabSettingsIO = New DevComponents.DotNetBar.TabItem()
        Me.gBoxBarcodes = New System.Windows.Forms.GroupBox()
        Me.txtBarcodeContainString = New System.Windows.Forms.TextBox()
        Me.chkSplitContain = New System.Windows.Forms.CheckBox()
        Me.chkSplitOnCommon = New System.Windows.Forms.CheckBox()
        Me.chkRemoveSeparationSheet = New System.Windows.Forms.CheckBox()
        Me.gBoxInbox = New System.Windows.Forms.GroupBox()
        Me.bcUPC = New System.Windows.Forms.CheckBox()
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX()
        Me.gboxWatermarks = New System.Windows.Forms.GroupBox()
        Me.chkDynamicStamp = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.txtInBoxFolder = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog()
        Me.btnFolderBrowse = New DevComponents.DotNetBar.ButtonX()
        Me.LabelX11 = New DevComponents.DotNetBar.LabelX()
        Me.ComboBoxEx1 = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.ComboNone = New DevComponents.Editors.ComboItem()
        Me.ComboExtenua = New DevComponents.Editors.ComboItem()
        Me.ComboNXManager = New DevComponents.Editors.ComboItem()
        Me.lblInBox = New DevComponents.DotNetBar.LabelX()
        Me.gboxSecurity = New System.Windows.Forms.GroupBox()
        Me.TabControlPanel9 = New DevComponents.DotNetBar.TabControlPanel()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.lblPort = New System.Windows.Forms.Label()
        Me.chkMailEnableSSL = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.WorkOrderImages = New System.Windows.Forms.ImageList(Me.components)
        Me.CMenuFields = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.FieldsMenuEdit = New System.Windows.Forms.ToolStripMenuItem()
        Me.menuFieldsRename = New System.Windows.Forms.ToolStripMenuItem()
        Me.TabHomeDashboard = New DevComponents.DotNetBar.TabItem()
        Me.TabPrivacyAnalysis = New DevComponents.DotNetBar.TabItem()
        Me.TabControlPanel19 = New DevComponents.DotNetBar.TabControlPanel()
        Me.gboxIDentitySettings = New System.Windows.Forms.GroupBox()
        Me.CheckBoxX1 = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.LabelX24 = New DevComponents.DotNetBar.LabelX()
        Me.TabSettingsIDInspector = New DevComponents.DotNetBar.TabItem()
        Me.LabelX26 = New DevComponents.DotNetBar.LabelX()
        Me.scMain = New System.Windows.Forms.SplitContainer()
        Me.NumericDebugger = New System.Windows.Forms.NumericUpDown()
        Me.gboxPrivAuditor = New GroupBox()
        Me.chkControlPrivacyInfractionOutput = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.cmbPrivacyControlMethod = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.cmbApplyRedactions = New DevComponents.Editors.ComboItem()
        Me.cmbDisableOutput = New DevComponents.Editors.ComboItem()
        Me.chkAuditInfractions = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.cmbForceEncryption = New DevComponents.Editors.ComboItem()
        Me.chkAuditDetails = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.txtAuditSearch = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.btnIdentitySearch = New DevComponents.DotNetBar.ButtonX()
        Me.scAuditor = New SplitContainer()
        Me.AdvTreeAuditUsers = New DevComponents.AdvTree.AdvTree()
        Me.NodeConnector8 = New DevComponents.AdvTree.NodeConnector()
        Me.ElementStyle5 = New DevComponents.DotNetBar.ElementStyle()
        Me.DateInputAuditor = New DevComponents.Editors.DateTimeAdv.DateTimeInput()
        Me.lblSince = New DevComponents.DotNetBar.LabelX()
        Me.LabelX8 = New DevComponents.DotNetBar.LabelX()
        Me.tabControlAuditor = New DevComponents.DotNetBar.SuperTabControl()
        Me.SuperTabControlPanel1 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.MetroTilePanel3 = New DevComponents.DotNetBar.Metro.MetroTilePanel()
        Me.ItemContainer10 = New DevComponents.DotNetBar.ItemContainer()
        Me.mtSSns = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.mtCCards = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.mtEmails = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.mtURLs = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.mtOthers = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.Panel8 = New Panel()
        Me.lblAuditTitle = New Label()
        Me.tabAuditInfractions = New DevComponents.DotNetBar.SuperTabItem()
        Me.Panel10 = New Panel()
        Me.lblSuspectInfractions = New Label()
        Me.ButtonX1 = New DevComponents.DotNetBar.ButtonX()
        Me.cMenuResults = New ContextMenuStrip(Me.components)
        Me.CMenuKeepResult = New ToolStripMenuItem()
        Me.gBoxTargetDatabase = New System.Windows.Forms.GroupBox()
        Me.optExcell = New System.Windows.Forms.RadioButton()
        Me.btnAccess = New System.Windows.Forms.Button()
        Me.lblSQL4 = New System.Windows.Forms.Label()
        Me.txtAuditSQLPassword = New System.Windows.Forms.TextBox()
        Me.txtAuditSQLLogin = New System.Windows.Forms.TextBox()
        Me.txtAuditSQLServer = New System.Windows.Forms.TextBox()
        Me.txtAuditSQLDBName = New System.Windows.Forms.TextBox()
        Me.lblSQL6 = New System.Windows.Forms.Label()
        Me.lblSQL5 = New System.Windows.Forms.Label()
        Me.lblSQL2 = New System.Windows.Forms.Label()
        Me.lblSQL1 = New System.Windows.Forms.Label()
        Me.optDBSQL = New System.Windows.Forms.RadioButton()
        Me.optDBAccess = New System.Windows.Forms.RadioButton()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.btnNewPrivacyPattern = New DevComponents.DotNetBar.ButtonX()
        Me.SuperTabControlPanel2 = New DevComponents.DotNetBar.SuperTabControlPanel()
        Me.tabAuditorViewer = New DevComponents.DotNetBar.SuperTabItem()
        Me.lvAuditSuspects = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader2 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader3 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader4 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader5 = New System.Windows.Forms.ColumnHeader()
        Me.grpPrivacyPattern = New System.Windows.Forms.GroupBox()
        Me.btnPrivacySaveNewPattern = New DevComponents.DotNetBar.ButtonX()
        Me.chkPrivacyVisible = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkPrivacyActive = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.RadioButton1 = New System.Windows.Forms.RadioButton()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.txtPrivacyScript = New System.Windows.Forms.TextBox()
        Me.txtPrivacyName = New System.Windows.Forms.TextBox()
        Me.txtPrivacyDescription = New System.Windows.Forms.TextBox()
        Me.lblPrivacyScript = New System.Windows.Forms.Label()
        Me.lblPrivacyDescription = New System.Windows.Forms.Label()
        Me.lblPrivacyName = New System.Windows.Forms.Label()
        Me.btnNewPatternCancel = New DevComponents.DotNetBar.ButtonX()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.ComboPatterns = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.btnNewRedactionPattern = New DevComponents.DotNetBar.ButtonX()
        Me.TabControlPanel22 = New DevComponents.DotNetBar.TabControlPanel()
        Me.scTrainingSet = New System.Windows.Forms.SplitContainer()
        Me.treeGXWorkflows = New DevComponents.Tree.TreeGX()
        Me.Node2 = New DevComponents.Tree.Node()
        Me.NodeConnector9 = New DevComponents.Tree.NodeConnector()
        Me.NodeConnector10 = New DevComponents.Tree.NodeConnector()
        Me.styleClass = New DevComponents.Tree.ElementStyle()
        Me.TabWorkflowUI = New DevComponents.DotNetBar.TabItem()
        Me.Node3 = New DevComponents.Tree.Node()
        Me.ButtonX7 = New DevComponents.DotNetBar.ButtonX()
        Me.TabItem1 = New DevComponents.DotNetBar.TabItem()
        Me.btnScriptDelete = New DevComponents.DotNetBar.ButtonX()
        Me.GroupBox8 = New System.Windows.Forms.GroupBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.NumericUpDown1 = New System.Windows.Forms.NumericUpDown()
        Me.rbExtractPDFImages = New System.Windows.Forms.RadioButton()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.cmbResolution = New System.Windows.Forms.ComboBox()
        Me.radioPDFColor = New System.Windows.Forms.RadioButton()
        Me.radioPDFGrey = New System.Windows.Forms.RadioButton()
        Me.radioPDFBW = New System.Windows.Forms.RadioButton()
        Me.TabControlPanel23 = New DevComponents.DotNetBar.TabControlPanel()
        Me.PanelMining = New System.Windows.Forms.Panel()
        Me.TabSettingsMining = New DevComponents.DotNetBar.TabItem()
        Me.LabelX25 = New DevComponents.DotNetBar.LabelX()
        Me.GroupBox12 = New GroupBox()
        Me.Label37 = New Label()
        Me.txtCoudMailInbox = New TextBox()
        Me.Label35 = New Label()
        Me.ComboBoxEx2 = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.ComboItem8 = New DevComponents.Editors.ComboItem()
        Me.ComboItem9 = New DevComponents.Editors.ComboItem()
        Me.ComboItem10 = New DevComponents.Editors.ComboItem()
        Me.btndocImportFolder = New DevComponents.DotNetBar.ButtonItem()
        Me.btnPictures = New DevComponents.DotNetBar.ButtonItem()
        Me.btnDocInsertAfter = New DevComponents.DotNetBar.ButtonItem()
        Me.ControlContainerItem3 = New DevComponents.DotNetBar.ControlContainerItem()
        Me.Node6 = New DevComponents.Tree.Node()
        Me.btnDocMemo = New DevComponents.DotNetBar.ButtonItem()
        Me.btnDocInsertBefore = New DevComponents.DotNetBar.ButtonItem()
        Me.lvCloudDocuments = New ListView()
        Me.ColumnHeader6 = New ColumnHeader()
        Me.ColumnHeader7 = New ColumnHeader()
        Me.ColumnHeader8 = New ColumnHeader()
        Me.ColumnHeader10 = New ColumnHeader()
        Me.panelWOrkflowDocuments = New Panel()
        Me.lblAudits = New Label()
        Me.MetroTilePanel4 = New DevComponents.DotNetBar.Metro.MetroTilePanel()
        Me.ItemContainer1 = New DevComponents.DotNetBar.ItemContainer()
        Me.mtitemCloudIndexing = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.mtItemCloudQA = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.mtItemCloudRejected = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.mtItemCloudArchived = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.PanelWorkflowStatus = New Panel()
        Me.ButtonX4 = New DevComponents.DotNetBar.ButtonX()
        Me.lblWorkflowTitle = New Label()
        Me.ItemContainer2 = New DevComponents.DotNetBar.ItemContainer()
        Me.btnDocZoomIn = New DevComponents.DotNetBar.ButtonItem()
        Me.btnDocZoomOut = New DevComponents.DotNetBar.ButtonItem()
        Me.ColumnHeader9 = New ColumnHeader()
        Me.btnDocScan = New DevComponents.DotNetBar.ButtonItem()
        Me.ElementStyle20 = New DevComponents.Tree.ElementStyle()
        Me.LabelX2 = New DevComponents.DotNetBar.LabelX()
        Me.cmbScanners = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.gboxScanning = New GroupBox()
        Me.chkDuplex = New CheckBox()
        Me.rButtonColor = New RadioButton()
        Me.rButtonGreyscale = New RadioButton()
        Me.rButtonBW = New RadioButton()
        Me.Label1 = New Label()
        Me.Label38 = New Label()
        Me.cmbScanResolution = New ComboBox()
        Me.TabControlPanel24 = New DevComponents.DotNetBar.TabControlPanel()
        Me.TabSettingsIndexing = New DevComponents.DotNetBar.TabItem()
        Me.btnProfileAdd = New DevComponents.DotNetBar.ButtonX()
        Me.GroupBoxTargetDatabase = New GroupBox()
        Me.optODBC = New RadioButton()
        Me.RadioButton2 = New RadioButton()
        Me.txtspLibrary = New TextBox()
        Me.lblspLibrary = New Label()
        Me.optSharePoint = New RadioButton()
        Me.Label39 = New Label()
        Me.txtTargetTableName = New System.Windows.Forms.TextBox()
        Me.lblTableName = New System.Windows.Forms.Label()
        Me.txtTargetSQLPassword = New System.Windows.Forms.TextBox()
        Me.txtTargetSQLLogin = New System.Windows.Forms.TextBox()
        Me.txtTargetSQLServer = New System.Windows.Forms.TextBox()
        Me.txtTargetSQLDBName = New System.Windows.Forms.TextBox()
        Me.Label40 = New System.Windows.Forms.Label()
        Me.Label41 = New System.Windows.Forms.Label()
        Me.lblTargetSQLDBName = New System.Windows.Forms.Label()
        Me.lblTargetServer = New System.Windows.Forms.Label()
        Me.txtIndexAccessDB = New System.Windows.Forms.TextBox()
        Me.lblAccess = New System.Windows.Forms.Label()
        Me.rbIndexSQL = New System.Windows.Forms.RadioButton()
        Me.rbIndexAccess = New System.Windows.Forms.RadioButton()
        Me.Label45 = New System.Windows.Forms.Label()
        Me.grpIndexData = New System.Windows.Forms.GroupBox()
        Me.chkIndexSavetoPDFHeader = New System.Windows.Forms.CheckBox()
        Me.chkAutoIndex = New System.Windows.Forms.CheckBox()
        Me.chkUseInternalProfiles = New System.Windows.Forms.CheckBox()
        Me.chkIndexSaveCSV = New System.Windows.Forms.CheckBox()
        Me.chkIndexSavetoXML = New System.Windows.Forms.CheckBox()
        Me.chkIndexSavetoDB = New System.Windows.Forms.CheckBox()
        Me.btnProfileDelete = New DevComponents.DotNetBar.ButtonX()
        Me.Label46 = New System.Windows.Forms.Label()
        Me.btnEditIndexProfile = New DevComponents.DotNetBar.ButtonX()
        Me.combIndexProfile = New System.Windows.Forms.ComboBox()
        Me.LabelX23 = New DevComponents.DotNetBar.LabelX()
        Me.TabControlPanel25 = New DevComponents.DotNetBar.TabControlPanel()
        Me.TabItemIndexingUI = New DevComponents.DotNetBar.TabItem()
        Me.ribbonBar5 = New DevComponents.DotNetBar.RibbonBar()
        Me.btnIndexingFitWidth = New DevComponents.DotNetBar.ButtonItem()
        Me.btnIndexZoomIn = New DevComponents.DotNetBar.ButtonItem()
        Me.btnIndexZoomOut = New DevComponents.DotNetBar.ButtonItem()
        Me.btnIndexZoomWindow = New DevComponents.DotNetBar.ButtonItem()
        Me.btnIndexTurn = New DevComponents.DotNetBar.ButtonItem()
        Me.btnIndexPan = New DevComponents.DotNetBar.ButtonItem()
        Me.RibbonIO = New DevComponents.DotNetBar.RibbonBar()
        Me.btnClearIndex = New DevComponents.DotNetBar.ButtonItem()
        Me.btnOCRField = New DevComponents.DotNetBar.ButtonItem()
        Me.scIndexing2 = New System.Windows.Forms.SplitContainer()
        Me.GroupIndexFile = New System.Windows.Forms.GroupBox()
        Me.chkPreserveProperties = New System.Windows.Forms.CheckBox()
        Me.PanelIndexFile = New System.Windows.Forms.Panel()
        Me.DateTimePicker1 = New System.Windows.Forms.DateTimePicker()
        Me.cmdGotoSvr = New System.Windows.Forms.Button()
        Me.lblMouse = New System.Windows.Forms.Label()
        Me.GdViewerIndexing = New GdPicture14.GdViewer()
        Me.cmdBack = New System.Windows.Forms.PictureBox()
        Me.Label47 = New System.Windows.Forms.Label()
        Me.FolderBrowserDialog2 = New System.Windows.Forms.FolderBrowserDialog()
        Me.ButtonItem3 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnBrowseAccessDB = New DevComponents.DotNetBar.ButtonX()
        Me.gboxTargetAccess = New System.Windows.Forms.GroupBox()
        Me.gboxTargetSQL = New System.Windows.Forms.GroupBox()
        Me.PanelIndexing = New System.Windows.Forms.Panel()
        Me.ItemContainer4 = New DevComponents.DotNetBar.ItemContainer()
        Me.btnIndexPanelZoomIn = New DevComponents.DotNetBar.ButtonItem()
        Me.btnIndexPanelZoomOut = New DevComponents.DotNetBar.ButtonItem()
        Me.btnClearROI = New DevComponents.DotNetBar.ButtonX()
        Me.intInputConfidence = New DevComponents.Editors.IntegerInput()
        Me.lblPctAutoIndex = New System.Windows.Forms.Label()
        Me.btnIndexingSearch = New DevComponents.DotNetBar.ButtonItem()
        Me.chkFeatSearch = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkFeatInspect = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkFeatRedact = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkFeatCloudAI = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkFeatNLP = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkFeatDBIndexing = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkFeatSplitName = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkOCRTextMining = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkFeatBarcodeMining = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkFeatFileSizeMgmt = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkFeatDocAssembly = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.gboxProcesses = New System.Windows.Forms.GroupBox()
        Me.gboxExtraction = New System.Windows.Forms.GroupBox()
        Me.gboxDocAssembly = New System.Windows.Forms.GroupBox()
        Me.chkFeatAutoIndex = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.gboxFutures = New System.Windows.Forms.GroupBox()
        Me.chkFeatAuditor = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkFeatBookmarks = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkFeatAnnotations = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkFeatFormMgr = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.ItemContainer6 = New DevComponents.DotNetBar.ItemContainer()
        Me.btnZoomDocsIn = New DevComponents.DotNetBar.ButtonItem()
        Me.btnZoomDocsOut = New DevComponents.DotNetBar.ButtonItem()
        Me.ItemContainer7 = New DevComponents.DotNetBar.ItemContainer()
        Me.ButtonItem1 = New DevComponents.DotNetBar.ButtonItem()
        Me.ButtonItem2 = New DevComponents.DotNetBar.ButtonItem()
        Me.ItemContainer8 = New DevComponents.DotNetBar.ItemContainer()
        Me.ButtonItem4 = New DevComponents.DotNetBar.ButtonItem()
        Me.ButtonItem5 = New DevComponents.DotNetBar.ButtonItem()
        Me.scDTBottom = New System.Windows.Forms.SplitContainer()
        Me.PanelPrivacy = New System.Windows.Forms.Panel()
        Me.txtSimpleField3 = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.txtSimpleField2 = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.txtSimpleField1 = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.btnSetField2Zone = New DevComponents.DotNetBar.ButtonX()
        Me.btnSetField3Zone = New DevComponents.DotNetBar.ButtonX()
        Me.btnSetField1Zone = New DevComponents.DotNetBar.ButtonX()
        Me.ribbonMiningViewer = New DevComponents.DotNetBar.RibbonBar()
        Me.btnMiningZoomExtents = New DevComponents.DotNetBar.ButtonItem()
        Me.btnMiningZoomIn = New DevComponents.DotNetBar.ButtonItem()
        Me.btnMiningZoomOut = New DevComponents.DotNetBar.ButtonItem()
        Me.btnMiningZoomWin = New DevComponents.DotNetBar.ButtonItem()
        Me.btnMiningRotate = New DevComponents.DotNetBar.ButtonItem()
        Me.btnMiningPan = New DevComponents.DotNetBar.ButtonItem()
        Me.PanelTextMining = New System.Windows.Forms.Panel()
        Me.scMiningRight = New System.Windows.Forms.SplitContainer()
        Me.btnBrowseForSample = New DevComponents.DotNetBar.ButtonItem()
        Me.gdviewerminingOverview = New GdPicture14.GdViewer()
        Me.LabelX33 = New DevComponents.DotNetBar.LabelX()
        Me.txtBarcodeConfidence = New System.Windows.Forms.TextBox()
        Me.txtBarcodeExtraction = New System.Windows.Forms.TextBox()
        Me.btnIndexClose = New DevComponents.DotNetBar.ButtonItem()
        Me.btnIndexDoc = New DevComponents.DotNetBar.ButtonItem()
        Me.btnSkipFile = New DevComponents.DotNetBar.ButtonItem()
        Me.LabelX35 = New DevComponents.DotNetBar.LabelX()
        Me.txtBarcodeType = New System.Windows.Forms.TextBox()
        Me.TabItem2 = New DevComponents.DotNetBar.TabItem()
        Me.chkFeatFileNaming = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.btnDocsNew = New DevComponents.DotNetBar.ButtonItem()
        Me.btnEditZone2Regex = New DevComponents.DotNetBar.ButtonX()
        Me.btnEditZone3Regex = New DevComponents.DotNetBar.ButtonX()
        Me.btnEditZone1Regex = New DevComponents.DotNetBar.ButtonX()
        Me.lblZone1Regex = New DevComponents.DotNetBar.LabelX()
        Me.ButtonItem6 = New DevComponents.DotNetBar.ButtonItem()
        Me.ButtonItem7 = New DevComponents.DotNetBar.ButtonItem()
        Me.ItemContainer13 = New DevComponents.DotNetBar.ItemContainer()
        Me.lblSearchProfile = New DevComponents.DotNetBar.LabelItem()
        Me.gboxBarcodeResults = New System.Windows.Forms.GroupBox()
        Me.LabelX36 = New DevComponents.DotNetBar.LabelX()
        Me.txtResultsBarTypes = New System.Windows.Forms.TextBox()
        Me.LabelX37 = New DevComponents.DotNetBar.LabelX()
        Me.txtResultsBarConfidence = New System.Windows.Forms.TextBox()
        Me.txtResultsBarcodes = New System.Windows.Forms.TextBox()
        Me.TabControlPanelWatch = New DevComponents.DotNetBar.TabControlPanel()
        Me.TabItemWatch = New DevComponents.DotNetBar.TabItem()
        Me.TabItemWatching = New DevComponents.DotNetBar.TabItem()
        Me.intExtractionConfidence = New DevComponents.Editors.IntegerInput()
        Me.Label43 = New System.Windows.Forms.Label()
        Me.scAuditRight = New System.Windows.Forms.SplitContainer()
        Me.MetroTileItem1 = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.chkFeatBatchWatch = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.gboxPrivacy = New System.Windows.Forms.GroupBox()
        Me.gboxDatabases = New System.Windows.Forms.GroupBox()
        Me.lblZone3Regex = New DevComponents.DotNetBar.LabelX()
        Me.lblZone2Regex = New DevComponents.DotNetBar.LabelX()
        Me.chkFeatConfigPatterns = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.btnIndexPrevPage = New DevComponents.DotNetBar.ButtonItem()
        Me.btnIndexNextPage = New DevComponents.DotNetBar.ButtonItem()
        Me.optDBCloud = New System.Windows.Forms.RadioButton()
        Me.optDBMySQL = New System.Windows.Forms.RadioButton()
        Me.gboxIndexPath = New System.Windows.Forms.GroupBox()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.btnIndexSourceFolder = New DevComponents.DotNetBar.ButtonX()
        Me.LabelX38 = New DevComponents.DotNetBar.LabelX()
        Me.btnIndexBackupFolder = New DevComponents.DotNetBar.ButtonX()
        Me.txtIndexSourceFolder = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.btnIndexDestFolder = New DevComponents.DotNetBar.ButtonX()
        Me.txtIndexBackupFolder = New System.Windows.Forms.TextBox()
        Me.LabelX40 = New DevComponents.DotNetBar.LabelX()
        Me.txtIndexDestFolder = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.btnSaveIndexProfile = New DevComponents.DotNetBar.ButtonX()
        Me.gboxMisc = New System.Windows.Forms.GroupBox()
        Me.chkExpect2Pages = New System.Windows.Forms.CheckBox()
        Me.chkExportCSVofBarcodes = New System.Windows.Forms.CheckBox()
        Me.chkDuplicateCoverPage = New System.Windows.Forms.CheckBox()
        Me.Label49 = New System.Windows.Forms.Label()
        Me.numExpectCoverPageBarcodes = New System.Windows.Forms.NumericUpDown()
        Me.lblIndexingPage = New DevComponents.DotNetBar.LabelItem()
        Me.cmbSearchSize = New System.Windows.Forms.ComboBox()
        Me.btnSearchPrint = New DevComponents.DotNetBar.ButtonItem()
        Me.exPanelBarcodeExtraction = New DevComponents.DotNetBar.ExpandablePanel()
        Me.exPanelTextExtraction = New DevComponents.DotNetBar.ExpandablePanel()
        Me.MetroTileItem6 = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.mtProcessed = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.mtPendingTasks = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.mtRejects = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.mtQA = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.mtPrivacyAudit = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.chkFeatQuadThreads = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkFeatDualThreads = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.TabControlExtraction = New DevComponents.DotNetBar.TabControl()
        Me.TabControlPanel30 = New DevComponents.DotNetBar.TabControlPanel()
        Me.TabItemExtractText = New DevComponents.DotNetBar.TabItem()
        Me.LabelX41 = New DevComponents.DotNetBar.LabelX()
        Me.GroupBox18 = New System.Windows.Forms.GroupBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.txtBarDelimiter = New System.Windows.Forms.TextBox()
        Me.scSettingsMain = New System.Windows.Forms.SplitContainer()
        Me.LabelX31 = New DevComponents.DotNetBar.LabelX()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.intDTbarConfidence = New DevComponents.Editors.IntegerInput()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtDTBarSeparator = New System.Windows.Forms.TextBox()
        Me.TabControlPanel32 = New DevComponents.DotNetBar.TabControlPanel()
        Me.LabelItem2 = New DevComponents.DotNetBar.LabelItem()
        Me.cmbNavigationFields = New DevComponents.DotNetBar.ComboBoxItem()
        Me.ComboItem33 = New DevComponents.Editors.ComboItem()
        Me.cmbSearchProfiles2 = New DevComponents.DotNetBar.ComboBoxItem()
        Me.cmbSearchProfiles = New DevComponents.DotNetBar.ComboBoxItem()
        Me.TabControlPanel34 = New DevComponents.DotNetBar.TabControlPanel()
        Me.gboxOCRTest = New System.Windows.Forms.GroupBox()
        Me.txtOCRTesseractResults = New System.Windows.Forms.TextBox()
        Me.lblNativeOCR = New System.Windows.Forms.Label()
        Me.txtOCRLanmeRixResults = New System.Windows.Forms.TextBox()
        Me.lblTesseractOCR = New System.Windows.Forms.Label()
        Me.GdViewerOCRImageProcessed = New GdPicture14.GdViewer()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.lblSourceZone = New System.Windows.Forms.Label()
        Me.GdViewerOCROriginal = New GdPicture14.GdViewer()
        Me.btnOCRTestProcess = New DevComponents.DotNetBar.ButtonX()
        Me.RatingStarTesseract = New DevComponents.DotNetBar.Controls.RatingStar()
        Me.RatingStarNicom = New DevComponents.DotNetBar.Controls.RatingStar()
        Me.ComboPDFNone = New DevComponents.Editors.ComboItem()
        Me.cmbPDF40 = New DevComponents.Editors.ComboItem()
        Me.cmbPDF25sAES2 = New DevComponents.Editors.ComboItem()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.gBoxDRM = New System.Windows.Forms.GroupBox()
        Me.gboxSave = New System.Windows.Forms.GroupBox()
        Me.cmbHighlightInfractions = New DevComponents.Editors.ComboItem()
        Me.chkOCRZoneThicken = New System.Windows.Forms.CheckBox()
        Me.LabelX42 = New DevComponents.DotNetBar.LabelX()
        Me.sldOCRSensitivity = New DevComponents.DotNetBar.Controls.Slider()
        Me.LabelX43 = New DevComponents.DotNetBar.LabelX()
        Me.sldOCRThreshold = New DevComponents.DotNetBar.Controls.Slider()
        Me.GdViewerEnhanceAfter = New GdPicture14.GdViewer()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.chkSettingsDisplayVertical = New System.Windows.Forms.CheckBox()
        Me.cmbSettingsStampEncoding = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.comboCode128 = New DevComponents.Editors.ComboItem()
        Me.ComboCode39 = New DevComponents.Editors.ComboItem()
        Me.ComboQRCode = New DevComponents.Editors.ComboItem()
        Me.chkSettingsStampShowText = New System.Windows.Forms.CheckBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.intInputSettingsStampYPosition = New DevComponents.Editors.IntegerInput()
        Me.intInputSettingsStampXPosition = New DevComponents.Editors.IntegerInput()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.chkSettingsThicken = New System.Windows.Forms.CheckBox()
        Me.chkSettingsSmoothEdges = New System.Windows.Forms.CheckBox()
        Me.cmbStampingScript = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.comboFileName = New DevComponents.Editors.ComboItem()
        Me.combFullPath = New DevComponents.Editors.ComboItem()
        Me.combFolderName = New DevComponents.Editors.ComboItem()
        Me.lblAboutEdition2 = New DevComponents.DotNetBar.LabelX()
        Me.chkFeatDualOCR = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkFeatServers = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkFeatQualityAuditor = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkFeatRunAsService = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkFeatNotifications = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.btnZoomSearchIn = New DevComponents.DotNetBar.ButtonItem()
        Me.btnZoomSearchOut = New DevComponents.DotNetBar.ButtonItem()
        Me.cmbZoneSelector = New System.Windows.Forms.ComboBox()
        Me.TabControlPanel36 = New DevComponents.DotNetBar.TabControlPanel()
        Me.TabSettingsFolders = New DevComponents.DotNetBar.TabItem()
        Me.PanelFolders = New System.Windows.Forms.Panel()
        Me.exPanelNaming = New DevComponents.DotNetBar.ExpandablePanel()
        Me.btnDocTypeNamePaste = New DevComponents.DotNetBar.ButtonX()
        Me.cmbDocTypeFileName = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.ComboItem1 = New DevComponents.Editors.ComboItem()
        Me.ComboItem2 = New DevComponents.Editors.ComboItem()
        Me.ComboItem3 = New DevComponents.Editors.ComboItem()
        Me.ComboItem4 = New DevComponents.Editors.ComboItem()
        Me.ComboItem5 = New DevComponents.Editors.ComboItem()
        Me.ComboItem6 = New DevComponents.Editors.ComboItem()
        Me.ComboItem7 = New DevComponents.Editors.ComboItem()
        Me.ComboItem21 = New DevComponents.Editors.ComboItem()
        Me.ComboItem22 = New DevComponents.Editors.ComboItem()
        Me.ComboItem23 = New DevComponents.Editors.ComboItem()
        Me.ComboItem24 = New DevComponents.Editors.ComboItem()
        Me.ComboItem34 = New DevComponents.Editors.ComboItem()
        Me.ComboItem35 = New DevComponents.Editors.ComboItem()
        Me.gboxFolder = New System.Windows.Forms.GroupBox()
        Me.chkBackupDocType = New System.Windows.Forms.CheckBox()
        Me.btnBrowseSourceFolder = New DevComponents.DotNetBar.ButtonX()
        Me.LabelX18 = New DevComponents.DotNetBar.LabelX()
        Me.btnBrowseBackups = New DevComponents.DotNetBar.ButtonX()
        Me.txtDocTypeSourceFolder = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.btnBrowseFolder = New DevComponents.DotNetBar.ButtonX()
        Me.txtBackupFolder = New System.Windows.Forms.TextBox()
        Me.LabelX34 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX29 = New DevComponents.DotNetBar.LabelX()
        Me.txtDocTypeDestFolder = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.cmbDocTypeFolderName = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.ComboItem25 = New DevComponents.Editors.ComboItem()
        Me.ComboItem26 = New DevComponents.Editors.ComboItem()
        Me.ComboItem27 = New DevComponents.Editors.ComboItem()
        Me.ComboItem28 = New DevComponents.Editors.ComboItem()
        Me.ComboItem29 = New DevComponents.Editors.ComboItem()
        Me.ComboItem30 = New DevComponents.Editors.ComboItem()
        Me.ComboOCRZone3 = New DevComponents.Editors.ComboItem()
        Me.ComboItem32 = New DevComponents.Editors.ComboItem()
        Me.ComboItem36 = New DevComponents.Editors.ComboItem()
        Me.ComboItem37 = New DevComponents.Editors.ComboItem()
        Me.txtDocTypeFolderName = New System.Windows.Forms.TextBox()
        Me.btnDocTypeFolderNamePaste = New DevComponents.DotNetBar.ButtonX()
        Me.txtDocTypeFileName = New System.Windows.Forms.TextBox()
        Me.gboxFileName = New System.Windows.Forms.GroupBox()
        Me.lblfield5Confidence = New DevComponents.DotNetBar.LabelX()
        Me.lblZone5Regex = New DevComponents.DotNetBar.LabelX()
        Me.txtSimpleField5 = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.btnEditZone5Regex = New DevComponents.DotNetBar.ButtonX()
        Me.btnSetField5Zone = New DevComponents.DotNetBar.ButtonX()
        Me.lblfield4Confidence = New DevComponents.DotNetBar.LabelX()
        Me.lblZone4Regex = New DevComponents.DotNetBar.LabelX()
        Me.txtSimpleField4 = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.btnEditZone4Regex = New DevComponents.DotNetBar.ButtonX()
        Me.btnSetField4Zone = New DevComponents.DotNetBar.ButtonX()
        Me.ComboZone4 = New DevComponents.Editors.ComboItem()
        Me.ComboZone5 = New DevComponents.Editors.ComboItem()
        Me.ComboOCRZone4 = New DevComponents.Editors.ComboItem()
        Me.ComboOCRZone5 = New DevComponents.Editors.ComboItem()
        Me.exPanelProcess = New DevComponents.DotNetBar.ExpandablePanel()
        Me.GBoxSplitting = New System.Windows.Forms.GroupBox()
        Me.chkSplitandSave = New System.Windows.Forms.CheckBox()
        Me.chkSplitEveryN = New System.Windows.Forms.CheckBox()
        Me.intSplitPageCounter = New DevComponents.Editors.IntegerInput()
        Me.gboxWorkflows = New System.Windows.Forms.GroupBox()
        Me.cmbWorkflows = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.lblworkflows = New DevComponents.DotNetBar.LabelX()
        Me.gBoxOutput = New System.Windows.Forms.GroupBox()
        Me.chkSupressCSVColumns = New System.Windows.Forms.CheckBox()
        Me.chkCreateSearchablePDF = New System.Windows.Forms.CheckBox()
        Me.chkSaveCSVFrequency = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.ComboEachFile = New DevComponents.Editors.ComboItem()
        Me.ComboEachBatch = New DevComponents.Editors.ComboItem()
        Me.LabelX28 = New DevComponents.DotNetBar.LabelX()
        Me.btnDocTypeDeleteZone = New DevComponents.DotNetBar.ButtonX()
        Me.chkSettingsAutoCrop = New System.Windows.Forms.CheckBox()
        Me.lblSampleFile = New System.Windows.Forms.Label()
        Me.rtbTessOCRTest = New System.Windows.Forms.RichTextBox()
        Me.rtbLanmeRixOCRTest = New System.Windows.Forms.RichTextBox()
        Me.rbOCRHighestConfidence = New System.Windows.Forms.RadioButton()
        Me.ComboEachDay = New DevComponents.Editors.ComboItem()
        Me.chkOCRZoneSmooth = New System.Windows.Forms.CheckBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtOCRSettingsRegex = New System.Windows.Forms.TextBox()
        Me.chkZone5 = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkZone4 = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkZone3 = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkZone2 = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkZone1 = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.GroupBox11 = New System.Windows.Forms.GroupBox()
        Me.lblOCRSettingsExtractedText = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.btnDocsOpenFile2 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnDocsSave = New DevComponents.DotNetBar.ButtonItem()
        Me.btnDocAddToENd = New DevComponents.DotNetBar.ButtonItem()
        Me.btnDocsTreeGXZoomIN = New DevComponents.DotNetBar.ButtonItem()
        Me.btnDocsTreeGXZoomOut = New DevComponents.DotNetBar.ButtonItem()
        Me.ButtonItem8 = New DevComponents.DotNetBar.ButtonItem()
        Me.chkRejectIfNoFirstPageBC = New System.Windows.Forms.CheckBox()
        Me.AdvTreeDocTypes = New DevComponents.AdvTree.AdvTree()
        Me.AdvTreeRoot = New DevComponents.AdvTree.Node()
        Me.NodeConnector7 = New DevComponents.AdvTree.NodeConnector()
        Me.ElementStyle4 = New DevComponents.DotNetBar.ElementStyle()
        Me.ElementStyle44 = New DevComponents.DotNetBar.ElementStyle()
        Me.ElementStyle41 = New DevComponents.DotNetBar.ElementStyle()
        Me.ElementStyle42 = New DevComponents.DotNetBar.ElementStyle()
        Me.ElementStyle43 = New DevComponents.DotNetBar.ElementStyle()
        Me.chkOCRZoneDespeckle = New System.Windows.Forms.CheckBox()
        Me.gboxPrivacyWorkflow = New System.Windows.Forms.GroupBox()
        Me.cmbPrivacyWorkflow = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.ComboItem11 = New DevComponents.Editors.ComboItem()
        Me.ComboItem12 = New DevComponents.Editors.ComboItem()
        Me.ComboItem13 = New DevComponents.Editors.ComboItem()
        Me.ComboItem14 = New DevComponents.Editors.ComboItem()
        Me.ComboItem15 = New DevComponents.Editors.ComboItem()
        Me.cmbPrivacyMasking = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.lblPrivacyMasking = New System.Windows.Forms.Label()
        Me.ComboBlackout = New DevComponents.Editors.ComboItem()
        Me.ComboWhiteout = New DevComponents.Editors.ComboItem()
        Me.ComboHighlight = New DevComponents.Editors.ComboItem()
        Me.GdViewerAuditor = New GdPicture14.GdViewer()
        Me.ElementStyle35 = New DevComponents.DotNetBar.ElementStyle()
        Me.ElementStyle36 = New DevComponents.DotNetBar.ElementStyle()
        Me.RibbonControlMain = New DevComponents.DotNetBar.RibbonControl()
        Me.RibbonPanel4 = New DevComponents.DotNetBar.RibbonPanel()
        Me.RibbonBarAbout = New DevComponents.DotNetBar.RibbonBar()
        Me.btnEmailUs = New DevComponents.DotNetBar.ButtonX()
        Me.btnBuyOnline = New DevComponents.DotNetBar.ButtonX()
        Me.RibbonPanelQuality = New DevComponents.DotNetBar.RibbonPanel()
        Me.RibbonPanel5 = New DevComponents.DotNetBar.RibbonPanel()
        Me.RibbonBarProfiles = New DevComponents.DotNetBar.RibbonBar()
        Me.btnCreateNew = New DevComponents.DotNetBar.ButtonItem()
        Me.btnDocTypeDelete = New DevComponents.DotNetBar.ButtonItem()
        Me.btnLoadDTC = New DevComponents.DotNetBar.ButtonItem()
        Me.btnDocTypeEdit = New DevComponents.DotNetBar.ButtonItem()
        Me.btnSaveDocType = New DevComponents.DotNetBar.ButtonItem()
        Me.RibbonPanelHelp = New DevComponents.DotNetBar.RibbonPanel()
        Me.RibbonTabQuality = New DevComponents.DotNetBar.RibbonTabItem()
        Me.RibbonTabSettings = New DevComponents.DotNetBar.RibbonTabItem()
        Me.RibbonTabHelp = New DevComponents.DotNetBar.RibbonTabItem()
        Me.RibbonTabAbout = New DevComponents.DotNetBar.RibbonTabItem()
        Me.StyleManager1 = New DevComponents.DotNetBar.StyleManager()
        Me.ItemContainer9 = New DevComponents.DotNetBar.ItemContainer()
        Me.btnDocTypeZoomOut = New DevComponents.DotNetBar.ButtonItem()
        Me.btnDocTypeZoomIn = New DevComponents.DotNetBar.ButtonItem()
        Me.ItemContainer15 = New DevComponents.DotNetBar.ItemContainer()
        Me.ButtonItem9 = New DevComponents.DotNetBar.ButtonItem()
        Me.ButtonItem16 = New DevComponents.DotNetBar.ButtonItem()
        Me.RibbonBarQC = New DevComponents.DotNetBar.RibbonBar()
        Me.TabControlPanel2 = New DevComponents.DotNetBar.TabControlPanel()
        Me.LabelX48 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX45 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX39 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX27 = New DevComponents.DotNetBar.LabelX()
        Me.lblAboutEdition = New DevComponents.DotNetBar.LabelX()
        Me.PictureBox6 = New System.Windows.Forms.PictureBox()
        Me.gBoxCurrentUser = New System.Windows.Forms.GroupBox()
        Me.lblMachineName = New DevComponents.DotNetBar.LabelX()
        Me.lblLicenseType = New DevComponents.DotNetBar.LabelX()
        Me.lblDocInfoVersion = New DevComponents.DotNetBar.LabelX()
        Me.lblDocInfoExpires = New DevComponents.DotNetBar.LabelX()
        Me.lblDocInfoCurrentUser = New DevComponents.DotNetBar.LabelX()
        Me.TabItemAbout = New DevComponents.DotNetBar.TabItem()
        Me.RTBStatus = New DevComponents.DotNetBar.Controls.RichTextBoxEx()
        Me.LabelXEditions = New DevComponents.DotNetBar.LabelX()
        Me.RibbonBarHelp = New DevComponents.DotNetBar.RibbonBar()
        Me.BTNGettingStarted = New DevComponents.DotNetBar.ButtonItem()
        Me.btnUsersManual = New DevComponents.DotNetBar.ButtonItem()
        Me.btnRelease2 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnReject2 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnRemove2 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnClear2 = New DevComponents.DotNetBar.ButtonItem()
        Me.ItemContainer12 = New DevComponents.DotNetBar.ItemContainer()
        Me.btnQAZoomIn2 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnQAZoomOut2 = New DevComponents.DotNetBar.ButtonItem()
        Me.LabelItem4 = New DevComponents.DotNetBar.LabelItem()
        Me.TreeGXQA = New DevComponents.Tree.TreeGX()
        Me.Node30 = New DevComponents.Tree.Node()
        Me.NodeConnector27 = New DevComponents.Tree.NodeConnector()
        Me.ElementStyle54 = New DevComponents.Tree.ElementStyle()
        Me.NodeConnector28 = New DevComponents.Tree.NodeConnector()
        Me.NodeConnector29 = New DevComponents.Tree.NodeConnector()
        Me.ElementStyle55 = New DevComponents.Tree.ElementStyle()
        Me.ElementStyle56 = New DevComponents.Tree.ElementStyle()
        Me.ElementStyle57 = New DevComponents.Tree.ElementStyle()
        Me.ElementStyle58 = New DevComponents.Tree.ElementStyle()
        Me.ElementStyle59 = New DevComponents.Tree.ElementStyle()
        Me.ElementStyle60 = New DevComponents.Tree.ElementStyle()
        Me.TabItemQC = New DevComponents.DotNetBar.TabItem()
        Me.RibbonBarSettingsViewer = New DevComponents.DotNetBar.RibbonBar()
        Me.chkTextMining = New DevComponents.DotNetBar.CheckBoxItem()
        Me.chkMineForBarcodes = New DevComponents.DotNetBar.CheckBoxItem()
        Me.lblProfileName = New DevComponents.DotNetBar.LabelX()
        Me.TabControlPanel3 = New DevComponents.DotNetBar.TabControlPanel()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.TabItemHelp = New DevComponents.DotNetBar.TabItem()
        Me.btnResetLicense = New DevComponents.DotNetBar.ButtonItem()
        Me.RibbonPanelPattern = New DevComponents.DotNetBar.RibbonPanel()
        Me.RibbonBarPrivacy = New DevComponents.DotNetBar.RibbonBar()
        Me.btnPrivacyInspect = New DevComponents.DotNetBar.ButtonItem()
        Me.RibbonTabPrivacy = New DevComponents.DotNetBar.RibbonTabItem()
        Me.btnPrivacyClear = New DevComponents.DotNetBar.ButtonItem()
        Me.btnPrivacyApproveAll = New DevComponents.DotNetBar.ButtonItem()
        Me.LabelX17 = New DevComponents.DotNetBar.LabelX()
        Me.btnColorCOunt = New DevComponents.DotNetBar.ButtonX()
        Me.lblReduction = New DevComponents.DotNetBar.LabelX()
        Me.CircProgThreshold = New DevComponents.DotNetBar.Controls.CircularProgress()
        Me.RibbonPanelBookmarks = New DevComponents.DotNetBar.RibbonPanel()
        Me.RibbonBar4 = New DevComponents.DotNetBar.RibbonBar()
        Me.cmbBookmarkTypes = New DevComponents.DotNetBar.ComboBoxItem()
        Me.RibbonTabBookmarks = New DevComponents.DotNetBar.RibbonTabItem()
        Me.btnOnBarcodes = New DevComponents.DotNetBar.ButtonItem()
        Me.btnBoomkarlsClear = New DevComponents.DotNetBar.ButtonItem()
        Me.tsLabelIndexProfile = New DevComponents.DotNetBar.LabelX()
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer()
        Me.ControlContainerItem2 = New DevComponents.DotNetBar.ControlContainerItem()
        Me.btnDocTypeSaveProfile = New DevComponents.DotNetBar.ButtonItem()
        Me.exPanelTraining = New DevComponents.DotNetBar.ExpandablePanel()
        Me.mtPanelTraining = New DevComponents.DotNetBar.Metro.MetroTilePanel()
        Me.mtGettingStarted = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.mtLoadingFiles = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.mtDocSizing = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.mtManagePages = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.mtAnnotating = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.mtPrivacy = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.mtScanSnap = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.mtSecurity = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.mtPrint = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.mtNLP = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.ExPanelNotifications = New DevComponents.DotNetBar.ExpandablePanel()
        Me.MetroTilePanel2 = New DevComponents.DotNetBar.Metro.MetroTilePanel()
        Me.TileRevisionHistory = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.tileBuyOnline = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.tileLicensing = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.mtCustomers = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.TileNotifications = New DevComponents.DotNetBar.Metro.MetroTileItem()
        Me.scHome = New System.Windows.Forms.SplitContainer()
        Me.btnRefreshProfiles = New DevComponents.DotNetBar.ButtonItem()
        Me.Panel5 = New System.Windows.Forms.Panel()
        Me.RibbonPanelFile = New DevComponents.DotNetBar.RibbonPanel()
        Me.RibbonDocuments = New DevComponents.DotNetBar.RibbonBar()
        Me.btnDocRemove = New DevComponents.DotNetBar.ButtonItem()
        Me.btnDocSendtoAICloud = New DevComponents.DotNetBar.ButtonItem()
        Me.btnIndexing = New DevComponents.DotNetBar.ButtonItem()
        Me.RibbonTabFileIO = New DevComponents.DotNetBar.RibbonTabItem()
        Me.TabControlPanel4 = New DevComponents.DotNetBar.TabControlPanel()
        Me.PanelBlackout = New System.Windows.Forms.Panel()
        Me.btnTextRedact = New DevComponents.DotNetBar.ButtonX()
        Me.btnSketchRedact = New DevComponents.DotNetBar.ButtonX()
        Me.btnRectRedact = New DevComponents.DotNetBar.ButtonX()
        Me.btnLinearRedact = New DevComponents.DotNetBar.ButtonX()
        Me.PanelFormField = New System.Windows.Forms.Panel()
        Me.LabelX20 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX9 = New DevComponents.DotNetBar.LabelX()
        Me.btnUpdateValue = New DevComponents.DotNetBar.ButtonX()
        Me.txtFormFieldValue = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.txtFormFieldTitle = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.pboxFormField = New System.Windows.Forms.PictureBox()
        Me.SliderWidth = New DevComponents.DotNetBar.Controls.Slider()
        Me.radialMenuEdit = New DevComponents.DotNetBar.RadialMenu()
        Me.panelNLPPage = New System.Windows.Forms.Panel()
        Me.cpNLPPage = New DevComponents.DotNetBar.Controls.CircularProgress()
        Me.LabelX14 = New DevComponents.DotNetBar.LabelX()
        Me.rtbNLPPage = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.btnNLPPageOff = New DevComponents.DotNetBar.ButtonX()
        Me.LabelX15 = New DevComponents.DotNetBar.LabelX()
        Me.ColorPickerAnnotate = New DevComponents.DotNetBar.ColorPickerButton()
        Me.GdViewer1 = New GdPicture14.GdViewer()
        Me.TabItemAnnotations = New DevComponents.DotNetBar.TabItem()
        Me.TabControlPanel5 = New DevComponents.DotNetBar.TabControlPanel()
        Me.TreeGXDocs = New DevComponents.Tree.TreeGX()
        Me.exPanelSizing = New DevComponents.DotNetBar.ExpandablePanel()
        Me.gboxSelectedDoc = New System.Windows.Forms.GroupBox()
        Me.pbarSizer = New DevComponents.DotNetBar.Controls.ProgressBarX()
        Me.lblinfoDocDate = New DevComponents.DotNetBar.LabelX()
        Me.lblSizer = New System.Windows.Forms.Label()
        Me.LabelX6 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX3 = New DevComponents.DotNetBar.LabelX()
        Me.lblDocInfoTitle = New DevComponents.DotNetBar.LabelX()
        Me.lblInfoDocPageCountText = New DevComponents.DotNetBar.LabelX()
        Me.lblinfoDocSize2 = New DevComponents.DotNetBar.LabelX()
        Me.CPPctOfFile = New DevComponents.DotNetBar.Controls.CircularProgress()
        Me.LabelX5 = New DevComponents.DotNetBar.LabelX()
        Me.Node4 = New DevComponents.Tree.Node()
        Me.RootSet = New DevComponents.Tree.Node()
        Me.NodeConnector4 = New DevComponents.Tree.NodeConnector()
        Me.ElementStyle8 = New DevComponents.Tree.ElementStyle()
        Me.NodeConnector5 = New DevComponents.Tree.NodeConnector()
        Me.NodeConnector6 = New DevComponents.Tree.NodeConnector()
        Me.ElementStyle9 = New DevComponents.Tree.ElementStyle()
        Me.ElementStyle10 = New DevComponents.Tree.ElementStyle()
        Me.ElementStyle11 = New DevComponents.Tree.ElementStyle()
        Me.ElementStyle12 = New DevComponents.Tree.ElementStyle()
        Me.ElementStyle13 = New DevComponents.Tree.ElementStyle()
        Me.ElementStyle14 = New DevComponents.Tree.ElementStyle()
        Me.panelProgress = New System.Windows.Forms.Panel()
        Me.pbarPanelProgress = New System.Windows.Forms.ProgressBar()
        Me.lblPanelProgress = New System.Windows.Forms.Label()
        Me.CPBarcodes = New DevComponents.DotNetBar.Controls.CircularProgress()
        Me.panelNLPPages = New System.Windows.Forms.Panel()
        Me.CPNLPPages = New DevComponents.DotNetBar.Controls.CircularProgress()
        Me.LabelX12 = New DevComponents.DotNetBar.LabelX()
        Me.rtbNLPPages = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.btnNLPPagesOff = New DevComponents.DotNetBar.ButtonX()
        Me.LabelX13 = New DevComponents.DotNetBar.LabelX()
        Me.ThumbPages2 = New GdPicture14.ThumbnailEx()
        Me.TabItemPages2 = New DevComponents.DotNetBar.TabItem()
        Me.btnDocsOpenFile = New DevComponents.DotNetBar.ButtonItem()
        Me.RibbonPanelAnnotations = New DevComponents.DotNetBar.RibbonPanel()
        Me.RibbonTabAnnotations = New DevComponents.DotNetBar.RibbonTabItem()
        Me.ItemContainer11 = New DevComponents.DotNetBar.ItemContainer()
        Me.btnDocInsertBefore2 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnDocInsertAfter2 = New DevComponents.DotNetBar.ButtonItem()
        Me.ItemContainer5 = New DevComponents.DotNetBar.ItemContainer()
        Me.ButtonItem12 = New DevComponents.DotNetBar.ButtonItem()
        Me.ButtonItem13 = New DevComponents.DotNetBar.ButtonItem()
        Me.PanelStructureNode = New System.Windows.Forms.Panel()
        Me.rtbBarcodeValues = New DevComponents.DotNetBar.Controls.RichTextBoxEx()
        Me.lblFlyPath = New DevComponents.DotNetBar.LabelX()
        Me.ButtonX11 = New DevComponents.DotNetBar.ButtonX()
        Me.flyPBox = New System.Windows.Forms.PictureBox()
        Me.lblFlyDocName = New DevComponents.DotNetBar.LabelX()
        Me.btnDocAddToEnd2 = New DevComponents.DotNetBar.ButtonItem()
        Me.TabControlLeft = New DevComponents.DotNetBar.TabControl()
        Me.TabControlPanel7 = New DevComponents.DotNetBar.TabControlPanel()
        Me.TabLeftQC = New DevComponents.DotNetBar.TabItem()
        Me.TabControlPanel10 = New DevComponents.DotNetBar.TabControlPanel()
        Me.BookmarksTree1 = New GdPicture14.BookmarksTree()
        Me.TabLeftBookmarks = New DevComponents.DotNetBar.TabItem()
        Me.RibbonBar3 = New DevComponents.DotNetBar.RibbonBar()
        Me.RibbonBarAnnotation = New DevComponents.DotNetBar.RibbonBar()
        Me.btnDrawCircle2 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnDrawRectangle2 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnHighlight2 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnText2 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnWatermark2 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnSignature2 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnWhiteout2 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnDrawArrow2 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnDrawLine2 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnDrawSketch2 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnBlackout2 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnDeleteAnnotation2 = New DevComponents.DotNetBar.ButtonItem()
        Me.exPanelSearchAudits = New DevComponents.DotNetBar.ExpandablePanel()
        Me.btnSelect2 = New DevComponents.DotNetBar.ButtonItem()
        Me.RibbonPanel1 = New DevComponents.DotNetBar.RibbonPanel()
        Me.RibbonTabPages = New DevComponents.DotNetBar.RibbonTabItem()
        Me.btnDocsNew2 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnImportFolder = New DevComponents.DotNetBar.ButtonItem()
        Me.btnDocClose = New DevComponents.DotNetBar.ButtonItem()
        Me.rMenuDelete = New DevComponents.DotNetBar.RadialMenuItem()
        Me.rMenuWidth = New DevComponents.DotNetBar.RadialMenuItem()
        Me.rMenuColor = New DevComponents.DotNetBar.RadialMenuItem()
        Me.rMenuFont = New DevComponents.DotNetBar.RadialMenuItem()
        Me.rMenuLighten = New DevComponents.DotNetBar.RadialMenuItem()
        Me.rMenuDarken = New DevComponents.DotNetBar.RadialMenuItem()
        Me.RibbonBarExit = New DevComponents.DotNetBar.RibbonBar()
        Me.btnDocsExit3 = New DevComponents.DotNetBar.ButtonItem()
        Me.RibbonBar6 = New DevComponents.DotNetBar.RibbonBar()
        Me.btnPageAnnotate = New DevComponents.DotNetBar.ButtonItem()
        Me.btnPageDelete = New DevComponents.DotNetBar.ButtonItem()
        Me.btnPageRotate = New DevComponents.DotNetBar.ButtonItem()
        Me.ItemContainer21 = New DevComponents.DotNetBar.ItemContainer()
        Me.btnThumbsSmaller = New DevComponents.DotNetBar.ButtonItem()
        Me.btnThumbsBigger = New DevComponents.DotNetBar.ButtonItem()
        Me.ItemContainer3 = New DevComponents.DotNetBar.ItemContainer()
        Me.btnDocTreeZIn = New DevComponents.DotNetBar.ButtonItem()
        Me.btnDocTreeZOut = New DevComponents.DotNetBar.ButtonItem()
        Me.btnDocsSave2 = New DevComponents.DotNetBar.ButtonItem()
        Me.RibbonBar2 = New DevComponents.DotNetBar.RibbonBar()
        Me.ItemContainer18 = New DevComponents.DotNetBar.ItemContainer()
        Me.btnPageZoomin = New DevComponents.DotNetBar.ButtonItem()
        Me.btnPageZoomOut = New DevComponents.DotNetBar.ButtonItem()
        Me.btnPageZoomExtents = New DevComponents.DotNetBar.ButtonItem()
        Me.btnPageZoomWindow = New DevComponents.DotNetBar.ButtonItem()
        Me.btnPageViewRotate = New DevComponents.DotNetBar.ButtonItem()
        Me.btnPageViewPan = New DevComponents.DotNetBar.ButtonItem()
        Me.btnPreviousPage = New DevComponents.DotNetBar.ButtonItem()
        Me.lblPageNumber = New DevComponents.DotNetBar.ButtonItem()
        Me.btnNextPage = New DevComponents.DotNetBar.ButtonItem()
        Me.ProgressBarX1 = New DevComponents.DotNetBar.Controls.ProgressBarX()
        Me.TabControlPanel12 = New DevComponents.DotNetBar.TabControlPanel()
        Me.AdvTreeIDInspector = New DevComponents.AdvTree.AdvTree()
        Me.NodeRoot = New DevComponents.AdvTree.Node()
        Me.NodeConnector3 = New DevComponents.AdvTree.NodeConnector()
        Me.ElementStyle3 = New DevComponents.DotNetBar.ElementStyle()
        Me.TabItemInspector = New DevComponents.DotNetBar.TabItem()
        Me.TabControlPanel13 = New DevComponents.DotNetBar.TabControlPanel()
        Me.TabItemDocuments = New DevComponents.DotNetBar.TabItem()
        Me.btnDocumentsShowTree = New DevComponents.DotNetBar.ButtonItem()
        Me.btnToggleThumbsView = New DevComponents.DotNetBar.ButtonItem()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.RibbonBar7 = New DevComponents.DotNetBar.RibbonBar()
        Me.btnPageEdit2 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnPageDelete2 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnPageRotate2 = New DevComponents.DotNetBar.ButtonItem()
        Me.ItemContainer19 = New DevComponents.DotNetBar.ItemContainer()
        Me.btnThumbsBigger2 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnThumbsSmaller2 = New DevComponents.DotNetBar.ButtonItem()
        Me.RibbonBar8 = New DevComponents.DotNetBar.RibbonBar()
        Me.btnPagesShow = New DevComponents.DotNetBar.ButtonItem()
        Me.btnPagesThumbs = New DevComponents.DotNetBar.ButtonItem()
        Me.TabControlPanel16 = New DevComponents.DotNetBar.TabControlPanel()
        Me.lstSearchResults = New System.Windows.Forms.ListView()
        Me.ColumnHeader11 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader12 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader13 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader14 = New System.Windows.Forms.ColumnHeader()
        Me.exPanelRedactPattern = New DevComponents.DotNetBar.ExpandablePanel()
        Me.pbarSearch = New DevComponents.DotNetBar.Controls.ProgressBarX()
        Me.lblSearchResults = New System.Windows.Forms.Label()
        Me.GroupBox9 = New System.Windows.Forms.GroupBox()
        Me.rbCurrentPage = New System.Windows.Forms.RadioButton()
        Me.rbAllPages = New System.Windows.Forms.RadioButton()
        Me.GroupBox13 = New System.Windows.Forms.GroupBox()
        Me.LabelX4 = New DevComponents.DotNetBar.LabelX()
        Me.comboRegex = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.chkWholeWord = New System.Windows.Forms.CheckBox()
        Me.chkCaseSensitive = New System.Windows.Forms.CheckBox()
        Me.TabItemPrivacy = New DevComponents.DotNetBar.TabItem()
        Me.gboxRedactColor = New System.Windows.Forms.GroupBox()
        Me.rbRedactHilite = New System.Windows.Forms.RadioButton()
        Me.rbRedactWhite = New System.Windows.Forms.RadioButton()
        Me.rbRedactBlack = New System.Windows.Forms.RadioButton()
        Me.RibbonBarPrivacyViewer = New DevComponents.DotNetBar.RibbonBar()
        Me.ItemContainer20 = New DevComponents.DotNetBar.ItemContainer()
        Me.btnPrivacyZIn = New DevComponents.DotNetBar.ButtonItem()
        Me.btnPrivacyZout1 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnPrivacyZoomExtents = New DevComponents.DotNetBar.ButtonItem()
        Me.btnPrivacyZWin = New DevComponents.DotNetBar.ButtonItem()
        Me.btnPrivacyRotate = New DevComponents.DotNetBar.ButtonItem()
        Me.btnPrivacyPan = New DevComponents.DotNetBar.ButtonItem()
        Me.btnPrivacyPrevious = New DevComponents.DotNetBar.ButtonItem()
        Me.btnPrivacyPage = New DevComponents.DotNetBar.ButtonItem()
        Me.btnPrivacyNext = New DevComponents.DotNetBar.ButtonItem()
        Me.chkSavetoPDFA = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkSearchablePDF = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.lblConfirmUserPwd = New DevComponents.DotNetBar.LabelX()
        Me.lblConfirmPwd = New DevComponents.DotNetBar.LabelX()
        Me.lblUser = New DevComponents.DotNetBar.LabelX()
        Me.lblOwner = New DevComponents.DotNetBar.LabelX()
        Me.txtUser2 = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.txtUser1 = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.chkEncrypt = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.txtOwner1 = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.txtOwner2 = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.chkDisablePrint = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkDisableModify = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkDisableCopy = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.ItemContainer23 = New DevComponents.DotNetBar.ItemContainer()
        Me.btnAnnotateTreeIn = New DevComponents.DotNetBar.ButtonItem()
        Me.btnAnnotateTreeout = New DevComponents.DotNetBar.ButtonItem()
        Me.ItemContainer22 = New DevComponents.DotNetBar.ItemContainer()
        Me.btnPagesTreeIn = New DevComponents.DotNetBar.ButtonItem()
        Me.btnPagesTreeOut = New DevComponents.DotNetBar.ButtonItem()
        Me.StatusStrip2 = New System.Windows.Forms.StatusStrip()
        Me.tsDocument = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsIndexProfile = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tsDBIndex = New System.Windows.Forms.ToolStripStatusLabel()
        Me.btnCloseDocStructureFlyout = New DevComponents.DotNetBar.ButtonX()
        Me.ButtonItem10 = New DevComponents.DotNetBar.ButtonItem()
        Me.ButtonItem11 = New DevComponents.DotNetBar.ButtonItem()
        Me.ButtonItem14 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnWhiteoutSketch = New DevComponents.DotNetBar.ButtonItem()
        Me.ButtonItem15 = New DevComponents.DotNetBar.ButtonItem()
        Me.ButtonItem17 = New DevComponents.DotNetBar.ButtonItem()
        Me.ButtonItem20 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnBlackoutRect = New DevComponents.DotNetBar.ButtonItem()
        Me.btnMergeAnnotation = New DevComponents.DotNetBar.ButtonItem()
        Me.ButtonItem22 = New DevComponents.DotNetBar.ButtonItem()
        Me.ButtonItem23 = New DevComponents.DotNetBar.ButtonItem()
        Me.tsFileName = New System.Windows.Forms.ToolStripStatusLabel()
        Me.RibbonPanelSplit = New DevComponents.DotNetBar.RibbonPanel()
        Me.RibbonBarSplitDisplay = New DevComponents.DotNetBar.RibbonBar()
        Me.RibbonTabSplit = New DevComponents.DotNetBar.RibbonTabItem()
        Me.TabControlPanel17 = New DevComponents.DotNetBar.TabControlPanel()
        Me.TreeGXSplit = New DevComponents.Tree.TreeGX()
        Me.Node5 = New DevComponents.Tree.Node()
        Me.Node7 = New DevComponents.Tree.Node()
        Me.NodeConnector11 = New DevComponents.Tree.NodeConnector()
        Me.ElementStyle6 = New DevComponents.Tree.ElementStyle()
        Me.NodeConnector12 = New DevComponents.Tree.NodeConnector()
        Me.NodeConnector13 = New DevComponents.Tree.NodeConnector()
        Me.ElementStyle7 = New DevComponents.Tree.ElementStyle()
        Me.ElementStyle15 = New DevComponents.Tree.ElementStyle()
        Me.ElementStyle16 = New DevComponents.Tree.ElementStyle()
        Me.ElementStyle17 = New DevComponents.Tree.ElementStyle()
        Me.ElementStyle18 = New DevComponents.Tree.ElementStyle()
        Me.ElementStyle19 = New DevComponents.Tree.ElementStyle()
        Me.TabItemSplit = New DevComponents.DotNetBar.TabItem()
        Me.ItemContainer17 = New DevComponents.DotNetBar.ItemContainer()
        Me.btnZoomSplits = New DevComponents.DotNetBar.ButtonItem()
        Me.btnZoomOutSplits = New DevComponents.DotNetBar.ButtonItem()
        Me.btnProcessSplits = New DevComponents.DotNetBar.ButtonItem()
        Me.btnSaveSplits = New DevComponents.DotNetBar.ButtonItem()
        Me.btnAddSeparator2 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnSendSplitstoCloudAI = New DevComponents.DotNetBar.ButtonItem()
        Me.TabControlPanel18 = New DevComponents.DotNetBar.TabControlPanel()
        Me.lvCloudStorage = New System.Windows.Forms.ListView()
        Me.ColumnHeader15 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader16 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader17 = New System.Windows.Forms.ColumnHeader()
        Me.ColumnHeader18 = New System.Windows.Forms.ColumnHeader()
        Me.Panel6 = New System.Windows.Forms.Panel()
        Me.btnCloudAdd = New DevComponents.DotNetBar.ButtonX()
        Me.btnCloudDelete = New DevComponents.DotNetBar.ButtonX()
        Me.btnCloudEdit = New DevComponents.DotNetBar.ButtonX()
        Me.lblCloudStorage = New System.Windows.Forms.Label()
        Me.TabItemCloudStorage = New DevComponents.DotNetBar.TabItem()
        Me.btnImportCloud = New DevComponents.DotNetBar.ButtonItem()
        Me.ColumnHeader19 = New System.Windows.Forms.ColumnHeader()
        Me.btnSaveToCloud = New DevComponents.DotNetBar.ButtonItem()
        Me.RibbonPanel2 = New DevComponents.DotNetBar.RibbonPanel()
        Me.RibbonBar1 = New DevComponents.DotNetBar.RibbonBar()
        Me.ItemContainer24 = New DevComponents.DotNetBar.ItemContainer()
        Me.btnZoomSearchIn2 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnZoomSearchOut2 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnNavigationAdvSearch2 = New DevComponents.DotNetBar.ButtonItem()
        Me.RibbonTabSearch = New DevComponents.DotNetBar.RibbonTabItem()
        Me.TabControlPanel20 = New DevComponents.DotNetBar.TabControlPanel()
        Me.TabControlNavigation = New DevComponents.DotNetBar.TabControl()
        Me.TabControlPanel33 = New DevComponents.DotNetBar.TabControlPanel()
        Me.AdvTreeNavigation = New DevComponents.AdvTree.AdvTree()
        Me.ColumnHeader20 = New DevComponents.AdvTree.ColumnHeader()
        Me.ColumnHeader21 = New DevComponents.AdvTree.ColumnHeader()
        Me.ColumnHeader22 = New DevComponents.AdvTree.ColumnHeader()
        Me.ColumnHeader23 = New DevComponents.AdvTree.ColumnHeader()
        Me.NodeNavigation = New DevComponents.AdvTree.Node()
        Me.NodeConnector26 = New DevComponents.AdvTree.NodeConnector()
        Me.ElementStyle48 = New DevComponents.DotNetBar.ElementStyle()
        Me.TabItemNavigation = New DevComponents.DotNetBar.TabItem()
        Me.TabControlPanel21 = New DevComponents.DotNetBar.TabControlPanel()
        Me.TreeGXSearch = New DevComponents.Tree.TreeGX()
        Me.Node27 = New DevComponents.Tree.Node()
        Me.NodeConnector1 = New DevComponents.Tree.NodeConnector()
        Me.ElementStyle1 = New DevComponents.Tree.ElementStyle()
        Me.NodeConnector2 = New DevComponents.Tree.NodeConnector()
        Me.TabItemSearchResults = New DevComponents.DotNetBar.TabItem()
        Me.TabItemSearch = New DevComponents.DotNetBar.TabItem()
        Me.lblSearchTitle = New DevComponents.DotNetBar.LabelX()
        Me.btnSearchShow = New DevComponents.DotNetBar.ButtonItem()
        Me.rbIndexDITC = New System.Windows.Forms.RadioButton()
        Me.btnIndexDoc2 = New DevComponents.DotNetBar.ButtonItem()
        Me.TabControlPanel26 = New DevComponents.DotNetBar.TabControlPanel()
        Me.TreeGXIndexing = New DevComponents.Tree.TreeGX()
        Me.Node28 = New DevComponents.Tree.Node()
        Me.NodeConnector14 = New DevComponents.Tree.NodeConnector()
        Me.ElementStyle2 = New DevComponents.Tree.ElementStyle()
        Me.NodeConnector15 = New DevComponents.Tree.NodeConnector()
        Me.NodeConnector16 = New DevComponents.Tree.NodeConnector()
        Me.ElementStyle21 = New DevComponents.Tree.ElementStyle()
        Me.ElementStyle22 = New DevComponents.Tree.ElementStyle()
        Me.ElementStyle23 = New DevComponents.Tree.ElementStyle()
        Me.ElementStyle24 = New DevComponents.Tree.ElementStyle()
        Me.ElementStyle25 = New DevComponents.Tree.ElementStyle()
        Me.ElementStyle26 = New DevComponents.Tree.ElementStyle()
        Me.TabItemIndex = New DevComponents.DotNetBar.TabItem()
        Me.RibbonPanel6 = New DevComponents.DotNetBar.RibbonPanel()
        Me.RibbonBarIndexing = New DevComponents.DotNetBar.RibbonBar()
        Me.ItemContainer25 = New DevComponents.DotNetBar.ItemContainer()
        Me.btnZoomIndexIn = New DevComponents.DotNetBar.ButtonItem()
        Me.btnZoomIndexOut = New DevComponents.DotNetBar.ButtonItem()
        Me.LabelItem3 = New DevComponents.DotNetBar.LabelItem()
        Me.RibbonTabIndex = New DevComponents.DotNetBar.RibbonTabItem()
        Me.RibbonPanel7 = New DevComponents.DotNetBar.RibbonPanel()
        Me.RibbonPanel8 = New DevComponents.DotNetBar.RibbonPanel()
        Me.RibbonBar10 = New DevComponents.DotNetBar.RibbonBar()
        Me.ItemContainer26 = New DevComponents.DotNetBar.ItemContainer()
        Me.ButtonItem25 = New DevComponents.DotNetBar.ButtonItem()
        Me.ButtonItem26 = New DevComponents.DotNetBar.ButtonItem()
        Me.LabelItem5 = New DevComponents.DotNetBar.LabelItem()
        Me.btnAICloudUpload = New DevComponents.DotNetBar.ButtonItem()
        Me.btnAIWorkflows2 = New DevComponents.DotNetBar.ButtonItem()
        Me.RibbonTabAICloud = New DevComponents.DotNetBar.RibbonTabItem()
        Me.RibbonBarDB = New DevComponents.DotNetBar.RibbonBar()
        Me.cmbSearchDB2 = New DevComponents.DotNetBar.ComboBoxItem()
        Me.LabelX10 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX16 = New DevComponents.DotNetBar.LabelX()
        Me.numSearchSize = New System.Windows.Forms.NumericUpDown()
        Me.Node31 = New DevComponents.Tree.Node()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.lblSearchFilters = New DevComponents.DotNetBar.LabelX()
        Me.cmbSearchFilters2 = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.CMBSearchFilters = New DevComponents.DotNetBar.ComboBoxItem()
        Me.ComboBoxItem1 = New DevComponents.DotNetBar.ComboBoxItem()
        Me.gboxSearchFilters = New System.Windows.Forms.GroupBox()
        Me.btnSearchFilterAdd = New DevComponents.DotNetBar.ButtonX()
        Me.btnSearchFilterEdit = New DevComponents.DotNetBar.ButtonX()
        Me.RibbonBar9 = New DevComponents.DotNetBar.RibbonBar()
        Me.cmbIndexDatabases = New DevComponents.DotNetBar.ComboBoxItem()
        Me.btnPatternApprove = New DevComponents.DotNetBar.ButtonX()
        Me.btnPatternSearch = New DevComponents.DotNetBar.ButtonX()
        Me.RibbonBarIndex = New DevComponents.DotNetBar.RibbonBar()
        Me.btnSearchEdit = New DevComponents.DotNetBar.ButtonItem()
        Me.btnSearchUpdate = New DevComponents.DotNetBar.ButtonItem()
        Me.btnClearSearch2 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnIndexingSearch1 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnSearchFilterDelete = New DevComponents.DotNetBar.ButtonX()
        Me.btnSearchResults = New DevComponents.DotNetBar.ButtonItem()
        Me.btnIndexDocument2 = New DevComponents.DotNetBar.ButtonItem()
        Me.lblIndexDBName = New DevComponents.DotNetBar.LabelItem()
        Me.ColumnPosition = New System.Windows.Forms.ColumnHeader()
        Me.btnFileSaveAs = New DevComponents.DotNetBar.ButtonItem()
        Me.btnPrivacyRedactRect = New DevComponents.DotNetBar.ButtonItem()
        Me.btnPrivacyMergeAnnotation = New DevComponents.DotNetBar.ButtonItem()
        Me.btnPrivacyDeleteAnnotation = New DevComponents.DotNetBar.ButtonItem()
        Me.btnPrivacyDrawWhiteout = New DevComponents.DotNetBar.ButtonItem()
        Me.btnPrivacyExport = New DevComponents.DotNetBar.ButtonItem()
        Me.ButtonItem18 = New DevComponents.DotNetBar.ButtonItem()
        Me.tsProgressBar = New System.Windows.Forms.ToolStripProgressBar()
        Me.RibbonPrivacy = New DevComponents.DotNetBar.RibbonBar()
        Me.btnQCPrivacyDrawWhiteout = New DevComponents.DotNetBar.ButtonItem()
        Me.btnQCRedactRect = New DevComponents.DotNetBar.ButtonItem()
        Me.btnQCMergeAnnotations = New DevComponents.DotNetBar.ButtonItem()
        Me.btnQCDeleteAnnotation = New DevComponents.DotNetBar.ButtonItem()
        Me.ButtonItem21 = New DevComponents.DotNetBar.ButtonItem()
        Me.ButtonItem24 = New DevComponents.DotNetBar.ButtonItem()
        Me.ButtonItem27 = New DevComponents.DotNetBar.ButtonItem()
        Me.ButtonItem28 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnQCRelease = New DevComponents.DotNetBar.ButtonItem()
        Me.txtPrivacyReason = New System.Windows.Forms.TextBox()
        Me.ControlContainerItem4 = New DevComponents.DotNetBar.ControlContainerItem()
        Me.btnPrivacyHome = New DevComponents.DotNetBar.ButtonItem()
        Me.btnFilePagesShow = New DevComponents.DotNetBar.ButtonItem()
        Me.btnQCHome = New DevComponents.DotNetBar.ButtonItem()
        Me.btnSettingsHome = New DevComponents.DotNetBar.ButtonItem()
        Me.btnAnnotationsHome = New DevComponents.DotNetBar.ButtonItem()
        Me.btnQCBlackoutWord = New DevComponents.DotNetBar.ButtonItem()
        Me.btnPrivacyBlackoutWord = New DevComponents.DotNetBar.ButtonItem()
        Me.ItemContainer14 = New DevComponents.DotNetBar.ItemContainer()
        Me.btnQCReload = New DevComponents.DotNetBar.ButtonItem()
        Me.lblQCTools = New DevComponents.DotNetBar.LabelItem()
        Me.btnQCExit = New DevComponents.DotNetBar.ButtonItem()
        Me.ButtonItem19 = New DevComponents.DotNetBar.ButtonItem()
        Me.ButtonItem29 = New DevComponents.DotNetBar.ButtonItem()
        Me.btnFileStartQA = New DevComponents.DotNetBar.ButtonItem()
        Me.RibbonBarQC2 = New DevComponents.DotNetBar.RibbonBar()
        Me.btnPrivacyRelease = New DevComponents.DotNetBar.ButtonItem()
        Me.btnPrivacyReload = New DevComponents.DotNetBar.ButtonItem()
        Me.lblprivacytools = New DevComponents.DotNetBar.LabelItem()
        Me.RibbonBarQualityViewer = New DevComponents.DotNetBar.RibbonBar()
        Me.ItemContainer16 = New DevComponents.DotNetBar.ItemContainer()
        Me.btnQualityZin = New DevComponents.DotNetBar.ButtonItem()
        Me.btnQualityZOut = New DevComponents.DotNetBar.ButtonItem()
        Me.btnQualityZExtents = New DevComponents.DotNetBar.ButtonItem()
        Me.btnQualityZWin = New DevComponents.DotNetBar.ButtonItem()
        Me.btnQualityRotate = New DevComponents.DotNetBar.ButtonItem()
        Me.btnQualityPan = New DevComponents.DotNetBar.ButtonItem()
        Me.btnQUalityPrevious = New DevComponents.DotNetBar.ButtonItem()
        Me.btnQualityPage = New DevComponents.DotNetBar.ButtonItem()
        Me.btnQualityNext = New DevComponents.DotNetBar.ButtonItem()
        Me.btnQCDashboard = New DevComponents.DotNetBar.ButtonItem()
        Me.DataGridAudit = New DevComponents.DotNetBar.Controls.DataGridViewX()
        Me.btnQCViewer = New DevComponents.DotNetBar.ButtonItem()
        Me.RibbonPanel3 = New DevComponents.DotNetBar.RibbonPanel()
        Me.RibbonTabItemExit = New DevComponents.DotNetBar.RibbonTabItem()
        Me.btnWorkflowClearReleases = New DevComponents.DotNetBar.ButtonX()
        Me.Node1 = New DevComponents.AdvTree.Node()
        Me.chkOCRAdaptive = New CheckBox()
        Me.lblField3Confidence = New DevComponents.DotNetBar.LabelX()
        Me.lblField2Confidence = New DevComponents.DotNetBar.LabelX()
        Me.lblField1Confidence = New DevComponents.DotNetBar.LabelX()
        Me.btnDocTypePrevious = New DevComponents.DotNetBar.ButtonItem()
        Me.btnDocTypeNext = New DevComponents.DotNetBar.ButtonItem()
        Me.LabelX44 = New DevComponents.DotNetBar.LabelX()
        Me.txtIndexFileNaming = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.btnDocTypePage = New DevComponents.DotNetBar.ButtonItem()
        Me.gboxBookmarks = New GroupBox()
        Me.Label12 = New Label()
        Me.txtBookmarkLayout = New TextBox()
        Me.treeGXResults = New DevComponents.Tree.TreeGX()
        Me.Node29 = New DevComponents.Tree.Node()
        Me.NodeConnector25 = New DevComponents.Tree.NodeConnector()
        Me.ElementStyle47 = New DevComponents.Tree.ElementStyle()
        Me.NodeConnector24 = New DevComponents.Tree.NodeConnector()
        Me.lblSearchNavigation = New DevComponents.DotNetBar.LabelItem()
        Me.btnSHarePointTest = New DevComponents.DotNetBar.ButtonX()
        Me.gboxQCReason = New System.Windows.Forms.GroupBox()
        Me.txtQCReason = New System.Windows.Forms.TextBox()
        Me.chkSettingsSplitOnBookmarks = New System.Windows.Forms.CheckBox()
        Me.TabControlPanel35 = New DevComponents.DotNetBar.TabControlPanel()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.scSettingsEnhance = New System.Windows.Forms.SplitContainer()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.lblDespeckeKernel = New DevComponents.DotNetBar.LabelX()
        Me.intSettingsSmoothingKernel = New DevComponents.Editors.IntegerInput()
        Me.intSettingsBlankPageRatio = New DevComponents.Editors.IntegerInput()
        Me.lblSettingsSensitivity = New DevComponents.DotNetBar.LabelX()
        Me.sldSettingsSensitivity = New DevComponents.DotNetBar.Controls.Slider()
        Me.lblSettingsThreshold = New DevComponents.DotNetBar.LabelX()
        Me.sldSettingsThreshold = New DevComponents.DotNetBar.Controls.Slider()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.chkSettingsDespeckle = New System.Windows.Forms.CheckBox()
        Me.sldSettingsDespeckleStrength = New DevComponents.DotNetBar.Controls.Slider()
        Me.chkSettingsRemoveBlankPages = New System.Windows.Forms.CheckBox()
        Me.chkSettingsAutoRotate = New System.Windows.Forms.CheckBox()
        Me.chkSettingsDeskew = New System.Windows.Forms.CheckBox()
        Me.TabItemEnhance = New DevComponents.DotNetBar.TabItem()
        Me.lblDespeckleKernel = New DevComponents.DotNetBar.LabelX()
        Me.LabelX47 = New DevComponents.DotNetBar.LabelX()
        Me.chkPerformAdaptiveCleanup = New System.Windows.Forms.CheckBox()
        Me.chkPerformDynamicBinarization = New System.Windows.Forms.CheckBox()
        Me.chkSettingsSimpleThresholding = New System.Windows.Forms.CheckBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtSeparatorScript = New System.Windows.Forms.TextBox()
        Me.gboxBarcodeStamping = New System.Windows.Forms.GroupBox()
        Me.chkSettingsStampFiles = New System.Windows.Forms.CheckBox()
        Me.LabelX7 = New DevComponents.DotNetBar.LabelX()
        Me.scEnhance = New System.Windows.Forms.SplitContainer()
        Me.GdViewerEnhanceBefore = New GdPicture14.GdViewer()
        Me.panelOCR = New Panel()
        Me.grpZoneOCR = New GroupBox()
        Me.rbOCRTopThird = New RadioButton()
        Me.rbOCRTopCenter = New RadioButton()
        Me.rbOCRAllZones = New RadioButton()
        Me.rbOCRTopRight = New RadioButton()
        Me.rbOCRTopLeft = New RadioButton()
        Me.GroupBox22 = New GroupBox()
        Me.rbOCRFast = New RadioButton()
        Me.rbOCRAccurate = New RadioButton()
        Me.GroupBox19 = New GroupBox()
        Me.chkThreaded = New CheckBox()
        Me.rbOCRUseGoogle = New RadioButton()
        Me.rbOCRUseLanmeRix = New RadioButton()
        Me.GroupBox20 = New GroupBox()
        Me.chkOCRRemGarbage = New CheckBox()
        Me.chkOCRRemoveUnderlines = New CheckBox()
        Me.chkOCRAutoRotate = New CheckBox()
        Me.chkOCRInvert = New CheckBox()
        Me.Label22 = New Label()
        Me.chkOCRisOthers = New CheckBox()
        Me.Label23 = New Label()
        Me.chkOCRisNumeric = New CheckBox()
        Me.txtOCRSpecialCharacters = New TextBox()
        Me.chkOCRisLower = New CheckBox()
        Me.chkOCRisUpper = New CheckBox()
        Me.chkOCRZoneRemoveSpaces = New CheckBox()
        Me.chkOCRDespeckle = New CheckBox()
        Me.chkOCRZoneRemoveLines = New CheckBox()
        Me.chkOCRThickenCharacters = New CheckBox()
        Me.TabSettingsOCR = New DevComponents.DotNetBar.TabItem()
        Me.Label53 = New Label()
        Me.IntCOnfidence = New DevComponents.Editors.IntegerInput()
        Me.TabControlPanel15 = New DevComponents.DotNetBar.TabControlPanel()
        Me.panelEmailSettings = New Panel()
        Me.GroupBoxgMail = New GroupBox()
        Me.btnTestEmail = New DevComponents.DotNetBar.ButtonX()
        Me.lblpvPassword = New Label()
        Me.txtEmailPassword = New TextBox()
        Me.lblpvUserName = New Label()
        Me.txtEmailUser = New TextBox()
        Me.lblPVServer = New Label()
        Me.txtEmailServer = New TextBox()
        Me.GroupBox10 = New GroupBox()
        Me.radioOthers = New RadioButton()
        Me.radioOutlook = New RadioButton()
        Me.TabSettingsEmail = New DevComponents.DotNetBar.TabItem()
        Me.radioSendGrid = New RadioButton()
        Me.ControlContainerItem1 = New DevComponents.DotNetBar.ControlContainerItem()
        Me.TabControlLeftPanel = New DevComponents.DotNetBar.TabControl()
        Me.TabControlPanel6 = New DevComponents.DotNetBar.TabControlPanel()
        Me.TabBookmarks = New DevComponents.DotNetBar.TabItem()
        Me.OpenFileDialog1 = New OpenFileDialog()
        Me.FlyoutMain = New DevComponents.DotNetBar.Controls.Flyout()
        Me.SaveFileDialog1 = New SaveFileDialog()
        Me.FlyoutPages = New DevComponents.DotNetBar.Controls.Flyout()
        Me.tabMain = New DevComponents.DotNetBar.TabControl()
        Me.tabControlPanel1 = New DevComponents.DotNetBar.TabControlPanel()
        Me.tabItemAuditor = New DevComponents.DotNetBar.TabItem()
        Me.ContextMenuBar1 = New DevComponents.DotNetBar.ContextMenuBar()
        Me.rbOCRUseDocuFi = New System.Windows.Forms.RadioButton()
        Dim flp1 As New FlowLayoutPanel()
        Dim flp2 As New FlowLayoutPanel()
        Dim flp3 As New FlowLayoutPanel()
        Dim flp4 As New FlowLayoutPanel()
        Dim flp5 As New FlowLayoutPanel()
        Dim flp6 As New FlowLayoutPanel()
        Dim flp7 As New FlowLayoutPanel()
        Dim flp8 As New FlowLayoutPanel()
        Dim flp9 As New FlowLayoutPanel()
        Dim flp10 As New FlowLayoutPanel()
        Dim flp11 As New FlowLayoutPanel()
        Dim flp12 As New FlowLayoutPanel()
        Dim flp13 As New FlowLayoutPanel()
        Dim flp14 As New FlowLayoutPanel()
        Dim flp15 As New FlowLayoutPanel()
        Dim flp16 As New FlowLayoutPanel()
        Dim flp17 As New FlowLayoutPanel()
        Dim flp18 As New FlowLayoutPanel()
        Dim flp19 As New FlowLayoutPanel()
        Dim flp20 As New FlowLayoutPanel()
        Dim flp21 As New FlowLayoutPanel()
        Dim flp22 As New FlowLayoutPanel()
        Dim flp23 As New FlowLayoutPanel()
        Dim flp24 As New FlowLayoutPanel()
        Dim flp25 As New FlowLayoutPanel()
        Dim flp26 As New FlowLayoutPanel()
        Dim flp27 As New FlowLayoutPanel()
        Dim flp28 As New FlowLayoutPanel()
        Dim flp29 As New FlowLayoutPanel()
        Dim flp30 As New FlowLayoutPanel()
        Dim flp31 As New FlowLayoutPanel()
        Dim flp32 As New FlowLayoutPanel()
        Dim flp33 As New FlowLayoutPanel()
        Dim flp34 As New FlowLayoutPanel()
        Dim flp35 As New FlowLayoutPanel()
        Dim flp36 As New FlowLayoutPanel()
        Dim flp37 As New FlowLayoutPanel()
        Dim flp38 As New FlowLayoutPanel()
        Dim flp39 As New FlowLayoutPanel()
        Dim flp40 As New FlowLayoutPanel()
        Dim flp41 As New FlowLayoutPanel()
        Dim flp42 As New FlowLayoutPanel()
        Dim flp43 As New FlowLayoutPanel()
        Dim flp44 As New FlowLayoutPanel()
        Dim flp45 As New FlowLayoutPanel()
        Dim flp46 As New FlowLayoutPanel()
        Dim flp47 As New FlowLayoutPanel()
        Dim flp48 As New FlowLayoutPanel()
        Dim flp49 As New FlowLayoutPanel()
        Dim flp50 As New FlowLayoutPanel()
        Dim flp51 As New FlowLayoutPanel()
        Dim flp52 As New FlowLayoutPanel()
        Dim flp53 As New FlowLayoutPanel()
        Dim flp54 As New FlowLayoutPanel()
        Dim flp55 As New FlowLayoutPanel()
        Dim flp56 As New FlowLayoutPanel()
        Dim flp57 As New FlowLayoutPanel()
        Dim flp58 As New FlowLayoutPanel()
        Dim flp59 As New FlowLayoutPanel()
        Dim flp60 As New FlowLayoutPanel()
        Dim flp61 As New FlowLayoutPanel()
        Dim flp62 As New FlowLayoutPanel()
        Dim flp63 As New FlowLayoutPanel()
        Dim flp64 As New FlowLayoutPanel()
        Dim flp65 As New FlowLayoutPanel()
        Dim flp66 As New FlowLayoutPanel()
        Dim flp67 As New FlowLayoutPanel()
        Dim flp68 As New FlowLayoutPanel()
        Dim flp69 As New FlowLayoutPanel()
        Dim flp70 As New FlowLayoutPanel()
        Dim flp71 As New FlowLayoutPanel()
        Dim flp72 As New FlowLayoutPanel()
        Dim flp73 As New FlowLayoutPanel()
        Dim flp74 As New FlowLayoutPanel()
        Dim flp75 As New FlowLayoutPanel()
        Dim flp76 As New FlowLayoutPanel()
        Dim flp77 As New FlowLayoutPanel()
        Dim flp78 As New FlowLayoutPanel()
        Dim flp79 As New FlowLayoutPanel()
        Dim flp80 As New FlowLayoutPanel()
        Dim flp81 As New FlowLayoutPanel()
        Dim flp82 As New FlowLayoutPanel()
        Dim flp83 As New FlowLayoutPanel()
        Dim flp84 As New FlowLayoutPanel()
        Dim flp85 As New FlowLayoutPanel()
        Dim flp86 As New FlowLayoutPanel()
        Dim flp87 As New FlowLayoutPanel()
        Dim flp88 As New FlowLayoutPanel()
        Dim flp89 As New FlowLayoutPanel()
        Dim flp90 As New FlowLayoutPanel()
        Dim flp91 As New FlowLayoutPanel()
        Dim flp92 As New FlowLayoutPanel()
        Dim flp93 As New FlowLayoutPanel()
        Dim flp94 As New FlowLayoutPanel()
        Dim flp95 As New FlowLayoutPanel()
        Dim flp96 As New FlowLayoutPanel()
        Dim flp97 As New FlowLayoutPanel()
        Dim flp98 As New FlowLayoutPanel()
        Dim flp99 As New FlowLayoutPanel()
        Dim flp100 As New FlowLayoutPanel()
        Dim flp101 As New FlowLayoutPanel()
        Dim flp102 As New FlowLayoutPanel()
        Dim flp103 As New FlowLayoutPanel()
        Dim flp104 As New FlowLayoutPanel()
        Dim flp105 As New FlowLayoutPanel()
        Dim flp106 As New FlowLayoutPanel()
        Dim flp107 As New FlowLayoutPanel()
        Me.gboxWatermarks.SuspendLayout()
        Me.gboxSecurity.SuspendLayout()
        Me.PanelStructureNode.SuspendLayout()
        Me.exPanelSizing.SuspendLayout()
        Me.TabControlPanel2.SuspendLayout()
        Me.PanelSplitting.SuspendLayout()
        Me.BarcodeOrder.SuspendLayout()
        Me.GroupBox14.SuspendLayout()
        Me.grp2DBarcodes.SuspendLayout()
        Me.GroupLinearBarcodes.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.scSettingsMain.SuspendLayout()
        Me.TabControlPanel8.SuspendLayout()
        Me.TabControlPanel14.SuspendLayout()
        Me.gBoxBarcodes.SuspendLayout()
        Me.PanelIO.SuspendLayout()
        Me.gBoxInbox.SuspendLayout()
        Me.GroupBoxgMail.SuspendLayout()
        Me.TabControlPanel19.SuspendLayout()
        Me.gboxIDentitySettings.SuspendLayout()
        Me.gboxMisc.SuspendLayout()
        Me.gboxPrivAuditor.SuspendLayout()
        Me.scAuditor.SuspendLayout()
        Me.tabControlPanel1.SuspendLayout()
        Me.SuperTabControlPanel1.SuspendLayout()
        Me.Panel8.SuspendLayout()
        Me.Panel10.SuspendLayout()
        Me.gBoxTargetDatabase.SuspendLayout()
        Me.grpPrivacyPattern.SuspendLayout()
        Me.scAuditRight.SuspendLayout()
        Me.TabControlPanel22.SuspendLayout()
        Me.scTrainingSet.SuspendLayout()
        Me.GroupBox8.SuspendLayout()
        Me.TabControlPanel23.SuspendLayout()
        Me.PanelMining.SuspendLayout()
        Me.GroupBox12.SuspendLayout()
        Me.panelWOrkflowDocuments.SuspendLayout()
        Me.PanelWorkflowStatus.SuspendLayout()
        Me.gboxScanning.SuspendLayout()
        Me.TabControlPanel24.SuspendLayout()
        Me.GroupBoxTargetDatabase.SuspendLayout()
        Me.gboxTargetSQL.SuspendLayout()
        Me.gboxTargetAccess.SuspendLayout()
        Me.grpIndexData.SuspendLayout()
        Me.scIndexing2.SuspendLayout()
        Me.TabControlPanel25.SuspendLayout()
        Me.GroupIndexFile.SuspendLayout()
        Me.PanelIndexFile.SuspendLayout()
        Me.gboxDatabases.SuspendLayout()
        Me.gboxPrivacy.SuspendLayout()
        Me.gboxExtraction.SuspendLayout()
        Me.PanelIndexing.SuspendLayout()
        Me.gboxDocAssembly.SuspendLayout()
        Me.gboxFutures.SuspendLayout()
        Me.scDTBottom.SuspendLayout()
        Me.PanelPrivacy.SuspendLayout()
        Me.scMiningRight.SuspendLayout()
        Me.gboxBarcodeResults.SuspendLayout()
        Me.SuperTabControlPanel2.SuspendLayout()
        Me.gboxProcesses.SuspendLayout()
        Me.gboxIndexPath.SuspendLayout()
        Me.gboxSearchFilters.SuspendLayout()
        Me.TabControlPanel30.SuspendLayout()
        Me.TabControlPanel11.SuspendLayout()
        Me.TabControlPanel32.SuspendLayout()
        Me.TabControlPanel34.SuspendLayout()
        Me.gboxOCRTest.SuspendLayout()
        Me.GroupBox20.SuspendLayout()
        Me.scEnhance.SuspendLayout()
        Me.gboxBarcodeStamping.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.TabControlPanel36.SuspendLayout()
        Me.PanelFolders.SuspendLayout()
        Me.exPanelNaming.SuspendLayout()
        Me.gboxFolder.SuspendLayout()
        Me.gboxFileName.SuspendLayout()
        Me.exPanelProcess.SuspendLayout()
        Me.GBoxSplitting.SuspendLayout()
        Me.gboxWorkflows.SuspendLayout()
        Me.gBoxOutput.SuspendLayout()
        Me.GroupBox11.SuspendLayout()
        Me.gboxPrivacyWorkflow.SuspendLayout()
        Me.RibbonPanel4.SuspendLayout()
        Me.RibbonPanel5.SuspendLayout()
        Me.RibbonPanelQuality.SuspendLayout()
        Me.gBoxCurrentUser.SuspendLayout()
        Me.RibbonPanelHelp.SuspendLayout()
        Me.TabControlPanel7.SuspendLayout()
        Me.TabControlPanel3.SuspendLayout()
        Me.RibbonPanelPattern.SuspendLayout()
        Me.RibbonPanelBookmarks.SuspendLayout()
        Me.RibbonPanel6.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        Me.exPanelTraining.SuspendLayout()
        Me.ExPanelNotifications.SuspendLayout()
        Me.TabControlPanelWatch.SuspendLayout()
        Me.scHome.SuspendLayout()
        Me.RibbonPanelFile.SuspendLayout()
        Me.TabControlPanel4.SuspendLayout()
        Me.PanelBlackout.SuspendLayout()
        Me.PanelFormField.SuspendLayout()
        Me.panelNLPPage.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.TabControlPanel13.SuspendLayout()
        Me.gboxSelectedDoc.SuspendLayout()
        Me.TabControlPanel5.SuspendLayout()
        Me.panelProgress.SuspendLayout()
        Me.panelNLPPages.SuspendLayout()
        Me.scMain.SuspendLayout()
        Me.TabControlPanel10.SuspendLayout()
        Me.RibbonPanelAnnotations.SuspendLayout()
        Me.TabControlPanel16.SuspendLayout()
        Me.RibbonPanel1.SuspendLayout()
        Me.TabControlPanel12.SuspendLayout()
        Me.exPanelRedactPattern.SuspendLayout()
        Me.GroupBox9.SuspendLayout()
        Me.GroupBox13.SuspendLayout()
        Me.gboxRedactColor.SuspendLayout()
        Me.gboxSave.SuspendLayout()
        Me.gBoxDRM.SuspendLayout()
        Me.RibbonPanelSplit.SuspendLayout()
        Me.TabControlPanel17.SuspendLayout()
        Me.TabControlPanel18.SuspendLayout()
        Me.Panel6.SuspendLayout()
        Me.RibbonPanel2.SuspendLayout()
        Me.TabControlPanel20.SuspendLayout()
        Me.TabControlPanel33.SuspendLayout()
        Me.TabControlPanel21.SuspendLayout()
        Me.TabControlPanel26.SuspendLayout()
        Me.RibbonPanel8.SuspendLayout()
        Me.exPanelSearchAudits.SuspendLayout()
        Me.gboxBookmarks.SuspendLayout()
        Me.gboxQCReason.SuspendLayout()
        Me.TabControlPanel35.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.scSettingsEnhance.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.panelOCR.SuspendLayout()
        Me.grpZoneOCR.SuspendLayout()
        Me.GroupBox22.SuspendLayout()
        Me.GroupBox19.SuspendLayout()
        Me.TabControlPanel15.SuspendLayout()
        Me.panelEmailSettings.SuspendLayout()
        Me.GroupBox10.SuspendLayout()
        Me.TabControlPanel6.SuspendLayout()
        Me.SuspendLayout()
        Me.nodeStyle.Name = "nodeStyle"
        Me.FlyoutDocThumb.Content = Me.thumbDocs
        Me.FlyoutDocThumb.TargetControl = Me.ThumbPages2
        Me.thumbDocs.Name = "thumbDocs"
        Me.TabControlPanel11.Name = "TabControlPanel11"
        Me.scSettingsMain.Dock = DockStyle.Fill
        Me.TabControlPanel11.Controls.Add(Me.scSettingsMain)
        Me.TabSettingsRight.Name = "TabSettingsRight"
        Me.TabSettingsRight.Text = "Settings"
        Me.Node8.Name = "Node8"
        Me.Node9.Name = "Node9"
        Me.Node10.Name = "Node10"
        Me.Node11.Name = "Node11"
        Me.Node12.Name = "Node12"
        Me.Node13.Name = "Node13"
        Me.Node14.Name = "Node14"
        Me.Node15.Name = "Node15"
        Me.Node16.Name = "Node16"
        Me.Node17.Name = "Node17"
        Me.Node18.Name = "Node18"
        Me.Node19.Name = "Node19"
        Me.Node20.Name = "Node20"
        Me.Node21.Name = "Node21"
        Me.Node22.Name = "Node22"
        Me.Node23.Name = "Node23"
        Me.Node24.Name = "Node24"
        Me.Node25.Name = "Node25"
        Me.Node26.Name = "Node26"
        Me.tbDynamicStamp.Name = "tbDynamicStamp"
        Me.tbDynamicStamp.Size = New Size(200, 21)
        Me.FlyStructure.Content = Me.PanelStructureNode
        Me.FlyStructure.TargetControl = Me.TreeGXDocs
        Me.lblSettingsENcryptionType.Name = "lblSettingsENcryptionType"
        Me.lblSettingsENcryptionType.Text = "Settings E Ncryption Type"
        Me.lblSettingsENcryptionType.AutoSize = True
        Me.comboPDFEncryption.Name = "comboPDFEncryption"
        Me.comboPDFEncryption.Size = New Size(200, 21)
        Me.comboPDFEncryption.Items.AddRange(New Object() {Me.ComboPDE256AES, Me.ComboPDE128AES, Me.ComboPDF128RC4})
        Me.ComboPDE256AES.Text = "PDE 256 AES"
        Me.ComboPDE128AES.Text = "PDE 128 AES"
        Me.ComboPDF128RC4.Text = "PDF 128 RC 4"
        Me.FlyoutNLP.TargetControl = Me.GdViewer1
        Me.circularProgressItem2.Name = "circularProgressItem2"
        Me.FlyDocsNLP.TargetControl = Me.ThumbPages2
        Me.TabEnhance.Name = "TabEnhance"
        Me.TabEnhance.Text = "Enhance"
        Me.btnItems.Name = "btnItems"
        Me.btnItems.Text = "Items"
        Me.btnItems.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.circularProgressItem2, Me.btnHome2, Me.btnDocAssembly, Me.btnPages2, Me.btnBookmarks2, Me.btnSave, Me.btnPrint1, Me.btnSearch2, Me.btnSettings, Me.btnInfo2, Me.btnClose})
        Me.btnHome2.Name = "btnHome2"
        Me.btnHome2.Text = "Home 2"
        Me.btnDocAssembly.Name = "btnDocAssembly"
        Me.btnDocAssembly.Text = "Doc Assembly"
        Me.btnPages2.Name = "btnPages2"
        Me.btnPages2.Text = "Pages 2"
        Me.btnBookmarks2.Name = "btnBookmarks2"
        Me.btnBookmarks2.Text = "Bookmarks 2"
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Text = "Save"
        Me.btnPrint1.Name = "btnPrint1"
        Me.btnPrint1.Text = "Print 1"
        Me.btnSearch2.Name = "btnSearch2"
        Me.btnSearch2.Text = "Search 2"
        Me.btnSettings.Name = "btnSettings"
        Me.btnSettings.Text = "Settings"
        Me.btnInfo2.Name = "btnInfo2"
        Me.btnInfo2.Text = "Info 2"
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Text = "Close"
        Me.btnDocStructureZoomIn.Name = "btnDocStructureZoomIn"
        Me.btnDocStructureZoomIn.Text = "Doc Structure Zoom In"
        Me.btnDocStructureZoomIn.AutoSize = True
        Me.btnSizing.Name = "btnSizing"
        Me.btnSizing.Text = "Sizing"
        Me.btnSizing.AutoSize = True
        Me.pbInfoLogo.Name = "pbInfoLogo"
        Me.BarcodeOrder.Name = "BarcodeOrder"
        Me.BarcodeOrder.Text = "Barcode Order"
        flp1.Name = "flp1"
        flp1.AutoSize = True
        flp1.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp1.MaximumSize = New Size(720, 0)
        flp1.Location = New Point(3, 18)
        flp1.Controls.Add(Me.optRL)
        flp1.Controls.Add(Me.optLR)
        flp1.Controls.Add(Me.optTB)
        Me.BarcodeOrder.Controls.Add(flp1)
        Me.BarcodeOrder.AutoSize = True
        Me.BarcodeOrder.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.BarcodeOrder.MinimumSize = New Size(160, 40)
        Me.optRL.Name = "optRL"
        Me.optRL.Text = "RL"
        Me.optRL.AutoSize = True
        Me.optLR.Name = "optLR"
        Me.optLR.Text = "LR"
        Me.optLR.AutoSize = True
        Me.optTB.Name = "optTB"
        Me.optTB.Text = "TB"
        Me.optTB.AutoSize = True
        Me.GroupBox14.Name = "GroupBox14"
        flp2.Name = "flp2"
        flp2.AutoSize = True
        flp2.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp2.MaximumSize = New Size(720, 0)
        flp2.Location = New Point(3, 18)
        flp2.Controls.Add(Me.cmbLIneJump)
        flp2.Controls.Add(Me.numReduceNoise)
        flp2.Controls.Add(Me.Label50)
        flp2.Controls.Add(Me.chkUseOversampling)
        flp2.Controls.Add(Me.chkMedianFilter)
        flp2.Controls.Add(Me.Label51)
        flp2.Controls.Add(Me.Label52)
        Me.GroupBox14.Controls.Add(flp2)
        Me.GroupBox14.AutoSize = True
        Me.GroupBox14.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.GroupBox14.MinimumSize = New Size(160, 40)
        Me.cmbLIneJump.Name = "cmbLIneJump"
        Me.numReduceNoise.Name = "numReduceNoise"
        Me.Label50.Name = "Label50"
        Me.Label50.AutoSize = True
        Me.chkUseOversampling.Name = "chkUseOversampling"
        Me.chkUseOversampling.Text = "Use Oversampling"
        Me.chkUseOversampling.AutoSize = True
        Me.chkMedianFilter.Name = "chkMedianFilter"
        Me.chkMedianFilter.Text = "Median Filter"
        Me.chkMedianFilter.AutoSize = True
        Me.Label51.Name = "Label51"
        Me.Label51.AutoSize = True
        Me.Label52.Name = "Label52"
        Me.Label52.AutoSize = True
        Me.grp2DBarcodes.Name = "grp2DBarcodes"
        Me.grp2DBarcodes.Text = "2 D Barcodes"
        flp3.Name = "flp3"
        flp3.AutoSize = True
        flp3.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp3.MaximumSize = New Size(720, 0)
        flp3.Location = New Point(3, 18)
        flp3.Controls.Add(Me.bcQRCodes)
        flp3.Controls.Add(Me.BCPDF417)
        flp3.Controls.Add(Me.BCDataMatrix)
        Me.grp2DBarcodes.Controls.Add(flp3)
        Me.grp2DBarcodes.AutoSize = True
        Me.grp2DBarcodes.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.grp2DBarcodes.MinimumSize = New Size(160, 40)
        Me.bcQRCodes.Name = "bcQRCodes"
        Me.bcQRCodes.Text = "QR Codes"
        Me.bcQRCodes.AutoSize = True
        Me.BCPDF417.Name = "BCPDF417"
        Me.BCPDF417.Text = "PDF 417"
        Me.BCPDF417.AutoSize = True
        Me.BCDataMatrix.Name = "BCDataMatrix"
        Me.BCDataMatrix.Text = "Data Matrix"
        Me.BCDataMatrix.AutoSize = True
        Me.GroupLinearBarcodes.Name = "GroupLinearBarcodes"
        Me.GroupLinearBarcodes.Text = "Group Linear Barcodes"
        flp4.Name = "flp4"
        flp4.AutoSize = True
        flp4.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp4.MaximumSize = New Size(720, 0)
        flp4.Location = New Point(3, 18)
        flp4.Controls.Add(Me.chkExtendedCode39)
        flp4.Controls.Add(Me.chkBarcodeIsNumeric)
        flp4.Controls.Add(Me.chk39NoStartStop)
        flp4.Controls.Add(Me.BCPatch)
        flp4.Controls.Add(Me.BCCodabar)
        flp4.Controls.Add(Me.BC25Int)
        flp4.Controls.Add(Me.BC128)
        flp4.Controls.Add(Me.BC39)
        flp4.Controls.Add(Me.Label44)
        flp4.Controls.Add(Me.BarcodeMaxLength)
        flp4.Controls.Add(Me.lblMinimallength)
        flp4.Controls.Add(Me.BarcodeMinLength)
        flp4.Controls.Add(Me.cmbSKewTolerance)
        Me.GroupLinearBarcodes.Controls.Add(flp4)
        Me.GroupLinearBarcodes.AutoSize = True
        Me.GroupLinearBarcodes.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.GroupLinearBarcodes.MinimumSize = New Size(160, 40)
        Me.chkExtendedCode39.Name = "chkExtendedCode39"
        Me.chkExtendedCode39.Text = "Extended Code 39"
        Me.chkExtendedCode39.AutoSize = True
        Me.chkBarcodeIsNumeric.Name = "chkBarcodeIsNumeric"
        Me.chkBarcodeIsNumeric.Text = "Barcode Is Numeric"
        Me.chkBarcodeIsNumeric.AutoSize = True
        Me.chk39NoStartStop.Name = "chk39NoStartStop"
        Me.chk39NoStartStop.Text = "39 No Start Stop"
        Me.chk39NoStartStop.AutoSize = True
        Me.BCPatch.Name = "BCPatch"
        Me.BCPatch.Text = "Patch"
        Me.BCPatch.AutoSize = True
        Me.BCCodabar.Name = "BCCodabar"
        Me.BCCodabar.Text = "Codabar"
        Me.BCCodabar.AutoSize = True
        Me.BC25Int.Name = "BC25Int"
        Me.BC25Int.Text = "25 Int"
        Me.BC25Int.AutoSize = True
        Me.BC128.Name = "BC128"
        Me.BC128.AutoSize = True
        Me.BC39.Name = "BC39"
        Me.BC39.AutoSize = True
        Me.Label44.Name = "Label44"
        Me.Label44.AutoSize = True
        Me.BarcodeMaxLength.Name = "BarcodeMaxLength"
        Me.lblMinimallength.Name = "lblMinimallength"
        Me.lblMinimallength.Text = "Minimallength"
        Me.lblMinimallength.AutoSize = True
        Me.BarcodeMinLength.Name = "BarcodeMinLength"
        Me.cmbSKewTolerance.Name = "cmbSKewTolerance"
        Me.GroupBox1.Name = "GroupBox1"
        flp5.Name = "flp5"
        flp5.AutoSize = True
        flp5.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp5.MaximumSize = New Size(720, 0)
        flp5.Location = New Point(3, 18)
        flp5.Controls.Add(Me.PictureBox3)
        flp5.Controls.Add(Me.PictureBox4)
        flp5.Controls.Add(Me.PictureBox5)
        flp5.Controls.Add(Me.PictureBox2)
        Me.GroupBox1.Controls.Add(flp5)
        Me.GroupBox1.AutoSize = True
        Me.GroupBox1.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.GroupBox1.MinimumSize = New Size(160, 40)
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox4.Name = "PictureBox4"
        Me.PictureBox5.Name = "PictureBox5"
        Me.PictureBox2.Name = "PictureBox2"
        Me.GalleryContainer1.Name = "GalleryContainer1"
        Me.GroupBox3.Name = "GroupBox3"
        flp6.Name = "flp6"
        flp6.AutoSize = True
        flp6.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp6.MaximumSize = New Size(720, 0)
        flp6.Location = New Point(3, 18)
        flp6.Controls.Add(Me.chkAutoInvert)
        flp6.Controls.Add(Me.chkPDFISMono)
        flp6.Controls.Add(Me.Label21)
        Me.GroupBox3.Controls.Add(flp6)
        Me.GroupBox3.AutoSize = True
        Me.GroupBox3.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.GroupBox3.MinimumSize = New Size(160, 40)
        Me.chkAutoInvert.Name = "chkAutoInvert"
        Me.chkAutoInvert.Text = "Auto Invert"
        Me.chkAutoInvert.AutoSize = True
        Me.chkPDFISMono.Name = "chkPDFISMono"
        Me.chkPDFISMono.Text = "PDFIS Mono"
        Me.chkPDFISMono.AutoSize = True
        Me.Label21.Name = "Label21"
        Me.Label21.AutoSize = True
        Me.TabControlSettings.Name = "TabControlSettings"
        Me.TabControlPanel8.Name = "TabControlPanel8"
        Me.PanelSplitting.Dock = DockStyle.Fill
        Me.TabControlPanel8.Controls.Add(Me.PanelSplitting)
        Me.PanelSplitting.Name = "PanelSplitting"
        flp7.Name = "flp7"
        flp7.Dock = DockStyle.Fill
        flp7.AutoScroll = True
        flp7.Controls.Add(Me.BarcodeOrder)
        flp7.Controls.Add(Me.GroupBox14)
        flp7.Controls.Add(Me.grp2DBarcodes)
        flp7.Controls.Add(Me.GroupLinearBarcodes)
        flp7.Controls.Add(Me.GroupBox3)
        flp7.Controls.Add(Me.gBoxBarcodes)
        flp7.Controls.Add(Me.gboxMisc)
        flp7.Controls.Add(Me.GroupBox18)
        Me.PanelSplitting.Controls.Add(flp7)
        Me.tabSettingsBarcodes.Name = "tabSettingsBarcodes"
        Me.tabSettingsBarcodes.Text = "Barcodes"
        Me.TabControlPanel14.Name = "TabControlPanel14"
        Me.PanelIO.Dock = DockStyle.Fill
        Me.TabControlPanel14.Controls.Add(Me.PanelIO)
        Me.PanelIO.Name = "PanelIO"
        flp8.Name = "flp8"
        flp8.Dock = DockStyle.Fill
        flp8.AutoScroll = True
        flp8.Controls.Add(Me.gBoxInbox)
        flp8.Controls.Add(Me.gboxWatermarks)
        flp8.Controls.Add(Me.gboxSecurity)
        flp8.Controls.Add(Me.GroupBox8)
        flp8.Controls.Add(Me.gboxScanning)
        flp8.Controls.Add(Me.GroupBox2)
        flp8.Controls.Add(Me.gBoxDRM)
        flp8.Controls.Add(Me.gboxSave)
        flp8.Controls.Add(Me.gboxBookmarks)
        flp8.Controls.Add(Me.gboxBarcodeStamping)
        Me.PanelIO.Controls.Add(flp8)
        Me.tabSettingsIO.Name = "tabSettingsIO"
        Me.tabSettingsIO.Text = "IO"
        Me.gBoxBarcodes.Name = "gBoxBarcodes"
        Me.gBoxBarcodes.Text = "Barcodes"
        flp9.Name = "flp9"
        flp9.AutoSize = True
        flp9.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp9.MaximumSize = New Size(720, 0)
        flp9.Location = New Point(3, 18)
        flp9.Controls.Add(Me.txtBarcodeContainString)
        flp9.Controls.Add(Me.chkSplitContain)
        flp9.Controls.Add(Me.chkSplitOnCommon)
        flp9.Controls.Add(Me.chkRemoveSeparationSheet)
        Me.gBoxBarcodes.Controls.Add(flp9)
        Me.gBoxBarcodes.AutoSize = True
        Me.gBoxBarcodes.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.gBoxBarcodes.MinimumSize = New Size(160, 40)
        Me.txtBarcodeContainString.Name = "txtBarcodeContainString"
        Me.txtBarcodeContainString.Size = New Size(200, 21)
        Me.chkSplitContain.Name = "chkSplitContain"
        Me.chkSplitContain.Text = "Split Contain"
        Me.chkSplitContain.AutoSize = True
        Me.chkSplitOnCommon.Name = "chkSplitOnCommon"
        Me.chkSplitOnCommon.Text = "Split On Common"
        Me.chkSplitOnCommon.AutoSize = True
        Me.chkRemoveSeparationSheet.Name = "chkRemoveSeparationSheet"
        Me.chkRemoveSeparationSheet.Text = "Remove Separation Sheet"
        Me.chkRemoveSeparationSheet.AutoSize = True
        Me.gBoxInbox.Name = "gBoxInbox"
        Me.gBoxInbox.Text = "Inbox"
        flp10.Name = "flp10"
        flp10.AutoSize = True
        flp10.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp10.MaximumSize = New Size(720, 0)
        flp10.Location = New Point(3, 18)
        flp10.Controls.Add(Me.bcUPC)
        flp10.Controls.Add(Me.LabelX1)
        Me.gBoxInbox.Controls.Add(flp10)
        Me.gBoxInbox.AutoSize = True
        Me.gBoxInbox.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.gBoxInbox.MinimumSize = New Size(160, 40)
        Me.bcUPC.Name = "bcUPC"
        Me.bcUPC.Text = "UPC"
        Me.bcUPC.AutoSize = True
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.AutoSize = True
        Me.gboxWatermarks.Name = "gboxWatermarks"
        Me.gboxWatermarks.Text = "Watermarks"
        flp11.Name = "flp11"
        flp11.AutoSize = True
        flp11.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp11.MaximumSize = New Size(720, 0)
        flp11.Location = New Point(3, 18)
        flp11.Controls.Add(Me.tbDynamicStamp)
        flp11.Controls.Add(Me.chkDynamicStamp)
        flp11.Controls.Add(Me.txtInBoxFolder)
        flp11.Controls.Add(Me.btnFolderBrowse)
        flp11.Controls.Add(Me.LabelX11)
        flp11.Controls.Add(Me.ComboBoxEx1)
        flp11.Controls.Add(Me.lblInBox)
        Me.gboxWatermarks.Controls.Add(flp11)
        Me.gboxWatermarks.AutoSize = True
        Me.gboxWatermarks.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.gboxWatermarks.MinimumSize = New Size(160, 40)
        Me.chkDynamicStamp.Name = "chkDynamicStamp"
        Me.chkDynamicStamp.Text = "Dynamic Stamp"
        Me.chkDynamicStamp.AutoSize = True
        Me.txtInBoxFolder.Name = "txtInBoxFolder"
        Me.txtInBoxFolder.Size = New Size(200, 21)
        Me.btnFolderBrowse.Name = "btnFolderBrowse"
        Me.btnFolderBrowse.Text = "Folder Browse"
        Me.btnFolderBrowse.AutoSize = True
        Me.LabelX11.Name = "LabelX11"
        Me.LabelX11.AutoSize = True
        Me.ComboBoxEx1.Name = "ComboBoxEx1"
        Me.ComboBoxEx1.Size = New Size(200, 21)
        Me.ComboBoxEx1.Items.AddRange(New Object() {Me.ComboNone, Me.ComboExtenua, Me.ComboNXManager})
        Me.ComboNone.Text = "None"
        Me.ComboExtenua.Text = "Extenua"
        Me.ComboNXManager.Text = "NX Manager"
        Me.lblInBox.Name = "lblInBox"
        Me.lblInBox.Text = "In Box"
        Me.lblInBox.AutoSize = True
        Me.gboxSecurity.Name = "gboxSecurity"
        Me.gboxSecurity.Text = "Security"
        flp12.Name = "flp12"
        flp12.AutoSize = True
        flp12.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp12.MaximumSize = New Size(720, 0)
        flp12.Location = New Point(3, 18)
        flp12.Controls.Add(Me.lblSettingsENcryptionType)
        flp12.Controls.Add(Me.comboPDFEncryption)
        flp12.Controls.Add(Me.lblConfirmUserPwd)
        flp12.Controls.Add(Me.lblConfirmPwd)
        flp12.Controls.Add(Me.lblUser)
        flp12.Controls.Add(Me.lblOwner)
        flp12.Controls.Add(Me.txtUser2)
        flp12.Controls.Add(Me.txtUser1)
        flp12.Controls.Add(Me.chkEncrypt)
        flp12.Controls.Add(Me.txtOwner1)
        flp12.Controls.Add(Me.txtOwner2)
        Me.gboxSecurity.Controls.Add(flp12)
        Me.gboxSecurity.AutoSize = True
        Me.gboxSecurity.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.gboxSecurity.MinimumSize = New Size(160, 40)
        Me.TabControlPanel9.Name = "TabControlPanel9"
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New Size(200, 21)
        Me.lblPort.Name = "lblPort"
        Me.lblPort.Text = "Port"
        Me.lblPort.AutoSize = True
        Me.chkMailEnableSSL.Name = "chkMailEnableSSL"
        Me.chkMailEnableSSL.Text = "Mail Enable SSL"
        Me.chkMailEnableSSL.AutoSize = True
        Me.CMenuFields.Name = "CMenuFields"
        Me.CMenuFields.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FieldsMenuEdit, Me.menuFieldsRename})
        Me.FieldsMenuEdit.Name = "FieldsMenuEdit"
        Me.FieldsMenuEdit.Text = "Fields Menu Edit"
        Me.menuFieldsRename.Name = "menuFieldsRename"
        Me.menuFieldsRename.Text = "Fields Rename"
        Me.TabHomeDashboard.Name = "TabHomeDashboard"
        Me.TabHomeDashboard.Text = "Home Dashboard"
        Me.TabPrivacyAnalysis.Name = "TabPrivacyAnalysis"
        Me.TabPrivacyAnalysis.Text = "Privacy Analysis"
        Me.TabControlPanel19.Name = "TabControlPanel19"
        flp13.Name = "flp13"
        flp13.Dock = DockStyle.Fill
        flp13.AutoScroll = True
        flp13.Controls.Add(Me.gboxIDentitySettings)
        flp13.Controls.Add(Me.LabelX24)
        flp13.Controls.Add(Me.LabelX26)
        flp13.Controls.Add(Me.gboxPrivAuditor)
        flp13.Controls.Add(Me.gBoxTargetDatabase)
        flp13.Controls.Add(Me.grpPrivacyPattern)
        flp13.Controls.Add(Me.gboxPrivacyWorkflow)
        Me.TabControlPanel19.Controls.Add(flp13)
        Me.gboxIDentitySettings.Name = "gboxIDentitySettings"
        Me.gboxIDentitySettings.Text = "I Dentity Settings"
        Me.gboxIDentitySettings.Size = New Size(320, 220)
        Me.CheckBoxX1.Dock = DockStyle.Top
        Me.gboxIDentitySettings.Controls.Add(Me.CheckBoxX1)
        Me.CheckBoxX1.Name = "CheckBoxX1"
        Me.CheckBoxX1.AutoSize = True
        Me.LabelX24.Name = "LabelX24"
        Me.LabelX24.AutoSize = True
        Me.TabSettingsIDInspector.Name = "TabSettingsIDInspector"
        Me.TabSettingsIDInspector.Text = "ID Inspector"
        Me.LabelX26.Name = "LabelX26"
        Me.LabelX26.AutoSize = True
        Me.scMain.Name = "scMain"
        Me.scMain.Size = New Size(1280, 660)
        Me.scMain.SplitterDistance = 260
        Me.scMain.FixedPanel = FixedPanel.Panel1
        Me.TabControlLeft.Dock = DockStyle.Fill
        Me.scMain.Panel1.Controls.Add(Me.TabControlLeft)
        Me.tabMain.Dock = DockStyle.Fill
        Me.scMain.Panel2.Controls.Add(Me.tabMain)
        Me.NumericDebugger.Name = "NumericDebugger"
        Me.gboxPrivAuditor.Name = "gboxPrivAuditor"
        Me.gboxPrivAuditor.Text = "Priv Auditor"
        flp14.Name = "flp14"
        flp14.AutoSize = True
        flp14.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp14.MaximumSize = New Size(720, 0)
        flp14.Location = New Point(3, 18)
        flp14.Controls.Add(Me.chkControlPrivacyInfractionOutput)
        flp14.Controls.Add(Me.cmbPrivacyControlMethod)
        flp14.Controls.Add(Me.chkAuditInfractions)
        flp14.Controls.Add(Me.chkAuditDetails)
        Me.gboxPrivAuditor.Controls.Add(flp14)
        Me.gboxPrivAuditor.AutoSize = True
        Me.gboxPrivAuditor.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.gboxPrivAuditor.MinimumSize = New Size(160, 40)
        Me.chkControlPrivacyInfractionOutput.Name = "chkControlPrivacyInfractionOutput"
        Me.chkControlPrivacyInfractionOutput.Text = "Control Privacy Infraction Output"
        Me.chkControlPrivacyInfractionOutput.AutoSize = True
        Me.cmbPrivacyControlMethod.Name = "cmbPrivacyControlMethod"
        Me.cmbPrivacyControlMethod.Size = New Size(200, 21)
        Me.cmbPrivacyControlMethod.Items.AddRange(New Object() {Me.cmbApplyRedactions, Me.cmbDisableOutput, Me.cmbForceEncryption})
        Me.cmbApplyRedactions.Text = "Apply Redactions"
        Me.cmbDisableOutput.Text = "Disable Output"
        Me.chkAuditInfractions.Name = "chkAuditInfractions"
        Me.chkAuditInfractions.Text = "Audit Infractions"
        Me.chkAuditInfractions.AutoSize = True
        Me.cmbForceEncryption.Text = "Force Encryption"
        Me.chkAuditDetails.Name = "chkAuditDetails"
        Me.chkAuditDetails.Text = "Audit Details"
        Me.chkAuditDetails.AutoSize = True
        Me.txtAuditSearch.Name = "txtAuditSearch"
        Me.txtAuditSearch.Size = New Size(200, 21)
        Me.btnIdentitySearch.Name = "btnIdentitySearch"
        Me.btnIdentitySearch.Text = "Identity Search"
        Me.btnIdentitySearch.AutoSize = True
        Me.scAuditor.Name = "scAuditor"
        Me.AdvTreeAuditUsers.Dock = DockStyle.Fill
        Me.scAuditor.Panel1.Controls.Add(Me.AdvTreeAuditUsers)
        flp15.Name = "flp15"
        flp15.Dock = DockStyle.Top
        flp15.AutoSize = True
        flp15.Controls.Add(Me.txtAuditSearch)
        flp15.Controls.Add(Me.btnIdentitySearch)
        flp15.Controls.Add(Me.DateInputAuditor)
        flp15.Controls.Add(Me.lblSince)
        flp15.Controls.Add(Me.LabelX8)
        Me.scAuditor.Panel1.Controls.Add(flp15)
        Me.tabControlAuditor.Dock = DockStyle.Fill
        Me.scAuditor.Panel2.Controls.Add(Me.tabControlAuditor)
        Me.AdvTreeAuditUsers.Name = "AdvTreeAuditUsers"
        Me.AdvTreeAuditUsers.Styles.Add(Me.ElementStyle5)
        Me.ElementStyle5.Name = "ElementStyle5"
        Me.DateInputAuditor.Name = "DateInputAuditor"
        Me.DateInputAuditor.Size = New Size(200, 21)
        Me.lblSince.Name = "lblSince"
        Me.lblSince.Text = "Since"
        Me.lblSince.AutoSize = True
        Me.LabelX8.Name = "LabelX8"
        Me.LabelX8.AutoSize = True
        Me.tabControlAuditor.Name = "tabControlAuditor"
        Me.SuperTabControlPanel1.Name = "SuperTabControlPanel1"
        Me.DataGridAudit.Dock = DockStyle.Fill
        Me.SuperTabControlPanel1.Controls.Add(Me.DataGridAudit)
        Me.MetroTilePanel3.Dock = DockStyle.Top
        Me.MetroTilePanel3.AutoSize = True
        Me.SuperTabControlPanel1.Controls.Add(Me.MetroTilePanel3)
        Me.Panel8.Dock = DockStyle.Top
        Me.SuperTabControlPanel1.Controls.Add(Me.Panel8)
        Me.Panel10.Dock = DockStyle.Top
        Me.SuperTabControlPanel1.Controls.Add(Me.Panel10)
        Me.MetroTilePanel3.Name = "MetroTilePanel3"
        Me.MetroTilePanel3.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer10})
        Me.ItemContainer10.Name = "ItemContainer10"
        Me.ItemContainer10.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.mtSSns, Me.mtCCards, Me.mtEmails, Me.mtURLs, Me.mtOthers})
        Me.mtSSns.Name = "mtSSns"
        Me.mtSSns.Tag = "SSN"
        Me.mtSSns.TitleText = "S Sns"
        Me.mtCCards.Name = "mtCCards"
        Me.mtCCards.Tag = "Card"
        Me.mtCCards.TitleText = "C Cards"
        Me.mtEmails.Name = "mtEmails"
        Me.mtEmails.Tag = "Email"
        Me.mtEmails.TitleText = "Emails"
        Me.mtURLs.Name = "mtURLs"
        Me.mtURLs.Tag = "URL"
        Me.mtURLs.TitleText = "UR Ls"
        Me.mtOthers.Name = "mtOthers"
        Me.mtOthers.Tag = "Other"
        Me.mtOthers.TitleText = "Others"
        Me.Panel8.Name = "Panel8"
        flp16.Name = "flp16"
        flp16.Dock = DockStyle.Fill
        flp16.AutoScroll = True
        flp16.Controls.Add(Me.lblAuditTitle)
        Me.Panel8.Controls.Add(flp16)
        Me.lblAuditTitle.Name = "lblAuditTitle"
        Me.lblAuditTitle.Text = "Audit Title"
        Me.lblAuditTitle.AutoSize = True
        Me.tabAuditInfractions.Name = "tabAuditInfractions"
        Me.tabAuditInfractions.Text = "Audit Infractions"
        Me.Panel10.Name = "Panel10"
        flp17.Name = "flp17"
        flp17.Dock = DockStyle.Fill
        flp17.AutoScroll = True
        flp17.Controls.Add(Me.lblSuspectInfractions)
        flp17.Controls.Add(Me.ButtonX1)
        Me.Panel10.Controls.Add(flp17)
        Me.lblSuspectInfractions.Name = "lblSuspectInfractions"
        Me.lblSuspectInfractions.Text = "Suspect Infractions"
        Me.lblSuspectInfractions.AutoSize = True
        Me.ButtonX1.Name = "ButtonX1"
        Me.ButtonX1.Text = "ButtonX1"
        Me.ButtonX1.AutoSize = True
        Me.cMenuResults.Name = "cMenuResults"
        Me.cMenuResults.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CMenuKeepResult})
        Me.CMenuKeepResult.Name = "CMenuKeepResult"
        Me.CMenuKeepResult.Text = "Keep Result"
        Me.gBoxTargetDatabase.Name = "gBoxTargetDatabase"
        Me.gBoxTargetDatabase.Text = "Target Database"
        flp18.Name = "flp18"
        flp18.AutoSize = True
        flp18.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp18.MaximumSize = New Size(720, 0)
        flp18.Location = New Point(3, 18)
        flp18.Controls.Add(Me.optExcell)
        flp18.Controls.Add(Me.btnAccess)
        flp18.Controls.Add(Me.lblSQL4)
        flp18.Controls.Add(Me.txtAuditSQLPassword)
        flp18.Controls.Add(Me.txtAuditSQLLogin)
        flp18.Controls.Add(Me.txtAuditSQLServer)
        flp18.Controls.Add(Me.txtAuditSQLDBName)
        flp18.Controls.Add(Me.lblSQL6)
        flp18.Controls.Add(Me.lblSQL5)
        flp18.Controls.Add(Me.lblSQL2)
        flp18.Controls.Add(Me.lblSQL1)
        flp18.Controls.Add(Me.optDBSQL)
        flp18.Controls.Add(Me.optDBAccess)
        flp18.Controls.Add(Me.Label2)
        flp18.Controls.Add(Me.optDBCloud)
        flp18.Controls.Add(Me.optDBMySQL)
        Me.gBoxTargetDatabase.Controls.Add(flp18)
        Me.gBoxTargetDatabase.AutoSize = True
        Me.gBoxTargetDatabase.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.gBoxTargetDatabase.MinimumSize = New Size(160, 40)
        Me.optExcell.Name = "optExcell"
        Me.optExcell.Text = "Excell"
        Me.optExcell.AutoSize = True
        Me.btnAccess.Name = "btnAccess"
        Me.btnAccess.Text = "Access"
        Me.btnAccess.AutoSize = True
        Me.lblSQL4.Name = "lblSQL4"
        Me.lblSQL4.Text = "SQL 4"
        Me.lblSQL4.AutoSize = True
        Me.txtAuditSQLPassword.Name = "txtAuditSQLPassword"
        Me.txtAuditSQLPassword.Size = New Size(200, 21)
        Me.txtAuditSQLLogin.Name = "txtAuditSQLLogin"
        Me.txtAuditSQLLogin.Size = New Size(200, 21)
        Me.txtAuditSQLServer.Name = "txtAuditSQLServer"
        Me.txtAuditSQLServer.Size = New Size(200, 21)
        Me.txtAuditSQLDBName.Name = "txtAuditSQLDBName"
        Me.txtAuditSQLDBName.Size = New Size(200, 21)
        Me.lblSQL6.Name = "lblSQL6"
        Me.lblSQL6.Text = "SQL 6"
        Me.lblSQL6.AutoSize = True
        Me.lblSQL5.Name = "lblSQL5"
        Me.lblSQL5.Text = "SQL 5"
        Me.lblSQL5.AutoSize = True
        Me.lblSQL2.Name = "lblSQL2"
        Me.lblSQL2.Text = "SQL 2"
        Me.lblSQL2.AutoSize = True
        Me.lblSQL1.Name = "lblSQL1"
        Me.lblSQL1.Text = "SQL 1"
        Me.lblSQL1.AutoSize = True
        Me.optDBSQL.Name = "optDBSQL"
        Me.optDBSQL.Text = "DBSQL"
        Me.optDBSQL.AutoSize = True
        Me.optDBAccess.Name = "optDBAccess"
        Me.optDBAccess.Text = "DB Access"
        Me.optDBAccess.AutoSize = True
        Me.Label2.Name = "Label2"
        Me.Label2.AutoSize = True
        Me.btnNewPrivacyPattern.Name = "btnNewPrivacyPattern"
        Me.btnNewPrivacyPattern.Text = "New Privacy Pattern"
        Me.btnNewPrivacyPattern.AutoSize = True
        Me.SuperTabControlPanel2.Name = "SuperTabControlPanel2"
        Me.scAuditRight.Dock = DockStyle.Fill
        Me.SuperTabControlPanel2.Controls.Add(Me.scAuditRight)
        Me.tabAuditorViewer.Name = "tabAuditorViewer"
        Me.tabAuditorViewer.Text = "Auditor Viewer"
        Me.lvAuditSuspects.Name = "lvAuditSuspects"
        Me.lvAuditSuspects.View = System.Windows.Forms.View.Details
        Me.lvAuditSuspects.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2, Me.ColumnHeader3, Me.ColumnHeader4, Me.ColumnHeader5})
        Me.ColumnHeader1.Name = "ColumnHeader1"
        Me.ColumnHeader1.Text = "Column Header 1"
        Me.ColumnHeader2.Name = "ColumnHeader2"
        Me.ColumnHeader2.Text = "Column Header 2"
        Me.ColumnHeader3.Name = "ColumnHeader3"
        Me.ColumnHeader3.Text = "Column Header 3"
        Me.ColumnHeader4.Name = "ColumnHeader4"
        Me.ColumnHeader4.Text = "Column Header 4"
        Me.ColumnHeader5.Name = "ColumnHeader5"
        Me.ColumnHeader5.Text = "Column Header 5"
        Me.grpPrivacyPattern.Name = "grpPrivacyPattern"
        Me.grpPrivacyPattern.Text = "Privacy Pattern"
        flp19.Name = "flp19"
        flp19.AutoSize = True
        flp19.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp19.MaximumSize = New Size(720, 0)
        flp19.Location = New Point(3, 18)
        flp19.Controls.Add(Me.btnNewPrivacyPattern)
        flp19.Controls.Add(Me.btnPrivacySaveNewPattern)
        flp19.Controls.Add(Me.chkPrivacyVisible)
        flp19.Controls.Add(Me.chkPrivacyActive)
        flp19.Controls.Add(Me.RadioButton1)
        flp19.Controls.Add(Me.Button1)
        flp19.Controls.Add(Me.txtPrivacyScript)
        flp19.Controls.Add(Me.txtPrivacyName)
        flp19.Controls.Add(Me.txtPrivacyDescription)
        flp19.Controls.Add(Me.lblPrivacyScript)
        flp19.Controls.Add(Me.lblPrivacyDescription)
        flp19.Controls.Add(Me.lblPrivacyName)
        flp19.Controls.Add(Me.btnNewPatternCancel)
        flp19.Controls.Add(Me.Label3)
        flp19.Controls.Add(Me.ComboPatterns)
        flp19.Controls.Add(Me.btnScriptDelete)
        flp19.Controls.Add(Me.btnNewRedactionPattern)
        Me.grpPrivacyPattern.Controls.Add(flp19)
        Me.grpPrivacyPattern.AutoSize = True
        Me.grpPrivacyPattern.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.grpPrivacyPattern.MinimumSize = New Size(160, 40)
        Me.btnPrivacySaveNewPattern.Name = "btnPrivacySaveNewPattern"
        Me.btnPrivacySaveNewPattern.Text = "Privacy Save New Pattern"
        Me.btnPrivacySaveNewPattern.AutoSize = True
        Me.chkPrivacyVisible.Name = "chkPrivacyVisible"
        Me.chkPrivacyVisible.Text = "Privacy Visible"
        Me.chkPrivacyVisible.AutoSize = True
        Me.chkPrivacyActive.Name = "chkPrivacyActive"
        Me.chkPrivacyActive.Text = "Privacy Active"
        Me.chkPrivacyActive.AutoSize = True
        Me.RadioButton1.Name = "RadioButton1"
        Me.RadioButton1.AutoSize = True
        Me.Button1.Name = "Button1"
        Me.Button1.Text = "Button1"
        Me.Button1.AutoSize = True
        Me.txtPrivacyScript.Name = "txtPrivacyScript"
        Me.txtPrivacyScript.Size = New Size(200, 21)
        Me.txtPrivacyName.Name = "txtPrivacyName"
        Me.txtPrivacyName.Size = New Size(200, 21)
        Me.txtPrivacyDescription.Name = "txtPrivacyDescription"
        Me.txtPrivacyDescription.Size = New Size(200, 21)
        Me.lblPrivacyScript.Name = "lblPrivacyScript"
        Me.lblPrivacyScript.Text = "Privacy Script"
        Me.lblPrivacyScript.AutoSize = True
        Me.lblPrivacyDescription.Name = "lblPrivacyDescription"
        Me.lblPrivacyDescription.Text = "Privacy Description"
        Me.lblPrivacyDescription.AutoSize = True
        Me.lblPrivacyName.Name = "lblPrivacyName"
        Me.lblPrivacyName.Text = "Privacy Name"
        Me.lblPrivacyName.AutoSize = True
        Me.btnNewPatternCancel.Name = "btnNewPatternCancel"
        Me.btnNewPatternCancel.Text = "New Pattern Cancel"
        Me.btnNewPatternCancel.AutoSize = True
        Me.Label3.Name = "Label3"
        Me.Label3.AutoSize = True
        Me.ComboPatterns.Name = "ComboPatterns"
        Me.ComboPatterns.Size = New Size(200, 21)
        Me.btnNewRedactionPattern.Name = "btnNewRedactionPattern"
        Me.btnNewRedactionPattern.Text = "New Redaction Pattern"
        Me.btnNewRedactionPattern.AutoSize = True
        Me.TabControlPanel22.Name = "TabControlPanel22"
        Me.scTrainingSet.Dock = DockStyle.Fill
        Me.TabControlPanel22.Controls.Add(Me.scTrainingSet)
        Me.scTrainingSet.Name = "scTrainingSet"
        Me.scTrainingSet.Size = New Size(1000, 600)
        Me.scTrainingSet.SplitterDistance = 260
        Me.scTrainingSet.FixedPanel = FixedPanel.Panel1
        Me.treeGXWorkflows.Dock = DockStyle.Fill
        Me.scTrainingSet.Panel1.Controls.Add(Me.treeGXWorkflows)
        flp20.Name = "flp20"
        flp20.Dock = DockStyle.Top
        flp20.AutoSize = True
        flp20.Controls.Add(Me.ButtonX7)
        Me.scTrainingSet.Panel1.Controls.Add(flp20)
        Me.treeGXResults.Dock = DockStyle.Fill
        Me.scTrainingSet.Panel2.Controls.Add(Me.treeGXResults)
        flp21.Name = "flp21"
        flp21.Dock = DockStyle.Top
        flp21.AutoSize = True
        flp21.Controls.Add(Me.GroupBox12)
        Me.lvCloudDocuments.Size = New Size(400, 300)
        flp21.Controls.Add(Me.lvCloudDocuments)
        Me.panelWOrkflowDocuments.Dock = DockStyle.Top
        Me.scTrainingSet.Panel2.Controls.Add(Me.panelWOrkflowDocuments)
        Me.PanelWorkflowStatus.Dock = DockStyle.Top
        Me.scTrainingSet.Panel2.Controls.Add(Me.PanelWorkflowStatus)
        Me.scTrainingSet.Panel2.Controls.Add(flp21)
        Me.treeGXWorkflows.Name = "treeGXWorkflows"
        Me.treeGXWorkflows.Nodes.Add(Me.Node2)
        Me.Node2.Nodes.Add(Me.Node3)
        Me.Node2.Nodes.Add(Me.Node6)
        Me.treeGXWorkflows.Styles.Add(Me.styleClass)
        Me.treeGXWorkflows.Styles.Add(Me.ElementStyle20)
        Me.Node2.Name = "Node2"
        Me.styleClass.Name = "styleClass"
        Me.TabWorkflowUI.Name = "TabWorkflowUI"
        Me.TabWorkflowUI.Text = "Workflow UI"
        Me.Node3.Name = "Node3"
        Me.ButtonX7.Name = "ButtonX7"
        Me.ButtonX7.Text = "ButtonX7"
        Me.ButtonX7.AutoSize = True
        Me.TabItem1.Name = "TabItem1"
        Me.TabItem1.Text = "TabItem1"
        Me.btnScriptDelete.Name = "btnScriptDelete"
        Me.btnScriptDelete.Text = "Script Delete"
        Me.btnScriptDelete.AutoSize = True
        Me.GroupBox8.Name = "GroupBox8"
        flp22.Name = "flp22"
        flp22.AutoSize = True
        flp22.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp22.MaximumSize = New Size(720, 0)
        flp22.Location = New Point(3, 18)
        flp22.Controls.Add(Me.Label16)
        flp22.Controls.Add(Me.NumericUpDown1)
        flp22.Controls.Add(Me.rbExtractPDFImages)
        flp22.Controls.Add(Me.Label19)
        flp22.Controls.Add(Me.Label9)
        flp22.Controls.Add(Me.cmbResolution)
        flp22.Controls.Add(Me.radioPDFColor)
        flp22.Controls.Add(Me.radioPDFGrey)
        flp22.Controls.Add(Me.radioPDFBW)
        Me.GroupBox8.Controls.Add(flp22)
        Me.GroupBox8.AutoSize = True
        Me.GroupBox8.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.GroupBox8.MinimumSize = New Size(160, 40)
        Me.Label16.Name = "Label16"
        Me.Label16.AutoSize = True
        Me.NumericUpDown1.Name = "NumericUpDown1"
        Me.rbExtractPDFImages.Name = "rbExtractPDFImages"
        Me.rbExtractPDFImages.Text = "Extract PDF Images"
        Me.rbExtractPDFImages.AutoSize = True
        Me.Label19.Name = "Label19"
        Me.Label19.AutoSize = True
        Me.Label9.Name = "Label9"
        Me.Label9.AutoSize = True
        Me.cmbResolution.Name = "cmbResolution"
        Me.cmbResolution.Size = New Size(200, 21)
        Me.radioPDFColor.Name = "radioPDFColor"
        Me.radioPDFColor.Text = "PDF Color"
        Me.radioPDFColor.AutoSize = True
        Me.radioPDFGrey.Name = "radioPDFGrey"
        Me.radioPDFGrey.Text = "PDF Grey"
        Me.radioPDFGrey.AutoSize = True
        Me.radioPDFBW.Name = "radioPDFBW"
        Me.radioPDFBW.Text = "PDFBW"
        Me.radioPDFBW.AutoSize = True
        Me.TabControlPanel23.Name = "TabControlPanel23"
        Me.scDTBottom.Dock = DockStyle.Fill
        Me.TabControlPanel23.Controls.Add(Me.scDTBottom)
        Me.PanelMining.Dock = DockStyle.Top
        Me.TabControlPanel23.Controls.Add(Me.PanelMining)
        Me.PanelMining.Name = "PanelMining"
        Me.TabControlExtraction.Dock = DockStyle.Fill
        Me.PanelMining.Controls.Add(Me.TabControlExtraction)
        flp23.Name = "flp23"
        flp23.Dock = DockStyle.Top
        flp23.AutoSize = True
        flp23.Controls.Add(Me.LabelX25)
        flp23.Controls.Add(Me.intExtractionConfidence)
        flp23.Controls.Add(Me.Label43)
        flp23.Controls.Add(Me.exPanelBarcodeExtraction)
        flp23.Controls.Add(Me.exPanelTextExtraction)
        Me.PanelMining.Controls.Add(flp23)
        Me.TabSettingsMining.Name = "TabSettingsMining"
        Me.TabSettingsMining.Text = "Mining"
        Me.LabelX25.Name = "LabelX25"
        Me.LabelX25.AutoSize = True
        Me.GroupBox12.Name = "GroupBox12"
        flp24.Name = "flp24"
        flp24.AutoSize = True
        flp24.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp24.MaximumSize = New Size(720, 0)
        flp24.Location = New Point(3, 18)
        flp24.Controls.Add(Me.Label37)
        flp24.Controls.Add(Me.txtCoudMailInbox)
        flp24.Controls.Add(Me.Label35)
        flp24.Controls.Add(Me.ComboBoxEx2)
        Me.GroupBox12.Controls.Add(flp24)
        Me.GroupBox12.AutoSize = True
        Me.GroupBox12.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.GroupBox12.MinimumSize = New Size(160, 40)
        Me.Label37.Name = "Label37"
        Me.Label37.AutoSize = True
        Me.txtCoudMailInbox.Name = "txtCoudMailInbox"
        Me.txtCoudMailInbox.Size = New Size(200, 21)
        Me.Label35.Name = "Label35"
        Me.Label35.AutoSize = True
        Me.ComboBoxEx2.Name = "ComboBoxEx2"
        Me.ComboBoxEx2.Size = New Size(200, 21)
        Me.ComboBoxEx2.Items.AddRange(New Object() {Me.ComboItem8, Me.ComboItem9, Me.ComboItem10})
        Me.ComboItem8.Text = "ComboItem8"
        Me.ComboItem9.Text = "ComboItem9"
        Me.ComboItem10.Text = "ComboItem10"
        Me.btndocImportFolder.Name = "btndocImportFolder"
        Me.btndocImportFolder.Text = "Import Folder"
        Me.btnPictures.Name = "btnPictures"
        Me.btnPictures.Text = "Pictures"
        Me.btnDocInsertAfter.Name = "btnDocInsertAfter"
        Me.btnDocInsertAfter.Text = "Doc Insert After"
        Me.ControlContainerItem3.Name = "ControlContainerItem3"
        Me.Node6.Name = "Node6"
        Me.btnDocMemo.Name = "btnDocMemo"
        Me.btnDocMemo.Text = "Doc Memo"
        Me.btnDocInsertBefore.Name = "btnDocInsertBefore"
        Me.btnDocInsertBefore.Text = "Doc Insert Before"
        Me.lvCloudDocuments.Name = "lvCloudDocuments"
        Me.lvCloudDocuments.View = System.Windows.Forms.View.Details
        Me.lvCloudDocuments.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader6, Me.ColumnHeader7, Me.ColumnHeader8, Me.ColumnHeader10, Me.ColumnHeader9})
        Me.ColumnHeader6.Name = "ColumnHeader6"
        Me.ColumnHeader6.Text = "Column Header 6"
        Me.ColumnHeader7.Name = "ColumnHeader7"
        Me.ColumnHeader7.Text = "Column Header 7"
        Me.ColumnHeader8.Name = "ColumnHeader8"
        Me.ColumnHeader8.Text = "Column Header 8"
        Me.ColumnHeader10.Name = "ColumnHeader10"
        Me.ColumnHeader10.Text = "Column Header 10"
        Me.panelWOrkflowDocuments.Name = "panelWOrkflowDocuments"
        Me.panelWOrkflowDocuments.Size = New Size(600, 220)
        flp25.Name = "flp25"
        flp25.Dock = DockStyle.Fill
        flp25.AutoScroll = True
        flp25.Controls.Add(Me.lblAudits)
        Me.MetroTilePanel4.AutoSize = True
        Me.MetroTilePanel4.MaximumSize = New Size(720, 0)
        flp25.Controls.Add(Me.MetroTilePanel4)
        Me.panelWOrkflowDocuments.Controls.Add(flp25)
        Me.lblAudits.Name = "lblAudits"
        Me.lblAudits.Text = "Audits"
        Me.lblAudits.AutoSize = True
        Me.MetroTilePanel4.Name = "MetroTilePanel4"
        Me.MetroTilePanel4.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer1})
        Me.ItemContainer1.Name = "ItemContainer1"
        Me.ItemContainer1.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.mtitemCloudIndexing, Me.mtItemCloudQA, Me.mtItemCloudRejected, Me.mtItemCloudArchived, Me.MetroTileItem1, Me.MetroTileItem6, Me.mtProcessed, Me.mtPendingTasks, Me.mtRejects, Me.mtQA, Me.mtPrivacyAudit})
        Me.mtitemCloudIndexing.Name = "mtitemCloudIndexing"
        Me.mtitemCloudIndexing.Tag = "indexing"
        Me.mtitemCloudIndexing.TitleText = "Cloud Indexing"
        Me.mtItemCloudQA.Name = "mtItemCloudQA"
        Me.mtItemCloudQA.Tag = "qa"
        Me.mtItemCloudQA.TitleText = "Cloud QA"
        Me.mtItemCloudRejected.Name = "mtItemCloudRejected"
        Me.mtItemCloudRejected.Tag = "reject"
        Me.mtItemCloudRejected.TitleText = "Cloud Rejected"
        Me.mtItemCloudArchived.Name = "mtItemCloudArchived"
        Me.mtItemCloudArchived.Tag = "output"
        Me.mtItemCloudArchived.TitleText = "Cloud Archived"
        Me.PanelWorkflowStatus.Name = "PanelWorkflowStatus"
        flp26.Name = "flp26"
        flp26.Dock = DockStyle.Fill
        flp26.AutoScroll = True
        flp26.Controls.Add(Me.ButtonX4)
        flp26.Controls.Add(Me.lblWorkflowTitle)
        flp26.Controls.Add(Me.btnWorkflowClearReleases)
        Me.PanelWorkflowStatus.Controls.Add(flp26)
        Me.ButtonX4.Name = "ButtonX4"
        Me.ButtonX4.Text = "ButtonX4"
        Me.ButtonX4.AutoSize = True
        Me.lblWorkflowTitle.Name = "lblWorkflowTitle"
        Me.lblWorkflowTitle.Text = "Workflow Title"
        Me.lblWorkflowTitle.AutoSize = True
        Me.ItemContainer2.Name = "ItemContainer2"
        Me.ItemContainer2.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnDocZoomIn, Me.btnDocZoomOut, Me.btnDocScan})
        Me.btnDocZoomIn.Name = "btnDocZoomIn"
        Me.btnDocZoomIn.Text = "Doc Zoom In"
        Me.btnDocZoomOut.Name = "btnDocZoomOut"
        Me.btnDocZoomOut.Text = "Doc Zoom Out"
        Me.ColumnHeader9.Name = "ColumnHeader9"
        Me.ColumnHeader9.Text = "Column Header 9"
        Me.btnDocScan.Name = "btnDocScan"
        Me.btnDocScan.Text = "Doc Scan"
        Me.ElementStyle20.Name = "ElementStyle20"
        Me.LabelX2.Name = "LabelX2"
        Me.LabelX2.AutoSize = True
        Me.cmbScanners.Name = "cmbScanners"
        Me.cmbScanners.Size = New Size(200, 21)
        Me.gboxScanning.Name = "gboxScanning"
        Me.gboxScanning.Text = "Scanning"
        flp27.Name = "flp27"
        flp27.AutoSize = True
        flp27.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp27.MaximumSize = New Size(720, 0)
        flp27.Location = New Point(3, 18)
        flp27.Controls.Add(Me.LabelX2)
        flp27.Controls.Add(Me.cmbScanners)
        flp27.Controls.Add(Me.chkDuplex)
        flp27.Controls.Add(Me.rButtonColor)
        flp27.Controls.Add(Me.rButtonGreyscale)
        flp27.Controls.Add(Me.rButtonBW)
        flp27.Controls.Add(Me.Label1)
        flp27.Controls.Add(Me.Label38)
        flp27.Controls.Add(Me.cmbScanResolution)
        Me.gboxScanning.Controls.Add(flp27)
        Me.gboxScanning.AutoSize = True
        Me.gboxScanning.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.gboxScanning.MinimumSize = New Size(160, 40)
        Me.chkDuplex.Name = "chkDuplex"
        Me.chkDuplex.Text = "Duplex"
        Me.chkDuplex.AutoSize = True
        Me.rButtonColor.Name = "rButtonColor"
        Me.rButtonColor.Text = "Color"
        Me.rButtonColor.AutoSize = True
        Me.rButtonGreyscale.Name = "rButtonGreyscale"
        Me.rButtonGreyscale.Text = "Greyscale"
        Me.rButtonGreyscale.AutoSize = True
        Me.rButtonBW.Name = "rButtonBW"
        Me.rButtonBW.Text = "BW"
        Me.rButtonBW.AutoSize = True
        Me.Label1.Name = "Label1"
        Me.Label1.AutoSize = True
        Me.Label38.Name = "Label38"
        Me.Label38.AutoSize = True
        Me.cmbScanResolution.Name = "cmbScanResolution"
        Me.cmbScanResolution.Size = New Size(200, 21)
        Me.cmbScanResolution.Items.AddRange(New Object() {"200", "300", "400", "600"})
        Me.TabControlPanel24.Name = "TabControlPanel24"
        flp28.Name = "flp28"
        flp28.Dock = DockStyle.Fill
        flp28.AutoScroll = True
        flp28.Controls.Add(Me.btnProfileAdd)
        flp28.Controls.Add(Me.GroupBoxTargetDatabase)
        flp28.Controls.Add(Me.grpIndexData)
        flp28.Controls.Add(Me.gboxTargetAccess)
        flp28.Controls.Add(Me.gboxTargetSQL)
        flp28.Controls.Add(Me.gboxIndexPath)
        Me.TabControlPanel24.Controls.Add(flp28)
        Me.TabSettingsIndexing.Name = "TabSettingsIndexing"
        Me.TabSettingsIndexing.Text = "Indexing"
        Me.btnProfileAdd.Name = "btnProfileAdd"
        Me.btnProfileAdd.Text = "Profile Add"
        Me.btnProfileAdd.AutoSize = True
        Me.GroupBoxTargetDatabase.Name = "GroupBoxTargetDatabase"
        Me.GroupBoxTargetDatabase.Text = "Target Database"
        flp29.Name = "flp29"
        flp29.AutoSize = True
        flp29.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp29.MaximumSize = New Size(720, 0)
        flp29.Location = New Point(3, 18)
        flp29.Controls.Add(Me.optODBC)
        flp29.Controls.Add(Me.RadioButton2)
        flp29.Controls.Add(Me.txtspLibrary)
        flp29.Controls.Add(Me.lblspLibrary)
        flp29.Controls.Add(Me.optSharePoint)
        flp29.Controls.Add(Me.Label39)
        flp29.Controls.Add(Me.rbIndexSQL)
        flp29.Controls.Add(Me.rbIndexAccess)
        flp29.Controls.Add(Me.Label45)
        flp29.Controls.Add(Me.rbIndexDITC)
        Me.GroupBoxTargetDatabase.Controls.Add(flp29)
        Me.GroupBoxTargetDatabase.AutoSize = True
        Me.GroupBoxTargetDatabase.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.GroupBoxTargetDatabase.MinimumSize = New Size(160, 40)
        Me.optODBC.Name = "optODBC"
        Me.optODBC.Text = "ODBC"
        Me.optODBC.AutoSize = True
        Me.RadioButton2.Name = "RadioButton2"
        Me.RadioButton2.AutoSize = True
        Me.txtspLibrary.Name = "txtspLibrary"
        Me.txtspLibrary.Size = New Size(200, 21)
        Me.lblspLibrary.Name = "lblspLibrary"
        Me.lblspLibrary.Text = "Lblsp Library"
        Me.lblspLibrary.AutoSize = True
        Me.optSharePoint.Name = "optSharePoint"
        Me.optSharePoint.Text = "Share Point"
        Me.optSharePoint.AutoSize = True
        Me.Label39.Name = "Label39"
        Me.Label39.AutoSize = True
        Me.txtTargetTableName.Name = "txtTargetTableName"
        Me.txtTargetTableName.Size = New Size(200, 21)
        Me.lblTableName.Name = "lblTableName"
        Me.lblTableName.Text = "Table Name"
        Me.lblTableName.AutoSize = True
        Me.txtTargetSQLPassword.Name = "txtTargetSQLPassword"
        Me.txtTargetSQLPassword.Size = New Size(200, 21)
        Me.txtTargetSQLLogin.Name = "txtTargetSQLLogin"
        Me.txtTargetSQLLogin.Size = New Size(200, 21)
        Me.txtTargetSQLServer.Name = "txtTargetSQLServer"
        Me.txtTargetSQLServer.Size = New Size(200, 21)
        Me.txtTargetSQLDBName.Name = "txtTargetSQLDBName"
        Me.txtTargetSQLDBName.Size = New Size(200, 21)
        Me.Label40.Name = "Label40"
        Me.Label40.AutoSize = True
        Me.Label41.Name = "Label41"
        Me.Label41.AutoSize = True
        Me.lblTargetSQLDBName.Name = "lblTargetSQLDBName"
        Me.lblTargetSQLDBName.Text = "Target SQLDB Name"
        Me.lblTargetSQLDBName.AutoSize = True
        Me.lblTargetServer.Name = "lblTargetServer"
        Me.lblTargetServer.Text = "Target Server"
        Me.lblTargetServer.AutoSize = True
        Me.txtIndexAccessDB.Name = "txtIndexAccessDB"
        Me.txtIndexAccessDB.Size = New Size(200, 21)
        Me.lblAccess.Name = "lblAccess"
        Me.lblAccess.Text = "Access"
        Me.lblAccess.AutoSize = True
        Me.rbIndexSQL.Name = "rbIndexSQL"
        Me.rbIndexSQL.Text = "SQL"
        Me.rbIndexSQL.AutoSize = True
        Me.rbIndexAccess.Name = "rbIndexAccess"
        Me.rbIndexAccess.Text = "Access"
        Me.rbIndexAccess.AutoSize = True
        Me.Label45.Name = "Label45"
        Me.Label45.AutoSize = True
        Me.grpIndexData.Name = "grpIndexData"
        Me.grpIndexData.Text = "Index Data"
        flp30.Name = "flp30"
        flp30.AutoSize = True
        flp30.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp30.MaximumSize = New Size(720, 0)
        flp30.Location = New Point(3, 18)
        flp30.Controls.Add(Me.chkIndexSavetoPDFHeader)
        flp30.Controls.Add(Me.chkAutoIndex)
        flp30.Controls.Add(Me.chkUseInternalProfiles)
        flp30.Controls.Add(Me.chkIndexSaveCSV)
        flp30.Controls.Add(Me.chkIndexSavetoXML)
        flp30.Controls.Add(Me.chkIndexSavetoDB)
        flp30.Controls.Add(Me.btnProfileDelete)
        flp30.Controls.Add(Me.Label46)
        flp30.Controls.Add(Me.btnEditIndexProfile)
        flp30.Controls.Add(Me.combIndexProfile)
        flp30.Controls.Add(Me.LabelX23)
        flp30.Controls.Add(Me.LabelX44)
        flp30.Controls.Add(Me.txtIndexFileNaming)
        Me.grpIndexData.Controls.Add(flp30)
        Me.grpIndexData.AutoSize = True
        Me.grpIndexData.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.grpIndexData.MinimumSize = New Size(160, 40)
        Me.chkIndexSavetoPDFHeader.Name = "chkIndexSavetoPDFHeader"
        Me.chkIndexSavetoPDFHeader.Text = "Index Saveto PDF Header"
        Me.chkIndexSavetoPDFHeader.AutoSize = True
        Me.chkAutoIndex.Name = "chkAutoIndex"
        Me.chkAutoIndex.Text = "Auto Index"
        Me.chkAutoIndex.AutoSize = True
        Me.chkUseInternalProfiles.Name = "chkUseInternalProfiles"
        Me.chkUseInternalProfiles.Text = "Use Internal Profiles"
        Me.chkUseInternalProfiles.AutoSize = True
        Me.chkIndexSaveCSV.Name = "chkIndexSaveCSV"
        Me.chkIndexSaveCSV.Text = "Index Save CSV"
        Me.chkIndexSaveCSV.AutoSize = True
        Me.chkIndexSavetoXML.Name = "chkIndexSavetoXML"
        Me.chkIndexSavetoXML.Text = "Index Saveto XML"
        Me.chkIndexSavetoXML.AutoSize = True
        Me.chkIndexSavetoDB.Name = "chkIndexSavetoDB"
        Me.chkIndexSavetoDB.Text = "Index Saveto DB"
        Me.chkIndexSavetoDB.AutoSize = True
        Me.btnProfileDelete.Name = "btnProfileDelete"
        Me.btnProfileDelete.Text = "Profile Delete"
        Me.btnProfileDelete.AutoSize = True
        Me.Label46.Name = "Label46"
        Me.Label46.AutoSize = True
        Me.btnEditIndexProfile.Name = "btnEditIndexProfile"
        Me.btnEditIndexProfile.Text = "Edit Index Profile"
        Me.btnEditIndexProfile.AutoSize = True
        Me.combIndexProfile.Name = "combIndexProfile"
        Me.combIndexProfile.Size = New Size(200, 21)
        Me.LabelX23.Name = "LabelX23"
        Me.LabelX23.AutoSize = True
        Me.TabControlPanel25.Name = "TabControlPanel25"
        Me.scIndexing2.Dock = DockStyle.Fill
        Me.TabControlPanel25.Controls.Add(Me.scIndexing2)
        Me.TabItemIndexingUI.Name = "TabItemIndexingUI"
        Me.TabItemIndexingUI.Text = "Indexing UI"
        Me.ribbonBar5.Name = "ribbonBar5"
        Me.ribbonBar5.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnIndexingFitWidth, Me.btnIndexZoomIn, Me.btnIndexZoomOut, Me.btnIndexZoomWindow, Me.btnIndexTurn, Me.btnIndexPan})
        Me.btnIndexingFitWidth.Name = "btnIndexingFitWidth"
        Me.btnIndexingFitWidth.Text = "Indexing Fit Width"
        Me.btnIndexZoomIn.Name = "btnIndexZoomIn"
        Me.btnIndexZoomIn.Text = "Index Zoom In"
        Me.btnIndexZoomOut.Name = "btnIndexZoomOut"
        Me.btnIndexZoomOut.Text = "Index Zoom Out"
        Me.btnIndexZoomWindow.Name = "btnIndexZoomWindow"
        Me.btnIndexZoomWindow.Text = "Index Zoom Window"
        Me.btnIndexTurn.Name = "btnIndexTurn"
        Me.btnIndexTurn.Text = "Index Turn"
        Me.btnIndexPan.Name = "btnIndexPan"
        Me.btnIndexPan.Text = "Index Pan"
        Me.RibbonIO.Name = "RibbonIO"
        Me.RibbonIO.Text = "IO"
        Me.RibbonIO.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnClearIndex, Me.btnOCRField, Me.ButtonItem3, Me.ItemContainer4, Me.ItemContainer6, Me.ItemContainer7, Me.ItemContainer8})
        Me.btnClearIndex.Name = "btnClearIndex"
        Me.btnClearIndex.Text = "Clear Index"
        Me.btnOCRField.Name = "btnOCRField"
        Me.btnOCRField.Text = "OCR Field"
        Me.scIndexing2.Name = "scIndexing2"
        Me.GroupIndexFile.Dock = DockStyle.Fill
        Me.scIndexing2.Panel1.Controls.Add(Me.GroupIndexFile)
        Me.gboxSearchFilters.Dock = DockStyle.Bottom
        Me.scIndexing2.Panel1.Controls.Add(Me.gboxSearchFilters)
        Me.GdViewerIndexing.Dock = DockStyle.Fill
        Me.scIndexing2.Panel2.Controls.Add(Me.GdViewerIndexing)
        Me.ribbonBar5.Dock = DockStyle.Top
        Me.ribbonBar5.AutoSize = True
        Me.scIndexing2.Panel2.Controls.Add(Me.ribbonBar5)
        Me.RibbonIO.Dock = DockStyle.Top
        Me.RibbonIO.AutoSize = True
        Me.scIndexing2.Panel2.Controls.Add(Me.RibbonIO)
        Me.GroupIndexFile.Name = "GroupIndexFile"
        Me.GroupIndexFile.Text = "Group Index File"
        Me.PanelIndexFile.Dock = DockStyle.Fill
        Me.GroupIndexFile.Controls.Add(Me.PanelIndexFile)
        flp31.Name = "flp31"
        flp31.Dock = DockStyle.Top
        flp31.AutoSize = True
        flp31.Controls.Add(Me.chkPreserveProperties)
        flp31.Controls.Add(Me.btnClearROI)
        flp31.Controls.Add(Me.intInputConfidence)
        flp31.Controls.Add(Me.lblPctAutoIndex)
        Me.GroupIndexFile.Controls.Add(flp31)
        Me.chkPreserveProperties.Name = "chkPreserveProperties"
        Me.chkPreserveProperties.Text = "Preserve Properties"
        Me.chkPreserveProperties.AutoSize = True
        Me.PanelIndexFile.Name = "PanelIndexFile"
        Me.PanelIndexFile.Controls.Add(Me.DateTimePicker1)
        Me.PanelIndexFile.Controls.Add(Me.cmdGotoSvr)
        Me.PanelIndexFile.Controls.Add(Me.lblMouse)
        Me.PanelIndexFile.Controls.Add(Me.cmdBack)
        Me.PanelIndexFile.Controls.Add(Me.Label47)
        Me.DateTimePicker1.Name = "DateTimePicker1"
        Me.DateTimePicker1.Size = New Size(200, 21)
        Me.cmdGotoSvr.Name = "cmdGotoSvr"
        Me.cmdGotoSvr.Text = "Goto Svr"
        Me.cmdGotoSvr.AutoSize = True
        Me.lblMouse.Name = "lblMouse"
        Me.lblMouse.Text = "Mouse"
        Me.lblMouse.AutoSize = True
        Me.GdViewerIndexing.Name = "GdViewerIndexing"
        Me.cmdBack.Name = "cmdBack"
        Me.Label47.Name = "Label47"
        Me.Label47.AutoSize = True
        Me.ButtonItem3.Name = "ButtonItem3"
        Me.ButtonItem3.Text = "ButtonItem3"
        Me.btnBrowseAccessDB.Name = "btnBrowseAccessDB"
        Me.btnBrowseAccessDB.Text = "Browse Access DB"
        Me.btnBrowseAccessDB.AutoSize = True
        Me.gboxTargetAccess.Name = "gboxTargetAccess"
        Me.gboxTargetAccess.Text = "Target Access"
        flp32.Name = "flp32"
        flp32.AutoSize = True
        flp32.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp32.MaximumSize = New Size(720, 0)
        flp32.Location = New Point(3, 18)
        flp32.Controls.Add(Me.txtIndexAccessDB)
        flp32.Controls.Add(Me.lblAccess)
        flp32.Controls.Add(Me.btnBrowseAccessDB)
        Me.gboxTargetAccess.Controls.Add(flp32)
        Me.gboxTargetAccess.AutoSize = True
        Me.gboxTargetAccess.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.gboxTargetAccess.MinimumSize = New Size(160, 40)
        Me.gboxTargetSQL.Name = "gboxTargetSQL"
        Me.gboxTargetSQL.Text = "Target SQL"
        flp33.Name = "flp33"
        flp33.AutoSize = True
        flp33.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp33.MaximumSize = New Size(720, 0)
        flp33.Location = New Point(3, 18)
        flp33.Controls.Add(Me.txtTargetTableName)
        flp33.Controls.Add(Me.lblTableName)
        flp33.Controls.Add(Me.txtTargetSQLPassword)
        flp33.Controls.Add(Me.txtTargetSQLLogin)
        flp33.Controls.Add(Me.txtTargetSQLServer)
        flp33.Controls.Add(Me.txtTargetSQLDBName)
        flp33.Controls.Add(Me.Label40)
        flp33.Controls.Add(Me.Label41)
        flp33.Controls.Add(Me.lblTargetSQLDBName)
        flp33.Controls.Add(Me.lblTargetServer)
        Me.gboxTargetSQL.Controls.Add(flp33)
        Me.gboxTargetSQL.AutoSize = True
        Me.gboxTargetSQL.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.gboxTargetSQL.MinimumSize = New Size(160, 40)
        Me.PanelIndexing.Name = "PanelIndexing"
        flp34.Name = "flp34"
        flp34.Dock = DockStyle.Fill
        flp34.AutoScroll = True
        flp34.Controls.Add(Me.chkFeatFileSizeMgmt)
        flp34.Controls.Add(Me.chkFeatDocAssembly)
        flp34.Controls.Add(Me.gboxProcesses)
        flp34.Controls.Add(Me.gboxExtraction)
        flp34.Controls.Add(Me.gboxDocAssembly)
        flp34.Controls.Add(Me.gboxFutures)
        flp34.Controls.Add(Me.gboxPrivacy)
        flp34.Controls.Add(Me.gboxDatabases)
        Me.PanelIndexing.Controls.Add(flp34)
        Me.ItemContainer4.Name = "ItemContainer4"
        Me.ItemContainer4.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnIndexPanelZoomIn, Me.btnIndexPanelZoomOut})
        Me.btnIndexPanelZoomIn.Name = "btnIndexPanelZoomIn"
        Me.btnIndexPanelZoomIn.Text = "Index Panel Zoom In"
        Me.btnIndexPanelZoomOut.Name = "btnIndexPanelZoomOut"
        Me.btnIndexPanelZoomOut.Text = "Index Panel Zoom Out"
        Me.btnClearROI.Name = "btnClearROI"
        Me.btnClearROI.Text = "Clear ROI"
        Me.btnClearROI.AutoSize = True
        Me.intInputConfidence.Name = "intInputConfidence"
        Me.lblPctAutoIndex.Name = "lblPctAutoIndex"
        Me.lblPctAutoIndex.Text = "Pct Auto Index"
        Me.lblPctAutoIndex.AutoSize = True
        Me.btnIndexingSearch.Name = "btnIndexingSearch"
        Me.btnIndexingSearch.Text = "Indexing Search"
        Me.chkFeatSearch.Name = "chkFeatSearch"
        Me.chkFeatSearch.Text = "Search"
        Me.chkFeatSearch.AutoSize = True
        Me.chkFeatInspect.Name = "chkFeatInspect"
        Me.chkFeatInspect.Text = "Inspect"
        Me.chkFeatInspect.AutoSize = True
        Me.chkFeatRedact.Name = "chkFeatRedact"
        Me.chkFeatRedact.Text = "Redact"
        Me.chkFeatRedact.AutoSize = True
        Me.chkFeatCloudAI.Name = "chkFeatCloudAI"
        Me.chkFeatCloudAI.Text = "Cloud AI"
        Me.chkFeatCloudAI.AutoSize = True
        Me.chkFeatNLP.Name = "chkFeatNLP"
        Me.chkFeatNLP.Text = "NLP"
        Me.chkFeatNLP.AutoSize = True
        Me.chkFeatDBIndexing.Name = "chkFeatDBIndexing"
        Me.chkFeatDBIndexing.Text = "DB Indexing"
        Me.chkFeatDBIndexing.AutoSize = True
        Me.chkFeatSplitName.Name = "chkFeatSplitName"
        Me.chkFeatSplitName.Text = "Split Name"
        Me.chkFeatSplitName.AutoSize = True
        Me.chkOCRTextMining.Name = "chkOCRTextMining"
        Me.chkOCRTextMining.Text = "OCR Text Mining"
        Me.chkOCRTextMining.AutoSize = True
        Me.chkFeatBarcodeMining.Name = "chkFeatBarcodeMining"
        Me.chkFeatBarcodeMining.Text = "Barcode Mining"
        Me.chkFeatBarcodeMining.AutoSize = True
        Me.chkFeatFileSizeMgmt.Name = "chkFeatFileSizeMgmt"
        Me.chkFeatFileSizeMgmt.Text = "File Size Mgmt"
        Me.chkFeatFileSizeMgmt.AutoSize = True
        Me.chkFeatDocAssembly.Name = "chkFeatDocAssembly"
        Me.chkFeatDocAssembly.Text = "Doc Assembly"
        Me.chkFeatDocAssembly.AutoSize = True
        Me.gboxProcesses.Name = "gboxProcesses"
        Me.gboxProcesses.Text = "Processes"
        flp35.Name = "flp35"
        flp35.AutoSize = True
        flp35.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp35.MaximumSize = New Size(720, 0)
        flp35.Location = New Point(3, 18)
        flp35.Controls.Add(Me.chkFeatBatchWatch)
        flp35.Controls.Add(Me.chkFeatQuadThreads)
        flp35.Controls.Add(Me.chkFeatDualThreads)
        flp35.Controls.Add(Me.chkFeatServers)
        flp35.Controls.Add(Me.chkFeatRunAsService)
        flp35.Controls.Add(Me.chkFeatNotifications)
        Me.gboxProcesses.Controls.Add(flp35)
        Me.gboxProcesses.AutoSize = True
        Me.gboxProcesses.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.gboxProcesses.MinimumSize = New Size(160, 40)
        Me.gboxExtraction.Name = "gboxExtraction"
        Me.gboxExtraction.Text = "Extraction"
        flp36.Name = "flp36"
        flp36.AutoSize = True
        flp36.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp36.MaximumSize = New Size(720, 0)
        flp36.Location = New Point(3, 18)
        flp36.Controls.Add(Me.chkFeatSplitName)
        flp36.Controls.Add(Me.chkOCRTextMining)
        flp36.Controls.Add(Me.chkFeatBarcodeMining)
        flp36.Controls.Add(Me.chkFeatFileNaming)
        flp36.Controls.Add(Me.chkFeatDualOCR)
        Me.gboxExtraction.Controls.Add(flp36)
        Me.gboxExtraction.AutoSize = True
        Me.gboxExtraction.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.gboxExtraction.MinimumSize = New Size(160, 40)
        Me.gboxDocAssembly.Name = "gboxDocAssembly"
        Me.gboxDocAssembly.Text = "Doc Assembly"
        flp37.Name = "flp37"
        flp37.AutoSize = True
        flp37.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp37.MaximumSize = New Size(720, 0)
        flp37.Location = New Point(3, 18)
        flp37.Controls.Add(Me.chkFeatAutoIndex)
        Me.gboxDocAssembly.Controls.Add(flp37)
        Me.gboxDocAssembly.AutoSize = True
        Me.gboxDocAssembly.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.gboxDocAssembly.MinimumSize = New Size(160, 40)
        Me.chkFeatAutoIndex.Name = "chkFeatAutoIndex"
        Me.chkFeatAutoIndex.Text = "Auto Index"
        Me.chkFeatAutoIndex.AutoSize = True
        Me.gboxFutures.Name = "gboxFutures"
        Me.gboxFutures.Text = "Futures"
        flp38.Name = "flp38"
        flp38.AutoSize = True
        flp38.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp38.MaximumSize = New Size(720, 0)
        flp38.Location = New Point(3, 18)
        flp38.Controls.Add(Me.chkFeatBookmarks)
        flp38.Controls.Add(Me.chkFeatAnnotations)
        flp38.Controls.Add(Me.chkFeatFormMgr)
        flp38.Controls.Add(Me.chkFeatConfigPatterns)
        flp38.Controls.Add(Me.chkFeatQualityAuditor)
        Me.gboxFutures.Controls.Add(flp38)
        Me.gboxFutures.AutoSize = True
        Me.gboxFutures.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.gboxFutures.MinimumSize = New Size(160, 40)
        Me.chkFeatAuditor.Name = "chkFeatAuditor"
        Me.chkFeatAuditor.Text = "Auditor"
        Me.chkFeatAuditor.AutoSize = True
        Me.chkFeatBookmarks.Name = "chkFeatBookmarks"
        Me.chkFeatBookmarks.Text = "Bookmarks"
        Me.chkFeatBookmarks.AutoSize = True
        Me.chkFeatAnnotations.Name = "chkFeatAnnotations"
        Me.chkFeatAnnotations.Text = "Annotations"
        Me.chkFeatAnnotations.AutoSize = True
        Me.chkFeatFormMgr.Name = "chkFeatFormMgr"
        Me.chkFeatFormMgr.Text = "Form Mgr"
        Me.chkFeatFormMgr.AutoSize = True
        Me.ItemContainer6.Name = "ItemContainer6"
        Me.ItemContainer6.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnZoomDocsIn, Me.btnZoomDocsOut})
        Me.btnZoomDocsIn.Name = "btnZoomDocsIn"
        Me.btnZoomDocsIn.Text = "Zoom Docs In"
        Me.btnZoomDocsOut.Name = "btnZoomDocsOut"
        Me.btnZoomDocsOut.Text = "Zoom Docs Out"
        Me.ItemContainer7.Name = "ItemContainer7"
        Me.ItemContainer7.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ButtonItem1, Me.ButtonItem2})
        Me.ButtonItem1.Name = "ButtonItem1"
        Me.ButtonItem1.Text = "ButtonItem1"
        Me.ButtonItem2.Name = "ButtonItem2"
        Me.ButtonItem2.Text = "ButtonItem2"
        Me.ItemContainer8.Name = "ItemContainer8"
        Me.ItemContainer8.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ButtonItem4, Me.ButtonItem5})
        Me.ButtonItem4.Name = "ButtonItem4"
        Me.ButtonItem4.Text = "ButtonItem4"
        Me.ButtonItem5.Name = "ButtonItem5"
        Me.ButtonItem5.Text = "ButtonItem5"
        Me.scDTBottom.Name = "scDTBottom"
        Me.scDTBottom.Orientation = System.Windows.Forms.Orientation.Horizontal
        Me.PanelPrivacy.Dock = DockStyle.Fill
        Me.scDTBottom.Panel1.Controls.Add(Me.PanelPrivacy)
        Me.scMiningRight.Dock = DockStyle.Fill
        Me.scDTBottom.Panel2.Controls.Add(Me.scMiningRight)
        Me.PanelTextMining.Dock = DockStyle.Top
        Me.scDTBottom.Panel2.Controls.Add(Me.PanelTextMining)
        Me.PanelPrivacy.Name = "PanelPrivacy"
        flp39.Name = "flp39"
        flp39.Dock = DockStyle.Fill
        flp39.AutoScroll = True
        flp39.Controls.Add(Me.txtSimpleField3)
        flp39.Controls.Add(Me.txtSimpleField2)
        flp39.Controls.Add(Me.txtSimpleField1)
        flp39.Controls.Add(Me.btnSetField2Zone)
        flp39.Controls.Add(Me.btnSetField3Zone)
        flp39.Controls.Add(Me.btnSetField1Zone)
        flp39.Controls.Add(Me.gboxFileName)
        flp39.Controls.Add(Me.btnDocTypeDeleteZone)
        flp39.Controls.Add(Me.lblSampleFile)
        flp39.Controls.Add(Me.chkZone5)
        flp39.Controls.Add(Me.chkZone4)
        flp39.Controls.Add(Me.chkZone3)
        flp39.Controls.Add(Me.chkZone2)
        flp39.Controls.Add(Me.chkZone1)
        flp39.Controls.Add(Me.lblField3Confidence)
        flp39.Controls.Add(Me.lblField2Confidence)
        flp39.Controls.Add(Me.lblField1Confidence)
        Me.PanelPrivacy.Controls.Add(flp39)
        Me.txtSimpleField3.Name = "txtSimpleField3"
        Me.txtSimpleField3.Size = New Size(200, 21)
        Me.txtSimpleField2.Name = "txtSimpleField2"
        Me.txtSimpleField2.Size = New Size(200, 21)
        Me.txtSimpleField1.Name = "txtSimpleField1"
        Me.txtSimpleField1.Size = New Size(200, 21)
        Me.btnSetField2Zone.Name = "btnSetField2Zone"
        Me.btnSetField2Zone.Text = "Set Field 2 Zone"
        Me.btnSetField2Zone.AutoSize = True
        Me.btnSetField3Zone.Name = "btnSetField3Zone"
        Me.btnSetField3Zone.Text = "Set Field 3 Zone"
        Me.btnSetField3Zone.AutoSize = True
        Me.btnSetField1Zone.Name = "btnSetField1Zone"
        Me.btnSetField1Zone.Text = "Set Field 1 Zone"
        Me.btnSetField1Zone.AutoSize = True
        Me.ribbonMiningViewer.Name = "ribbonMiningViewer"
        Me.ribbonMiningViewer.Text = "Mining Viewer"
        Me.ribbonMiningViewer.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnMiningZoomExtents, Me.btnMiningZoomIn, Me.btnMiningZoomOut, Me.btnMiningZoomWin, Me.btnMiningRotate, Me.btnMiningPan, Me.ButtonItem6, Me.ButtonItem7, Me.ItemContainer13})
        Me.btnMiningZoomExtents.Name = "btnMiningZoomExtents"
        Me.btnMiningZoomExtents.Text = "Mining Zoom Extents"
        Me.btnMiningZoomIn.Name = "btnMiningZoomIn"
        Me.btnMiningZoomIn.Text = "Mining Zoom In"
        Me.btnMiningZoomOut.Name = "btnMiningZoomOut"
        Me.btnMiningZoomOut.Text = "Mining Zoom Out"
        Me.btnMiningZoomWin.Name = "btnMiningZoomWin"
        Me.btnMiningZoomWin.Text = "Mining Zoom Win"
        Me.btnMiningRotate.Name = "btnMiningRotate"
        Me.btnMiningRotate.Text = "Mining Rotate"
        Me.btnMiningPan.Name = "btnMiningPan"
        Me.btnMiningPan.Text = "Mining Pan"
        Me.PanelTextMining.Name = "PanelTextMining"
        Me.scMiningRight.Name = "scMiningRight"
        Me.gdviewerminingOverview.Dock = DockStyle.Fill
        Me.scMiningRight.Panel1.Controls.Add(Me.gdviewerminingOverview)
        Me.ribbonMiningViewer.Dock = DockStyle.Top
        Me.ribbonMiningViewer.AutoSize = True
        Me.scMiningRight.Panel1.Controls.Add(Me.ribbonMiningViewer)
        flp40.Name = "flp40"
        flp40.Dock = DockStyle.Fill
        flp40.AutoScroll = True
        flp40.Controls.Add(Me.LabelX33)
        flp40.Controls.Add(Me.txtBarcodeConfidence)
        flp40.Controls.Add(Me.txtBarcodeExtraction)
        flp40.Controls.Add(Me.LabelX35)
        flp40.Controls.Add(Me.txtBarcodeType)
        flp40.Controls.Add(Me.btnEditZone2Regex)
        flp40.Controls.Add(Me.btnEditZone3Regex)
        flp40.Controls.Add(Me.btnEditZone1Regex)
        flp40.Controls.Add(Me.lblZone1Regex)
        flp40.Controls.Add(Me.lblZone3Regex)
        flp40.Controls.Add(Me.lblZone2Regex)
        Me.gboxBarcodeResults.Dock = DockStyle.Top
        Me.scMiningRight.Panel2.Controls.Add(Me.gboxBarcodeResults)
        Me.scMiningRight.Panel2.Controls.Add(flp40)
        Me.btnBrowseForSample.Name = "btnBrowseForSample"
        Me.btnBrowseForSample.Text = "Browse For Sample"
        Me.gdviewerminingOverview.Name = "gdviewerminingOverview"
        Me.LabelX33.Name = "LabelX33"
        Me.LabelX33.AutoSize = True
        Me.txtBarcodeConfidence.Name = "txtBarcodeConfidence"
        Me.txtBarcodeConfidence.Size = New Size(200, 21)
        Me.txtBarcodeExtraction.Name = "txtBarcodeExtraction"
        Me.txtBarcodeExtraction.Size = New Size(200, 21)
        Me.btnIndexClose.Name = "btnIndexClose"
        Me.btnIndexClose.Text = "Index Close"
        Me.btnIndexDoc.Name = "btnIndexDoc"
        Me.btnIndexDoc.Text = "Index Doc"
        Me.btnSkipFile.Name = "btnSkipFile"
        Me.btnSkipFile.Text = "Skip File"
        Me.LabelX35.Name = "LabelX35"
        Me.LabelX35.AutoSize = True
        Me.txtBarcodeType.Name = "txtBarcodeType"
        Me.txtBarcodeType.Size = New Size(200, 21)
        Me.TabItem2.Name = "TabItem2"
        Me.TabItem2.Text = "TabItem2"
        Me.chkFeatFileNaming.Name = "chkFeatFileNaming"
        Me.chkFeatFileNaming.Text = "File Naming"
        Me.chkFeatFileNaming.AutoSize = True
        Me.btnDocsNew.Name = "btnDocsNew"
        Me.btnDocsNew.Text = "Docs New"
        Me.btnEditZone2Regex.Name = "btnEditZone2Regex"
        Me.btnEditZone2Regex.Text = "Edit Zone 2 Regex"
        Me.btnEditZone2Regex.AutoSize = True
        Me.btnEditZone3Regex.Name = "btnEditZone3Regex"
        Me.btnEditZone3Regex.Text = "Edit Zone 3 Regex"
        Me.btnEditZone3Regex.AutoSize = True
        Me.btnEditZone1Regex.Name = "btnEditZone1Regex"
        Me.btnEditZone1Regex.Text = "Edit Zone 1 Regex"
        Me.btnEditZone1Regex.AutoSize = True
        Me.lblZone1Regex.Name = "lblZone1Regex"
        Me.lblZone1Regex.Text = "Zone 1 Regex"
        Me.lblZone1Regex.AutoSize = True
        Me.ButtonItem6.Name = "ButtonItem6"
        Me.ButtonItem6.Text = "ButtonItem6"
        Me.ButtonItem7.Name = "ButtonItem7"
        Me.ButtonItem7.Text = "ButtonItem7"
        Me.ItemContainer13.Name = "ItemContainer13"
        Me.ItemContainer13.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnDocsTreeGXZoomIN, Me.btnDocsTreeGXZoomOut})
        Me.lblSearchProfile.Name = "lblSearchProfile"
        Me.lblSearchProfile.Text = "Search Profile"
        Me.gboxBarcodeResults.Name = "gboxBarcodeResults"
        Me.gboxBarcodeResults.Text = "Barcode Results"
        flp41.Name = "flp41"
        flp41.Dock = DockStyle.Fill
        flp41.AutoScroll = True
        flp41.Controls.Add(Me.LabelX36)
        flp41.Controls.Add(Me.txtResultsBarTypes)
        flp41.Controls.Add(Me.LabelX37)
        flp41.Controls.Add(Me.txtResultsBarConfidence)
        flp41.Controls.Add(Me.txtResultsBarcodes)
        Me.gboxBarcodeResults.Controls.Add(flp41)
        Me.LabelX36.Name = "LabelX36"
        Me.LabelX36.AutoSize = True
        Me.txtResultsBarTypes.Name = "txtResultsBarTypes"
        Me.txtResultsBarTypes.Size = New Size(200, 21)
        Me.LabelX37.Name = "LabelX37"
        Me.LabelX37.AutoSize = True
        Me.txtResultsBarConfidence.Name = "txtResultsBarConfidence"
        Me.txtResultsBarConfidence.Size = New Size(200, 21)
        Me.txtResultsBarcodes.Name = "txtResultsBarcodes"
        Me.txtResultsBarcodes.Size = New Size(200, 21)
        Me.TabControlPanelWatch.Name = "TabControlPanelWatch"
        Me.scHome.Dock = DockStyle.Top
        Me.TabControlPanelWatch.Controls.Add(Me.scHome)
        Me.TabItemWatch.Name = "TabItemWatch"
        Me.TabItemWatch.Text = "Watch"
        Me.TabItemWatching.Name = "TabItemWatching"
        Me.TabItemWatching.Text = "Watching"
        Me.intExtractionConfidence.Name = "intExtractionConfidence"
        Me.Label43.Name = "Label43"
        Me.Label43.AutoSize = True
        Me.scAuditRight.Name = "scAuditRight"
        Me.lvAuditSuspects.Dock = DockStyle.Fill
        Me.scAuditRight.Panel1.Controls.Add(Me.lvAuditSuspects)
        Me.GdViewerAuditor.Dock = DockStyle.Fill
        Me.scAuditRight.Panel2.Controls.Add(Me.GdViewerAuditor)
        Me.MetroTileItem1.Name = "MetroTileItem1"
        Me.MetroTileItem1.TitleText = "Metro Tile Item 1"
        Me.chkFeatBatchWatch.Name = "chkFeatBatchWatch"
        Me.chkFeatBatchWatch.Text = "Batch Watch"
        Me.chkFeatBatchWatch.AutoSize = True
        Me.gboxPrivacy.Name = "gboxPrivacy"
        Me.gboxPrivacy.Text = "Privacy"
        flp42.Name = "flp42"
        flp42.AutoSize = True
        flp42.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp42.MaximumSize = New Size(720, 0)
        flp42.Location = New Point(3, 18)
        flp42.Controls.Add(Me.chkFeatInspect)
        flp42.Controls.Add(Me.chkFeatRedact)
        flp42.Controls.Add(Me.chkFeatAuditor)
        Me.gboxPrivacy.Controls.Add(flp42)
        Me.gboxPrivacy.AutoSize = True
        Me.gboxPrivacy.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.gboxPrivacy.MinimumSize = New Size(160, 40)
        Me.gboxDatabases.Name = "gboxDatabases"
        Me.gboxDatabases.Text = "Databases"
        flp43.Name = "flp43"
        flp43.AutoSize = True
        flp43.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp43.MaximumSize = New Size(720, 0)
        flp43.Location = New Point(3, 18)
        flp43.Controls.Add(Me.chkFeatSearch)
        flp43.Controls.Add(Me.chkFeatCloudAI)
        flp43.Controls.Add(Me.chkFeatNLP)
        flp43.Controls.Add(Me.chkFeatDBIndexing)
        Me.gboxDatabases.Controls.Add(flp43)
        Me.gboxDatabases.AutoSize = True
        Me.gboxDatabases.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.gboxDatabases.MinimumSize = New Size(160, 40)
        Me.lblZone3Regex.Name = "lblZone3Regex"
        Me.lblZone3Regex.Text = "Zone 3 Regex"
        Me.lblZone3Regex.AutoSize = True
        Me.lblZone2Regex.Name = "lblZone2Regex"
        Me.lblZone2Regex.Text = "Zone 2 Regex"
        Me.lblZone2Regex.AutoSize = True
        Me.chkFeatConfigPatterns.Name = "chkFeatConfigPatterns"
        Me.chkFeatConfigPatterns.Text = "Config Patterns"
        Me.chkFeatConfigPatterns.AutoSize = True
        Me.btnIndexPrevPage.Name = "btnIndexPrevPage"
        Me.btnIndexPrevPage.Text = "Index Prev Page"
        Me.btnIndexNextPage.Name = "btnIndexNextPage"
        Me.btnIndexNextPage.Text = "Index Next Page"
        Me.optDBCloud.Name = "optDBCloud"
        Me.optDBCloud.Text = "DB Cloud"
        Me.optDBCloud.AutoSize = True
        Me.optDBMySQL.Name = "optDBMySQL"
        Me.optDBMySQL.Text = "DB My SQL"
        Me.optDBMySQL.AutoSize = True
        Me.gboxIndexPath.Name = "gboxIndexPath"
        Me.gboxIndexPath.Text = "Index Path"
        flp44.Name = "flp44"
        flp44.AutoSize = True
        flp44.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp44.MaximumSize = New Size(720, 0)
        flp44.Location = New Point(3, 18)
        flp44.Controls.Add(Me.CheckBox1)
        flp44.Controls.Add(Me.btnIndexSourceFolder)
        flp44.Controls.Add(Me.LabelX38)
        flp44.Controls.Add(Me.btnIndexBackupFolder)
        flp44.Controls.Add(Me.txtIndexSourceFolder)
        flp44.Controls.Add(Me.btnIndexDestFolder)
        flp44.Controls.Add(Me.txtIndexBackupFolder)
        flp44.Controls.Add(Me.LabelX40)
        flp44.Controls.Add(Me.txtIndexDestFolder)
        flp44.Controls.Add(Me.btnSaveIndexProfile)
        Me.gboxIndexPath.Controls.Add(flp44)
        Me.gboxIndexPath.AutoSize = True
        Me.gboxIndexPath.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.gboxIndexPath.MinimumSize = New Size(160, 40)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.AutoSize = True
        Me.btnIndexSourceFolder.Name = "btnIndexSourceFolder"
        Me.btnIndexSourceFolder.Text = "Index Source Folder"
        Me.btnIndexSourceFolder.AutoSize = True
        Me.LabelX38.Name = "LabelX38"
        Me.LabelX38.AutoSize = True
        Me.btnIndexBackupFolder.Name = "btnIndexBackupFolder"
        Me.btnIndexBackupFolder.Text = "Index Backup Folder"
        Me.btnIndexBackupFolder.AutoSize = True
        Me.txtIndexSourceFolder.Name = "txtIndexSourceFolder"
        Me.txtIndexSourceFolder.Size = New Size(200, 21)
        Me.btnIndexDestFolder.Name = "btnIndexDestFolder"
        Me.btnIndexDestFolder.Text = "Index Dest Folder"
        Me.btnIndexDestFolder.AutoSize = True
        Me.txtIndexBackupFolder.Name = "txtIndexBackupFolder"
        Me.txtIndexBackupFolder.Size = New Size(200, 21)
        Me.LabelX40.Name = "LabelX40"
        Me.LabelX40.AutoSize = True
        Me.txtIndexDestFolder.Name = "txtIndexDestFolder"
        Me.txtIndexDestFolder.Size = New Size(200, 21)
        Me.btnSaveIndexProfile.Name = "btnSaveIndexProfile"
        Me.btnSaveIndexProfile.Text = "Save Index Profile"
        Me.btnSaveIndexProfile.AutoSize = True
        Me.gboxMisc.Name = "gboxMisc"
        Me.gboxMisc.Text = "Misc"
        flp45.Name = "flp45"
        flp45.AutoSize = True
        flp45.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp45.MaximumSize = New Size(720, 0)
        flp45.Location = New Point(3, 18)
        flp45.Controls.Add(Me.NumericDebugger)
        flp45.Controls.Add(Me.chkExpect2Pages)
        flp45.Controls.Add(Me.chkExportCSVofBarcodes)
        flp45.Controls.Add(Me.chkDuplicateCoverPage)
        flp45.Controls.Add(Me.Label49)
        flp45.Controls.Add(Me.numExpectCoverPageBarcodes)
        flp45.Controls.Add(Me.chkRejectIfNoFirstPageBC)
        Me.gboxMisc.Controls.Add(flp45)
        Me.gboxMisc.AutoSize = True
        Me.gboxMisc.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.gboxMisc.MinimumSize = New Size(160, 40)
        Me.chkExpect2Pages.Name = "chkExpect2Pages"
        Me.chkExpect2Pages.Text = "Expect 2 Pages"
        Me.chkExpect2Pages.AutoSize = True
        Me.chkExportCSVofBarcodes.Name = "chkExportCSVofBarcodes"
        Me.chkExportCSVofBarcodes.Text = "Export CS Vof Barcodes"
        Me.chkExportCSVofBarcodes.AutoSize = True
        Me.chkDuplicateCoverPage.Name = "chkDuplicateCoverPage"
        Me.chkDuplicateCoverPage.Text = "Duplicate Cover Page"
        Me.chkDuplicateCoverPage.AutoSize = True
        Me.Label49.Name = "Label49"
        Me.Label49.AutoSize = True
        Me.numExpectCoverPageBarcodes.Name = "numExpectCoverPageBarcodes"
        Me.lblIndexingPage.Name = "lblIndexingPage"
        Me.lblIndexingPage.Text = "Indexing Page"
        Me.cmbSearchSize.Name = "cmbSearchSize"
        Me.cmbSearchSize.Size = New Size(200, 21)
        Me.btnSearchPrint.Name = "btnSearchPrint"
        Me.btnSearchPrint.Text = "Search Print"
        Me.exPanelBarcodeExtraction.Name = "exPanelBarcodeExtraction"
        Me.exPanelBarcodeExtraction.TitleText = "Barcode Extraction"
        Me.exPanelTextExtraction.Name = "exPanelTextExtraction"
        Me.exPanelTextExtraction.TitleText = "Text Extraction"
        Me.MetroTileItem6.Name = "MetroTileItem6"
        Me.MetroTileItem6.TitleText = "Metro Tile Item 6"
        Me.mtProcessed.Name = "mtProcessed"
        Me.mtProcessed.TitleText = "Processed"
        Me.mtPendingTasks.Name = "mtPendingTasks"
        Me.mtPendingTasks.TitleText = "Pending Tasks"
        Me.mtRejects.Name = "mtRejects"
        Me.mtRejects.TitleText = "Rejects"
        Me.mtQA.Name = "mtQA"
        Me.mtQA.TitleText = "QA"
        Me.mtPrivacyAudit.Name = "mtPrivacyAudit"
        Me.mtPrivacyAudit.TitleText = "Privacy Audit"
        Me.chkFeatQuadThreads.Name = "chkFeatQuadThreads"
        Me.chkFeatQuadThreads.Text = "Quad Threads"
        Me.chkFeatQuadThreads.AutoSize = True
        Me.chkFeatDualThreads.Name = "chkFeatDualThreads"
        Me.chkFeatDualThreads.Text = "Dual Threads"
        Me.chkFeatDualThreads.AutoSize = True
        Me.TabControlExtraction.Name = "TabControlExtraction"
        Me.TabControlPanel30.Name = "TabControlPanel30"
        flp46.Name = "flp46"
        flp46.Dock = DockStyle.Fill
        flp46.AutoScroll = True
        flp46.Controls.Add(Me.LabelX41)
        flp46.Controls.Add(Me.Label14)
        flp46.Controls.Add(Me.txtBarDelimiter)
        Me.TabControlPanel30.Controls.Add(flp46)
        Me.TabItemExtractText.Name = "TabItemExtractText"
        Me.TabItemExtractText.Text = "Extract Text"
        Me.LabelX41.Name = "LabelX41"
        Me.LabelX41.AutoSize = True
        Me.GroupBox18.Name = "GroupBox18"
        Me.Label14.Name = "Label14"
        Me.Label14.AutoSize = True
        Me.txtBarDelimiter.Name = "txtBarDelimiter"
        Me.txtBarDelimiter.Size = New Size(200, 21)
        Me.scSettingsMain.Name = "scSettingsMain"
        Me.scSettingsMain.Size = New Size(1000, 600)
        Me.scSettingsMain.SplitterDistance = 240
        Me.scSettingsMain.FixedPanel = FixedPanel.Panel1
        Me.AdvTreeDocTypes.Dock = DockStyle.Fill
        Me.scSettingsMain.Panel1.Controls.Add(Me.AdvTreeDocTypes)
        Me.lblProfileName.Dock = DockStyle.Top
        Me.scSettingsMain.Panel1.Controls.Add(Me.lblProfileName)
        Me.TabControlSettings.Dock = DockStyle.Fill
        Me.scSettingsMain.Panel2.Controls.Add(Me.TabControlSettings)
        Me.LabelX31.Name = "LabelX31"
        Me.LabelX31.AutoSize = True
        Me.Label5.Name = "Label5"
        Me.Label5.AutoSize = True
        Me.intDTbarConfidence.Name = "intDTbarConfidence"
        Me.Label6.Name = "Label6"
        Me.Label6.AutoSize = True
        Me.txtDTBarSeparator.Name = "txtDTBarSeparator"
        Me.txtDTBarSeparator.Size = New Size(200, 21)
        Me.TabControlPanel32.Name = "TabControlPanel32"
        flp47.Name = "flp47"
        flp47.Dock = DockStyle.Fill
        flp47.AutoScroll = True
        flp47.Controls.Add(Me.LabelX31)
        flp47.Controls.Add(Me.Label5)
        flp47.Controls.Add(Me.intDTbarConfidence)
        flp47.Controls.Add(Me.Label6)
        flp47.Controls.Add(Me.txtDTBarSeparator)
        Me.TabControlPanel32.Controls.Add(flp47)
        Me.LabelItem2.Name = "LabelItem2"
        Me.cmbNavigationFields.Name = "cmbNavigationFields"
        Me.cmbNavigationFields.Items.AddRange(New Object() {Me.ComboItem33})
        Me.ComboItem33.Text = "ComboItem33"
        Me.cmbSearchProfiles2.Name = "cmbSearchProfiles2"
        Me.cmbSearchProfiles.Name = "cmbSearchProfiles"
        Me.cmbSearchProfiles.Items.AddRange(New Object() {Me.ComboPDFNone, Me.cmbPDF40, Me.cmbPDF25sAES2, Me.cmbHighlightInfractions})
        Me.TabControlPanel34.Name = "TabControlPanel34"
        Me.gboxOCRTest.Dock = DockStyle.Fill
        Me.TabControlPanel34.Controls.Add(Me.gboxOCRTest)
        flp48.Name = "flp48"
        flp48.Dock = DockStyle.Top
        flp48.AutoSize = True
        flp48.Controls.Add(Me.GroupBox11)
        Me.panelOCR.Dock = DockStyle.Top
        Me.TabControlPanel34.Controls.Add(Me.panelOCR)
        Me.TabControlPanel34.Controls.Add(flp48)
        Me.gboxOCRTest.Name = "gboxOCRTest"
        Me.gboxOCRTest.Text = "OCR Test"
        flp49.Name = "flp49"
        flp49.Dock = DockStyle.Fill
        flp49.AutoScroll = True
        flp49.Controls.Add(Me.txtOCRTesseractResults)
        flp49.Controls.Add(Me.lblNativeOCR)
        flp49.Controls.Add(Me.txtOCRLanmeRixResults)
        flp49.Controls.Add(Me.lblTesseractOCR)
        Me.GdViewerOCRImageProcessed.Size = New Size(400, 300)
        flp49.Controls.Add(Me.GdViewerOCRImageProcessed)
        flp49.Controls.Add(Me.Label8)
        flp49.Controls.Add(Me.lblSourceZone)
        Me.GdViewerOCROriginal.Size = New Size(400, 300)
        flp49.Controls.Add(Me.GdViewerOCROriginal)
        flp49.Controls.Add(Me.btnOCRTestProcess)
        flp49.Controls.Add(Me.RatingStarTesseract)
        flp49.Controls.Add(Me.RatingStarNicom)
        flp49.Controls.Add(Me.cmbZoneSelector)
        Me.rtbTessOCRTest.Size = New Size(400, 300)
        flp49.Controls.Add(Me.rtbTessOCRTest)
        Me.rtbLanmeRixOCRTest.Size = New Size(400, 300)
        flp49.Controls.Add(Me.rtbLanmeRixOCRTest)
        flp49.Controls.Add(Me.rbOCRHighestConfidence)
        flp49.Controls.Add(Me.Label7)
        flp49.Controls.Add(Me.txtOCRSettingsRegex)
        Me.gboxOCRTest.Controls.Add(flp49)
        Me.txtOCRTesseractResults.Name = "txtOCRTesseractResults"
        Me.txtOCRTesseractResults.Size = New Size(200, 21)
        Me.lblNativeOCR.Name = "lblNativeOCR"
        Me.lblNativeOCR.Text = "Native OCR"
        Me.lblNativeOCR.AutoSize = True
        Me.txtOCRLanmeRixResults.Name = "txtOCRLanmeRixResults"
        Me.txtOCRLanmeRixResults.Size = New Size(200, 21)
        Me.lblTesseractOCR.Name = "lblTesseractOCR"
        Me.lblTesseractOCR.Text = "Tesseract OCR"
        Me.lblTesseractOCR.AutoSize = True
        Me.GdViewerOCRImageProcessed.Name = "GdViewerOCRImageProcessed"
        Me.Label8.Name = "Label8"
        Me.Label8.AutoSize = True
        Me.lblSourceZone.Name = "lblSourceZone"
        Me.lblSourceZone.Text = "Source Zone"
        Me.lblSourceZone.AutoSize = True
        Me.GdViewerOCROriginal.Name = "GdViewerOCROriginal"
        Me.btnOCRTestProcess.Name = "btnOCRTestProcess"
        Me.btnOCRTestProcess.Text = "OCR Test Process"
        Me.btnOCRTestProcess.AutoSize = True
        Me.RatingStarTesseract.Name = "RatingStarTesseract"
        Me.RatingStarNicom.Name = "RatingStarNicom"
        Me.ComboPDFNone.Text = "PDF None"
        Me.cmbPDF40.Text = "PDF 40"
        Me.cmbPDF25sAES2.Text = "PDF 25s AES 2"
        Me.GroupBox2.Name = "GroupBox2"
        Me.gBoxDRM.Name = "gBoxDRM"
        Me.gBoxDRM.Text = "DRM"
        flp50.Name = "flp50"
        flp50.AutoSize = True
        flp50.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp50.MaximumSize = New Size(720, 0)
        flp50.Location = New Point(3, 18)
        flp50.Controls.Add(Me.chkDisablePrint)
        flp50.Controls.Add(Me.chkDisableModify)
        flp50.Controls.Add(Me.chkDisableCopy)
        Me.gBoxDRM.Controls.Add(flp50)
        Me.gBoxDRM.AutoSize = True
        Me.gBoxDRM.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.gBoxDRM.MinimumSize = New Size(160, 40)
        Me.gboxSave.Name = "gboxSave"
        Me.gboxSave.Text = "Save"
        flp51.Name = "flp51"
        flp51.AutoSize = True
        flp51.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp51.MaximumSize = New Size(720, 0)
        flp51.Location = New Point(3, 18)
        flp51.Controls.Add(Me.chkSavetoPDFA)
        flp51.Controls.Add(Me.chkSearchablePDF)
        Me.gboxSave.Controls.Add(flp51)
        Me.gboxSave.AutoSize = True
        Me.gboxSave.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.gboxSave.MinimumSize = New Size(160, 40)
        Me.cmbHighlightInfractions.Text = "Highlight Infractions"
        Me.chkOCRZoneThicken.Name = "chkOCRZoneThicken"
        Me.chkOCRZoneThicken.Text = "OCR Zone Thicken"
        Me.chkOCRZoneThicken.AutoSize = True
        Me.LabelX42.Name = "LabelX42"
        Me.LabelX42.AutoSize = True
        Me.sldOCRSensitivity.Name = "sldOCRSensitivity"
        Me.LabelX43.Name = "LabelX43"
        Me.LabelX43.AutoSize = True
        Me.sldOCRThreshold.Name = "sldOCRThreshold"
        Me.GdViewerEnhanceAfter.Name = "GdViewerEnhanceAfter"
        Me.Label17.Name = "Label17"
        Me.Label17.AutoSize = True
        Me.chkSettingsDisplayVertical.Name = "chkSettingsDisplayVertical"
        Me.chkSettingsDisplayVertical.Text = "Settings Display Vertical"
        Me.chkSettingsDisplayVertical.AutoSize = True
        Me.cmbSettingsStampEncoding.Name = "cmbSettingsStampEncoding"
        Me.cmbSettingsStampEncoding.Size = New Size(200, 21)
        Me.cmbSettingsStampEncoding.Items.AddRange(New Object() {Me.comboCode128, Me.ComboCode39, Me.ComboQRCode})
        Me.comboCode128.Text = "Code 128"
        Me.ComboCode39.Text = "Code 39"
        Me.ComboQRCode.Text = "QR Code"
        Me.chkSettingsStampShowText.Name = "chkSettingsStampShowText"
        Me.chkSettingsStampShowText.Text = "Settings Stamp Show Text"
        Me.chkSettingsStampShowText.AutoSize = True
        Me.Label13.Name = "Label13"
        Me.Label13.AutoSize = True
        Me.intInputSettingsStampYPosition.Name = "intInputSettingsStampYPosition"
        Me.intInputSettingsStampXPosition.Name = "intInputSettingsStampXPosition"
        Me.Label18.Name = "Label18"
        Me.Label18.AutoSize = True
        Me.chkSettingsThicken.Name = "chkSettingsThicken"
        Me.chkSettingsThicken.Text = "Settings Thicken"
        Me.chkSettingsThicken.AutoSize = True
        Me.chkSettingsSmoothEdges.Name = "chkSettingsSmoothEdges"
        Me.chkSettingsSmoothEdges.Text = "Settings Smooth Edges"
        Me.chkSettingsSmoothEdges.AutoSize = True
        Me.cmbStampingScript.Name = "cmbStampingScript"
        Me.cmbStampingScript.Size = New Size(200, 21)
        Me.cmbStampingScript.Items.AddRange(New Object() {Me.comboFileName, Me.combFullPath, Me.combFolderName})
        Me.comboFileName.Text = "File Name"
        Me.combFullPath.Text = "Full Path"
        Me.combFolderName.Text = "Folder Name"
        Me.lblAboutEdition2.Name = "lblAboutEdition2"
        Me.lblAboutEdition2.Text = "About Edition 2"
        Me.lblAboutEdition2.AutoSize = True
        Me.chkFeatDualOCR.Name = "chkFeatDualOCR"
        Me.chkFeatDualOCR.Text = "Dual OCR"
        Me.chkFeatDualOCR.AutoSize = True
        Me.chkFeatServers.Name = "chkFeatServers"
        Me.chkFeatServers.Text = "Servers"
        Me.chkFeatServers.AutoSize = True
        Me.chkFeatQualityAuditor.Name = "chkFeatQualityAuditor"
        Me.chkFeatQualityAuditor.Text = "Quality Auditor"
        Me.chkFeatQualityAuditor.AutoSize = True
        Me.chkFeatRunAsService.Name = "chkFeatRunAsService"
        Me.chkFeatRunAsService.Text = "Run As Service"
        Me.chkFeatRunAsService.AutoSize = True
        Me.chkFeatNotifications.Name = "chkFeatNotifications"
        Me.chkFeatNotifications.Text = "Notifications"
        Me.chkFeatNotifications.AutoSize = True
        Me.btnZoomSearchIn.Name = "btnZoomSearchIn"
        Me.btnZoomSearchIn.Text = "Zoom Search In"
        Me.btnZoomSearchOut.Name = "btnZoomSearchOut"
        Me.btnZoomSearchOut.Text = "Zoom Search Out"
        Me.cmbZoneSelector.Name = "cmbZoneSelector"
        Me.cmbZoneSelector.Size = New Size(200, 21)
        Me.cmbZoneSelector.Items.AddRange(New Object() {"Zone 1", "Zone 2", "Zone 3", "Zone 4", "Zone 5"})
        Me.TabControlPanel36.Name = "TabControlPanel36"
        Me.PanelFolders.Dock = DockStyle.Fill
        Me.TabControlPanel36.Controls.Add(Me.PanelFolders)
        Me.TabSettingsFolders.Name = "TabSettingsFolders"
        Me.TabSettingsFolders.Text = "Folders"
        Me.PanelFolders.Name = "PanelFolders"
        flp52.Name = "flp52"
        flp52.Dock = DockStyle.Fill
        flp52.AutoScroll = True
        flp52.Controls.Add(Me.exPanelNaming)
        flp52.Controls.Add(Me.gboxFolder)
        flp52.Controls.Add(Me.exPanelProcess)
        Me.PanelFolders.Controls.Add(flp52)
        Me.exPanelNaming.Name = "exPanelNaming"
        Me.exPanelNaming.TitleText = "Naming"
        flp53.Name = "flp53"
        flp53.AutoSize = True
        flp53.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp53.MaximumSize = New Size(720, 0)
        flp53.Location = New Point(3, 28)
        flp53.Controls.Add(Me.btnDocTypeNamePaste)
        flp53.Controls.Add(Me.cmbDocTypeFileName)
        flp53.Controls.Add(Me.cmbDocTypeFolderName)
        flp53.Controls.Add(Me.txtDocTypeFolderName)
        flp53.Controls.Add(Me.btnDocTypeFolderNamePaste)
        flp53.Controls.Add(Me.txtDocTypeFileName)
        Me.exPanelNaming.Controls.Add(flp53)
        Me.exPanelNaming.AutoSize = True
        Me.exPanelNaming.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.exPanelNaming.MinimumSize = New Size(160, 40)
        Me.btnDocTypeNamePaste.Name = "btnDocTypeNamePaste"
        Me.btnDocTypeNamePaste.Text = "Doc Type Name Paste"
        Me.btnDocTypeNamePaste.AutoSize = True
        Me.cmbDocTypeFileName.Name = "cmbDocTypeFileName"
        Me.cmbDocTypeFileName.Size = New Size(200, 21)
        Me.cmbDocTypeFileName.Items.AddRange(New Object() {Me.ComboItem1, Me.ComboItem2, Me.ComboItem3, Me.ComboItem4, Me.ComboItem5, Me.ComboItem6, Me.ComboItem7, Me.ComboItem21, Me.ComboItem22, Me.ComboItem23, Me.ComboItem24, Me.ComboItem34, Me.ComboItem35})
        Me.ComboItem1.Text = "ComboItem1"
        Me.ComboItem2.Text = "ComboItem2"
        Me.ComboItem3.Text = "ComboItem3"
        Me.ComboItem4.Text = "ComboItem4"
        Me.ComboItem5.Text = "ComboItem5"
        Me.ComboItem6.Text = "ComboItem6"
        Me.ComboItem7.Text = "ComboItem7"
        Me.ComboItem21.Text = "ComboItem21"
        Me.ComboItem22.Text = "ComboItem22"
        Me.ComboItem23.Text = "ComboItem23"
        Me.ComboItem24.Text = "ComboItem24"
        Me.ComboItem34.Text = "ComboItem34"
        Me.ComboItem35.Text = "ComboItem35"
        Me.gboxFolder.Name = "gboxFolder"
        Me.gboxFolder.Text = "Folder"
        flp54.Name = "flp54"
        flp54.AutoSize = True
        flp54.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp54.MaximumSize = New Size(720, 0)
        flp54.Location = New Point(3, 18)
        flp54.Controls.Add(Me.chkBackupDocType)
        flp54.Controls.Add(Me.btnBrowseSourceFolder)
        flp54.Controls.Add(Me.LabelX18)
        flp54.Controls.Add(Me.btnBrowseBackups)
        flp54.Controls.Add(Me.txtDocTypeSourceFolder)
        flp54.Controls.Add(Me.btnBrowseFolder)
        flp54.Controls.Add(Me.txtBackupFolder)
        flp54.Controls.Add(Me.LabelX34)
        flp54.Controls.Add(Me.LabelX29)
        flp54.Controls.Add(Me.txtDocTypeDestFolder)
        Me.gboxFolder.Controls.Add(flp54)
        Me.gboxFolder.AutoSize = True
        Me.gboxFolder.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.gboxFolder.MinimumSize = New Size(160, 40)
        Me.chkBackupDocType.Name = "chkBackupDocType"
        Me.chkBackupDocType.Text = "Backup Doc Type"
        Me.chkBackupDocType.AutoSize = True
        Me.btnBrowseSourceFolder.Name = "btnBrowseSourceFolder"
        Me.btnBrowseSourceFolder.Text = "Browse Source Folder"
        Me.btnBrowseSourceFolder.AutoSize = True
        Me.LabelX18.Name = "LabelX18"
        Me.LabelX18.AutoSize = True
        Me.btnBrowseBackups.Name = "btnBrowseBackups"
        Me.btnBrowseBackups.Text = "Browse Backups"
        Me.btnBrowseBackups.AutoSize = True
        Me.txtDocTypeSourceFolder.Name = "txtDocTypeSourceFolder"
        Me.txtDocTypeSourceFolder.Size = New Size(200, 21)
        Me.btnBrowseFolder.Name = "btnBrowseFolder"
        Me.btnBrowseFolder.Text = "Browse Folder"
        Me.btnBrowseFolder.AutoSize = True
        Me.txtBackupFolder.Name = "txtBackupFolder"
        Me.txtBackupFolder.Size = New Size(200, 21)
        Me.LabelX34.Name = "LabelX34"
        Me.LabelX34.AutoSize = True
        Me.LabelX29.Name = "LabelX29"
        Me.LabelX29.AutoSize = True
        Me.txtDocTypeDestFolder.Name = "txtDocTypeDestFolder"
        Me.txtDocTypeDestFolder.Size = New Size(200, 21)
        Me.cmbDocTypeFolderName.Name = "cmbDocTypeFolderName"
        Me.cmbDocTypeFolderName.Size = New Size(200, 21)
        Me.cmbDocTypeFolderName.Items.AddRange(New Object() {Me.ComboItem25, Me.ComboItem26, Me.ComboItem27, Me.ComboItem28, Me.ComboItem29, Me.ComboItem30, Me.ComboOCRZone3, Me.ComboItem32, Me.ComboItem36, Me.ComboItem37, Me.ComboZone4, Me.ComboZone5, Me.ComboOCRZone4, Me.ComboOCRZone5})
        Me.ComboItem25.Text = "ComboItem25"
        Me.ComboItem26.Text = "ComboItem26"
        Me.ComboItem27.Text = "ComboItem27"
        Me.ComboItem28.Text = "ComboItem28"
        Me.ComboItem29.Text = "ComboItem29"
        Me.ComboItem30.Text = "ComboItem30"
        Me.ComboOCRZone3.Text = "OCR Zone 3"
        Me.ComboItem32.Text = "ComboItem32"
        Me.ComboItem36.Text = "ComboItem36"
        Me.ComboItem37.Text = "ComboItem37"
        Me.txtDocTypeFolderName.Name = "txtDocTypeFolderName"
        Me.txtDocTypeFolderName.Size = New Size(200, 21)
        Me.btnDocTypeFolderNamePaste.Name = "btnDocTypeFolderNamePaste"
        Me.btnDocTypeFolderNamePaste.Text = "Doc Type Folder Name Paste"
        Me.btnDocTypeFolderNamePaste.AutoSize = True
        Me.txtDocTypeFileName.Name = "txtDocTypeFileName"
        Me.txtDocTypeFileName.Size = New Size(200, 21)
        Me.gboxFileName.Name = "gboxFileName"
        Me.gboxFileName.Text = "File Name"
        flp55.Name = "flp55"
        flp55.AutoSize = True
        flp55.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp55.MaximumSize = New Size(720, 0)
        flp55.Location = New Point(3, 18)
        flp55.Controls.Add(Me.lblfield5Confidence)
        flp55.Controls.Add(Me.lblZone5Regex)
        flp55.Controls.Add(Me.txtSimpleField5)
        flp55.Controls.Add(Me.btnEditZone5Regex)
        flp55.Controls.Add(Me.btnSetField5Zone)
        flp55.Controls.Add(Me.lblfield4Confidence)
        flp55.Controls.Add(Me.lblZone4Regex)
        flp55.Controls.Add(Me.txtSimpleField4)
        flp55.Controls.Add(Me.btnEditZone4Regex)
        flp55.Controls.Add(Me.btnSetField4Zone)
        Me.gboxFileName.Controls.Add(flp55)
        Me.gboxFileName.AutoSize = True
        Me.gboxFileName.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.gboxFileName.MinimumSize = New Size(160, 40)
        Me.lblfield5Confidence.Name = "lblfield5Confidence"
        Me.lblfield5Confidence.Text = "Lblfield 5 Confidence"
        Me.lblfield5Confidence.AutoSize = True
        Me.lblZone5Regex.Name = "lblZone5Regex"
        Me.lblZone5Regex.Text = "Zone 5 Regex"
        Me.lblZone5Regex.AutoSize = True
        Me.txtSimpleField5.Name = "txtSimpleField5"
        Me.txtSimpleField5.Size = New Size(200, 21)
        Me.btnEditZone5Regex.Name = "btnEditZone5Regex"
        Me.btnEditZone5Regex.Text = "Edit Zone 5 Regex"
        Me.btnEditZone5Regex.AutoSize = True
        Me.btnSetField5Zone.Name = "btnSetField5Zone"
        Me.btnSetField5Zone.Text = "Set Field 5 Zone"
        Me.btnSetField5Zone.AutoSize = True
        Me.lblfield4Confidence.Name = "lblfield4Confidence"
        Me.lblfield4Confidence.Text = "Lblfield 4 Confidence"
        Me.lblfield4Confidence.AutoSize = True
        Me.lblZone4Regex.Name = "lblZone4Regex"
        Me.lblZone4Regex.Text = "Zone 4 Regex"
        Me.lblZone4Regex.AutoSize = True
        Me.txtSimpleField4.Name = "txtSimpleField4"
        Me.txtSimpleField4.Size = New Size(200, 21)
        Me.btnEditZone4Regex.Name = "btnEditZone4Regex"
        Me.btnEditZone4Regex.Text = "Edit Zone 4 Regex"
        Me.btnEditZone4Regex.AutoSize = True
        Me.btnSetField4Zone.Name = "btnSetField4Zone"
        Me.btnSetField4Zone.Text = "Set Field 4 Zone"
        Me.btnSetField4Zone.AutoSize = True
        Me.ComboZone4.Text = "Zone 4"
        Me.ComboZone5.Text = "Zone 5"
        Me.ComboOCRZone4.Text = "OCR Zone 4"
        Me.ComboOCRZone5.Text = "OCR Zone 5"
        Me.exPanelProcess.Name = "exPanelProcess"
        Me.exPanelProcess.TitleText = "Process"
        flp56.Name = "flp56"
        flp56.AutoSize = True
        flp56.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp56.MaximumSize = New Size(720, 0)
        flp56.Location = New Point(3, 28)
        flp56.Controls.Add(Me.GBoxSplitting)
        flp56.Controls.Add(Me.gboxWorkflows)
        flp56.Controls.Add(Me.gBoxOutput)
        Me.exPanelProcess.Controls.Add(flp56)
        Me.exPanelProcess.AutoSize = True
        Me.exPanelProcess.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.exPanelProcess.MinimumSize = New Size(160, 40)
        Me.GBoxSplitting.Name = "GBoxSplitting"
        Me.GBoxSplitting.Text = "Splitting"
        flp57.Name = "flp57"
        flp57.AutoSize = True
        flp57.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp57.MaximumSize = New Size(720, 0)
        flp57.Location = New Point(3, 18)
        flp57.Controls.Add(Me.chkSplitandSave)
        flp57.Controls.Add(Me.chkSplitEveryN)
        flp57.Controls.Add(Me.intSplitPageCounter)
        Me.GBoxSplitting.Controls.Add(flp57)
        Me.GBoxSplitting.AutoSize = True
        Me.GBoxSplitting.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.GBoxSplitting.MinimumSize = New Size(160, 40)
        Me.chkSplitandSave.Name = "chkSplitandSave"
        Me.chkSplitandSave.Text = "Splitand Save"
        Me.chkSplitandSave.AutoSize = True
        Me.chkSplitEveryN.Name = "chkSplitEveryN"
        Me.chkSplitEveryN.Text = "Split Every N"
        Me.chkSplitEveryN.AutoSize = True
        Me.intSplitPageCounter.Name = "intSplitPageCounter"
        Me.gboxWorkflows.Name = "gboxWorkflows"
        Me.gboxWorkflows.Text = "Workflows"
        flp58.Name = "flp58"
        flp58.AutoSize = True
        flp58.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp58.MaximumSize = New Size(720, 0)
        flp58.Location = New Point(3, 18)
        flp58.Controls.Add(Me.cmbWorkflows)
        flp58.Controls.Add(Me.lblworkflows)
        Me.gboxWorkflows.Controls.Add(flp58)
        Me.gboxWorkflows.AutoSize = True
        Me.gboxWorkflows.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.gboxWorkflows.MinimumSize = New Size(160, 40)
        Me.cmbWorkflows.Name = "cmbWorkflows"
        Me.cmbWorkflows.Size = New Size(200, 21)
        Me.lblworkflows.Name = "lblworkflows"
        Me.lblworkflows.Text = "Lblworkflows"
        Me.lblworkflows.AutoSize = True
        Me.gBoxOutput.Name = "gBoxOutput"
        Me.gBoxOutput.Text = "Output"
        flp59.Name = "flp59"
        flp59.AutoSize = True
        flp59.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp59.MaximumSize = New Size(720, 0)
        flp59.Location = New Point(3, 18)
        flp59.Controls.Add(Me.chkSupressCSVColumns)
        flp59.Controls.Add(Me.chkCreateSearchablePDF)
        flp59.Controls.Add(Me.chkSaveCSVFrequency)
        flp59.Controls.Add(Me.LabelX28)
        Me.gBoxOutput.Controls.Add(flp59)
        Me.gBoxOutput.AutoSize = True
        Me.gBoxOutput.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.gBoxOutput.MinimumSize = New Size(160, 40)
        Me.chkSupressCSVColumns.Name = "chkSupressCSVColumns"
        Me.chkSupressCSVColumns.Text = "Supress CSV Columns"
        Me.chkSupressCSVColumns.AutoSize = True
        Me.chkCreateSearchablePDF.Name = "chkCreateSearchablePDF"
        Me.chkCreateSearchablePDF.Text = "Create Searchable PDF"
        Me.chkCreateSearchablePDF.AutoSize = True
        Me.chkSaveCSVFrequency.Name = "chkSaveCSVFrequency"
        Me.chkSaveCSVFrequency.Size = New Size(200, 21)
        Me.chkSaveCSVFrequency.Items.AddRange(New Object() {Me.ComboEachFile, Me.ComboEachBatch, Me.ComboEachDay})
        Me.ComboEachFile.Text = "Each File"
        Me.ComboEachBatch.Text = "Each Batch"
        Me.LabelX28.Name = "LabelX28"
        Me.LabelX28.AutoSize = True
        Me.btnDocTypeDeleteZone.Name = "btnDocTypeDeleteZone"
        Me.btnDocTypeDeleteZone.Text = "Doc Type Delete Zone"
        Me.btnDocTypeDeleteZone.AutoSize = True
        Me.chkSettingsAutoCrop.Name = "chkSettingsAutoCrop"
        Me.chkSettingsAutoCrop.Text = "Settings Auto Crop"
        Me.chkSettingsAutoCrop.AutoSize = True
        Me.lblSampleFile.Name = "lblSampleFile"
        Me.lblSampleFile.Text = "Sample File"
        Me.lblSampleFile.AutoSize = True
        Me.rtbTessOCRTest.Name = "rtbTessOCRTest"
        Me.rtbLanmeRixOCRTest.Name = "rtbLanmeRixOCRTest"
        Me.rbOCRHighestConfidence.Name = "rbOCRHighestConfidence"
        Me.rbOCRHighestConfidence.Text = "OCR Highest Confidence"
        Me.rbOCRHighestConfidence.AutoSize = True
        Me.ComboEachDay.Text = "Each Day"
        Me.chkOCRZoneSmooth.Name = "chkOCRZoneSmooth"
        Me.chkOCRZoneSmooth.Text = "OCR Zone Smooth"
        Me.chkOCRZoneSmooth.AutoSize = True
        Me.Label7.Name = "Label7"
        Me.Label7.AutoSize = True
        Me.txtOCRSettingsRegex.Name = "txtOCRSettingsRegex"
        Me.txtOCRSettingsRegex.Size = New Size(200, 21)
        Me.chkZone5.Name = "chkZone5"
        Me.chkZone5.Text = "Zone 5"
        Me.chkZone5.AutoSize = True
        Me.chkZone4.Name = "chkZone4"
        Me.chkZone4.Text = "Zone 4"
        Me.chkZone4.AutoSize = True
        Me.chkZone3.Name = "chkZone3"
        Me.chkZone3.Text = "Zone 3"
        Me.chkZone3.AutoSize = True
        Me.chkZone2.Name = "chkZone2"
        Me.chkZone2.Text = "Zone 2"
        Me.chkZone2.AutoSize = True
        Me.chkZone1.Name = "chkZone1"
        Me.chkZone1.Text = "Zone 1"
        Me.chkZone1.AutoSize = True
        Me.GroupBox11.Name = "GroupBox11"
        flp60.Name = "flp60"
        flp60.AutoSize = True
        flp60.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp60.MaximumSize = New Size(720, 0)
        flp60.Location = New Point(3, 18)
        flp60.Controls.Add(Me.lblOCRSettingsExtractedText)
        flp60.Controls.Add(Me.Label10)
        Me.GroupBox11.Controls.Add(flp60)
        Me.GroupBox11.AutoSize = True
        Me.GroupBox11.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.GroupBox11.MinimumSize = New Size(160, 40)
        Me.lblOCRSettingsExtractedText.Name = "lblOCRSettingsExtractedText"
        Me.lblOCRSettingsExtractedText.Text = "OCR Settings Extracted Text"
        Me.lblOCRSettingsExtractedText.AutoSize = True
        Me.Label10.Name = "Label10"
        Me.Label10.AutoSize = True
        Me.btnDocsOpenFile2.Name = "btnDocsOpenFile2"
        Me.btnDocsOpenFile2.Text = "Docs Open File 2"
        Me.btnDocsSave.Name = "btnDocsSave"
        Me.btnDocsSave.Text = "Docs Save"
        Me.btnDocAddToENd.Name = "btnDocAddToENd"
        Me.btnDocAddToENd.Text = "Doc Add To End"
        Me.btnDocsTreeGXZoomIN.Name = "btnDocsTreeGXZoomIN"
        Me.btnDocsTreeGXZoomIN.Text = "Docs Tree GX Zoom IN"
        Me.btnDocsTreeGXZoomOut.Name = "btnDocsTreeGXZoomOut"
        Me.btnDocsTreeGXZoomOut.Text = "Docs Tree GX Zoom Out"
        Me.ButtonItem8.Name = "ButtonItem8"
        Me.ButtonItem8.Text = "ButtonItem8"
        Me.chkRejectIfNoFirstPageBC.Name = "chkRejectIfNoFirstPageBC"
        Me.chkRejectIfNoFirstPageBC.Text = "Reject If No First Page BC"
        Me.chkRejectIfNoFirstPageBC.AutoSize = True
        Me.AdvTreeDocTypes.Name = "AdvTreeDocTypes"
        Me.AdvTreeDocTypes.Nodes.Add(Me.AdvTreeRoot)
        Me.AdvTreeDocTypes.Styles.Add(Me.ElementStyle4)
        Me.AdvTreeDocTypes.Styles.Add(Me.ElementStyle44)
        Me.AdvTreeDocTypes.Styles.Add(Me.ElementStyle41)
        Me.AdvTreeDocTypes.Styles.Add(Me.ElementStyle42)
        Me.AdvTreeDocTypes.Styles.Add(Me.ElementStyle43)
        Me.AdvTreeDocTypes.Styles.Add(Me.ElementStyle35)
        Me.AdvTreeDocTypes.Styles.Add(Me.ElementStyle36)
        Me.AdvTreeRoot.Name = "AdvTreeRoot"
        Me.AdvTreeRoot.Text = "Adv Tree Root"
        Me.ElementStyle4.Name = "ElementStyle4"
        Me.ElementStyle44.Name = "ElementStyle44"
        Me.ElementStyle41.Name = "ElementStyle41"
        Me.ElementStyle42.Name = "ElementStyle42"
        Me.ElementStyle43.Name = "ElementStyle43"
        Me.chkOCRZoneDespeckle.Name = "chkOCRZoneDespeckle"
        Me.chkOCRZoneDespeckle.Text = "OCR Zone Despeckle"
        Me.chkOCRZoneDespeckle.AutoSize = True
        Me.gboxPrivacyWorkflow.Name = "gboxPrivacyWorkflow"
        Me.gboxPrivacyWorkflow.Text = "Privacy Workflow"
        flp61.Name = "flp61"
        flp61.AutoSize = True
        flp61.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp61.MaximumSize = New Size(720, 0)
        flp61.Location = New Point(3, 18)
        flp61.Controls.Add(Me.cmbPrivacyWorkflow)
        flp61.Controls.Add(Me.cmbPrivacyMasking)
        flp61.Controls.Add(Me.lblPrivacyMasking)
        Me.gboxPrivacyWorkflow.Controls.Add(flp61)
        Me.gboxPrivacyWorkflow.AutoSize = True
        Me.gboxPrivacyWorkflow.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.gboxPrivacyWorkflow.MinimumSize = New Size(160, 40)
        Me.cmbPrivacyWorkflow.Name = "cmbPrivacyWorkflow"
        Me.cmbPrivacyWorkflow.Size = New Size(200, 21)
        Me.cmbPrivacyMasking.Name = "cmbPrivacyMasking"
        Me.cmbPrivacyMasking.Size = New Size(200, 21)
        Me.cmbPrivacyMasking.Items.AddRange(New Object() {Me.ComboBlackout, Me.ComboWhiteout, Me.ComboHighlight})
        Me.lblPrivacyMasking.Name = "lblPrivacyMasking"
        Me.lblPrivacyMasking.Text = "Privacy Masking"
        Me.lblPrivacyMasking.AutoSize = True
        Me.ComboBlackout.Text = "Blackout"
        Me.ComboWhiteout.Text = "Whiteout"
        Me.ComboHighlight.Text = "Highlight"
        Me.GdViewerAuditor.Name = "GdViewerAuditor"
        Me.ElementStyle35.Name = "ElementStyle35"
        Me.ElementStyle36.Name = "ElementStyle36"
        Me.RibbonControlMain.Name = "RibbonControlMain"
        Me.RibbonControlMain.Size = New Size(1200, 170)
        Me.RibbonPanel4.Name = "RibbonPanel4"
        flp62.Name = "flp62"
        flp62.Dock = DockStyle.Fill
        flp62.AutoScroll = True
        Me.RibbonBarAbout.AutoSize = True
        Me.RibbonBarAbout.MaximumSize = New Size(720, 0)
        flp62.Controls.Add(Me.RibbonBarAbout)
        flp62.Controls.Add(Me.btnEmailUs)
        flp62.Controls.Add(Me.btnBuyOnline)
        Me.RibbonPanel4.Controls.Add(flp62)
        Me.RibbonBarAbout.Name = "RibbonBarAbout"
        Me.RibbonBarAbout.Text = "About"
        Me.RibbonBarAbout.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnResetLicense, Me.tileBuyOnline})
        Me.btnEmailUs.Name = "btnEmailUs"
        Me.btnEmailUs.Text = "Email Us"
        Me.btnEmailUs.AutoSize = True
        Me.btnBuyOnline.Name = "btnBuyOnline"
        Me.btnBuyOnline.Text = "Buy Online"
        Me.btnBuyOnline.AutoSize = True
        Me.RibbonPanelQuality.Name = "RibbonPanelQuality"
        flp63.Name = "flp63"
        flp63.Dock = DockStyle.Fill
        flp63.AutoScroll = True
        Me.RibbonBarQC.AutoSize = True
        Me.RibbonBarQC.MaximumSize = New Size(720, 0)
        flp63.Controls.Add(Me.RibbonBarQC)
        Me.RibbonBarQC2.AutoSize = True
        Me.RibbonBarQC2.MaximumSize = New Size(720, 0)
        flp63.Controls.Add(Me.RibbonBarQC2)
        Me.RibbonBarQualityViewer.AutoSize = True
        Me.RibbonBarQualityViewer.MaximumSize = New Size(720, 0)
        flp63.Controls.Add(Me.RibbonBarQualityViewer)
        Me.RibbonPanelQuality.Controls.Add(flp63)
        Me.RibbonPanel5.Name = "RibbonPanel5"
        flp64.Name = "flp64"
        flp64.Dock = DockStyle.Fill
        flp64.AutoScroll = True
        Me.RibbonBarProfiles.AutoSize = True
        Me.RibbonBarProfiles.MaximumSize = New Size(720, 0)
        flp64.Controls.Add(Me.RibbonBarProfiles)
        Me.RibbonBarSettingsViewer.AutoSize = True
        Me.RibbonBarSettingsViewer.MaximumSize = New Size(720, 0)
        flp64.Controls.Add(Me.RibbonBarSettingsViewer)
        Me.RibbonPanel5.Controls.Add(flp64)
        Me.RibbonBarProfiles.Name = "RibbonBarProfiles"
        Me.RibbonBarProfiles.Text = "Profiles"
        Me.RibbonBarProfiles.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.GalleryContainer1, Me.btnBrowseForSample, Me.btnCreateNew, Me.btnDocTypeDelete, Me.btnLoadDTC, Me.btnDocTypeEdit, Me.btnSaveDocType, Me.ItemContainer15, Me.ControlContainerItem2, Me.btnDocTypeSaveProfile, Me.btnRefreshProfiles, Me.btnDocTypePrevious, Me.btnDocTypeNext, Me.btnDocTypePage})
        Me.btnCreateNew.Name = "btnCreateNew"
        Me.btnCreateNew.Text = "Create New"
        Me.btnDocTypeDelete.Name = "btnDocTypeDelete"
        Me.btnDocTypeDelete.Text = "Doc Type Delete"
        Me.btnLoadDTC.Name = "btnLoadDTC"
        Me.btnLoadDTC.Text = "Load DTC"
        Me.btnDocTypeEdit.Name = "btnDocTypeEdit"
        Me.btnDocTypeEdit.Text = "Doc Type Edit"
        Me.btnSaveDocType.Name = "btnSaveDocType"
        Me.btnSaveDocType.Text = "Save Doc Type"
        Me.RibbonPanelHelp.Name = "RibbonPanelHelp"
        flp65.Name = "flp65"
        flp65.Dock = DockStyle.Fill
        flp65.AutoScroll = True
        Me.RibbonBarHelp.AutoSize = True
        Me.RibbonBarHelp.MaximumSize = New Size(720, 0)
        flp65.Controls.Add(Me.RibbonBarHelp)
        Me.RibbonPanelHelp.Controls.Add(flp65)
        Me.RibbonTabQuality.Name = "RibbonTabQuality"
        Me.RibbonTabQuality.Text = "Quality"
        Me.RibbonTabSettings.Name = "RibbonTabSettings"
        Me.RibbonTabSettings.Text = "Settings"
        Me.RibbonTabHelp.Name = "RibbonTabHelp"
        Me.RibbonTabHelp.Text = "Help"
        Me.RibbonTabAbout.Name = "RibbonTabAbout"
        Me.RibbonTabAbout.Text = "About"
        Me.ItemContainer9.Name = "ItemContainer9"
        Me.ItemContainer9.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnDocTypeZoomOut, Me.btnDocTypeZoomIn})
        Me.btnDocTypeZoomOut.Name = "btnDocTypeZoomOut"
        Me.btnDocTypeZoomOut.Text = "Doc Type Zoom Out"
        Me.btnDocTypeZoomIn.Name = "btnDocTypeZoomIn"
        Me.btnDocTypeZoomIn.Text = "Doc Type Zoom In"
        Me.ItemContainer15.Name = "ItemContainer15"
        Me.ItemContainer15.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ButtonItem9, Me.ButtonItem16})
        Me.ButtonItem9.Name = "ButtonItem9"
        Me.ButtonItem9.Text = "ButtonItem9"
        Me.ButtonItem16.Name = "ButtonItem16"
        Me.ButtonItem16.Text = "ButtonItem16"
        Me.RibbonBarQC.Name = "RibbonBarQC"
        Me.RibbonBarQC.Text = "QC"
        Me.RibbonBarQC.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnRelease2, Me.btnReject2, Me.btnRemove2, Me.btnClear2, Me.ItemContainer12, Me.btnQCDashboard, Me.btnQCViewer})
        Me.TabControlPanel2.Name = "TabControlPanel2"
        Me.PanelIndexing.Dock = DockStyle.Fill
        Me.TabControlPanel2.Controls.Add(Me.PanelIndexing)
        flp66.Name = "flp66"
        flp66.Dock = DockStyle.Top
        flp66.AutoSize = True
        flp66.Controls.Add(Me.pbInfoLogo)
        flp66.Controls.Add(Me.GroupBox1)
        flp66.Controls.Add(Me.lblAboutEdition2)
        flp66.Controls.Add(Me.LabelX48)
        flp66.Controls.Add(Me.LabelX45)
        flp66.Controls.Add(Me.LabelX39)
        flp66.Controls.Add(Me.LabelX27)
        flp66.Controls.Add(Me.lblAboutEdition)
        flp66.Controls.Add(Me.PictureBox6)
        flp66.Controls.Add(Me.LabelXEditions)
        Me.gBoxCurrentUser.Dock = DockStyle.Top
        Me.TabControlPanel2.Controls.Add(Me.gBoxCurrentUser)
        Me.RTBStatus.Dock = DockStyle.Bottom
        Me.TabControlPanel2.Controls.Add(Me.RTBStatus)
        Me.TabControlPanel2.Controls.Add(flp66)
        Me.LabelX48.Name = "LabelX48"
        Me.LabelX48.AutoSize = True
        Me.LabelX45.Name = "LabelX45"
        Me.LabelX45.AutoSize = True
        Me.LabelX39.Name = "LabelX39"
        Me.LabelX39.AutoSize = True
        Me.LabelX27.Name = "LabelX27"
        Me.LabelX27.AutoSize = True
        Me.lblAboutEdition.Name = "lblAboutEdition"
        Me.lblAboutEdition.Text = "About Edition"
        Me.lblAboutEdition.AutoSize = True
        Me.PictureBox6.Name = "PictureBox6"
        Me.gBoxCurrentUser.Name = "gBoxCurrentUser"
        Me.gBoxCurrentUser.Text = "Current User"
        flp67.Name = "flp67"
        flp67.Dock = DockStyle.Fill
        flp67.AutoScroll = True
        flp67.Controls.Add(Me.lblMachineName)
        flp67.Controls.Add(Me.lblLicenseType)
        flp67.Controls.Add(Me.lblDocInfoVersion)
        flp67.Controls.Add(Me.lblDocInfoExpires)
        flp67.Controls.Add(Me.lblDocInfoCurrentUser)
        Me.gBoxCurrentUser.Controls.Add(flp67)
        Me.lblMachineName.Name = "lblMachineName"
        Me.lblMachineName.Text = "Machine Name"
        Me.lblMachineName.AutoSize = True
        Me.lblLicenseType.Name = "lblLicenseType"
        Me.lblLicenseType.Text = "License Type"
        Me.lblLicenseType.AutoSize = True
        Me.lblDocInfoVersion.Name = "lblDocInfoVersion"
        Me.lblDocInfoVersion.Text = "Doc Info Version"
        Me.lblDocInfoVersion.AutoSize = True
        Me.lblDocInfoExpires.Name = "lblDocInfoExpires"
        Me.lblDocInfoExpires.Text = "Doc Info Expires"
        Me.lblDocInfoExpires.AutoSize = True
        Me.lblDocInfoCurrentUser.Name = "lblDocInfoCurrentUser"
        Me.lblDocInfoCurrentUser.Text = "Doc Info Current User"
        Me.lblDocInfoCurrentUser.AutoSize = True
        Me.TabItemAbout.Name = "TabItemAbout"
        Me.TabItemAbout.Text = "About"
        Me.RTBStatus.Name = "RTBStatus"
        Me.LabelXEditions.Name = "LabelXEditions"
        Me.LabelXEditions.Text = "Label X Editions"
        Me.LabelXEditions.AutoSize = True
        Me.RibbonBarHelp.Name = "RibbonBarHelp"
        Me.RibbonBarHelp.Text = "Help"
        Me.RibbonBarHelp.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.BTNGettingStarted, Me.btnUsersManual})
        Me.BTNGettingStarted.Name = "BTNGettingStarted"
        Me.BTNGettingStarted.Text = "Getting Started"
        Me.btnUsersManual.Name = "btnUsersManual"
        Me.btnUsersManual.Text = "Users Manual"
        Me.btnRelease2.Name = "btnRelease2"
        Me.btnRelease2.Text = "Release 2"
        Me.btnReject2.Name = "btnReject2"
        Me.btnReject2.Text = "Reject 2"
        Me.btnRemove2.Name = "btnRemove2"
        Me.btnRemove2.Text = "Remove 2"
        Me.btnClear2.Name = "btnClear2"
        Me.btnClear2.Text = "Clear 2"
        Me.ItemContainer12.Name = "ItemContainer12"
        Me.ItemContainer12.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnQAZoomIn2, Me.btnQAZoomOut2, Me.LabelItem4})
        Me.btnQAZoomIn2.Name = "btnQAZoomIn2"
        Me.btnQAZoomIn2.Text = "QA Zoom In 2"
        Me.btnQAZoomOut2.Name = "btnQAZoomOut2"
        Me.btnQAZoomOut2.Text = "QA Zoom Out 2"
        Me.LabelItem4.Name = "LabelItem4"
        Me.TreeGXQA.Name = "TreeGXQA"
        Me.TreeGXQA.Nodes.Add(Me.Node30)
        Me.TreeGXQA.Styles.Add(Me.ElementStyle54)
        Me.TreeGXQA.Styles.Add(Me.ElementStyle55)
        Me.TreeGXQA.Styles.Add(Me.ElementStyle56)
        Me.TreeGXQA.Styles.Add(Me.ElementStyle57)
        Me.TreeGXQA.Styles.Add(Me.ElementStyle58)
        Me.TreeGXQA.Styles.Add(Me.ElementStyle59)
        Me.TreeGXQA.Styles.Add(Me.ElementStyle60)
        Me.Node30.Name = "Node30"
        Me.ElementStyle54.Name = "ElementStyle54"
        Me.ElementStyle55.Name = "ElementStyle55"
        Me.ElementStyle56.Name = "ElementStyle56"
        Me.ElementStyle57.Name = "ElementStyle57"
        Me.ElementStyle58.Name = "ElementStyle58"
        Me.ElementStyle59.Name = "ElementStyle59"
        Me.ElementStyle60.Name = "ElementStyle60"
        Me.TabItemQC.Name = "TabItemQC"
        Me.TabItemQC.Text = "QC"
        Me.RibbonBarSettingsViewer.Name = "RibbonBarSettingsViewer"
        Me.RibbonBarSettingsViewer.Text = "Settings Viewer"
        Me.RibbonBarSettingsViewer.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer9, Me.chkTextMining, Me.chkMineForBarcodes, Me.btnSettingsHome})
        Me.chkTextMining.Name = "chkTextMining"
        Me.chkTextMining.Text = "Text Mining"
        Me.chkMineForBarcodes.Name = "chkMineForBarcodes"
        Me.chkMineForBarcodes.Text = "Mine For Barcodes"
        Me.lblProfileName.Name = "lblProfileName"
        Me.lblProfileName.Text = "Profile Name"
        Me.lblProfileName.AutoSize = True
        Me.TabControlPanel3.Name = "TabControlPanel3"
        Me.SplitContainer2.Dock = DockStyle.Fill
        Me.TabControlPanel3.Controls.Add(Me.SplitContainer2)
        Me.Panel4.Dock = DockStyle.Top
        Me.TabControlPanel3.Controls.Add(Me.Panel4)
        Me.Panel4.Name = "Panel4"
        Me.TabItemHelp.Name = "TabItemHelp"
        Me.TabItemHelp.Text = "Help"
        Me.btnResetLicense.Name = "btnResetLicense"
        Me.btnResetLicense.Text = "Reset License"
        Me.RibbonPanelPattern.Name = "RibbonPanelPattern"
        flp68.Name = "flp68"
        flp68.Dock = DockStyle.Fill
        flp68.AutoScroll = True
        Me.RibbonBarPrivacy.AutoSize = True
        Me.RibbonBarPrivacy.MaximumSize = New Size(720, 0)
        flp68.Controls.Add(Me.RibbonBarPrivacy)
        Me.RibbonBarPrivacyViewer.AutoSize = True
        Me.RibbonBarPrivacyViewer.MaximumSize = New Size(720, 0)
        flp68.Controls.Add(Me.RibbonBarPrivacyViewer)
        Me.RibbonPrivacy.AutoSize = True
        Me.RibbonPrivacy.MaximumSize = New Size(720, 0)
        flp68.Controls.Add(Me.RibbonPrivacy)
        Me.RibbonPanelPattern.Controls.Add(flp68)
        Me.RibbonBarPrivacy.Name = "RibbonBarPrivacy"
        Me.RibbonBarPrivacy.Text = "Privacy"
        Me.RibbonBarPrivacy.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnPrivacyInspect, Me.btnPrivacyClear, Me.btnPrivacyApproveAll, Me.btnPrivacyRedactRect, Me.btnPrivacyMergeAnnotation, Me.btnPrivacyDeleteAnnotation, Me.btnPrivacyDrawWhiteout, Me.btnPrivacyExport, Me.ButtonItem18, Me.btnPrivacyHome, Me.btnPrivacyBlackoutWord})
        Me.btnPrivacyInspect.Name = "btnPrivacyInspect"
        Me.btnPrivacyInspect.Text = "Privacy Inspect"
        Me.RibbonTabPrivacy.Name = "RibbonTabPrivacy"
        Me.RibbonTabPrivacy.Text = "Privacy"
        Me.btnPrivacyClear.Name = "btnPrivacyClear"
        Me.btnPrivacyClear.Text = "Privacy Clear"
        Me.btnPrivacyApproveAll.Name = "btnPrivacyApproveAll"
        Me.btnPrivacyApproveAll.Text = "Privacy Approve All"
        Me.LabelX17.Name = "LabelX17"
        Me.LabelX17.AutoSize = True
        Me.btnColorCOunt.Name = "btnColorCOunt"
        Me.btnColorCOunt.Text = "Color Count"
        Me.btnColorCOunt.AutoSize = True
        Me.lblReduction.Name = "lblReduction"
        Me.lblReduction.Text = "Reduction"
        Me.lblReduction.AutoSize = True
        Me.CircProgThreshold.Name = "CircProgThreshold"
        Me.RibbonPanelBookmarks.Name = "RibbonPanelBookmarks"
        flp69.Name = "flp69"
        flp69.Dock = DockStyle.Fill
        flp69.AutoScroll = True
        Me.RibbonBar4.AutoSize = True
        Me.RibbonBar4.MaximumSize = New Size(720, 0)
        flp69.Controls.Add(Me.RibbonBar4)
        Me.RibbonPanelBookmarks.Controls.Add(flp69)
        Me.RibbonBar4.Name = "RibbonBar4"
        Me.RibbonBar4.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.cmbBookmarkTypes, Me.btnOnBarcodes, Me.btnBoomkarlsClear})
        Me.cmbBookmarkTypes.Name = "cmbBookmarkTypes"
        Me.RibbonTabBookmarks.Name = "RibbonTabBookmarks"
        Me.RibbonTabBookmarks.Text = "Bookmarks"
        Me.btnOnBarcodes.Name = "btnOnBarcodes"
        Me.btnOnBarcodes.Text = "On Barcodes"
        Me.btnBoomkarlsClear.Name = "btnBoomkarlsClear"
        Me.btnBoomkarlsClear.Text = "Boomkarls Clear"
        Me.tsLabelIndexProfile.Name = "tsLabelIndexProfile"
        Me.tsLabelIndexProfile.Text = "Index Profile"
        Me.tsLabelIndexProfile.AutoSize = True
        Me.SplitContainer2.Name = "SplitContainer2"
        Me.exPanelTraining.Dock = DockStyle.Fill
        Me.SplitContainer2.Panel1.Controls.Add(Me.exPanelTraining)
        Me.ExPanelNotifications.Dock = DockStyle.Fill
        Me.SplitContainer2.Panel2.Controls.Add(Me.ExPanelNotifications)
        Me.ControlContainerItem2.Name = "ControlContainerItem2"
        Me.btnDocTypeSaveProfile.Name = "btnDocTypeSaveProfile"
        Me.btnDocTypeSaveProfile.Text = "Doc Type Save Profile"
        Me.exPanelTraining.Name = "exPanelTraining"
        Me.exPanelTraining.TitleText = "Training"
        Me.mtPanelTraining.Dock = DockStyle.Fill
        Me.mtPanelTraining.AutoScroll = True
        Me.exPanelTraining.Controls.Add(Me.mtPanelTraining)
        Me.mtPanelTraining.Name = "mtPanelTraining"
        Me.mtPanelTraining.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.mtGettingStarted, Me.mtLoadingFiles, Me.mtDocSizing, Me.mtManagePages, Me.mtAnnotating, Me.mtPrivacy, Me.mtScanSnap, Me.mtSecurity, Me.mtPrint, Me.mtNLP})
        Me.mtGettingStarted.Name = "mtGettingStarted"
        Me.mtGettingStarted.TitleText = "Getting Started"
        Me.mtLoadingFiles.Name = "mtLoadingFiles"
        Me.mtLoadingFiles.TitleText = "Loading Files"
        Me.mtDocSizing.Name = "mtDocSizing"
        Me.mtDocSizing.TitleText = "Doc Sizing"
        Me.mtManagePages.Name = "mtManagePages"
        Me.mtManagePages.TitleText = "Manage Pages"
        Me.mtAnnotating.Name = "mtAnnotating"
        Me.mtAnnotating.TitleText = "Annotating"
        Me.mtPrivacy.Name = "mtPrivacy"
        Me.mtPrivacy.TitleText = "Privacy"
        Me.mtScanSnap.Name = "mtScanSnap"
        Me.mtScanSnap.TitleText = "Scan Snap"
        Me.mtSecurity.Name = "mtSecurity"
        Me.mtSecurity.TitleText = "Security"
        Me.mtPrint.Name = "mtPrint"
        Me.mtPrint.TitleText = "Print"
        Me.mtNLP.Name = "mtNLP"
        Me.mtNLP.TitleText = "NLP"
        Me.ExPanelNotifications.Name = "ExPanelNotifications"
        Me.ExPanelNotifications.TitleText = "Notifications"
        Me.MetroTilePanel2.Dock = DockStyle.Fill
        Me.MetroTilePanel2.AutoScroll = True
        Me.ExPanelNotifications.Controls.Add(Me.MetroTilePanel2)
        Me.MetroTilePanel2.Name = "MetroTilePanel2"
        Me.MetroTilePanel2.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.TileRevisionHistory, Me.tileLicensing, Me.mtCustomers, Me.TileNotifications})
        Me.TileRevisionHistory.Name = "TileRevisionHistory"
        Me.TileRevisionHistory.TitleText = "Revision History"
        Me.tileBuyOnline.Name = "tileBuyOnline"
        Me.tileBuyOnline.TitleText = "Buy Online"
        Me.tileLicensing.Name = "tileLicensing"
        Me.tileLicensing.TitleText = "Licensing"
        Me.mtCustomers.Name = "mtCustomers"
        Me.mtCustomers.TitleText = "Customers"
        Me.TileNotifications.Name = "TileNotifications"
        Me.TileNotifications.TitleText = "Notifications"
        Me.scHome.Name = "scHome"
        Me.scHome.Size = New Size(1000, 110)
        Me.scHome.Orientation = System.Windows.Forms.Orientation.Horizontal
        Me.Panel5.Dock = DockStyle.Fill
        Me.scHome.Panel1.Controls.Add(Me.Panel5)
        Me.btnRefreshProfiles.Name = "btnRefreshProfiles"
        Me.btnRefreshProfiles.Text = "Refresh Profiles"
        Me.Panel5.Name = "Panel5"
        Me.RibbonPanelFile.Name = "RibbonPanelFile"
        flp70.Name = "flp70"
        flp70.Dock = DockStyle.Fill
        flp70.AutoScroll = True
        Me.RibbonDocuments.AutoSize = True
        Me.RibbonDocuments.MaximumSize = New Size(720, 0)
        flp70.Controls.Add(Me.RibbonDocuments)
        Me.RibbonBarExit.AutoSize = True
        Me.RibbonBarExit.MaximumSize = New Size(720, 0)
        flp70.Controls.Add(Me.RibbonBarExit)
        Me.ContextMenuBar1.AutoSize = True
        Me.ContextMenuBar1.MaximumSize = New Size(720, 0)
        flp70.Controls.Add(Me.ContextMenuBar1)
        Me.RibbonPanelFile.Controls.Add(flp70)
        Me.RibbonDocuments.Name = "RibbonDocuments"
        Me.RibbonDocuments.Text = "Documents"
        Me.RibbonDocuments.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btndocImportFolder, Me.btnPictures, Me.btnDocInsertAfter, Me.ControlContainerItem3, Me.btnDocMemo, Me.btnDocInsertBefore, Me.ItemContainer2, Me.btnDocsNew, Me.btnDocsOpenFile2, Me.btnDocsSave, Me.btnDocAddToENd, Me.btnDocRemove, Me.btnDocSendtoAICloud, Me.btnIndexing, Me.btnDocsOpenFile, Me.btnDocsNew2, Me.btnImportFolder, Me.btnDocClose, Me.ItemContainer3, Me.btnImportCloud, Me.btnSaveToCloud, Me.btnFileSaveAs, Me.btnFilePagesShow, Me.btnFileStartQA})
        Me.btnDocRemove.Name = "btnDocRemove"
        Me.btnDocRemove.Text = "Doc Remove"
        Me.btnDocSendtoAICloud.Name = "btnDocSendtoAICloud"
        Me.btnDocSendtoAICloud.Text = "Doc Sendto AI Cloud"
        Me.btnIndexing.Name = "btnIndexing"
        Me.btnIndexing.Text = "Indexing"
        Me.RibbonTabFileIO.Name = "RibbonTabFileIO"
        Me.RibbonTabFileIO.Text = "File"
        Me.TabControlPanel4.Name = "TabControlPanel4"
        Me.GdViewer1.Dock = DockStyle.Fill
        Me.TabControlPanel4.Controls.Add(Me.GdViewer1)
        flp71.Name = "flp71"
        flp71.Dock = DockStyle.Top
        flp71.AutoSize = True
        flp71.Controls.Add(Me.SliderWidth)
        flp71.Controls.Add(Me.ColorPickerAnnotate)
        Me.PanelBlackout.Dock = DockStyle.Top
        Me.TabControlPanel4.Controls.Add(Me.PanelBlackout)
        Me.PanelFormField.Dock = DockStyle.Bottom
        Me.TabControlPanel4.Controls.Add(Me.PanelFormField)
        Me.radialMenuEdit.Dock = DockStyle.Top
        Me.radialMenuEdit.AutoSize = True
        Me.TabControlPanel4.Controls.Add(Me.radialMenuEdit)
        Me.panelNLPPage.Dock = DockStyle.Right
        Me.TabControlPanel4.Controls.Add(Me.panelNLPPage)
        Me.TabControlPanel4.Controls.Add(flp71)
        Me.PanelBlackout.Name = "PanelBlackout"
        flp72.Name = "flp72"
        flp72.Dock = DockStyle.Fill
        flp72.AutoScroll = True
        flp72.Controls.Add(Me.btnTextRedact)
        flp72.Controls.Add(Me.btnSketchRedact)
        flp72.Controls.Add(Me.btnRectRedact)
        flp72.Controls.Add(Me.btnLinearRedact)
        Me.PanelBlackout.Controls.Add(flp72)
        Me.btnTextRedact.Name = "btnTextRedact"
        Me.btnTextRedact.Text = "Text Redact"
        Me.btnTextRedact.AutoSize = True
        Me.btnSketchRedact.Name = "btnSketchRedact"
        Me.btnSketchRedact.Text = "Sketch Redact"
        Me.btnSketchRedact.AutoSize = True
        Me.btnRectRedact.Name = "btnRectRedact"
        Me.btnRectRedact.Text = "Rect Redact"
        Me.btnRectRedact.AutoSize = True
        Me.btnLinearRedact.Name = "btnLinearRedact"
        Me.btnLinearRedact.Text = "Linear Redact"
        Me.btnLinearRedact.AutoSize = True
        Me.PanelFormField.Name = "PanelFormField"
        flp73.Name = "flp73"
        flp73.Dock = DockStyle.Fill
        flp73.AutoScroll = True
        flp73.Controls.Add(Me.LabelX20)
        flp73.Controls.Add(Me.LabelX9)
        flp73.Controls.Add(Me.btnUpdateValue)
        flp73.Controls.Add(Me.txtFormFieldValue)
        flp73.Controls.Add(Me.txtFormFieldTitle)
        flp73.Controls.Add(Me.pboxFormField)
        Me.PanelFormField.Controls.Add(flp73)
        Me.LabelX20.Name = "LabelX20"
        Me.LabelX20.AutoSize = True
        Me.LabelX9.Name = "LabelX9"
        Me.LabelX9.AutoSize = True
        Me.btnUpdateValue.Name = "btnUpdateValue"
        Me.btnUpdateValue.Text = "Update Value"
        Me.btnUpdateValue.AutoSize = True
        Me.txtFormFieldValue.Name = "txtFormFieldValue"
        Me.txtFormFieldValue.Size = New Size(200, 21)
        Me.txtFormFieldTitle.Name = "txtFormFieldTitle"
        Me.txtFormFieldTitle.Size = New Size(200, 21)
        Me.pboxFormField.Name = "pboxFormField"
        Me.SliderWidth.Name = "SliderWidth"
        Me.radialMenuEdit.Name = "radialMenuEdit"
        Me.radialMenuEdit.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.rMenuDelete, Me.rMenuWidth, Me.rMenuColor, Me.rMenuFont, Me.rMenuLighten, Me.rMenuDarken})
        Me.panelNLPPage.Name = "panelNLPPage"
        flp74.Name = "flp74"
        flp74.Dock = DockStyle.Fill
        flp74.AutoScroll = True
        flp74.Controls.Add(Me.cpNLPPage)
        flp74.Controls.Add(Me.LabelX14)
        flp74.Controls.Add(Me.rtbNLPPage)
        flp74.Controls.Add(Me.btnNLPPageOff)
        flp74.Controls.Add(Me.LabelX15)
        Me.panelNLPPage.Controls.Add(flp74)
        Me.cpNLPPage.Name = "cpNLPPage"
        Me.LabelX14.Name = "LabelX14"
        Me.LabelX14.AutoSize = True
        Me.rtbNLPPage.Name = "rtbNLPPage"
        Me.rtbNLPPage.Size = New Size(200, 21)
        Me.btnNLPPageOff.Name = "btnNLPPageOff"
        Me.btnNLPPageOff.Text = "NLP Page Off"
        Me.btnNLPPageOff.AutoSize = True
        Me.LabelX15.Name = "LabelX15"
        Me.LabelX15.AutoSize = True
        Me.ColorPickerAnnotate.Name = "ColorPickerAnnotate"
        Me.GdViewer1.Name = "GdViewer1"
        Me.TabItemAnnotations.Name = "TabItemAnnotations"
        Me.TabItemAnnotations.Text = "Annotations"
        Me.TabControlPanel5.Name = "TabControlPanel5"
        Me.ThumbPages2.Dock = DockStyle.Fill
        Me.TabControlPanel5.Controls.Add(Me.ThumbPages2)
        flp75.Name = "flp75"
        flp75.Dock = DockStyle.Top
        flp75.AutoSize = True
        flp75.Controls.Add(Me.ProgressBarX1)
        Me.panelProgress.Dock = DockStyle.Bottom
        Me.TabControlPanel5.Controls.Add(Me.panelProgress)
        Me.panelNLPPages.Dock = DockStyle.Right
        Me.TabControlPanel5.Controls.Add(Me.panelNLPPages)
        Me.TabControlPanel5.Controls.Add(flp75)
        Me.TreeGXDocs.Name = "TreeGXDocs"
        Me.TreeGXDocs.Nodes.Add(Me.Node4)
        Me.Node4.Nodes.Add(Me.RootSet)
        Me.TreeGXDocs.Styles.Add(Me.ElementStyle8)
        Me.TreeGXDocs.Styles.Add(Me.ElementStyle9)
        Me.TreeGXDocs.Styles.Add(Me.ElementStyle10)
        Me.TreeGXDocs.Styles.Add(Me.ElementStyle11)
        Me.TreeGXDocs.Styles.Add(Me.ElementStyle12)
        Me.TreeGXDocs.Styles.Add(Me.ElementStyle13)
        Me.TreeGXDocs.Styles.Add(Me.ElementStyle14)
        Me.exPanelSizing.Name = "exPanelSizing"
        Me.exPanelSizing.TitleText = "Sizing"
        flp76.Name = "flp76"
        flp76.Dock = DockStyle.Fill
        flp76.AutoScroll = True
        flp76.Controls.Add(Me.btnSizing)
        flp76.Controls.Add(Me.LabelX17)
        flp76.Controls.Add(Me.btnColorCOunt)
        flp76.Controls.Add(Me.lblReduction)
        flp76.Controls.Add(Me.CircProgThreshold)
        flp76.Controls.Add(Me.gboxSelectedDoc)
        Me.exPanelSizing.Controls.Add(flp76)
        Me.gboxSelectedDoc.Name = "gboxSelectedDoc"
        Me.gboxSelectedDoc.Text = "Selected Doc"
        flp77.Name = "flp77"
        flp77.AutoSize = True
        flp77.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp77.MaximumSize = New Size(720, 0)
        flp77.Location = New Point(3, 18)
        flp77.Controls.Add(Me.pbarSizer)
        flp77.Controls.Add(Me.lblinfoDocDate)
        flp77.Controls.Add(Me.lblSizer)
        flp77.Controls.Add(Me.LabelX6)
        flp77.Controls.Add(Me.LabelX3)
        flp77.Controls.Add(Me.lblDocInfoTitle)
        flp77.Controls.Add(Me.lblInfoDocPageCountText)
        flp77.Controls.Add(Me.lblinfoDocSize2)
        flp77.Controls.Add(Me.CPPctOfFile)
        flp77.Controls.Add(Me.LabelX5)
        Me.gboxSelectedDoc.Controls.Add(flp77)
        Me.gboxSelectedDoc.AutoSize = True
        Me.gboxSelectedDoc.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.gboxSelectedDoc.MinimumSize = New Size(160, 40)
        Me.pbarSizer.Name = "pbarSizer"
        Me.lblinfoDocDate.Name = "lblinfoDocDate"
        Me.lblinfoDocDate.Text = "Lblinfo Doc Date"
        Me.lblinfoDocDate.AutoSize = True
        Me.lblSizer.Name = "lblSizer"
        Me.lblSizer.Text = "Sizer"
        Me.lblSizer.AutoSize = True
        Me.LabelX6.Name = "LabelX6"
        Me.LabelX6.AutoSize = True
        Me.LabelX3.Name = "LabelX3"
        Me.LabelX3.AutoSize = True
        Me.lblDocInfoTitle.Name = "lblDocInfoTitle"
        Me.lblDocInfoTitle.Text = "Doc Info Title"
        Me.lblDocInfoTitle.AutoSize = True
        Me.lblInfoDocPageCountText.Name = "lblInfoDocPageCountText"
        Me.lblInfoDocPageCountText.Text = "Info Doc Page Count Text"
        Me.lblInfoDocPageCountText.AutoSize = True
        Me.lblinfoDocSize2.Name = "lblinfoDocSize2"
        Me.lblinfoDocSize2.Text = "Lblinfo Doc Size 2"
        Me.lblinfoDocSize2.AutoSize = True
        Me.CPPctOfFile.Name = "CPPctOfFile"
        Me.LabelX5.Name = "LabelX5"
        Me.LabelX5.AutoSize = True
        Me.Node4.Name = "Node4"
        Me.RootSet.Name = "RootSet"
        Me.RootSet.Text = "Root Set"
        Me.ElementStyle8.Name = "ElementStyle8"
        Me.ElementStyle9.Name = "ElementStyle9"
        Me.ElementStyle10.Name = "ElementStyle10"
        Me.ElementStyle11.Name = "ElementStyle11"
        Me.ElementStyle12.Name = "ElementStyle12"
        Me.ElementStyle13.Name = "ElementStyle13"
        Me.ElementStyle14.Name = "ElementStyle14"
        Me.panelProgress.Name = "panelProgress"
        flp78.Name = "flp78"
        flp78.Dock = DockStyle.Fill
        flp78.AutoScroll = True
        flp78.Controls.Add(Me.pbarPanelProgress)
        flp78.Controls.Add(Me.lblPanelProgress)
        flp78.Controls.Add(Me.CPBarcodes)
        Me.panelProgress.Controls.Add(flp78)
        Me.pbarPanelProgress.Name = "pbarPanelProgress"
        Me.lblPanelProgress.Name = "lblPanelProgress"
        Me.lblPanelProgress.Text = "Panel Progress"
        Me.lblPanelProgress.AutoSize = True
        Me.CPBarcodes.Name = "CPBarcodes"
        Me.panelNLPPages.Name = "panelNLPPages"
        flp79.Name = "flp79"
        flp79.Dock = DockStyle.Fill
        flp79.AutoScroll = True
        flp79.Controls.Add(Me.CPNLPPages)
        flp79.Controls.Add(Me.LabelX12)
        flp79.Controls.Add(Me.rtbNLPPages)
        flp79.Controls.Add(Me.btnNLPPagesOff)
        flp79.Controls.Add(Me.LabelX13)
        Me.panelNLPPages.Controls.Add(flp79)
        Me.CPNLPPages.Name = "CPNLPPages"
        Me.LabelX12.Name = "LabelX12"
        Me.LabelX12.AutoSize = True
        Me.rtbNLPPages.Name = "rtbNLPPages"
        Me.rtbNLPPages.Size = New Size(200, 21)
        Me.btnNLPPagesOff.Name = "btnNLPPagesOff"
        Me.btnNLPPagesOff.Text = "NLP Pages Off"
        Me.btnNLPPagesOff.AutoSize = True
        Me.LabelX13.Name = "LabelX13"
        Me.LabelX13.AutoSize = True
        Me.ThumbPages2.Name = "ThumbPages2"
        Me.TabItemPages2.Name = "TabItemPages2"
        Me.TabItemPages2.Text = "Pages"
        Me.btnDocsOpenFile.Name = "btnDocsOpenFile"
        Me.btnDocsOpenFile.Text = "Docs Open File"
        Me.RibbonPanelAnnotations.Name = "RibbonPanelAnnotations"
        flp80.Name = "flp80"
        flp80.Dock = DockStyle.Fill
        flp80.AutoScroll = True
        Me.RibbonBar3.AutoSize = True
        Me.RibbonBar3.MaximumSize = New Size(720, 0)
        flp80.Controls.Add(Me.RibbonBar3)
        Me.RibbonBarAnnotation.AutoSize = True
        Me.RibbonBarAnnotation.MaximumSize = New Size(720, 0)
        flp80.Controls.Add(Me.RibbonBarAnnotation)
        Me.RibbonPanelAnnotations.Controls.Add(flp80)
        Me.RibbonTabAnnotations.Name = "RibbonTabAnnotations"
        Me.RibbonTabAnnotations.Text = "Annotations"
        Me.ItemContainer11.Name = "ItemContainer11"
        Me.ItemContainer11.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnDocInsertBefore2, Me.btnDocInsertAfter2})
        Me.btnDocInsertBefore2.Name = "btnDocInsertBefore2"
        Me.btnDocInsertBefore2.Text = "Doc Insert Before 2"
        Me.btnDocInsertAfter2.Name = "btnDocInsertAfter2"
        Me.btnDocInsertAfter2.Text = "Doc Insert After 2"
        Me.ItemContainer5.Name = "ItemContainer5"
        Me.ItemContainer5.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ButtonItem12, Me.ButtonItem13})
        Me.ButtonItem12.Name = "ButtonItem12"
        Me.ButtonItem12.Text = "ButtonItem12"
        Me.ButtonItem13.Name = "ButtonItem13"
        Me.ButtonItem13.Text = "ButtonItem13"
        Me.PanelStructureNode.Name = "PanelStructureNode"
        Me.rtbBarcodeValues.Dock = DockStyle.Fill
        Me.PanelStructureNode.Controls.Add(Me.rtbBarcodeValues)
        flp81.Name = "flp81"
        flp81.Dock = DockStyle.Top
        flp81.AutoSize = True
        flp81.Controls.Add(Me.btnDocStructureZoomIn)
        flp81.Controls.Add(Me.lblFlyPath)
        flp81.Controls.Add(Me.ButtonX11)
        flp81.Controls.Add(Me.flyPBox)
        flp81.Controls.Add(Me.lblFlyDocName)
        flp81.Controls.Add(Me.btnCloseDocStructureFlyout)
        Me.PanelStructureNode.Controls.Add(flp81)
        Me.rtbBarcodeValues.Name = "rtbBarcodeValues"
        Me.lblFlyPath.Name = "lblFlyPath"
        Me.lblFlyPath.Text = "Fly Path"
        Me.lblFlyPath.AutoSize = True
        Me.ButtonX11.Name = "ButtonX11"
        Me.ButtonX11.Text = "ButtonX11"
        Me.ButtonX11.AutoSize = True
        Me.flyPBox.Name = "flyPBox"
        Me.lblFlyDocName.Name = "lblFlyDocName"
        Me.lblFlyDocName.Text = "Fly Doc Name"
        Me.lblFlyDocName.AutoSize = True
        Me.btnDocAddToEnd2.Name = "btnDocAddToEnd2"
        Me.btnDocAddToEnd2.Text = "Doc Add To End 2"
        Me.TabControlLeft.Name = "TabControlLeft"
        Me.TabControlPanel7.Name = "TabControlPanel7"
        Me.TreeGXQA.Dock = DockStyle.Fill
        Me.TabControlPanel7.Controls.Add(Me.TreeGXQA)
        Me.gboxQCReason.Dock = DockStyle.Bottom
        Me.TabControlPanel7.Controls.Add(Me.gboxQCReason)
        Me.TabLeftQC.Name = "TabLeftQC"
        Me.TabLeftQC.Text = "QC"
        Me.TabControlPanel10.Name = "TabControlPanel10"
        Me.BookmarksTree1.Dock = DockStyle.Fill
        Me.TabControlPanel10.Controls.Add(Me.BookmarksTree1)
        Me.BookmarksTree1.Name = "BookmarksTree1"
        Me.TabLeftBookmarks.Name = "TabLeftBookmarks"
        Me.TabLeftBookmarks.Text = "Bookmarks"
        Me.RibbonBar3.Name = "RibbonBar3"
        Me.RibbonBar3.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnSelect2})
        Me.RibbonBarAnnotation.Name = "RibbonBarAnnotation"
        Me.RibbonBarAnnotation.Text = "Annotation"
        Me.RibbonBarAnnotation.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnDrawCircle2, Me.btnDrawRectangle2, Me.btnHighlight2, Me.btnText2, Me.btnWatermark2, Me.btnSignature2, Me.btnWhiteout2, Me.btnDrawArrow2, Me.btnDrawLine2, Me.btnDrawSketch2, Me.btnBlackout2, Me.btnDeleteAnnotation2, Me.ButtonItem10, Me.ButtonItem11, Me.ButtonItem14, Me.btnWhiteoutSketch, Me.ButtonItem15, Me.ButtonItem17, Me.ButtonItem20, Me.btnBlackoutRect, Me.btnMergeAnnotation, Me.ButtonItem22, Me.ButtonItem23, Me.btnAnnotationsHome})
        Me.btnDrawCircle2.Name = "btnDrawCircle2"
        Me.btnDrawCircle2.Text = "Draw Circle 2"
        Me.btnDrawRectangle2.Name = "btnDrawRectangle2"
        Me.btnDrawRectangle2.Text = "Draw Rectangle 2"
        Me.btnHighlight2.Name = "btnHighlight2"
        Me.btnHighlight2.Text = "Highlight 2"
        Me.btnText2.Name = "btnText2"
        Me.btnText2.Text = "Text 2"
        Me.btnWatermark2.Name = "btnWatermark2"
        Me.btnWatermark2.Text = "Watermark 2"
        Me.btnSignature2.Name = "btnSignature2"
        Me.btnSignature2.Text = "Signature 2"
        Me.btnWhiteout2.Name = "btnWhiteout2"
        Me.btnWhiteout2.Tag = "rect"
        Me.btnWhiteout2.Text = "Whiteout 2"
        Me.btnDrawArrow2.Name = "btnDrawArrow2"
        Me.btnDrawArrow2.Text = "Draw Arrow 2"
        Me.btnDrawLine2.Name = "btnDrawLine2"
        Me.btnDrawLine2.Text = "Draw Line 2"
        Me.btnDrawSketch2.Name = "btnDrawSketch2"
        Me.btnDrawSketch2.Text = "Draw Sketch 2"
        Me.btnBlackout2.Name = "btnBlackout2"
        Me.btnBlackout2.Tag = "rect"
        Me.btnBlackout2.Text = "Blackout 2"
        Me.btnDeleteAnnotation2.Name = "btnDeleteAnnotation2"
        Me.btnDeleteAnnotation2.Text = "Delete Annotation 2"
        Me.exPanelSearchAudits.Name = "exPanelSearchAudits"
        Me.exPanelSearchAudits.TitleText = "Search Audits"
        flp82.Name = "flp82"
        flp82.Dock = DockStyle.Fill
        flp82.AutoScroll = True
        flp82.Controls.Add(Me.btnPatternApprove)
        flp82.Controls.Add(Me.btnPatternSearch)
        Me.exPanelSearchAudits.Controls.Add(flp82)
        Me.btnSelect2.Name = "btnSelect2"
        Me.btnSelect2.Text = "Select 2"
        Me.RibbonPanel1.Name = "RibbonPanel1"
        flp83.Name = "flp83"
        flp83.Dock = DockStyle.Fill
        flp83.AutoScroll = True
        Me.RibbonBar6.AutoSize = True
        Me.RibbonBar6.MaximumSize = New Size(720, 0)
        flp83.Controls.Add(Me.RibbonBar6)
        Me.RibbonBar2.AutoSize = True
        Me.RibbonBar2.MaximumSize = New Size(720, 0)
        flp83.Controls.Add(Me.RibbonBar2)
        Me.RibbonBar7.AutoSize = True
        Me.RibbonBar7.MaximumSize = New Size(720, 0)
        flp83.Controls.Add(Me.RibbonBar7)
        Me.RibbonBar8.AutoSize = True
        Me.RibbonBar8.MaximumSize = New Size(720, 0)
        flp83.Controls.Add(Me.RibbonBar8)
        Me.RibbonPanel1.Controls.Add(flp83)
        Me.RibbonTabPages.Name = "RibbonTabPages"
        Me.RibbonTabPages.Text = "Pages"
        Me.btnDocsNew2.Name = "btnDocsNew2"
        Me.btnDocsNew2.Text = "Docs New 2"
        Me.btnImportFolder.Name = "btnImportFolder"
        Me.btnImportFolder.Text = "Import Folder"
        Me.btnDocClose.Name = "btnDocClose"
        Me.btnDocClose.Text = "Doc Close"
        Me.rMenuDelete.Name = "rMenuDelete"
        Me.rMenuDelete.Text = "Delete"
        Me.rMenuWidth.Name = "rMenuWidth"
        Me.rMenuWidth.Text = "Width"
        Me.rMenuColor.Name = "rMenuColor"
        Me.rMenuColor.Text = "Color"
        Me.rMenuFont.Name = "rMenuFont"
        Me.rMenuFont.Text = "Font"
        Me.rMenuLighten.Name = "rMenuLighten"
        Me.rMenuLighten.Text = "Lighten"
        Me.rMenuDarken.Name = "rMenuDarken"
        Me.rMenuDarken.Text = "Darken"
        Me.RibbonBarExit.Name = "RibbonBarExit"
        Me.RibbonBarExit.Text = "Exit"
        Me.RibbonBarExit.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnDocsExit3})
        Me.btnDocsExit3.Name = "btnDocsExit3"
        Me.btnDocsExit3.Text = "Docs Exit 3"
        Me.RibbonBar6.Name = "RibbonBar6"
        Me.RibbonBar6.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnPageAnnotate, Me.btnPageDelete, Me.btnPageRotate, Me.ItemContainer21})
        Me.btnPageAnnotate.Name = "btnPageAnnotate"
        Me.btnPageAnnotate.Text = "Page Annotate"
        Me.btnPageDelete.Name = "btnPageDelete"
        Me.btnPageDelete.Text = "Page Delete"
        Me.btnPageRotate.Name = "btnPageRotate"
        Me.btnPageRotate.Text = "Page Rotate"
        Me.ItemContainer21.Name = "ItemContainer21"
        Me.ItemContainer21.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnThumbsSmaller, Me.btnThumbsBigger})
        Me.btnThumbsSmaller.Name = "btnThumbsSmaller"
        Me.btnThumbsSmaller.Text = "Thumbs Smaller"
        Me.btnThumbsBigger.Name = "btnThumbsBigger"
        Me.btnThumbsBigger.Text = "Thumbs Bigger"
        Me.ItemContainer3.Name = "ItemContainer3"
        Me.ItemContainer3.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnDocTreeZIn, Me.btnDocTreeZOut, Me.btnDocsSave2})
        Me.btnDocTreeZIn.Name = "btnDocTreeZIn"
        Me.btnDocTreeZIn.Text = "Doc Tree Z In"
        Me.btnDocTreeZOut.Name = "btnDocTreeZOut"
        Me.btnDocTreeZOut.Text = "Doc Tree Z Out"
        Me.btnDocsSave2.Name = "btnDocsSave2"
        Me.btnDocsSave2.Text = "Docs Save 2"
        Me.RibbonBar2.Name = "RibbonBar2"
        Me.RibbonBar2.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer18})
        Me.ItemContainer18.Name = "ItemContainer18"
        Me.ItemContainer18.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnPageZoomin, Me.btnPageZoomOut, Me.btnPageZoomExtents, Me.btnPageZoomWindow, Me.btnPageViewRotate, Me.btnPageViewPan, Me.btnPreviousPage, Me.lblPageNumber, Me.btnNextPage, Me.btnDocumentsShowTree, Me.btnToggleThumbsView})
        Me.btnPageZoomin.Name = "btnPageZoomin"
        Me.btnPageZoomin.Text = "Page Zoomin"
        Me.btnPageZoomOut.Name = "btnPageZoomOut"
        Me.btnPageZoomOut.Text = "Page Zoom Out"
        Me.btnPageZoomExtents.Name = "btnPageZoomExtents"
        Me.btnPageZoomExtents.Text = "Page Zoom Extents"
        Me.btnPageZoomWindow.Name = "btnPageZoomWindow"
        Me.btnPageZoomWindow.Text = "Page Zoom Window"
        Me.btnPageViewRotate.Name = "btnPageViewRotate"
        Me.btnPageViewRotate.Text = "Page View Rotate"
        Me.btnPageViewPan.Name = "btnPageViewPan"
        Me.btnPageViewPan.Text = "Page View Pan"
        Me.btnPreviousPage.Name = "btnPreviousPage"
        Me.btnPreviousPage.Text = "Previous Page"
        Me.lblPageNumber.Name = "lblPageNumber"
        Me.lblPageNumber.Text = "Page Number"
        Me.btnNextPage.Name = "btnNextPage"
        Me.btnNextPage.Text = "Next Page"
        Me.ProgressBarX1.Name = "ProgressBarX1"
        Me.TabControlPanel12.Name = "TabControlPanel12"
        Me.AdvTreeIDInspector.Dock = DockStyle.Fill
        Me.TabControlPanel12.Controls.Add(Me.AdvTreeIDInspector)
        Me.AdvTreeIDInspector.Name = "AdvTreeIDInspector"
        Me.AdvTreeIDInspector.Nodes.Add(Me.NodeRoot)
        Me.AdvTreeIDInspector.Styles.Add(Me.ElementStyle3)
        Me.NodeRoot.Name = "NodeRoot"
        Me.NodeRoot.Text = "Node Root"
        Me.ElementStyle3.Name = "ElementStyle3"
        Me.TabItemInspector.Name = "TabItemInspector"
        Me.TabItemInspector.Text = "Inspector"
        Me.TabControlPanel13.Name = "TabControlPanel13"
        Me.Panel1.Dock = DockStyle.Fill
        Me.TabControlPanel13.Controls.Add(Me.Panel1)
        Me.exPanelSizing.Dock = DockStyle.Bottom
        Me.TabControlPanel13.Controls.Add(Me.exPanelSizing)
        Me.PanelStructureNode.Dock = DockStyle.Bottom
        Me.TabControlPanel13.Controls.Add(Me.PanelStructureNode)
        Me.Panel2.Dock = DockStyle.Top
        Me.TabControlPanel13.Controls.Add(Me.Panel2)
        Me.TabItemDocuments.Name = "TabItemDocuments"
        Me.TabItemDocuments.Text = "Documents"
        Me.btnDocumentsShowTree.Name = "btnDocumentsShowTree"
        Me.btnDocumentsShowTree.Text = "Documents Show Tree"
        Me.btnToggleThumbsView.Name = "btnToggleThumbsView"
        Me.btnToggleThumbsView.Text = "Toggle Thumbs View"
        Me.Panel1.Name = "Panel1"
        Me.TreeGXDocs.Dock = DockStyle.Fill
        Me.Panel1.Controls.Add(Me.TreeGXDocs)
        Me.Panel2.Name = "Panel2"
        Me.RibbonBar7.Name = "RibbonBar7"
        Me.RibbonBar7.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer11, Me.ItemContainer5, Me.btnDocAddToEnd2, Me.btnPageEdit2, Me.btnPageDelete2, Me.btnPageRotate2, Me.ItemContainer19})
        Me.btnPageEdit2.Name = "btnPageEdit2"
        Me.btnPageEdit2.Text = "Page Edit 2"
        Me.btnPageDelete2.Name = "btnPageDelete2"
        Me.btnPageDelete2.Text = "Page Delete 2"
        Me.btnPageRotate2.Name = "btnPageRotate2"
        Me.btnPageRotate2.Text = "Page Rotate 2"
        Me.ItemContainer19.Name = "ItemContainer19"
        Me.ItemContainer19.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnThumbsBigger2, Me.btnThumbsSmaller2})
        Me.btnThumbsBigger2.Name = "btnThumbsBigger2"
        Me.btnThumbsBigger2.Text = "Thumbs Bigger 2"
        Me.btnThumbsSmaller2.Name = "btnThumbsSmaller2"
        Me.btnThumbsSmaller2.Text = "Thumbs Smaller 2"
        Me.RibbonBar8.Name = "RibbonBar8"
        Me.RibbonBar8.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnPagesShow, Me.btnPagesThumbs})
        Me.btnPagesShow.Name = "btnPagesShow"
        Me.btnPagesShow.Text = "Pages Show"
        Me.btnPagesThumbs.Name = "btnPagesThumbs"
        Me.btnPagesThumbs.Text = "Pages Thumbs"
        Me.TabControlPanel16.Name = "TabControlPanel16"
        Me.lstSearchResults.Dock = DockStyle.Fill
        Me.TabControlPanel16.Controls.Add(Me.lstSearchResults)
        Me.exPanelSearchAudits.Dock = DockStyle.Bottom
        Me.TabControlPanel16.Controls.Add(Me.exPanelSearchAudits)
        Me.exPanelRedactPattern.Dock = DockStyle.Top
        Me.TabControlPanel16.Controls.Add(Me.exPanelRedactPattern)
        Me.lstSearchResults.Name = "lstSearchResults"
        Me.lstSearchResults.View = System.Windows.Forms.View.Details
        Me.lstSearchResults.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader11, Me.ColumnHeader12, Me.ColumnHeader13, Me.ColumnHeader14})
        Me.ColumnHeader11.Name = "ColumnHeader11"
        Me.ColumnHeader11.Text = "Column Header 11"
        Me.ColumnHeader12.Name = "ColumnHeader12"
        Me.ColumnHeader12.Text = "Column Header 12"
        Me.ColumnHeader13.Name = "ColumnHeader13"
        Me.ColumnHeader13.Text = "Column Header 13"
        Me.ColumnHeader14.Name = "ColumnHeader14"
        Me.ColumnHeader14.Text = "Column Header 14"
        Me.exPanelRedactPattern.Name = "exPanelRedactPattern"
        Me.exPanelRedactPattern.TitleText = "Redact Pattern"
        flp84.Name = "flp84"
        flp84.Dock = DockStyle.Fill
        flp84.AutoScroll = True
        flp84.Controls.Add(Me.pbarSearch)
        flp84.Controls.Add(Me.lblSearchResults)
        flp84.Controls.Add(Me.GroupBox9)
        flp84.Controls.Add(Me.GroupBox13)
        flp84.Controls.Add(Me.gboxRedactColor)
        Me.exPanelRedactPattern.Controls.Add(flp84)
        Me.pbarSearch.Name = "pbarSearch"
        Me.lblSearchResults.Name = "lblSearchResults"
        Me.lblSearchResults.Text = "Search Results"
        Me.lblSearchResults.AutoSize = True
        Me.GroupBox9.Name = "GroupBox9"
        flp85.Name = "flp85"
        flp85.AutoSize = True
        flp85.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp85.MaximumSize = New Size(720, 0)
        flp85.Location = New Point(3, 18)
        flp85.Controls.Add(Me.rbCurrentPage)
        flp85.Controls.Add(Me.rbAllPages)
        Me.GroupBox9.Controls.Add(flp85)
        Me.GroupBox9.AutoSize = True
        Me.GroupBox9.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.GroupBox9.MinimumSize = New Size(160, 40)
        Me.rbCurrentPage.Name = "rbCurrentPage"
        Me.rbCurrentPage.Text = "Current Page"
        Me.rbCurrentPage.AutoSize = True
        Me.rbAllPages.Name = "rbAllPages"
        Me.rbAllPages.Text = "All Pages"
        Me.rbAllPages.AutoSize = True
        Me.GroupBox13.Name = "GroupBox13"
        flp86.Name = "flp86"
        flp86.AutoSize = True
        flp86.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp86.MaximumSize = New Size(720, 0)
        flp86.Location = New Point(3, 18)
        flp86.Controls.Add(Me.LabelX4)
        flp86.Controls.Add(Me.comboRegex)
        flp86.Controls.Add(Me.chkWholeWord)
        flp86.Controls.Add(Me.chkCaseSensitive)
        Me.GroupBox13.Controls.Add(flp86)
        Me.GroupBox13.AutoSize = True
        Me.GroupBox13.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.GroupBox13.MinimumSize = New Size(160, 40)
        Me.LabelX4.Name = "LabelX4"
        Me.LabelX4.AutoSize = True
        Me.comboRegex.Name = "comboRegex"
        Me.comboRegex.Size = New Size(200, 21)
        Me.chkWholeWord.Name = "chkWholeWord"
        Me.chkWholeWord.Text = "Whole Word"
        Me.chkWholeWord.AutoSize = True
        Me.chkCaseSensitive.Name = "chkCaseSensitive"
        Me.chkCaseSensitive.Text = "Case Sensitive"
        Me.chkCaseSensitive.AutoSize = True
        Me.TabItemPrivacy.Name = "TabItemPrivacy"
        Me.TabItemPrivacy.Text = "Privacy"
        Me.gboxRedactColor.Name = "gboxRedactColor"
        Me.gboxRedactColor.Text = "Redact Color"
        flp87.Name = "flp87"
        flp87.AutoSize = True
        flp87.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp87.MaximumSize = New Size(720, 0)
        flp87.Location = New Point(3, 18)
        flp87.Controls.Add(Me.rbRedactHilite)
        flp87.Controls.Add(Me.rbRedactWhite)
        flp87.Controls.Add(Me.rbRedactBlack)
        Me.gboxRedactColor.Controls.Add(flp87)
        Me.gboxRedactColor.AutoSize = True
        Me.gboxRedactColor.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.gboxRedactColor.MinimumSize = New Size(160, 40)
        Me.rbRedactHilite.Name = "rbRedactHilite"
        Me.rbRedactHilite.Text = "Redact Hilite"
        Me.rbRedactHilite.AutoSize = True
        Me.rbRedactWhite.Name = "rbRedactWhite"
        Me.rbRedactWhite.Text = "Redact White"
        Me.rbRedactWhite.AutoSize = True
        Me.rbRedactBlack.Name = "rbRedactBlack"
        Me.rbRedactBlack.Text = "Redact Black"
        Me.rbRedactBlack.AutoSize = True
        Me.rbRedactBlack.Checked = True
        Me.RibbonBarPrivacyViewer.Name = "RibbonBarPrivacyViewer"
        Me.RibbonBarPrivacyViewer.Text = "Privacy Viewer"
        Me.RibbonBarPrivacyViewer.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer20, Me.ItemContainer23, Me.ItemContainer22})
        Me.ItemContainer20.Name = "ItemContainer20"
        Me.ItemContainer20.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnPrivacyZIn, Me.btnPrivacyZout1, Me.btnPrivacyZoomExtents, Me.btnPrivacyZWin, Me.btnPrivacyRotate, Me.btnPrivacyPan, Me.btnPrivacyPrevious, Me.btnPrivacyPage, Me.btnPrivacyNext})
        Me.btnPrivacyZIn.Name = "btnPrivacyZIn"
        Me.btnPrivacyZIn.Text = "Privacy Z In"
        Me.btnPrivacyZout1.Name = "btnPrivacyZout1"
        Me.btnPrivacyZout1.Text = "Privacy Zout 1"
        Me.btnPrivacyZoomExtents.Name = "btnPrivacyZoomExtents"
        Me.btnPrivacyZoomExtents.Text = "Privacy Zoom Extents"
        Me.btnPrivacyZWin.Name = "btnPrivacyZWin"
        Me.btnPrivacyZWin.Text = "Privacy Z Win"
        Me.btnPrivacyRotate.Name = "btnPrivacyRotate"
        Me.btnPrivacyRotate.Text = "Privacy Rotate"
        Me.btnPrivacyPan.Name = "btnPrivacyPan"
        Me.btnPrivacyPan.Text = "Privacy Pan"
        Me.btnPrivacyPrevious.Name = "btnPrivacyPrevious"
        Me.btnPrivacyPrevious.Text = "Privacy Previous"
        Me.btnPrivacyPage.Name = "btnPrivacyPage"
        Me.btnPrivacyPage.Text = "Privacy Page"
        Me.btnPrivacyNext.Name = "btnPrivacyNext"
        Me.btnPrivacyNext.Text = "Privacy Next"
        Me.chkSavetoPDFA.Name = "chkSavetoPDFA"
        Me.chkSavetoPDFA.Text = "Saveto PDFA"
        Me.chkSavetoPDFA.AutoSize = True
        Me.chkSearchablePDF.Name = "chkSearchablePDF"
        Me.chkSearchablePDF.Text = "Searchable PDF"
        Me.chkSearchablePDF.AutoSize = True
        Me.lblConfirmUserPwd.Name = "lblConfirmUserPwd"
        Me.lblConfirmUserPwd.Text = "Confirm User Pwd"
        Me.lblConfirmUserPwd.AutoSize = True
        Me.lblConfirmPwd.Name = "lblConfirmPwd"
        Me.lblConfirmPwd.Text = "Confirm Pwd"
        Me.lblConfirmPwd.AutoSize = True
        Me.lblUser.Name = "lblUser"
        Me.lblUser.Text = "User"
        Me.lblUser.AutoSize = True
        Me.lblOwner.Name = "lblOwner"
        Me.lblOwner.Text = "Owner"
        Me.lblOwner.AutoSize = True
        Me.txtUser2.Name = "txtUser2"
        Me.txtUser2.Size = New Size(200, 21)
        Me.txtUser1.Name = "txtUser1"
        Me.txtUser1.Size = New Size(200, 21)
        Me.chkEncrypt.Name = "chkEncrypt"
        Me.chkEncrypt.Text = "Encrypt"
        Me.chkEncrypt.AutoSize = True
        Me.txtOwner1.Name = "txtOwner1"
        Me.txtOwner1.Size = New Size(200, 21)
        Me.txtOwner2.Name = "txtOwner2"
        Me.txtOwner2.Size = New Size(200, 21)
        Me.chkDisablePrint.Name = "chkDisablePrint"
        Me.chkDisablePrint.Text = "Disable Print"
        Me.chkDisablePrint.AutoSize = True
        Me.chkDisableModify.Name = "chkDisableModify"
        Me.chkDisableModify.Text = "Disable Modify"
        Me.chkDisableModify.AutoSize = True
        Me.chkDisableCopy.Name = "chkDisableCopy"
        Me.chkDisableCopy.Text = "Disable Copy"
        Me.chkDisableCopy.AutoSize = True
        Me.ItemContainer23.Name = "ItemContainer23"
        Me.ItemContainer23.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnAnnotateTreeIn, Me.btnAnnotateTreeout})
        Me.btnAnnotateTreeIn.Name = "btnAnnotateTreeIn"
        Me.btnAnnotateTreeIn.Text = "Annotate Tree In"
        Me.btnAnnotateTreeout.Name = "btnAnnotateTreeout"
        Me.btnAnnotateTreeout.Text = "Annotate Treeout"
        Me.ItemContainer22.Name = "ItemContainer22"
        Me.ItemContainer22.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnPagesTreeIn, Me.btnPagesTreeOut})
        Me.btnPagesTreeIn.Name = "btnPagesTreeIn"
        Me.btnPagesTreeIn.Text = "Pages Tree In"
        Me.btnPagesTreeOut.Name = "btnPagesTreeOut"
        Me.btnPagesTreeOut.Text = "Pages Tree Out"
        Me.StatusStrip2.Name = "StatusStrip2"
        Me.StatusStrip2.Size = New Size(1200, 22)
        Me.StatusStrip2.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsDocument, Me.tsIndexProfile, Me.tsDBIndex, Me.tsFileName, Me.tsProgressBar})
        Me.tsDocument.Name = "tsDocument"
        Me.tsDocument.Text = "Document"
        Me.tsIndexProfile.Name = "tsIndexProfile"
        Me.tsIndexProfile.Text = "Index Profile"
        Me.tsDBIndex.Name = "tsDBIndex"
        Me.tsDBIndex.Text = "DB Index"
        Me.btnCloseDocStructureFlyout.Name = "btnCloseDocStructureFlyout"
        Me.btnCloseDocStructureFlyout.Text = "Close Doc Structure Flyout"
        Me.btnCloseDocStructureFlyout.AutoSize = True
        Me.ButtonItem10.Name = "ButtonItem10"
        Me.ButtonItem10.Text = "ButtonItem10"
        Me.ButtonItem11.Name = "ButtonItem11"
        Me.ButtonItem11.Text = "ButtonItem11"
        Me.ButtonItem14.Name = "ButtonItem14"
        Me.ButtonItem14.Text = "ButtonItem14"
        Me.btnWhiteoutSketch.Name = "btnWhiteoutSketch"
        Me.btnWhiteoutSketch.Text = "Whiteout Sketch"
        Me.ButtonItem15.Name = "ButtonItem15"
        Me.ButtonItem15.Text = "ButtonItem15"
        Me.ButtonItem17.Name = "ButtonItem17"
        Me.ButtonItem17.Text = "ButtonItem17"
        Me.ButtonItem20.Name = "ButtonItem20"
        Me.ButtonItem20.Text = "ButtonItem20"
        Me.btnBlackoutRect.Name = "btnBlackoutRect"
        Me.btnBlackoutRect.Text = "Blackout Rect"
        Me.btnMergeAnnotation.Name = "btnMergeAnnotation"
        Me.btnMergeAnnotation.Text = "Merge Annotation"
        Me.ButtonItem22.Name = "ButtonItem22"
        Me.ButtonItem22.Text = "ButtonItem22"
        Me.ButtonItem23.Name = "ButtonItem23"
        Me.ButtonItem23.Text = "ButtonItem23"
        Me.tsFileName.Name = "tsFileName"
        Me.tsFileName.Text = "File Name"
        Me.RibbonPanelSplit.Name = "RibbonPanelSplit"
        flp88.Name = "flp88"
        flp88.Dock = DockStyle.Fill
        flp88.AutoScroll = True
        Me.RibbonBarSplitDisplay.AutoSize = True
        Me.RibbonBarSplitDisplay.MaximumSize = New Size(720, 0)
        flp88.Controls.Add(Me.RibbonBarSplitDisplay)
        Me.RibbonPanelSplit.Controls.Add(flp88)
        Me.RibbonBarSplitDisplay.Name = "RibbonBarSplitDisplay"
        Me.RibbonBarSplitDisplay.Text = "Split Display"
        Me.RibbonBarSplitDisplay.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer17, Me.btnProcessSplits, Me.btnSaveSplits, Me.btnAddSeparator2, Me.btnSendSplitstoCloudAI})
        Me.RibbonTabSplit.Name = "RibbonTabSplit"
        Me.RibbonTabSplit.Text = "Split"
        Me.TabControlPanel17.Name = "TabControlPanel17"
        Me.TreeGXSplit.Dock = DockStyle.Fill
        Me.TabControlPanel17.Controls.Add(Me.TreeGXSplit)
        Me.TreeGXSplit.Name = "TreeGXSplit"
        Me.TreeGXSplit.Nodes.Add(Me.Node5)
        Me.Node5.Nodes.Add(Me.Node7)
        Me.TreeGXSplit.Styles.Add(Me.ElementStyle6)
        Me.TreeGXSplit.Styles.Add(Me.ElementStyle7)
        Me.TreeGXSplit.Styles.Add(Me.ElementStyle15)
        Me.TreeGXSplit.Styles.Add(Me.ElementStyle16)
        Me.TreeGXSplit.Styles.Add(Me.ElementStyle17)
        Me.TreeGXSplit.Styles.Add(Me.ElementStyle18)
        Me.TreeGXSplit.Styles.Add(Me.ElementStyle19)
        Me.Node5.Name = "Node5"
        Me.Node7.Name = "Node7"
        Me.ElementStyle6.Name = "ElementStyle6"
        Me.ElementStyle7.Name = "ElementStyle7"
        Me.ElementStyle15.Name = "ElementStyle15"
        Me.ElementStyle16.Name = "ElementStyle16"
        Me.ElementStyle17.Name = "ElementStyle17"
        Me.ElementStyle18.Name = "ElementStyle18"
        Me.ElementStyle19.Name = "ElementStyle19"
        Me.TabItemSplit.Name = "TabItemSplit"
        Me.TabItemSplit.Text = "Split"
        Me.ItemContainer17.Name = "ItemContainer17"
        Me.ItemContainer17.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnZoomSplits, Me.btnZoomOutSplits})
        Me.btnZoomSplits.Name = "btnZoomSplits"
        Me.btnZoomSplits.Text = "Zoom Splits"
        Me.btnZoomOutSplits.Name = "btnZoomOutSplits"
        Me.btnZoomOutSplits.Text = "Zoom Out Splits"
        Me.btnProcessSplits.Name = "btnProcessSplits"
        Me.btnProcessSplits.Text = "Process Splits"
        Me.btnSaveSplits.Name = "btnSaveSplits"
        Me.btnSaveSplits.Text = "Save Splits"
        Me.btnAddSeparator2.Name = "btnAddSeparator2"
        Me.btnAddSeparator2.Text = "Add Separator 2"
        Me.btnSendSplitstoCloudAI.Name = "btnSendSplitstoCloudAI"
        Me.btnSendSplitstoCloudAI.Text = "Send Splitsto Cloud AI"
        Me.TabControlPanel18.Name = "TabControlPanel18"
        Me.lvCloudStorage.Dock = DockStyle.Fill
        Me.TabControlPanel18.Controls.Add(Me.lvCloudStorage)
        Me.Panel6.Dock = DockStyle.Top
        Me.TabControlPanel18.Controls.Add(Me.Panel6)
        Me.lvCloudStorage.Name = "lvCloudStorage"
        Me.lvCloudStorage.View = System.Windows.Forms.View.Details
        Me.lvCloudStorage.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader15, Me.ColumnHeader16, Me.ColumnHeader17, Me.ColumnHeader18, Me.ColumnHeader19, Me.ColumnPosition})
        Me.ColumnHeader15.Name = "ColumnHeader15"
        Me.ColumnHeader15.Text = "Column Header 15"
        Me.ColumnHeader16.Name = "ColumnHeader16"
        Me.ColumnHeader16.Text = "Column Header 16"
        Me.ColumnHeader17.Name = "ColumnHeader17"
        Me.ColumnHeader17.Text = "Column Header 17"
        Me.ColumnHeader18.Name = "ColumnHeader18"
        Me.ColumnHeader18.Text = "Column Header 18"
        Me.Panel6.Name = "Panel6"
        flp89.Name = "flp89"
        flp89.Dock = DockStyle.Fill
        flp89.AutoScroll = True
        flp89.Controls.Add(Me.btnCloudAdd)
        flp89.Controls.Add(Me.btnCloudDelete)
        flp89.Controls.Add(Me.btnCloudEdit)
        flp89.Controls.Add(Me.lblCloudStorage)
        Me.Panel6.Controls.Add(flp89)
        Me.btnCloudAdd.Name = "btnCloudAdd"
        Me.btnCloudAdd.Text = "Cloud Add"
        Me.btnCloudAdd.AutoSize = True
        Me.btnCloudDelete.Name = "btnCloudDelete"
        Me.btnCloudDelete.Text = "Cloud Delete"
        Me.btnCloudDelete.AutoSize = True
        Me.btnCloudEdit.Name = "btnCloudEdit"
        Me.btnCloudEdit.Text = "Cloud Edit"
        Me.btnCloudEdit.AutoSize = True
        Me.lblCloudStorage.Name = "lblCloudStorage"
        Me.lblCloudStorage.Text = "Cloud Storage"
        Me.lblCloudStorage.AutoSize = True
        Me.TabItemCloudStorage.Name = "TabItemCloudStorage"
        Me.TabItemCloudStorage.Text = "Cloud Storage"
        Me.btnImportCloud.Name = "btnImportCloud"
        Me.btnImportCloud.Text = "Import Cloud"
        Me.ColumnHeader19.Name = "ColumnHeader19"
        Me.ColumnHeader19.Text = "Column Header 19"
        Me.btnSaveToCloud.Name = "btnSaveToCloud"
        Me.btnSaveToCloud.Text = "Save To Cloud"
        Me.RibbonPanel2.Name = "RibbonPanel2"
        flp90.Name = "flp90"
        flp90.Dock = DockStyle.Fill
        flp90.AutoScroll = True
        Me.RibbonBar1.AutoSize = True
        Me.RibbonBar1.MaximumSize = New Size(720, 0)
        flp90.Controls.Add(Me.RibbonBar1)
        Me.RibbonBarDB.AutoSize = True
        Me.RibbonBarDB.MaximumSize = New Size(720, 0)
        flp90.Controls.Add(Me.RibbonBarDB)
        Me.RibbonBarIndex.AutoSize = True
        Me.RibbonBarIndex.MaximumSize = New Size(720, 0)
        flp90.Controls.Add(Me.RibbonBarIndex)
        Me.RibbonPanel2.Controls.Add(flp90)
        Me.RibbonBar1.Name = "RibbonBar1"
        Me.RibbonBar1.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnSearchPrint, Me.LabelItem2, Me.cmbNavigationFields, Me.cmbSearchProfiles2, Me.cmbSearchProfiles, Me.btnZoomSearchIn, Me.btnZoomSearchOut, Me.ItemContainer24, Me.lblSearchNavigation})
        Me.ItemContainer24.Name = "ItemContainer24"
        Me.ItemContainer24.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnZoomSearchIn2, Me.btnZoomSearchOut2})
        Me.btnZoomSearchIn2.Name = "btnZoomSearchIn2"
        Me.btnZoomSearchIn2.Text = "Zoom Search In 2"
        Me.btnZoomSearchOut2.Name = "btnZoomSearchOut2"
        Me.btnZoomSearchOut2.Text = "Zoom Search Out 2"
        Me.btnNavigationAdvSearch2.Name = "btnNavigationAdvSearch2"
        Me.btnNavigationAdvSearch2.Text = "Navigation Adv Search 2"
        Me.RibbonTabSearch.Name = "RibbonTabSearch"
        Me.RibbonTabSearch.Text = "Search"
        Me.TabControlPanel20.Name = "TabControlPanel20"
        Me.TabControlNavigation.Dock = DockStyle.Fill
        Me.TabControlPanel20.Controls.Add(Me.TabControlNavigation)
        Me.TabControlNavigation.Name = "TabControlNavigation"
        Me.TabControlPanel33.Name = "TabControlPanel33"
        Me.AdvTreeNavigation.Dock = DockStyle.Fill
        Me.TabControlPanel33.Controls.Add(Me.AdvTreeNavigation)
        Me.AdvTreeNavigation.Name = "AdvTreeNavigation"
        Me.AdvTreeNavigation.Columns.Add(Me.ColumnHeader20)
        Me.AdvTreeNavigation.Columns.Add(Me.ColumnHeader21)
        Me.AdvTreeNavigation.Columns.Add(Me.ColumnHeader22)
        Me.AdvTreeNavigation.Columns.Add(Me.ColumnHeader23)
        Me.AdvTreeNavigation.Nodes.Add(Me.NodeNavigation)
        Me.AdvTreeNavigation.Styles.Add(Me.ElementStyle48)
        Me.ColumnHeader20.Name = "ColumnHeader20"
        Me.ColumnHeader20.Text = "Column Header 20"
        Me.ColumnHeader21.Name = "ColumnHeader21"
        Me.ColumnHeader21.Text = "Column Header 21"
        Me.ColumnHeader22.Name = "ColumnHeader22"
        Me.ColumnHeader22.Text = "Column Header 22"
        Me.ColumnHeader23.Name = "ColumnHeader23"
        Me.ColumnHeader23.Text = "Column Header 23"
        Me.NodeNavigation.Name = "NodeNavigation"
        Me.NodeNavigation.Text = "Node Navigation"
        Me.ElementStyle48.Name = "ElementStyle48"
        Me.TabItemNavigation.Name = "TabItemNavigation"
        Me.TabItemNavigation.Text = "Navigation"
        Me.TabControlPanel21.Name = "TabControlPanel21"
        Me.TreeGXSearch.Dock = DockStyle.Fill
        Me.TabControlPanel21.Controls.Add(Me.TreeGXSearch)
        Me.lblSearchTitle.Dock = DockStyle.Top
        Me.TabControlPanel21.Controls.Add(Me.lblSearchTitle)
        Me.TreeGXSearch.Name = "TreeGXSearch"
        Me.TreeGXSearch.Nodes.Add(Me.Node27)
        Me.TreeGXSearch.Styles.Add(Me.ElementStyle1)
        Me.Node27.Name = "Node27"
        Me.ElementStyle1.Name = "ElementStyle1"
        Me.TabItemSearchResults.Name = "TabItemSearchResults"
        Me.TabItemSearchResults.Text = "Search Results"
        Me.TabItemSearch.Name = "TabItemSearch"
        Me.TabItemSearch.Text = "Search"
        Me.lblSearchTitle.Name = "lblSearchTitle"
        Me.lblSearchTitle.Text = "Search Title"
        Me.lblSearchTitle.AutoSize = True
        Me.btnSearchShow.Name = "btnSearchShow"
        Me.btnSearchShow.Text = "Search Show"
        Me.rbIndexDITC.Name = "rbIndexDITC"
        Me.rbIndexDITC.Text = "DITC"
        Me.rbIndexDITC.AutoSize = True
        Me.btnIndexDoc2.Name = "btnIndexDoc2"
        Me.btnIndexDoc2.Text = "Index Doc 2"
        Me.TabControlPanel26.Name = "TabControlPanel26"
        Me.TreeGXIndexing.Dock = DockStyle.Fill
        Me.TabControlPanel26.Controls.Add(Me.TreeGXIndexing)
        Me.TreeGXIndexing.Name = "TreeGXIndexing"
        Me.TreeGXIndexing.Nodes.Add(Me.Node28)
        Me.Node28.Nodes.Add(Me.Node31)
        Me.TreeGXIndexing.Styles.Add(Me.ElementStyle2)
        Me.TreeGXIndexing.Styles.Add(Me.ElementStyle21)
        Me.TreeGXIndexing.Styles.Add(Me.ElementStyle22)
        Me.TreeGXIndexing.Styles.Add(Me.ElementStyle23)
        Me.TreeGXIndexing.Styles.Add(Me.ElementStyle24)
        Me.TreeGXIndexing.Styles.Add(Me.ElementStyle25)
        Me.TreeGXIndexing.Styles.Add(Me.ElementStyle26)
        Me.Node28.Name = "Node28"
        Me.ElementStyle2.Name = "ElementStyle2"
        Me.ElementStyle21.Name = "ElementStyle21"
        Me.ElementStyle22.Name = "ElementStyle22"
        Me.ElementStyle23.Name = "ElementStyle23"
        Me.ElementStyle24.Name = "ElementStyle24"
        Me.ElementStyle25.Name = "ElementStyle25"
        Me.ElementStyle26.Name = "ElementStyle26"
        Me.TabItemIndex.Name = "TabItemIndex"
        Me.TabItemIndex.Text = "Index"
        Me.RibbonPanel6.Name = "RibbonPanel6"
        flp91.Name = "flp91"
        flp91.Dock = DockStyle.Fill
        flp91.AutoScroll = True
        flp91.Controls.Add(Me.tsLabelIndexProfile)
        Me.RibbonBarIndexing.AutoSize = True
        Me.RibbonBarIndexing.MaximumSize = New Size(720, 0)
        flp91.Controls.Add(Me.RibbonBarIndexing)
        Me.RibbonBar9.AutoSize = True
        Me.RibbonBar9.MaximumSize = New Size(720, 0)
        flp91.Controls.Add(Me.RibbonBar9)
        Me.RibbonPanel6.Controls.Add(flp91)
        Me.RibbonBarIndexing.Name = "RibbonBarIndexing"
        Me.RibbonBarIndexing.Text = "Indexing"
        Me.RibbonBarIndexing.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnIndexingSearch, Me.btnIndexClose, Me.btnIndexDoc, Me.btnSkipFile, Me.lblSearchProfile, Me.btnIndexPrevPage, Me.btnIndexNextPage, Me.lblIndexingPage, Me.btnIndexDoc2, Me.ItemContainer25})
        Me.ItemContainer25.Name = "ItemContainer25"
        Me.ItemContainer25.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnZoomIndexIn, Me.btnZoomIndexOut})
        Me.btnZoomIndexIn.Name = "btnZoomIndexIn"
        Me.btnZoomIndexIn.Text = "Zoom Index In"
        Me.btnZoomIndexOut.Name = "btnZoomIndexOut"
        Me.btnZoomIndexOut.Text = "Zoom Index Out"
        Me.LabelItem3.Name = "LabelItem3"
        Me.RibbonTabIndex.Name = "RibbonTabIndex"
        Me.RibbonTabIndex.Text = "Index"
        Me.RibbonPanel7.Name = "RibbonPanel7"
        Me.RibbonPanel8.Name = "RibbonPanel8"
        flp92.Name = "flp92"
        flp92.Dock = DockStyle.Fill
        flp92.AutoScroll = True
        Me.RibbonBar10.AutoSize = True
        Me.RibbonBar10.MaximumSize = New Size(720, 0)
        flp92.Controls.Add(Me.RibbonBar10)
        Me.RibbonPanel8.Controls.Add(flp92)
        Me.RibbonBar10.Name = "RibbonBar10"
        Me.RibbonBar10.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer26})
        Me.ItemContainer26.Name = "ItemContainer26"
        Me.ItemContainer26.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ButtonItem25, Me.ButtonItem26, Me.LabelItem5, Me.btnAICloudUpload, Me.btnAIWorkflows2})
        Me.ButtonItem25.Name = "ButtonItem25"
        Me.ButtonItem25.Text = "ButtonItem25"
        Me.ButtonItem26.Name = "ButtonItem26"
        Me.ButtonItem26.Text = "ButtonItem26"
        Me.LabelItem5.Name = "LabelItem5"
        Me.btnAICloudUpload.Name = "btnAICloudUpload"
        Me.btnAICloudUpload.Text = "AI Cloud Upload"
        Me.btnAIWorkflows2.Name = "btnAIWorkflows2"
        Me.btnAIWorkflows2.Text = "AI Workflows 2"
        Me.RibbonTabAICloud.Name = "RibbonTabAICloud"
        Me.RibbonTabAICloud.Text = "AI Cloud"
        Me.RibbonBarDB.Name = "RibbonBarDB"
        Me.RibbonBarDB.Text = "DB"
        Me.RibbonBarDB.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.cmbSearchDB2, Me.CMBSearchFilters, Me.ComboBoxItem1})
        Me.cmbSearchDB2.Name = "cmbSearchDB2"
        Me.LabelX10.Name = "LabelX10"
        Me.LabelX10.AutoSize = True
        Me.LabelX16.Name = "LabelX16"
        Me.LabelX16.AutoSize = True
        Me.numSearchSize.Name = "numSearchSize"
        Me.numSearchSize.Minimum = 1
        Me.numSearchSize.Maximum = 1000
        Me.numSearchSize.Value = 100
        Me.Node31.Name = "Node31"
        Me.Label11.Name = "Label11"
        Me.Label11.AutoSize = True
        Me.lblSearchFilters.Name = "lblSearchFilters"
        Me.lblSearchFilters.Text = "Search Filters"
        Me.lblSearchFilters.AutoSize = True
        Me.cmbSearchFilters2.Name = "cmbSearchFilters2"
        Me.cmbSearchFilters2.Size = New Size(200, 21)
        Me.CMBSearchFilters.Name = "CMBSearchFilters"
        Me.ComboBoxItem1.Name = "ComboBoxItem1"
        Me.gboxSearchFilters.Name = "gboxSearchFilters"
        Me.gboxSearchFilters.Text = "Search Filters"
        flp93.Name = "flp93"
        flp93.Dock = DockStyle.Fill
        flp93.AutoScroll = True
        flp93.Controls.Add(Me.cmbSearchSize)
        flp93.Controls.Add(Me.LabelX10)
        flp93.Controls.Add(Me.LabelX16)
        flp93.Controls.Add(Me.numSearchSize)
        flp93.Controls.Add(Me.Label11)
        flp93.Controls.Add(Me.lblSearchFilters)
        flp93.Controls.Add(Me.cmbSearchFilters2)
        flp93.Controls.Add(Me.btnSearchFilterAdd)
        flp93.Controls.Add(Me.btnSearchFilterEdit)
        flp93.Controls.Add(Me.btnSearchFilterDelete)
        Me.gboxSearchFilters.Controls.Add(flp93)
        Me.btnSearchFilterAdd.Name = "btnSearchFilterAdd"
        Me.btnSearchFilterAdd.Text = "Search Filter Add"
        Me.btnSearchFilterAdd.AutoSize = True
        Me.btnSearchFilterEdit.Name = "btnSearchFilterEdit"
        Me.btnSearchFilterEdit.Text = "Search Filter Edit"
        Me.btnSearchFilterEdit.AutoSize = True
        Me.RibbonBar9.Name = "RibbonBar9"
        Me.RibbonBar9.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.LabelItem3, Me.cmbIndexDatabases})
        Me.cmbIndexDatabases.Name = "cmbIndexDatabases"
        Me.btnPatternApprove.Name = "btnPatternApprove"
        Me.btnPatternApprove.Text = "Pattern Approve"
        Me.btnPatternApprove.AutoSize = True
        Me.btnPatternSearch.Name = "btnPatternSearch"
        Me.btnPatternSearch.Text = "Pattern Search"
        Me.btnPatternSearch.AutoSize = True
        Me.RibbonBarIndex.Name = "RibbonBarIndex"
        Me.RibbonBarIndex.Text = "Index"
        Me.RibbonBarIndex.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnNavigationAdvSearch2, Me.btnSearchShow, Me.btnSearchEdit, Me.btnSearchUpdate, Me.btnClearSearch2, Me.btnIndexingSearch1, Me.btnSearchResults, Me.btnIndexDocument2, Me.lblIndexDBName})
        Me.btnSearchEdit.Name = "btnSearchEdit"
        Me.btnSearchEdit.Text = "Search Edit"
        Me.btnSearchUpdate.Name = "btnSearchUpdate"
        Me.btnSearchUpdate.Text = "Search Update"
        Me.btnClearSearch2.Name = "btnClearSearch2"
        Me.btnClearSearch2.Text = "Clear Search 2"
        Me.btnIndexingSearch1.Name = "btnIndexingSearch1"
        Me.btnIndexingSearch1.Text = "Indexing Search 1"
        Me.btnSearchFilterDelete.Name = "btnSearchFilterDelete"
        Me.btnSearchFilterDelete.Text = "Search Filter Delete"
        Me.btnSearchFilterDelete.AutoSize = True
        Me.btnSearchResults.Name = "btnSearchResults"
        Me.btnSearchResults.Text = "Search Results"
        Me.btnIndexDocument2.Name = "btnIndexDocument2"
        Me.btnIndexDocument2.Text = "Index Document 2"
        Me.lblIndexDBName.Name = "lblIndexDBName"
        Me.lblIndexDBName.Text = "Index DB Name"
        Me.ColumnPosition.Name = "ColumnPosition"
        Me.ColumnPosition.Text = "Column Position"
        Me.btnFileSaveAs.Name = "btnFileSaveAs"
        Me.btnFileSaveAs.Text = "File Save As"
        Me.btnPrivacyRedactRect.Name = "btnPrivacyRedactRect"
        Me.btnPrivacyRedactRect.Text = "Privacy Redact Rect"
        Me.btnPrivacyMergeAnnotation.Name = "btnPrivacyMergeAnnotation"
        Me.btnPrivacyMergeAnnotation.Text = "Privacy Merge Annotation"
        Me.btnPrivacyDeleteAnnotation.Name = "btnPrivacyDeleteAnnotation"
        Me.btnPrivacyDeleteAnnotation.Text = "Privacy Delete Annotation"
        Me.btnPrivacyDrawWhiteout.Name = "btnPrivacyDrawWhiteout"
        Me.btnPrivacyDrawWhiteout.Tag = "rect"
        Me.btnPrivacyDrawWhiteout.Text = "Privacy Draw Whiteout"
        Me.btnPrivacyExport.Name = "btnPrivacyExport"
        Me.btnPrivacyExport.Text = "Privacy Export"
        Me.ButtonItem18.Name = "ButtonItem18"
        Me.ButtonItem18.Text = "ButtonItem18"
        Me.tsProgressBar.Name = "tsProgressBar"
        Me.RibbonPrivacy.Name = "RibbonPrivacy"
        Me.RibbonPrivacy.Text = "Privacy"
        Me.RibbonPrivacy.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ButtonItem8, Me.btnQCPrivacyDrawWhiteout, Me.btnQCRedactRect, Me.btnQCMergeAnnotations, Me.btnQCDeleteAnnotation, Me.ButtonItem21, Me.ButtonItem24, Me.ButtonItem27, Me.ButtonItem28, Me.btnQCRelease, Me.ControlContainerItem4, Me.btnQCHome, Me.btnQCBlackoutWord, Me.ItemContainer14})
        Me.btnQCPrivacyDrawWhiteout.Name = "btnQCPrivacyDrawWhiteout"
        Me.btnQCPrivacyDrawWhiteout.Tag = "rect"
        Me.btnQCPrivacyDrawWhiteout.Text = "QC Privacy Draw Whiteout"
        Me.btnQCRedactRect.Name = "btnQCRedactRect"
        Me.btnQCRedactRect.Text = "QC Redact Rect"
        Me.btnQCMergeAnnotations.Name = "btnQCMergeAnnotations"
        Me.btnQCMergeAnnotations.Text = "QC Merge Annotations"
        Me.btnQCDeleteAnnotation.Name = "btnQCDeleteAnnotation"
        Me.btnQCDeleteAnnotation.Text = "QC Delete Annotation"
        Me.ButtonItem21.Name = "ButtonItem21"
        Me.ButtonItem21.Text = "ButtonItem21"
        Me.ButtonItem24.Name = "ButtonItem24"
        Me.ButtonItem24.Text = "ButtonItem24"
        Me.ButtonItem27.Name = "ButtonItem27"
        Me.ButtonItem27.Text = "ButtonItem27"
        Me.ButtonItem28.Name = "ButtonItem28"
        Me.ButtonItem28.Text = "ButtonItem28"
        Me.btnQCRelease.Name = "btnQCRelease"
        Me.btnQCRelease.Text = "QC Release"
        Me.txtPrivacyReason.Name = "txtPrivacyReason"
        Me.txtPrivacyReason.Size = New Size(200, 21)
        Me.ControlContainerItem4.Name = "ControlContainerItem4"
        Me.ControlContainerItem4.Control = Me.txtPrivacyReason
        Me.btnPrivacyHome.Name = "btnPrivacyHome"
        Me.btnPrivacyHome.Text = "Privacy Home"
        Me.btnFilePagesShow.Name = "btnFilePagesShow"
        Me.btnFilePagesShow.Text = "File Pages Show"
        Me.btnQCHome.Name = "btnQCHome"
        Me.btnQCHome.Text = "QC Home"
        Me.btnSettingsHome.Name = "btnSettingsHome"
        Me.btnSettingsHome.Text = "Settings Home"
        Me.btnAnnotationsHome.Name = "btnAnnotationsHome"
        Me.btnAnnotationsHome.Text = "Annotations Home"
        Me.btnQCBlackoutWord.Name = "btnQCBlackoutWord"
        Me.btnQCBlackoutWord.Text = "QC Blackout Word"
        Me.btnPrivacyBlackoutWord.Name = "btnPrivacyBlackoutWord"
        Me.btnPrivacyBlackoutWord.Text = "Privacy Blackout Word"
        Me.ItemContainer14.Name = "ItemContainer14"
        Me.ItemContainer14.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnQCReload, Me.lblQCTools, Me.btnQCExit, Me.ButtonItem19, Me.ButtonItem29})
        Me.btnQCReload.Name = "btnQCReload"
        Me.btnQCReload.Text = "QC Reload"
        Me.lblQCTools.Name = "lblQCTools"
        Me.lblQCTools.Text = "QC Tools"
        Me.btnQCExit.Name = "btnQCExit"
        Me.btnQCExit.Text = "QC Exit"
        Me.ButtonItem19.Name = "ButtonItem19"
        Me.ButtonItem19.Text = "ButtonItem19"
        Me.ButtonItem29.Name = "ButtonItem29"
        Me.ButtonItem29.Text = "ButtonItem29"
        Me.btnFileStartQA.Name = "btnFileStartQA"
        Me.btnFileStartQA.Text = "File Start QA"
        Me.RibbonBarQC2.Name = "RibbonBarQC2"
        Me.RibbonBarQC2.Text = "QC 2"
        Me.RibbonBarQC2.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnPrivacyRelease, Me.btnPrivacyReload, Me.lblprivacytools})
        Me.btnPrivacyRelease.Name = "btnPrivacyRelease"
        Me.btnPrivacyRelease.Text = "Privacy Release"
        Me.btnPrivacyReload.Name = "btnPrivacyReload"
        Me.btnPrivacyReload.Text = "Privacy Reload"
        Me.lblprivacytools.Name = "lblprivacytools"
        Me.lblprivacytools.Text = "Lblprivacytools"
        Me.RibbonBarQualityViewer.Name = "RibbonBarQualityViewer"
        Me.RibbonBarQualityViewer.Text = "Quality Viewer"
        Me.RibbonBarQualityViewer.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ItemContainer16})
        Me.ItemContainer16.Name = "ItemContainer16"
        Me.ItemContainer16.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnQualityZin, Me.btnQualityZOut, Me.btnQualityZExtents, Me.btnQualityZWin, Me.btnQualityRotate, Me.btnQualityPan, Me.btnQUalityPrevious, Me.btnQualityPage, Me.btnQualityNext, Me.ControlContainerItem1})
        Me.btnQualityZin.Name = "btnQualityZin"
        Me.btnQualityZin.Text = "Quality Zin"
        Me.btnQualityZOut.Name = "btnQualityZOut"
        Me.btnQualityZOut.Text = "Quality Z Out"
        Me.btnQualityZExtents.Name = "btnQualityZExtents"
        Me.btnQualityZExtents.Text = "Quality Z Extents"
        Me.btnQualityZWin.Name = "btnQualityZWin"
        Me.btnQualityZWin.Text = "Quality Z Win"
        Me.btnQualityRotate.Name = "btnQualityRotate"
        Me.btnQualityRotate.Text = "Quality Rotate"
        Me.btnQualityPan.Name = "btnQualityPan"
        Me.btnQualityPan.Text = "Quality Pan"
        Me.btnQUalityPrevious.Name = "btnQUalityPrevious"
        Me.btnQUalityPrevious.Text = "Q Uality Previous"
        Me.btnQualityPage.Name = "btnQualityPage"
        Me.btnQualityPage.Text = "Quality Page"
        Me.btnQualityNext.Name = "btnQualityNext"
        Me.btnQualityNext.Text = "Quality Next"
        Me.btnQCDashboard.Name = "btnQCDashboard"
        Me.btnQCDashboard.Text = "QC Dashboard"
        Me.DataGridAudit.Name = "DataGridAudit"
        Me.btnQCViewer.Name = "btnQCViewer"
        Me.btnQCViewer.Text = "QC Viewer"
        Me.RibbonPanel3.Name = "RibbonPanel3"
        Me.RibbonTabItemExit.Name = "RibbonTabItemExit"
        Me.RibbonTabItemExit.Text = "Exit"
        Me.btnWorkflowClearReleases.Name = "btnWorkflowClearReleases"
        Me.btnWorkflowClearReleases.Text = "Workflow Clear Releases"
        Me.btnWorkflowClearReleases.AutoSize = True
        Me.Node1.Name = "Node1"
        Me.chkOCRAdaptive.Name = "chkOCRAdaptive"
        Me.chkOCRAdaptive.Text = "OCR Adaptive"
        Me.chkOCRAdaptive.AutoSize = True
        Me.lblField3Confidence.Name = "lblField3Confidence"
        Me.lblField3Confidence.Text = "Field 3 Confidence"
        Me.lblField3Confidence.AutoSize = True
        Me.lblField2Confidence.Name = "lblField2Confidence"
        Me.lblField2Confidence.Text = "Field 2 Confidence"
        Me.lblField2Confidence.AutoSize = True
        Me.lblField1Confidence.Name = "lblField1Confidence"
        Me.lblField1Confidence.Text = "Field 1 Confidence"
        Me.lblField1Confidence.AutoSize = True
        Me.btnDocTypePrevious.Name = "btnDocTypePrevious"
        Me.btnDocTypePrevious.Text = "Doc Type Previous"
        Me.btnDocTypeNext.Name = "btnDocTypeNext"
        Me.btnDocTypeNext.Text = "Doc Type Next"
        Me.LabelX44.Name = "LabelX44"
        Me.LabelX44.AutoSize = True
        Me.txtIndexFileNaming.Name = "txtIndexFileNaming"
        Me.txtIndexFileNaming.Size = New Size(200, 21)
        Me.btnDocTypePage.Name = "btnDocTypePage"
        Me.btnDocTypePage.Text = "Doc Type Page"
        Me.gboxBookmarks.Name = "gboxBookmarks"
        Me.gboxBookmarks.Text = "Bookmarks"
        flp94.Name = "flp94"
        flp94.AutoSize = True
        flp94.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp94.MaximumSize = New Size(720, 0)
        flp94.Location = New Point(3, 18)
        flp94.Controls.Add(Me.Label12)
        flp94.Controls.Add(Me.txtBookmarkLayout)
        flp94.Controls.Add(Me.btnSHarePointTest)
        Me.gboxBookmarks.Controls.Add(flp94)
        Me.gboxBookmarks.AutoSize = True
        Me.gboxBookmarks.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.gboxBookmarks.MinimumSize = New Size(160, 40)
        Me.Label12.Name = "Label12"
        Me.Label12.AutoSize = True
        Me.txtBookmarkLayout.Name = "txtBookmarkLayout"
        Me.txtBookmarkLayout.Size = New Size(200, 21)
        Me.treeGXResults.Name = "treeGXResults"
        Me.treeGXResults.Nodes.Add(Me.Node29)
        Me.treeGXResults.Styles.Add(Me.ElementStyle47)
        Me.Node29.Name = "Node29"
        Me.ElementStyle47.Name = "ElementStyle47"
        Me.lblSearchNavigation.Name = "lblSearchNavigation"
        Me.lblSearchNavigation.Text = "Search Navigation"
        Me.btnSHarePointTest.Name = "btnSHarePointTest"
        Me.btnSHarePointTest.Text = "SharePoint Test"
        Me.btnSHarePointTest.AutoSize = True
        Me.gboxQCReason.Name = "gboxQCReason"
        Me.gboxQCReason.Text = "QC Reason"
        flp95.Name = "flp95"
        flp95.Dock = DockStyle.Fill
        flp95.AutoScroll = True
        flp95.Controls.Add(Me.txtQCReason)
        flp95.Controls.Add(Me.chkSettingsSplitOnBookmarks)
        Me.gboxQCReason.Controls.Add(flp95)
        Me.txtQCReason.Name = "txtQCReason"
        Me.txtQCReason.Size = New Size(200, 21)
        Me.chkSettingsSplitOnBookmarks.Name = "chkSettingsSplitOnBookmarks"
        Me.chkSettingsSplitOnBookmarks.Text = "Settings Split On Bookmarks"
        Me.chkSettingsSplitOnBookmarks.AutoSize = True
        Me.TabControlPanel35.Name = "TabControlPanel35"
        Me.Panel3.Dock = DockStyle.Fill
        Me.TabControlPanel35.Controls.Add(Me.Panel3)
        Me.Panel3.Name = "Panel3"
        Me.scSettingsEnhance.Dock = DockStyle.Fill
        Me.Panel3.Controls.Add(Me.scSettingsEnhance)
        Me.scSettingsEnhance.Name = "scSettingsEnhance"
        flp96.Name = "flp96"
        flp96.Dock = DockStyle.Fill
        flp96.AutoScroll = True
        flp96.Controls.Add(Me.GroupBox4)
        flp96.Controls.Add(Me.GroupBox5)
        Me.scSettingsEnhance.Panel1.Controls.Add(flp96)
        Me.scEnhance.Dock = DockStyle.Fill
        Me.scSettingsEnhance.Panel2.Controls.Add(Me.scEnhance)
        Me.GroupBox4.Name = "GroupBox4"
        flp97.Name = "flp97"
        flp97.AutoSize = True
        flp97.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp97.MaximumSize = New Size(720, 0)
        flp97.Location = New Point(3, 18)
        flp97.Controls.Add(Me.lblDespeckeKernel)
        flp97.Controls.Add(Me.intSettingsSmoothingKernel)
        flp97.Controls.Add(Me.intSettingsBlankPageRatio)
        flp97.Controls.Add(Me.lblSettingsSensitivity)
        flp97.Controls.Add(Me.sldSettingsSensitivity)
        flp97.Controls.Add(Me.lblSettingsThreshold)
        flp97.Controls.Add(Me.sldSettingsThreshold)
        Me.GroupBox4.Controls.Add(flp97)
        Me.GroupBox4.AutoSize = True
        Me.GroupBox4.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.GroupBox4.MinimumSize = New Size(160, 40)
        Me.lblDespeckeKernel.Name = "lblDespeckeKernel"
        Me.lblDespeckeKernel.Text = "Despecke Kernel"
        Me.lblDespeckeKernel.AutoSize = True
        Me.intSettingsSmoothingKernel.Name = "intSettingsSmoothingKernel"
        Me.intSettingsBlankPageRatio.Name = "intSettingsBlankPageRatio"
        Me.lblSettingsSensitivity.Name = "lblSettingsSensitivity"
        Me.lblSettingsSensitivity.Text = "Settings Sensitivity"
        Me.lblSettingsSensitivity.AutoSize = True
        Me.sldSettingsSensitivity.Name = "sldSettingsSensitivity"
        Me.lblSettingsThreshold.Name = "lblSettingsThreshold"
        Me.lblSettingsThreshold.Text = "Settings Threshold"
        Me.lblSettingsThreshold.AutoSize = True
        Me.sldSettingsThreshold.Name = "sldSettingsThreshold"
        Me.GroupBox5.Name = "GroupBox5"
        flp98.Name = "flp98"
        flp98.AutoSize = True
        flp98.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp98.MaximumSize = New Size(720, 0)
        flp98.Location = New Point(3, 18)
        flp98.Controls.Add(Me.chkSettingsThicken)
        flp98.Controls.Add(Me.chkSettingsSmoothEdges)
        flp98.Controls.Add(Me.chkSettingsAutoCrop)
        flp98.Controls.Add(Me.chkSettingsDespeckle)
        flp98.Controls.Add(Me.sldSettingsDespeckleStrength)
        flp98.Controls.Add(Me.chkSettingsRemoveBlankPages)
        flp98.Controls.Add(Me.chkSettingsAutoRotate)
        flp98.Controls.Add(Me.chkSettingsDeskew)
        flp98.Controls.Add(Me.lblDespeckleKernel)
        flp98.Controls.Add(Me.LabelX47)
        flp98.Controls.Add(Me.chkPerformAdaptiveCleanup)
        flp98.Controls.Add(Me.chkPerformDynamicBinarization)
        flp98.Controls.Add(Me.chkSettingsSimpleThresholding)
        flp98.Controls.Add(Me.Label4)
        flp98.Controls.Add(Me.txtSeparatorScript)
        Me.GroupBox5.Controls.Add(flp98)
        Me.GroupBox5.AutoSize = True
        Me.GroupBox5.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.GroupBox5.MinimumSize = New Size(160, 40)
        Me.chkSettingsDespeckle.Name = "chkSettingsDespeckle"
        Me.chkSettingsDespeckle.Text = "Settings Despeckle"
        Me.chkSettingsDespeckle.AutoSize = True
        Me.sldSettingsDespeckleStrength.Name = "sldSettingsDespeckleStrength"
        Me.chkSettingsRemoveBlankPages.Name = "chkSettingsRemoveBlankPages"
        Me.chkSettingsRemoveBlankPages.Text = "Settings Remove Blank Pages"
        Me.chkSettingsRemoveBlankPages.AutoSize = True
        Me.chkSettingsAutoRotate.Name = "chkSettingsAutoRotate"
        Me.chkSettingsAutoRotate.Text = "Settings Auto Rotate"
        Me.chkSettingsAutoRotate.AutoSize = True
        Me.chkSettingsDeskew.Name = "chkSettingsDeskew"
        Me.chkSettingsDeskew.Text = "Settings Deskew"
        Me.chkSettingsDeskew.AutoSize = True
        Me.TabItemEnhance.Name = "TabItemEnhance"
        Me.TabItemEnhance.Text = "Enhance"
        Me.lblDespeckleKernel.Name = "lblDespeckleKernel"
        Me.lblDespeckleKernel.Text = "Despeckle Kernel"
        Me.lblDespeckleKernel.AutoSize = True
        Me.LabelX47.Name = "LabelX47"
        Me.LabelX47.AutoSize = True
        Me.chkPerformAdaptiveCleanup.Name = "chkPerformAdaptiveCleanup"
        Me.chkPerformAdaptiveCleanup.Text = "Perform Adaptive Cleanup"
        Me.chkPerformAdaptiveCleanup.AutoSize = True
        Me.chkPerformDynamicBinarization.Name = "chkPerformDynamicBinarization"
        Me.chkPerformDynamicBinarization.Text = "Perform Dynamic Binarization"
        Me.chkPerformDynamicBinarization.AutoSize = True
        Me.chkSettingsSimpleThresholding.Name = "chkSettingsSimpleThresholding"
        Me.chkSettingsSimpleThresholding.Text = "Settings Simple Thresholding"
        Me.chkSettingsSimpleThresholding.AutoSize = True
        Me.Label4.Name = "Label4"
        Me.Label4.AutoSize = True
        Me.txtSeparatorScript.Name = "txtSeparatorScript"
        Me.txtSeparatorScript.Size = New Size(200, 21)
        Me.gboxBarcodeStamping.Name = "gboxBarcodeStamping"
        Me.gboxBarcodeStamping.Text = "Barcode Stamping"
        flp99.Name = "flp99"
        flp99.AutoSize = True
        flp99.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp99.MaximumSize = New Size(720, 0)
        flp99.Location = New Point(3, 18)
        flp99.Controls.Add(Me.Label17)
        flp99.Controls.Add(Me.chkSettingsDisplayVertical)
        flp99.Controls.Add(Me.cmbSettingsStampEncoding)
        flp99.Controls.Add(Me.chkSettingsStampShowText)
        flp99.Controls.Add(Me.Label13)
        flp99.Controls.Add(Me.intInputSettingsStampYPosition)
        flp99.Controls.Add(Me.intInputSettingsStampXPosition)
        flp99.Controls.Add(Me.Label18)
        flp99.Controls.Add(Me.cmbStampingScript)
        flp99.Controls.Add(Me.chkSettingsStampFiles)
        flp99.Controls.Add(Me.LabelX7)
        Me.gboxBarcodeStamping.Controls.Add(flp99)
        Me.gboxBarcodeStamping.AutoSize = True
        Me.gboxBarcodeStamping.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.gboxBarcodeStamping.MinimumSize = New Size(160, 40)
        Me.chkSettingsStampFiles.Name = "chkSettingsStampFiles"
        Me.chkSettingsStampFiles.Text = "Settings Stamp Files"
        Me.chkSettingsStampFiles.AutoSize = True
        Me.LabelX7.Name = "LabelX7"
        Me.LabelX7.AutoSize = True
        Me.scEnhance.Name = "scEnhance"
        Me.GdViewerEnhanceBefore.Dock = DockStyle.Fill
        Me.scEnhance.Panel1.Controls.Add(Me.GdViewerEnhanceBefore)
        Me.GdViewerEnhanceAfter.Dock = DockStyle.Fill
        Me.scEnhance.Panel2.Controls.Add(Me.GdViewerEnhanceAfter)
        Me.GdViewerEnhanceBefore.Name = "GdViewerEnhanceBefore"
        Me.panelOCR.Name = "panelOCR"
        flp100.Name = "flp100"
        flp100.Dock = DockStyle.Fill
        flp100.AutoScroll = True
        flp100.Controls.Add(Me.grpZoneOCR)
        flp100.Controls.Add(Me.GroupBox22)
        flp100.Controls.Add(Me.GroupBox19)
        flp100.Controls.Add(Me.GroupBox20)
        flp100.Controls.Add(Me.Label53)
        flp100.Controls.Add(Me.IntCOnfidence)
        Me.panelOCR.Controls.Add(flp100)
        Me.grpZoneOCR.Name = "grpZoneOCR"
        Me.grpZoneOCR.Text = "Zone OCR"
        flp101.Name = "flp101"
        flp101.AutoSize = True
        flp101.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp101.MaximumSize = New Size(720, 0)
        flp101.Location = New Point(3, 18)
        flp101.Controls.Add(Me.rbOCRTopThird)
        flp101.Controls.Add(Me.rbOCRTopCenter)
        flp101.Controls.Add(Me.rbOCRAllZones)
        flp101.Controls.Add(Me.rbOCRTopRight)
        flp101.Controls.Add(Me.rbOCRTopLeft)
        Me.grpZoneOCR.Controls.Add(flp101)
        Me.grpZoneOCR.AutoSize = True
        Me.grpZoneOCR.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.grpZoneOCR.MinimumSize = New Size(160, 40)
        Me.rbOCRTopThird.Name = "rbOCRTopThird"
        Me.rbOCRTopThird.Text = "OCR Top Third"
        Me.rbOCRTopThird.AutoSize = True
        Me.rbOCRTopCenter.Name = "rbOCRTopCenter"
        Me.rbOCRTopCenter.Text = "OCR Top Center"
        Me.rbOCRTopCenter.AutoSize = True
        Me.rbOCRAllZones.Name = "rbOCRAllZones"
        Me.rbOCRAllZones.Text = "OCR All Zones"
        Me.rbOCRAllZones.AutoSize = True
        Me.rbOCRTopRight.Name = "rbOCRTopRight"
        Me.rbOCRTopRight.Text = "OCR Top Right"
        Me.rbOCRTopRight.AutoSize = True
        Me.rbOCRTopLeft.Name = "rbOCRTopLeft"
        Me.rbOCRTopLeft.Text = "OCR Top Left"
        Me.rbOCRTopLeft.AutoSize = True
        Me.GroupBox22.Name = "GroupBox22"
        flp102.Name = "flp102"
        flp102.AutoSize = True
        flp102.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp102.MaximumSize = New Size(720, 0)
        flp102.Location = New Point(3, 18)
        flp102.Controls.Add(Me.rbOCRFast)
        flp102.Controls.Add(Me.rbOCRAccurate)
        Me.GroupBox22.Controls.Add(flp102)
        Me.GroupBox22.AutoSize = True
        Me.GroupBox22.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.GroupBox22.MinimumSize = New Size(160, 40)
        Me.rbOCRFast.Name = "rbOCRFast"
        Me.rbOCRFast.Text = "OCR Fast"
        Me.rbOCRFast.AutoSize = True
        Me.rbOCRAccurate.Name = "rbOCRAccurate"
        Me.rbOCRAccurate.Text = "OCR Accurate"
        Me.rbOCRAccurate.AutoSize = True
        Me.GroupBox19.Name = "GroupBox19"
        flp103.Name = "flp103"
        flp103.AutoSize = True
        flp103.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp103.MaximumSize = New Size(720, 0)
        flp103.Location = New Point(3, 18)
        flp103.Controls.Add(Me.chkThreaded)
        flp103.Controls.Add(Me.rbOCRUseGoogle)
        flp103.Controls.Add(Me.rbOCRUseLanmeRix)
        flp103.Controls.Add(Me.rbOCRUseDocuFi)
        Me.GroupBox19.Controls.Add(flp103)
        Me.GroupBox19.AutoSize = True
        Me.GroupBox19.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.GroupBox19.MinimumSize = New Size(160, 40)
        Me.chkThreaded.Name = "chkThreaded"
        Me.chkThreaded.Text = "Threaded"
        Me.chkThreaded.AutoSize = True
        Me.rbOCRUseGoogle.Name = "rbOCRUseGoogle"
        Me.rbOCRUseGoogle.Text = "OCR Use Google"
        Me.rbOCRUseGoogle.AutoSize = True
        Me.rbOCRUseLanmeRix.Name = "rbOCRUseLanmeRix"
        Me.rbOCRUseLanmeRix.Text = "OCR Use Lanme Rix"
        Me.rbOCRUseLanmeRix.AutoSize = True
        Me.GroupBox20.Name = "GroupBox20"
        flp104.Name = "flp104"
        flp104.AutoSize = True
        flp104.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp104.MaximumSize = New Size(720, 0)
        flp104.Location = New Point(3, 18)
        flp104.Controls.Add(Me.chkOCRZoneThicken)
        flp104.Controls.Add(Me.LabelX42)
        flp104.Controls.Add(Me.sldOCRSensitivity)
        flp104.Controls.Add(Me.LabelX43)
        flp104.Controls.Add(Me.sldOCRThreshold)
        flp104.Controls.Add(Me.chkOCRZoneSmooth)
        flp104.Controls.Add(Me.chkOCRZoneDespeckle)
        flp104.Controls.Add(Me.chkOCRAdaptive)
        flp104.Controls.Add(Me.chkOCRRemGarbage)
        flp104.Controls.Add(Me.chkOCRRemoveUnderlines)
        flp104.Controls.Add(Me.chkOCRAutoRotate)
        flp104.Controls.Add(Me.chkOCRInvert)
        flp104.Controls.Add(Me.Label22)
        flp104.Controls.Add(Me.chkOCRisOthers)
        flp104.Controls.Add(Me.Label23)
        flp104.Controls.Add(Me.chkOCRisNumeric)
        flp104.Controls.Add(Me.txtOCRSpecialCharacters)
        flp104.Controls.Add(Me.chkOCRisLower)
        flp104.Controls.Add(Me.chkOCRisUpper)
        flp104.Controls.Add(Me.chkOCRZoneRemoveSpaces)
        flp104.Controls.Add(Me.chkOCRDespeckle)
        flp104.Controls.Add(Me.chkOCRZoneRemoveLines)
        flp104.Controls.Add(Me.chkOCRThickenCharacters)
        Me.GroupBox20.Controls.Add(flp104)
        Me.GroupBox20.AutoSize = True
        Me.GroupBox20.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.GroupBox20.MinimumSize = New Size(160, 40)
        Me.chkOCRRemGarbage.Name = "chkOCRRemGarbage"
        Me.chkOCRRemGarbage.Text = "OCR Rem Garbage"
        Me.chkOCRRemGarbage.AutoSize = True
        Me.chkOCRRemoveUnderlines.Name = "chkOCRRemoveUnderlines"
        Me.chkOCRRemoveUnderlines.Text = "OCR Remove Underlines"
        Me.chkOCRRemoveUnderlines.AutoSize = True
        Me.chkOCRAutoRotate.Name = "chkOCRAutoRotate"
        Me.chkOCRAutoRotate.Text = "OCR Auto Rotate"
        Me.chkOCRAutoRotate.AutoSize = True
        Me.chkOCRInvert.Name = "chkOCRInvert"
        Me.chkOCRInvert.Text = "OCR Invert"
        Me.chkOCRInvert.AutoSize = True
        Me.Label22.Name = "Label22"
        Me.Label22.AutoSize = True
        Me.chkOCRisOthers.Name = "chkOCRisOthers"
        Me.chkOCRisOthers.Text = "OC Ris Others"
        Me.chkOCRisOthers.AutoSize = True
        Me.Label23.Name = "Label23"
        Me.Label23.AutoSize = True
        Me.chkOCRisNumeric.Name = "chkOCRisNumeric"
        Me.chkOCRisNumeric.Text = "OC Ris Numeric"
        Me.chkOCRisNumeric.AutoSize = True
        Me.txtOCRSpecialCharacters.Name = "txtOCRSpecialCharacters"
        Me.txtOCRSpecialCharacters.Size = New Size(200, 21)
        Me.chkOCRisLower.Name = "chkOCRisLower"
        Me.chkOCRisLower.Text = "OC Ris Lower"
        Me.chkOCRisLower.AutoSize = True
        Me.chkOCRisUpper.Name = "chkOCRisUpper"
        Me.chkOCRisUpper.Text = "OC Ris Upper"
        Me.chkOCRisUpper.AutoSize = True
        Me.chkOCRZoneRemoveSpaces.Name = "chkOCRZoneRemoveSpaces"
        Me.chkOCRZoneRemoveSpaces.Text = "OCR Zone Remove Spaces"
        Me.chkOCRZoneRemoveSpaces.AutoSize = True
        Me.chkOCRDespeckle.Name = "chkOCRDespeckle"
        Me.chkOCRDespeckle.Text = "OCR Despeckle"
        Me.chkOCRDespeckle.AutoSize = True
        Me.chkOCRZoneRemoveLines.Name = "chkOCRZoneRemoveLines"
        Me.chkOCRZoneRemoveLines.Text = "OCR Zone Remove Lines"
        Me.chkOCRZoneRemoveLines.AutoSize = True
        Me.chkOCRThickenCharacters.Name = "chkOCRThickenCharacters"
        Me.chkOCRThickenCharacters.Text = "OCR Thicken Characters"
        Me.chkOCRThickenCharacters.AutoSize = True
        Me.TabSettingsOCR.Name = "TabSettingsOCR"
        Me.TabSettingsOCR.Text = "OCR"
        Me.Label53.Name = "Label53"
        Me.Label53.AutoSize = True
        Me.IntCOnfidence.Name = "IntCOnfidence"
        Me.TabControlPanel15.Name = "TabControlPanel15"
        Me.panelEmailSettings.Dock = DockStyle.Fill
        Me.TabControlPanel15.Controls.Add(Me.panelEmailSettings)
        Me.panelEmailSettings.Name = "panelEmailSettings"
        flp105.Name = "flp105"
        flp105.Dock = DockStyle.Fill
        flp105.AutoScroll = True
        flp105.Controls.Add(Me.GroupBoxgMail)
        flp105.Controls.Add(Me.GroupBox10)
        Me.panelEmailSettings.Controls.Add(flp105)
        Me.GroupBoxgMail.Name = "GroupBoxgMail"
        Me.GroupBoxgMail.Text = "Group Boxg Mail"
        flp106.Name = "flp106"
        flp106.AutoSize = True
        flp106.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp106.MaximumSize = New Size(720, 0)
        flp106.Location = New Point(3, 18)
        flp106.Controls.Add(Me.txtPort)
        flp106.Controls.Add(Me.lblPort)
        flp106.Controls.Add(Me.chkMailEnableSSL)
        flp106.Controls.Add(Me.btnTestEmail)
        flp106.Controls.Add(Me.lblpvPassword)
        flp106.Controls.Add(Me.txtEmailPassword)
        flp106.Controls.Add(Me.lblpvUserName)
        flp106.Controls.Add(Me.txtEmailUser)
        flp106.Controls.Add(Me.lblPVServer)
        flp106.Controls.Add(Me.txtEmailServer)
        Me.GroupBoxgMail.Controls.Add(flp106)
        Me.GroupBoxgMail.AutoSize = True
        Me.GroupBoxgMail.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.GroupBoxgMail.MinimumSize = New Size(160, 40)
        Me.btnTestEmail.Name = "btnTestEmail"
        Me.btnTestEmail.Text = "Test Email"
        Me.btnTestEmail.AutoSize = True
        Me.lblpvPassword.Name = "lblpvPassword"
        Me.lblpvPassword.Text = "Lblpv Password"
        Me.lblpvPassword.AutoSize = True
        Me.txtEmailPassword.Name = "txtEmailPassword"
        Me.txtEmailPassword.Size = New Size(200, 21)
        Me.lblpvUserName.Name = "lblpvUserName"
        Me.lblpvUserName.Text = "Lblpv User Name"
        Me.lblpvUserName.AutoSize = True
        Me.txtEmailUser.Name = "txtEmailUser"
        Me.txtEmailUser.Size = New Size(200, 21)
        Me.lblPVServer.Name = "lblPVServer"
        Me.lblPVServer.Text = "PV Server"
        Me.lblPVServer.AutoSize = True
        Me.txtEmailServer.Name = "txtEmailServer"
        Me.txtEmailServer.Size = New Size(200, 21)
        Me.GroupBox10.Name = "GroupBox10"
        flp107.Name = "flp107"
        flp107.AutoSize = True
        flp107.AutoSizeMode = AutoSizeMode.GrowAndShrink
        flp107.MaximumSize = New Size(720, 0)
        flp107.Location = New Point(3, 18)
        flp107.Controls.Add(Me.radioOthers)
        flp107.Controls.Add(Me.radioOutlook)
        flp107.Controls.Add(Me.radioSendGrid)
        Me.GroupBox10.Controls.Add(flp107)
        Me.GroupBox10.AutoSize = True
        Me.GroupBox10.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.GroupBox10.MinimumSize = New Size(160, 40)
        Me.radioOthers.Name = "radioOthers"
        Me.radioOthers.Text = "Others"
        Me.radioOthers.AutoSize = True
        Me.radioOutlook.Name = "radioOutlook"
        Me.radioOutlook.Text = "Outlook"
        Me.radioOutlook.AutoSize = True
        Me.TabSettingsEmail.Name = "TabSettingsEmail"
        Me.TabSettingsEmail.Text = "Email"
        Me.radioSendGrid.Name = "radioSendGrid"
        Me.radioSendGrid.Text = "Send Grid"
        Me.radioSendGrid.AutoSize = True
        Me.ControlContainerItem1.Name = "ControlContainerItem1"
        Me.TabControlLeftPanel.Name = "TabControlLeftPanel"
        Me.TabControlPanel6.Name = "TabControlPanel6"
        Me.TabControlLeftPanel.Dock = DockStyle.Fill
        Me.TabControlPanel6.Controls.Add(Me.TabControlLeftPanel)
        Me.TabBookmarks.Name = "TabBookmarks"
        Me.TabBookmarks.Text = "Bookmarks"
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        Me.FlyoutMain.TargetControl = Me.GdViewer1
        Me.FlyoutPages.TargetControl = Me.ThumbPages2
        Me.tabMain.Name = "tabMain"
        Me.tabControlPanel1.Name = "tabControlPanel1"
        Me.scAuditor.Dock = DockStyle.Fill
        Me.tabControlPanel1.Controls.Add(Me.scAuditor)
        Me.tabItemAuditor.Name = "tabItemAuditor"
        Me.tabItemAuditor.Text = "Auditor"
        Me.ContextMenuBar1.Name = "ContextMenuBar1"
        Me.ContextMenuBar1.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnItems})
        Me.rbOCRUseDocuFi.Name = "rbOCRUseDocuFi"
        Me.rbOCRUseDocuFi.Text = "OCR Use Docu Fi"
        Me.rbOCRUseDocuFi.AutoSize = True
        Me.tabMain.Controls.Add(Me.TabControlPanelWatch)
        Me.tabMain.Controls.Add(Me.TabControlPanel5)
        Me.tabMain.Controls.Add(Me.TabControlPanel4)
        Me.tabMain.Controls.Add(Me.TabControlPanel25)
        Me.tabMain.Controls.Add(Me.tabControlPanel1)
        Me.tabMain.Controls.Add(Me.TabControlPanel22)
        Me.tabMain.Controls.Add(Me.TabControlPanel11)
        Me.tabMain.Controls.Add(Me.TabControlPanel6)
        Me.tabMain.Controls.Add(Me.TabControlPanel3)
        Me.tabMain.Controls.Add(Me.TabControlPanel2)
        Me.tabMain.Tabs.Add(Me.TabHomeDashboard)
        Me.TabHomeDashboard.AttachedControl = Me.TabControlPanelWatch
        Me.tabMain.Tabs.Add(Me.TabItemWatch)
        Me.TabItemWatch.AttachedControl = Me.TabControlPanelWatch
        Me.tabMain.Tabs.Add(Me.TabItemWatching)
        Me.TabItemWatching.AttachedControl = Me.TabControlPanelWatch
        Me.tabMain.Tabs.Add(Me.TabItemPages2)
        Me.TabItemPages2.AttachedControl = Me.TabControlPanel5
        Me.tabMain.Tabs.Add(Me.TabItemAnnotations)
        Me.TabItemAnnotations.AttachedControl = Me.TabControlPanel4
        Me.tabMain.Tabs.Add(Me.TabItemQC)
        Me.TabItemQC.AttachedControl = Me.TabControlPanel4
        Me.tabMain.Tabs.Add(Me.TabItemIndexingUI)
        Me.TabItemIndexingUI.AttachedControl = Me.TabControlPanel25
        Me.tabMain.Tabs.Add(Me.tabItemAuditor)
        Me.tabItemAuditor.AttachedControl = Me.tabControlPanel1
        Me.tabMain.Tabs.Add(Me.TabPrivacyAnalysis)
        Me.TabPrivacyAnalysis.AttachedControl = Me.tabControlPanel1
        Me.tabMain.Tabs.Add(Me.TabWorkflowUI)
        Me.TabWorkflowUI.AttachedControl = Me.TabControlPanel22
        Me.tabMain.Tabs.Add(Me.TabSettingsRight)
        Me.TabSettingsRight.AttachedControl = Me.TabControlPanel11
        Me.tabMain.Tabs.Add(Me.TabBookmarks)
        Me.TabBookmarks.AttachedControl = Me.TabControlPanel6
        Me.tabMain.Tabs.Add(Me.TabItemHelp)
        Me.TabItemHelp.AttachedControl = Me.TabControlPanel3
        Me.tabMain.Tabs.Add(Me.TabItemAbout)
        Me.TabItemAbout.AttachedControl = Me.TabControlPanel2
        Me.TabControlPanelWatch.TabItem = Me.TabHomeDashboard
        Me.TabControlPanel5.TabItem = Me.TabItemPages2
        Me.TabControlPanel4.TabItem = Me.TabItemAnnotations
        Me.TabControlPanel25.TabItem = Me.TabItemIndexingUI
        Me.tabControlPanel1.TabItem = Me.tabItemAuditor
        Me.TabControlPanel22.TabItem = Me.TabWorkflowUI
        Me.TabControlPanel11.TabItem = Me.TabSettingsRight
        Me.TabControlPanel6.TabItem = Me.TabBookmarks
        Me.TabControlPanel3.TabItem = Me.TabItemHelp
        Me.TabControlPanel2.TabItem = Me.TabItemAbout
        Me.TabControlSettings.Controls.Add(Me.TabControlPanel14)
        Me.TabControlSettings.Controls.Add(Me.TabControlPanel8)
        Me.TabControlSettings.Controls.Add(Me.TabControlPanel23)
        Me.TabControlSettings.Controls.Add(Me.TabControlPanel34)
        Me.TabControlSettings.Controls.Add(Me.TabControlPanel35)
        Me.TabControlSettings.Controls.Add(Me.TabControlPanel36)
        Me.TabControlSettings.Controls.Add(Me.TabControlPanel24)
        Me.TabControlSettings.Controls.Add(Me.TabControlPanel19)
        Me.TabControlSettings.Controls.Add(Me.TabControlPanel15)
        Me.TabControlSettings.Controls.Add(Me.TabControlPanel18)
        Me.TabControlSettings.Tabs.Add(Me.tabSettingsIO)
        Me.tabSettingsIO.AttachedControl = Me.TabControlPanel14
        Me.TabControlSettings.Tabs.Add(Me.tabSettingsBarcodes)
        Me.tabSettingsBarcodes.AttachedControl = Me.TabControlPanel8
        Me.TabControlSettings.Tabs.Add(Me.TabSettingsMining)
        Me.TabSettingsMining.AttachedControl = Me.TabControlPanel23
        Me.TabControlSettings.Tabs.Add(Me.TabSettingsOCR)
        Me.TabSettingsOCR.AttachedControl = Me.TabControlPanel34
        Me.TabControlSettings.Tabs.Add(Me.TabItemEnhance)
        Me.TabItemEnhance.AttachedControl = Me.TabControlPanel35
        Me.TabControlSettings.Tabs.Add(Me.TabEnhance)
        Me.TabEnhance.AttachedControl = Me.TabControlPanel35
        Me.TabControlSettings.Tabs.Add(Me.TabSettingsFolders)
        Me.TabSettingsFolders.AttachedControl = Me.TabControlPanel36
        Me.TabControlSettings.Tabs.Add(Me.TabSettingsIndexing)
        Me.TabSettingsIndexing.AttachedControl = Me.TabControlPanel24
        Me.TabControlSettings.Tabs.Add(Me.TabSettingsIDInspector)
        Me.TabSettingsIDInspector.AttachedControl = Me.TabControlPanel19
        Me.TabControlSettings.Tabs.Add(Me.TabSettingsEmail)
        Me.TabSettingsEmail.AttachedControl = Me.TabControlPanel15
        Me.TabControlSettings.Tabs.Add(Me.TabItemCloudStorage)
        Me.TabItemCloudStorage.AttachedControl = Me.TabControlPanel18
        Me.TabControlPanel14.TabItem = Me.tabSettingsIO
        Me.TabControlPanel8.TabItem = Me.tabSettingsBarcodes
        Me.TabControlPanel23.TabItem = Me.TabSettingsMining
        Me.TabControlPanel34.TabItem = Me.TabSettingsOCR
        Me.TabControlPanel35.TabItem = Me.TabItemEnhance
        Me.TabControlPanel36.TabItem = Me.TabSettingsFolders
        Me.TabControlPanel24.TabItem = Me.TabSettingsIndexing
        Me.TabControlPanel19.TabItem = Me.TabSettingsIDInspector
        Me.TabControlPanel15.TabItem = Me.TabSettingsEmail
        Me.TabControlPanel18.TabItem = Me.TabItemCloudStorage
        Me.TabControlLeft.Controls.Add(Me.TabControlPanel13)
        Me.TabControlLeft.Controls.Add(Me.TabControlPanel20)
        Me.TabControlLeft.Controls.Add(Me.TabControlPanel26)
        Me.TabControlLeft.Controls.Add(Me.TabControlPanel7)
        Me.TabControlLeft.Controls.Add(Me.TabControlPanel16)
        Me.TabControlLeft.Controls.Add(Me.TabControlPanel17)
        Me.TabControlLeft.Controls.Add(Me.TabControlPanel10)
        Me.TabControlLeft.Controls.Add(Me.TabControlPanel12)
        Me.TabControlLeft.Tabs.Add(Me.TabItemDocuments)
        Me.TabItemDocuments.AttachedControl = Me.TabControlPanel13
        Me.TabControlLeft.Tabs.Add(Me.TabItemSearch)
        Me.TabItemSearch.AttachedControl = Me.TabControlPanel20
        Me.TabControlLeft.Tabs.Add(Me.TabItemIndex)
        Me.TabItemIndex.AttachedControl = Me.TabControlPanel26
        Me.TabControlLeft.Tabs.Add(Me.TabLeftQC)
        Me.TabLeftQC.AttachedControl = Me.TabControlPanel7
        Me.TabControlLeft.Tabs.Add(Me.TabItemPrivacy)
        Me.TabItemPrivacy.AttachedControl = Me.TabControlPanel16
        Me.TabControlLeft.Tabs.Add(Me.TabItemSplit)
        Me.TabItemSplit.AttachedControl = Me.TabControlPanel17
        Me.TabControlLeft.Tabs.Add(Me.TabLeftBookmarks)
        Me.TabLeftBookmarks.AttachedControl = Me.TabControlPanel10
        Me.TabControlLeft.Tabs.Add(Me.TabItemInspector)
        Me.TabItemInspector.AttachedControl = Me.TabControlPanel12
        Me.TabControlPanel13.TabItem = Me.TabItemDocuments
        Me.TabControlPanel20.TabItem = Me.TabItemSearch
        Me.TabControlPanel26.TabItem = Me.TabItemIndex
        Me.TabControlPanel7.TabItem = Me.TabLeftQC
        Me.TabControlPanel16.TabItem = Me.TabItemPrivacy
        Me.TabControlPanel17.TabItem = Me.TabItemSplit
        Me.TabControlPanel10.TabItem = Me.TabLeftBookmarks
        Me.TabControlPanel12.TabItem = Me.TabItemInspector
        Me.TabControlNavigation.Controls.Add(Me.TabControlPanel33)
        Me.TabControlNavigation.Controls.Add(Me.TabControlPanel21)
        Me.TabControlNavigation.Tabs.Add(Me.TabItemNavigation)
        Me.TabItemNavigation.AttachedControl = Me.TabControlPanel33
        Me.TabControlNavigation.Tabs.Add(Me.TabItemSearchResults)
        Me.TabItemSearchResults.AttachedControl = Me.TabControlPanel21
        Me.TabControlPanel33.TabItem = Me.TabItemNavigation
        Me.TabControlPanel21.TabItem = Me.TabItemSearchResults
        Me.TabControlExtraction.Controls.Add(Me.TabControlPanel30)
        Me.TabControlExtraction.Controls.Add(Me.TabControlPanel32)
        Me.TabControlExtraction.Controls.Add(Me.TabControlPanel9)
        Me.TabControlExtraction.Tabs.Add(Me.TabItemExtractText)
        Me.TabItemExtractText.AttachedControl = Me.TabControlPanel30
        Me.TabControlExtraction.Tabs.Add(Me.TabItem2)
        Me.TabItem2.AttachedControl = Me.TabControlPanel32
        Me.TabControlExtraction.Tabs.Add(Me.TabItem1)
        Me.TabItem1.AttachedControl = Me.TabControlPanel9
        Me.TabControlPanel30.TabItem = Me.TabItemExtractText
        Me.TabControlPanel32.TabItem = Me.TabItem2
        Me.TabControlPanel9.TabItem = Me.TabItem1
        Me.tabControlAuditor.Controls.Add(Me.SuperTabControlPanel1)
        Me.tabControlAuditor.Controls.Add(Me.SuperTabControlPanel2)
        Me.tabControlAuditor.Tabs.Add(Me.tabAuditInfractions)
        Me.tabAuditInfractions.AttachedControl = Me.SuperTabControlPanel1
        Me.tabControlAuditor.Tabs.Add(Me.tabAuditorViewer)
        Me.tabAuditorViewer.AttachedControl = Me.SuperTabControlPanel2
        Me.SuperTabControlPanel1.TabItem = Me.tabAuditInfractions
        Me.SuperTabControlPanel2.TabItem = Me.tabAuditorViewer
        Me.RibbonControlMain.Controls.Add(Me.RibbonPanelFile)
        Me.RibbonControlMain.Controls.Add(Me.RibbonPanel1)
        Me.RibbonControlMain.Controls.Add(Me.RibbonPanelAnnotations)
        Me.RibbonControlMain.Controls.Add(Me.RibbonPanelSplit)
        Me.RibbonControlMain.Controls.Add(Me.RibbonPanelBookmarks)
        Me.RibbonControlMain.Controls.Add(Me.RibbonPanel6)
        Me.RibbonControlMain.Controls.Add(Me.RibbonPanel2)
        Me.RibbonControlMain.Controls.Add(Me.RibbonPanelQuality)
        Me.RibbonControlMain.Controls.Add(Me.RibbonPanelPattern)
        Me.RibbonControlMain.Controls.Add(Me.RibbonPanel8)
        Me.RibbonControlMain.Controls.Add(Me.RibbonPanel5)
        Me.RibbonControlMain.Controls.Add(Me.RibbonPanelHelp)
        Me.RibbonControlMain.Controls.Add(Me.RibbonPanel4)
        Me.RibbonControlMain.Controls.Add(Me.RibbonPanel3)
        Me.RibbonControlMain.Controls.Add(Me.RibbonPanel7)
        Me.RibbonControlMain.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.RibbonTabFileIO, Me.RibbonTabPages, Me.RibbonTabAnnotations, Me.RibbonTabSplit, Me.RibbonTabBookmarks, Me.RibbonTabIndex, Me.RibbonTabSearch, Me.RibbonTabQuality, Me.RibbonTabPrivacy, Me.RibbonTabAICloud, Me.RibbonTabSettings, Me.RibbonTabHelp, Me.RibbonTabAbout, Me.RibbonTabItemExit})
        Me.RibbonTabFileIO.Panel = Me.RibbonPanelFile
        Me.RibbonTabPages.Panel = Me.RibbonPanel1
        Me.RibbonTabAnnotations.Panel = Me.RibbonPanelAnnotations
        Me.RibbonTabSplit.Panel = Me.RibbonPanelSplit
        Me.RibbonTabBookmarks.Panel = Me.RibbonPanelBookmarks
        Me.RibbonTabIndex.Panel = Me.RibbonPanel6
        Me.RibbonTabSearch.Panel = Me.RibbonPanel2
        Me.RibbonTabQuality.Panel = Me.RibbonPanelQuality
        Me.RibbonTabPrivacy.Panel = Me.RibbonPanelPattern
        Me.RibbonTabAICloud.Panel = Me.RibbonPanel8
        Me.RibbonTabSettings.Panel = Me.RibbonPanel5
        Me.RibbonTabHelp.Panel = Me.RibbonPanelHelp
        Me.RibbonTabAbout.Panel = Me.RibbonPanel4
        Me.RibbonTabItemExit.Panel = Me.RibbonPanel3
        Me.scMain.Dock = DockStyle.Fill
        Me.Controls.Add(Me.scMain)
        Me.RibbonControlMain.Dock = DockStyle.Top
        Me.Controls.Add(Me.RibbonControlMain)
        Me.StatusStrip2.Dock = DockStyle.Bottom
        Me.Controls.Add(Me.StatusStrip2)
        Me.TabControlPanel6.ResumeLayout(False)
        Me.GroupBox10.ResumeLayout(False)
        Me.panelEmailSettings.ResumeLayout(False)
        Me.TabControlPanel15.ResumeLayout(False)
        Me.GroupBox19.ResumeLayout(False)
        Me.GroupBox22.ResumeLayout(False)
        Me.grpZoneOCR.ResumeLayout(False)
        Me.panelOCR.ResumeLayout(False)
        Me.GroupBox4.ResumeLayout(False)
        Me.scSettingsEnhance.ResumeLayout(False)
        Me.Panel3.ResumeLayout(False)
        Me.TabControlPanel35.ResumeLayout(False)
        Me.gboxQCReason.ResumeLayout(False)
        Me.gboxBookmarks.ResumeLayout(False)
        Me.exPanelSearchAudits.ResumeLayout(False)
        Me.RibbonPanel8.ResumeLayout(False)
        Me.TabControlPanel26.ResumeLayout(False)
        Me.TabControlPanel21.ResumeLayout(False)
        Me.TabControlPanel33.ResumeLayout(False)
        Me.TabControlPanel20.ResumeLayout(False)
        Me.RibbonPanel2.ResumeLayout(False)
        Me.Panel6.ResumeLayout(False)
        Me.TabControlPanel18.ResumeLayout(False)
        Me.TabControlPanel17.ResumeLayout(False)
        Me.RibbonPanelSplit.ResumeLayout(False)
        Me.gBoxDRM.ResumeLayout(False)
        Me.gboxSave.ResumeLayout(False)
        Me.gboxRedactColor.ResumeLayout(False)
        Me.GroupBox13.ResumeLayout(False)
        Me.GroupBox9.ResumeLayout(False)
        Me.exPanelRedactPattern.ResumeLayout(False)
        Me.TabControlPanel12.ResumeLayout(False)
        Me.RibbonPanel1.ResumeLayout(False)
        Me.TabControlPanel16.ResumeLayout(False)
        Me.RibbonPanelAnnotations.ResumeLayout(False)
        Me.TabControlPanel10.ResumeLayout(False)
        Me.scMain.ResumeLayout(False)
        Me.panelNLPPages.ResumeLayout(False)
        Me.panelProgress.ResumeLayout(False)
        Me.TabControlPanel5.ResumeLayout(False)
        Me.gboxSelectedDoc.ResumeLayout(False)
        Me.TabControlPanel13.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.panelNLPPage.ResumeLayout(False)
        Me.PanelFormField.ResumeLayout(False)
        Me.PanelBlackout.ResumeLayout(False)
        Me.TabControlPanel4.ResumeLayout(False)
        Me.RibbonPanelFile.ResumeLayout(False)
        Me.scHome.ResumeLayout(False)
        Me.TabControlPanelWatch.ResumeLayout(False)
        Me.ExPanelNotifications.ResumeLayout(False)
        Me.exPanelTraining.ResumeLayout(False)
        Me.SplitContainer2.ResumeLayout(False)
        Me.RibbonPanel6.ResumeLayout(False)
        Me.RibbonPanelBookmarks.ResumeLayout(False)
        Me.RibbonPanelPattern.ResumeLayout(False)
        Me.TabControlPanel3.ResumeLayout(False)
        Me.TabControlPanel7.ResumeLayout(False)
        Me.RibbonPanelHelp.ResumeLayout(False)
        Me.gBoxCurrentUser.ResumeLayout(False)
        Me.RibbonPanelQuality.ResumeLayout(False)
        Me.RibbonPanel5.ResumeLayout(False)
        Me.RibbonPanel4.ResumeLayout(False)
        Me.gboxPrivacyWorkflow.ResumeLayout(False)
        Me.GroupBox11.ResumeLayout(False)
        Me.gBoxOutput.ResumeLayout(False)
        Me.gboxWorkflows.ResumeLayout(False)
        Me.GBoxSplitting.ResumeLayout(False)
        Me.exPanelProcess.ResumeLayout(False)
        Me.gboxFileName.ResumeLayout(False)
        Me.gboxFolder.ResumeLayout(False)
        Me.exPanelNaming.ResumeLayout(False)
        Me.PanelFolders.ResumeLayout(False)
        Me.TabControlPanel36.ResumeLayout(False)
        Me.GroupBox5.ResumeLayout(False)
        Me.gboxBarcodeStamping.ResumeLayout(False)
        Me.scEnhance.ResumeLayout(False)
        Me.GroupBox20.ResumeLayout(False)
        Me.gboxOCRTest.ResumeLayout(False)
        Me.TabControlPanel34.ResumeLayout(False)
        Me.TabControlPanel32.ResumeLayout(False)
        Me.TabControlPanel11.ResumeLayout(False)
        Me.TabControlPanel30.ResumeLayout(False)
        Me.gboxSearchFilters.ResumeLayout(False)
        Me.gboxIndexPath.ResumeLayout(False)
        Me.gboxProcesses.ResumeLayout(False)
        Me.SuperTabControlPanel2.ResumeLayout(False)
        Me.gboxBarcodeResults.ResumeLayout(False)
        Me.scMiningRight.ResumeLayout(False)
        Me.PanelPrivacy.ResumeLayout(False)
        Me.scDTBottom.ResumeLayout(False)
        Me.gboxFutures.ResumeLayout(False)
        Me.gboxDocAssembly.ResumeLayout(False)
        Me.PanelIndexing.ResumeLayout(False)
        Me.gboxExtraction.ResumeLayout(False)
        Me.gboxPrivacy.ResumeLayout(False)
        Me.gboxDatabases.ResumeLayout(False)
        Me.PanelIndexFile.ResumeLayout(False)
        Me.GroupIndexFile.ResumeLayout(False)
        Me.TabControlPanel25.ResumeLayout(False)
        Me.scIndexing2.ResumeLayout(False)
        Me.grpIndexData.ResumeLayout(False)
        Me.gboxTargetAccess.ResumeLayout(False)
        Me.gboxTargetSQL.ResumeLayout(False)
        Me.GroupBoxTargetDatabase.ResumeLayout(False)
        Me.TabControlPanel24.ResumeLayout(False)
        Me.gboxScanning.ResumeLayout(False)
        Me.PanelWorkflowStatus.ResumeLayout(False)
        Me.panelWOrkflowDocuments.ResumeLayout(False)
        Me.GroupBox12.ResumeLayout(False)
        Me.PanelMining.ResumeLayout(False)
        Me.TabControlPanel23.ResumeLayout(False)
        Me.GroupBox8.ResumeLayout(False)
        Me.scTrainingSet.ResumeLayout(False)
        Me.TabControlPanel22.ResumeLayout(False)
        Me.scAuditRight.ResumeLayout(False)
        Me.grpPrivacyPattern.ResumeLayout(False)
        Me.gBoxTargetDatabase.ResumeLayout(False)
        Me.Panel10.ResumeLayout(False)
        Me.Panel8.ResumeLayout(False)
        Me.SuperTabControlPanel1.ResumeLayout(False)
        Me.tabControlPanel1.ResumeLayout(False)
        Me.scAuditor.ResumeLayout(False)
        Me.gboxPrivAuditor.ResumeLayout(False)
        Me.gboxMisc.ResumeLayout(False)
        Me.gboxIDentitySettings.ResumeLayout(False)
        Me.TabControlPanel19.ResumeLayout(False)
        Me.GroupBoxgMail.ResumeLayout(False)
        Me.gBoxInbox.ResumeLayout(False)
        Me.PanelIO.ResumeLayout(False)
        Me.gBoxBarcodes.ResumeLayout(False)
        Me.TabControlPanel14.ResumeLayout(False)
        Me.TabControlPanel8.ResumeLayout(False)
        Me.scSettingsMain.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupLinearBarcodes.ResumeLayout(False)
        Me.grp2DBarcodes.ResumeLayout(False)
        Me.GroupBox14.ResumeLayout(False)
        Me.BarcodeOrder.ResumeLayout(False)
        Me.PanelSplitting.ResumeLayout(False)
        Me.TabControlPanel2.ResumeLayout(False)
        Me.exPanelSizing.ResumeLayout(False)
        Me.PanelStructureNode.ResumeLayout(False)
        Me.gboxSecurity.ResumeLayout(False)
        Me.gboxWatermarks.ResumeLayout(False)
        ' The profile settings of 005's main window (QA folder, anchor word/ROI, cloud source and
        ' destination, save to JPG, audit send to QC, barcode regex), each beside its kin on the settings tabs.
        Me.txtQAFolder = New DevComponents.DotNetBar.Controls.TextBoxX() With {.Name = "txtQAFolder", .Size = New Size(200, 21)}
        Me.chkSourceCloud = New System.Windows.Forms.CheckBox() With {.Name = "chkSourceCloud", .Text = "Cloud Source", .AutoSize = True}
        Me.cmbSourceCloud = New DevComponents.DotNetBar.Controls.ComboBoxEx() With {.Name = "cmbSourceCloud", .Size = New Size(200, 21), .Visible = False}
        Me.chkDestCloud = New System.Windows.Forms.CheckBox() With {.Name = "chkDestCloud", .Text = "Cloud Destination", .AutoSize = True}
        Me.cmbDestCloud = New DevComponents.DotNetBar.Controls.ComboBoxEx() With {.Name = "cmbDestCloud", .Size = New Size(200, 21), .Visible = False}
        Me.btnCloudAdd2 = New DevComponents.DotNetBar.ButtonX() With {.Name = "btnCloudAdd2", .Text = "Add Cloud", .AutoSize = True}
        flp54.Controls.AddRange(New Control() {Me.txtQAFolder, Me.chkSourceCloud, Me.cmbSourceCloud, Me.chkDestCloud, Me.cmbDestCloud, Me.btnCloudAdd2})
        Me.chkSavetoJPG = New System.Windows.Forms.CheckBox() With {.Name = "chkSavetoJPG", .Text = "Save to JPG", .AutoSize = True}
        flp59.Controls.Add(Me.chkSavetoJPG)
        Me.chkkAuditSendtoQC = New DevComponents.DotNetBar.Controls.CheckBoxX() With {.Name = "chkkAuditSendtoQC", .Text = "Send to QC", .AutoSize = True}
        flp14.Controls.Add(Me.chkkAuditSendtoQC)
        Me.txtBarcodeRegex = New System.Windows.Forms.TextBox() With {.Name = "txtBarcodeRegex", .Size = New Size(200, 21)}
        flp9.Controls.Add(Me.txtBarcodeRegex)
        Me.txtAnchorWord = New DevComponents.DotNetBar.Controls.TextBoxX() With {.Name = "txtAnchorWord", .Size = New Size(200, 21), .Visible = False}
        flp39.Controls.Add(Me.txtAnchorWord)
        Me.chkShowAnchors = New DevComponents.DotNetBar.CheckBoxItem() With {.Name = "chkShowAnchors", .Text = "Show Anchors"}
        Me.btnAnchorROI = New DevComponents.DotNetBar.ButtonItem() With {.Name = "btnAnchorROI", .Text = "Anchor ROI"}
        Me.RibbonBarSettingsViewer.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.chkShowAnchors, Me.btnAnchorROI})
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1280, 860)
        Me.Name = "frmMain"
        Me.Text = "SolreDor"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents txtQAFolder As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents chkSourceCloud As System.Windows.Forms.CheckBox
    Friend WithEvents cmbSourceCloud As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents chkDestCloud As System.Windows.Forms.CheckBox
    Friend WithEvents cmbDestCloud As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents btnCloudAdd2 As DevComponents.DotNetBar.ButtonX
    Friend WithEvents chkSavetoJPG As System.Windows.Forms.CheckBox
    Friend WithEvents chkkAuditSendtoQC As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents txtBarcodeRegex As System.Windows.Forms.TextBox
    Friend WithEvents txtAnchorWord As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents chkShowAnchors As DevComponents.DotNetBar.CheckBoxItem
    Friend WithEvents btnAnchorROI As DevComponents.DotNetBar.ButtonItem
End Class
