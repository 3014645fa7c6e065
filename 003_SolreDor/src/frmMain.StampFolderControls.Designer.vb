Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents sldSettingsThreshold As DevComponents.DotNetBar.Controls.Slider
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents chkSettingsDespeckle As System.Windows.Forms.CheckBox
    Friend WithEvents sldSettingsDespeckleStrength As DevComponents.DotNetBar.Controls.Slider
    Friend WithEvents chkSettingsRemoveBlankPages As System.Windows.Forms.CheckBox
    Friend WithEvents chkSettingsAutoRotate As System.Windows.Forms.CheckBox
    Friend WithEvents chkSettingsDeskew As System.Windows.Forms.CheckBox
    Friend WithEvents TabItemEnhance As DevComponents.DotNetBar.TabItem
    Friend WithEvents lblDespeckleKernel As DevComponents.DotNetBar.LabelX
    Friend WithEvents grpBatchWatchDelay As System.Windows.Forms.GroupBox
    Friend WithEvents LabelX46 As DevComponents.DotNetBar.LabelX
    Friend WithEvents intInputBatchWatchDelay As DevComponents.Editors.IntegerInput
    Friend WithEvents CheckBoxX2 As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents LabelX47 As DevComponents.DotNetBar.LabelX
    Friend WithEvents chkPerformAdaptiveCleanup As System.Windows.Forms.CheckBox
    Friend WithEvents chkPerformDynamicBinarization As System.Windows.Forms.CheckBox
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
End Class
