Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents ColumnHeader14 As System.Windows.Forms.ColumnHeader
    Friend WithEvents exPanelRedactPattern As DevComponents.DotNetBar.ExpandablePanel
    Friend WithEvents pbarSearch As DevComponents.DotNetBar.Controls.ProgressBarX
    Friend WithEvents lblSearchResults As System.Windows.Forms.Label
    Friend WithEvents GroupBox9 As System.Windows.Forms.GroupBox
    Friend WithEvents rbCurrentPage As System.Windows.Forms.RadioButton
    Friend WithEvents rbAllPages As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox13 As System.Windows.Forms.GroupBox
    Friend WithEvents LabelX4 As DevComponents.DotNetBar.LabelX
    Friend WithEvents comboRegex As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents chkWholeWord As System.Windows.Forms.CheckBox
    Friend WithEvents chkCaseSensitive As System.Windows.Forms.CheckBox
    Friend WithEvents TabItemPrivacy As DevComponents.DotNetBar.TabItem
    Friend WithEvents gboxRedactColor As System.Windows.Forms.GroupBox
    Friend WithEvents rbRedactHilite As System.Windows.Forms.RadioButton
    Friend WithEvents rbRedactWhite As System.Windows.Forms.RadioButton
    Friend WithEvents rbRedactBlack As System.Windows.Forms.RadioButton
    Friend WithEvents RibbonBarPrivacyViewer As DevComponents.DotNetBar.RibbonBar
    Friend WithEvents ItemContainer20 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents btnPrivacyZIn As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnPrivacyZout1 As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnPrivacyZoomExtents As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnPrivacyZWin As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnPrivacyRotate As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnPrivacyPan As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnPrivacyPrevious As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnPrivacyPage As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnPrivacyNext As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents chkSavetoPDFA As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents chkSearchablePDF As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents lblConfirmUserPwd As DevComponents.DotNetBar.LabelX
    Friend WithEvents lblConfirmPwd As DevComponents.DotNetBar.LabelX
    Friend WithEvents lblUser As DevComponents.DotNetBar.LabelX
    Friend WithEvents lblOwner As DevComponents.DotNetBar.LabelX
    Friend WithEvents txtUser2 As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents txtUser1 As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents chkEncrypt As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents txtOwner1 As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents txtOwner2 As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents chkDisablePrint As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents chkDisableModify As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents chkDisableCopy As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents ItemContainer23 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents btnAnnotateTreeIn As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnAnnotateTreeout As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents ItemContainer22 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents btnPagesTreeIn As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnPagesTreeOut As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents StatusStrip2 As System.Windows.Forms.StatusStrip
    Friend WithEvents tsDocument As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tsIndexProfile As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tsDBIndex As System.Windows.Forms.ToolStripStatusLabel

End Class
