Partial Class frmMain
	Inherits System.Windows.Forms.Form

	Friend WithEvents btnCloseDocStructureFlyout As DevComponents.DotNetBar.ButtonX
	Friend WithEvents ButtonItem10 As DevComponents.DotNetBar.ButtonItem
	Friend WithEvents ButtonItem11 As DevComponents.DotNetBar.ButtonItem
	Friend WithEvents ButtonItem14 As DevComponents.DotNetBar.ButtonItem
	Friend WithEvents btnWhiteoutSketch As DevComponents.DotNetBar.ButtonItem
	Friend WithEvents ButtonItem15 As DevComponents.DotNetBar.ButtonItem
	Friend WithEvents ButtonItem17 As DevComponents.DotNetBar.ButtonItem
	Friend WithEvents ButtonItem20 As DevComponents.DotNetBar.ButtonItem
	Friend WithEvents btnBlackoutRect As DevComponents.DotNetBar.ButtonItem
	Friend WithEvents btnMergeAnnotation As DevComponents.DotNetBar.ButtonItem
	Friend WithEvents ButtonItem22 As DevComponents.DotNetBar.ButtonItem
	Friend WithEvents ButtonItem23 As DevComponents.DotNetBar.ButtonItem
	Friend WithEvents tsFileName As System.Windows.Forms.ToolStripStatusLabel
	Friend WithEvents RibbonPanelSplit As DevComponents.DotNetBar.RibbonPanel
	Friend WithEvents RibbonBarSplitDisplay As DevComponents.DotNetBar.RibbonBar
	Friend WithEvents RibbonTabSplit As DevComponents.DotNetBar.RibbonTabItem
	Friend WithEvents TabControlPanel17 As DevComponents.DotNetBar.TabControlPanel
	Private WithEvents TreeGXSplit As DevComponents.Tree.TreeGX
	Friend WithEvents Node5 As DevComponents.Tree.Node
	Friend WithEvents Node7 As DevComponents.Tree.Node
	Friend WithEvents NodeConnector11 As DevComponents.Tree.NodeConnector
	Friend WithEvents ElementStyle6 As DevComponents.Tree.ElementStyle
	Friend WithEvents NodeConnector12 As DevComponents.Tree.NodeConnector
	Friend WithEvents NodeConnector13 As DevComponents.Tree.NodeConnector
	Friend WithEvents ElementStyle7 As DevComponents.Tree.ElementStyle
	Friend WithEvents ElementStyle15 As DevComponents.Tree.ElementStyle
	Friend WithEvents ElementStyle16 As DevComponents.Tree.ElementStyle
	Friend WithEvents ElementStyle17 As DevComponents.Tree.ElementStyle
	Friend WithEvents ElementStyle18 As DevComponents.Tree.ElementStyle
	Friend WithEvents ElementStyle19 As DevComponents.Tree.ElementStyle
	Friend WithEvents TabItemSplit As DevComponents.DotNetBar.TabItem
	Friend WithEvents ItemContainer17 As DevComponents.DotNetBar.ItemContainer
	Friend WithEvents btnZoomSplits As DevComponents.DotNetBar.ButtonItem
	Friend WithEvents btnZoomOutSplits As DevComponents.DotNetBar.ButtonItem
	Friend WithEvents btnProcessSplits As DevComponents.DotNetBar.ButtonItem
	Friend WithEvents btnSaveSplits As DevComponents.DotNetBar.ButtonItem
	Friend WithEvents btnAddSeparator2 As DevComponents.DotNetBar.ButtonItem
	Friend WithEvents btnSendSplitstoCloudAI As DevComponents.DotNetBar.ButtonItem
	Friend WithEvents TabControlPanel18 As DevComponents.DotNetBar.TabControlPanel
	Friend WithEvents lvCloudStorage As System.Windows.Forms.ListView
	Friend WithEvents ColumnHeader15 As System.Windows.Forms.ColumnHeader
	Friend WithEvents ColumnHeader16 As System.Windows.Forms.ColumnHeader
	Friend WithEvents ColumnHeader17 As System.Windows.Forms.ColumnHeader
	Friend WithEvents ColumnHeader18 As System.Windows.Forms.ColumnHeader
	Friend WithEvents Panel6 As System.Windows.Forms.Panel
	Friend WithEvents btnCloudAdd As DevComponents.DotNetBar.ButtonX
	Friend WithEvents btnCloudDelete As DevComponents.DotNetBar.ButtonX
	Friend WithEvents btnCloudEdit As DevComponents.DotNetBar.ButtonX
	Friend WithEvents lblCloudStorage As System.Windows.Forms.Label
	Friend WithEvents TabItemCloudStorage As DevComponents.DotNetBar.TabItem

End Class
