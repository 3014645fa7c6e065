Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents bcQRCodes As System.Windows.Forms.CheckBox
    Friend WithEvents BCPDF417 As System.Windows.Forms.CheckBox
    Friend WithEvents BCDataMatrix As System.Windows.Forms.CheckBox
    Friend WithEvents GroupLinearBarcodes As System.Windows.Forms.GroupBox
    Friend WithEvents chkExtendedCode39 As System.Windows.Forms.CheckBox
    Friend WithEvents chkBarcodeIsNumeric As System.Windows.Forms.CheckBox
    Friend WithEvents chk39NoStartStop As System.Windows.Forms.CheckBox
    Friend WithEvents BCPatch As System.Windows.Forms.CheckBox
    Friend WithEvents BCCodabar As System.Windows.Forms.CheckBox
    Friend WithEvents BC25Int As System.Windows.Forms.CheckBox
    Friend WithEvents BC128 As System.Windows.Forms.CheckBox
    Friend WithEvents BC39 As System.Windows.Forms.CheckBox
    Friend WithEvents Label44 As System.Windows.Forms.Label
    Friend WithEvents BarcodeMaxLength As DevComponents.Editors.IntegerInput
    Friend WithEvents lblMinimallength As System.Windows.Forms.Label
    Friend WithEvents BarcodeMinLength As DevComponents.Editors.IntegerInput
    Friend WithEvents cmbSKewTolerance As System.Windows.Forms.NumericUpDown
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox4 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox5 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents GalleryContainer1 As DevComponents.DotNetBar.GalleryContainer
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents chkAutoInvert As System.Windows.Forms.CheckBox
    Friend WithEvents chkPDFISMono As System.Windows.Forms.CheckBox
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents TabControlSettings As DevComponents.DotNetBar.TabControl
    Friend WithEvents TabControlPanel8 As DevComponents.DotNetBar.TabControlPanel
    Friend WithEvents PanelSplitting As System.Windows.Forms.Panel
    Friend WithEvents tabSettingsBarcodes As DevComponents.DotNetBar.TabItem
    Friend WithEvents TabControlPanel14 As DevComponents.DotNetBar.TabControlPanel
    Friend WithEvents PanelIO As System.Windows.Forms.Panel
    Friend WithEvents tabSettingsIO As DevComponents.DotNetBar.TabItem
    Friend WithEvents gBoxBarcodes As System.Windows.Forms.GroupBox
    Friend WithEvents txtBarcodeContainString As System.Windows.Forms.TextBox
    Friend WithEvents chkSplitContain As System.Windows.Forms.CheckBox
    Friend WithEvents chkSplitOnCommon As System.Windows.Forms.CheckBox
    Friend WithEvents chkRemoveSeparationSheet As System.Windows.Forms.CheckBox
    Friend WithEvents gBoxInbox As System.Windows.Forms.GroupBox
    Friend WithEvents bcUPC As System.Windows.Forms.CheckBox
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents gboxWatermarks As System.Windows.Forms.GroupBox

    Friend WithEvents chkDynamicStamp As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents txtInBoxFolder As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents btnFolderBrowse As DevComponents.DotNetBar.ButtonX
    Friend WithEvents LabelX11 As DevComponents.DotNetBar.LabelX
    Friend WithEvents ComboBoxEx1 As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents ComboNone As DevComponents.Editors.ComboItem
    Friend WithEvents ComboExtenua As DevComponents.Editors.ComboItem
    Friend WithEvents ComboNXManager As DevComponents.Editors.ComboItem
    Friend WithEvents lblInBox As DevComponents.DotNetBar.LabelX
    Friend WithEvents gboxSecurity As System.Windows.Forms.GroupBox
    Friend WithEvents TabControlPanel9 As DevComponents.DotNetBar.TabControlPanel

End Class
