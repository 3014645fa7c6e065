Imports DevComponents.DotNetBar

Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents txtTargetSQLServer As System.Windows.Forms.TextBox
    Friend WithEvents txtTargetSQLDBName As System.Windows.Forms.TextBox
    Friend WithEvents Label40 As System.Windows.Forms.Label
    Friend WithEvents Label41 As System.Windows.Forms.Label
    Friend WithEvents lblTargetSQLDBName As System.Windows.Forms.Label
    Friend WithEvents lblTargetServer As System.Windows.Forms.Label
    Friend WithEvents txtIndexAccessDB As System.Windows.Forms.TextBox
    Friend WithEvents lblAccess As System.Windows.Forms.Label
    Friend WithEvents rbIndexSQL As System.Windows.Forms.RadioButton
    Friend WithEvents rbIndexAccess As System.Windows.Forms.RadioButton
    Friend WithEvents Label45 As System.Windows.Forms.Label
    Friend WithEvents grpIndexData As System.Windows.Forms.GroupBox
    Friend WithEvents chkIndexSavetoPDFHeader As System.Windows.Forms.CheckBox
    Friend WithEvents chkAutoIndex As System.Windows.Forms.CheckBox
    Friend WithEvents chkUseInternalProfiles As System.Windows.Forms.CheckBox
    Friend WithEvents chkIndexSaveCSV As System.Windows.Forms.CheckBox
    Friend WithEvents chkIndexSavetoXML As System.Windows.Forms.CheckBox
    Friend WithEvents chkIndexSavetoDB As System.Windows.Forms.CheckBox
    Friend WithEvents btnProfileDelete As DevComponents.DotNetBar.ButtonX
    Friend WithEvents Label46 As System.Windows.Forms.Label
    Friend WithEvents btnEditIndexProfile As DevComponents.DotNetBar.ButtonX
    Friend WithEvents combIndexProfile As System.Windows.Forms.ComboBox
    Friend WithEvents LabelX23 As DevComponents.DotNetBar.LabelX
    Friend WithEvents TabControlPanel25 As DevComponents.DotNetBar.TabControlPanel
    Friend WithEvents TabItemIndexingUI As DevComponents.DotNetBar.TabItem
    Friend WithEvents ribbonBar5 As DevComponents.DotNetBar.RibbonBar
    Friend WithEvents btnIndexingFitWidth As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnIndexZoomIn As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnIndexZoomOut As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnIndexZoomWindow As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnIndexTurn As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnIndexPan As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents RibbonIO As DevComponents.DotNetBar.RibbonBar
    Friend WithEvents btnClearIndex As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnOCRField As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents scIndexing2 As System.Windows.Forms.SplitContainer
    Friend WithEvents GroupIndexFile As System.Windows.Forms.GroupBox
    Friend WithEvents chkPreserveProperties As System.Windows.Forms.CheckBox
    Friend WithEvents PanelIndexFile As System.Windows.Forms.Panel
    Friend WithEvents DateTimePicker1 As System.Windows.Forms.DateTimePicker
    Friend WithEvents cmdGotoSvr As System.Windows.Forms.Button
    Friend WithEvents lblMouse As System.Windows.Forms.Label
    Friend WithEvents GdViewerIndexing As GdPicture14.GdViewer
    Friend WithEvents cmdBack As System.Windows.Forms.PictureBox
    Friend WithEvents Label47 As System.Windows.Forms.Label
    Friend WithEvents FolderBrowserDialog2 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents ButtonItem3 As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnBrowseAccessDB As DevComponents.DotNetBar.ButtonX
    Friend WithEvents gboxTargetAccess As System.Windows.Forms.GroupBox
    Friend WithEvents gboxTargetSQL As System.Windows.Forms.GroupBox
    Friend WithEvents PanelIndexing As System.Windows.Forms.Panel
    Friend WithEvents ItemContainer4 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents btnIndexPanelZoomIn As DevComponents.DotNetBar.ButtonItem
End Class
