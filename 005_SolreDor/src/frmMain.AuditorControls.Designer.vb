Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents radioSendGrid As System.Windows.Forms.RadioButton
    Friend WithEvents txtPort As System.Windows.Forms.TextBox

    Friend WithEvents lblPort As System.Windows.Forms.Label
    Friend WithEvents chkMailEnableSSL As DevComponents.DotNetBar.Controls.CheckBoxX

    Friend WithEvents WorkOrderImages As ImageList
    Friend WithEvents CMenuFields As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents FieldsMenuEdit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents menuFieldsRename As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TabHomeDashboard As DevComponents.DotNetBar.TabItem
    Friend WithEvents TabPrivacyAnalysis As DevComponents.DotNetBar.TabItem
    Friend WithEvents TabControlPanel19 As DevComponents.DotNetBar.TabControlPanel
    Friend WithEvents gboxIDentitySettings As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBoxX1 As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents LabelX24 As DevComponents.DotNetBar.LabelX
    Friend WithEvents TabSettingsIDInspector As DevComponents.DotNetBar.TabItem
    Friend WithEvents LabelX26 As DevComponents.DotNetBar.LabelX
    Friend WithEvents scMain As SplitContainer
    Friend WithEvents NumericDebugger As NumericUpDown
    Friend WithEvents gboxPrivAuditor As GroupBox
    Friend WithEvents chkControlPrivacyInfractionOutput As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents cmbPrivacyControlMethod As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents cmbApplyRedactions As DevComponents.Editors.ComboItem
    Friend WithEvents cmbDisableOutput As DevComponents.Editors.ComboItem
    Friend WithEvents chkAuditInfractions As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents cmbForceEncryption As DevComponents.Editors.ComboItem
    Friend WithEvents chkAuditDetails As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents txtAuditSearch As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents btnIdentitySearch As DevComponents.DotNetBar.ButtonX
    Friend WithEvents scAuditor As SplitContainer
    Friend WithEvents AdvTreeAuditUsers As DevComponents.AdvTree.AdvTree
    Friend WithEvents NodeConnector8 As DevComponents.AdvTree.NodeConnector
    Friend WithEvents ElementStyle5 As DevComponents.DotNetBar.ElementStyle
    Friend WithEvents DateInputAuditor As DevComponents.Editors.DateTimeAdv.DateTimeInput
    Friend WithEvents lblSince As DevComponents.DotNetBar.LabelX
    Friend WithEvents LabelX8 As DevComponents.DotNetBar.LabelX
    Friend WithEvents tabControlAuditor As DevComponents.DotNetBar.SuperTabControl
    Friend WithEvents SuperTabControlPanel1 As DevComponents.DotNetBar.SuperTabControlPanel
    Friend WithEvents MetroTilePanel3 As DevComponents.DotNetBar.Metro.MetroTilePanel
    Friend WithEvents ItemContainer10 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents mtSSns As DevComponents.DotNetBar.Metro.MetroTileItem
    Friend WithEvents mtCCards As DevComponents.DotNetBar.Metro.MetroTileItem
    Friend WithEvents mtEmails As DevComponents.DotNetBar.Metro.MetroTileItem
    Friend WithEvents mtURLs As DevComponents.DotNetBar.Metro.MetroTileItem
    Friend WithEvents mtOthers As DevComponents.DotNetBar.Metro.MetroTileItem
    Friend WithEvents Panel8 As Panel
    Friend WithEvents lblAuditTitle As Label
    Friend WithEvents tabAuditInfractions As DevComponents.DotNetBar.SuperTabItem
    Friend WithEvents Panel10 As Panel
    Friend WithEvents lblSuspectInfractions As Label
    Friend WithEvents ButtonX1 As DevComponents.DotNetBar.ButtonX
    Friend WithEvents cMenuResults As ContextMenuStrip
    Friend WithEvents CMenuKeepResult As ToolStripMenuItem
    Friend WithEvents gBoxTargetDatabase As GroupBox
    Friend WithEvents optExcell As RadioButton
    Friend WithEvents btnAccess As Button
    Friend WithEvents lblSQL4 As Label
    Friend WithEvents txtAuditSQLPassword As TextBox
End Class
