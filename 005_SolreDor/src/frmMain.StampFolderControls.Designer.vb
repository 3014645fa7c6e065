Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents chkSettingsSimpleThresholding As System.Windows.Forms.CheckBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtSeparatorScript As System.Windows.Forms.TextBox
    Friend WithEvents gboxBarcodeStamping As System.Windows.Forms.GroupBox
    Friend WithEvents chkSettingsStampFiles As System.Windows.Forms.CheckBox
    Friend WithEvents LabelX7 As DevComponents.DotNetBar.LabelX
    Friend WithEvents scEnhance As System.Windows.Forms.SplitContainer
    Friend WithEvents GdViewerEnhanceBefore As GdPicture14.GdViewer
    Friend WithEvents GdViewerEnhanceAfter As GdPicture14.GdViewer
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents chkSettingsDisplayVertical As System.Windows.Forms.CheckBox
    Friend WithEvents cmbSettingsStampEncoding As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents comboCode128 As DevComponents.Editors.ComboItem
    Friend WithEvents ComboCode39 As DevComponents.Editors.ComboItem
    Friend WithEvents ComboQRCode As DevComponents.Editors.ComboItem
    Friend WithEvents chkSettingsStampShowText As System.Windows.Forms.CheckBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents intInputSettingsStampYPosition As DevComponents.Editors.IntegerInput
    Friend WithEvents intInputSettingsStampXPosition As DevComponents.Editors.IntegerInput
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents chkSettingsThicken As System.Windows.Forms.CheckBox
    Friend WithEvents chkSettingsSmoothEdges As System.Windows.Forms.CheckBox
    Friend WithEvents cmbStampingScript As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents comboFileName As DevComponents.Editors.ComboItem
    Friend WithEvents combFullPath As DevComponents.Editors.ComboItem
    Friend WithEvents combFolderName As DevComponents.Editors.ComboItem
    Friend WithEvents lblAboutEdition2 As DevComponents.DotNetBar.LabelX
    Friend WithEvents chkFeatDualOCR As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents chkFeatServers As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents chkFeatQualityAuditor As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents chkFeatRunAsService As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents chkFeatNotifications As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents btnZoomSearchIn As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnZoomSearchOut As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnBrowseQAFolder As DevComponents.DotNetBar.ButtonX
    Friend WithEvents txtQAFolder As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents cmbZoneSelector As System.Windows.Forms.ComboBox

    Friend WithEvents TabControlPanel36 As DevComponents.DotNetBar.TabControlPanel
    Friend WithEvents TabSettingsFolders As DevComponents.DotNetBar.TabItem
    Friend WithEvents PanelFolders As System.Windows.Forms.Panel
    Friend WithEvents exPanelNaming As DevComponents.DotNetBar.ExpandablePanel
    Friend WithEvents btnDocTypeNamePaste As DevComponents.DotNetBar.ButtonX
    Friend WithEvents cmbDocTypeFileName As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents ComboItem1 As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem2 As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem3 As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem4 As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem5 As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem6 As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem7 As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem21 As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem22 As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem23 As DevComponents.Editors.ComboItem
End Class
