Imports DevComponents.DotNetBar.Controls

Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents btnQCMergeAnnotations As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnQCDeleteAnnotation As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents ButtonItem21 As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents ButtonItem24 As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents ButtonItem27 As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents ButtonItem28 As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnQCRelease As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents txtPrivacyReason As System.Windows.Forms.TextBox
    Friend WithEvents ControlContainerItem4 As DevComponents.DotNetBar.ControlContainerItem
    Friend WithEvents btnPrivacyHome As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnFilePagesShow As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnQCHome As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnSettingsHome As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnAnnotationsHome As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnQCBlackoutWord As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnPrivacyBlackoutWord As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents ItemContainer14 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents btnQCReload As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents lblQCTools As DevComponents.DotNetBar.LabelItem
    Friend WithEvents btnQCExit As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents ButtonItem19 As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents ButtonItem29 As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnFileStartQA As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents RibbonBarQC2 As DevComponents.DotNetBar.RibbonBar
    Friend WithEvents btnPrivacyRelease As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnPrivacyReload As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents lblprivacytools As DevComponents.DotNetBar.LabelItem
    Friend WithEvents RibbonBarQualityViewer As DevComponents.DotNetBar.RibbonBar
    Friend WithEvents ItemContainer16 As DevComponents.DotNetBar.ItemContainer
    Friend WithEvents btnQualityZin As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnQualityZOut As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnQualityZExtents As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnQualityZWin As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnQualityRotate As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnQualityPan As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnQUalityPrevious As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnQualityPage As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnQualityNext As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnQCDashboard As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents DataGridAudit As DataGridViewX
    Friend WithEvents btnQCViewer As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents RibbonPanel3 As DevComponents.DotNetBar.RibbonPanel
    Friend WithEvents RibbonTabItemExit As DevComponents.DotNetBar.RibbonTabItem
    Friend WithEvents btnWorkflowClearReleases As DevComponents.DotNetBar.ButtonX
    Friend WithEvents Node1 As DevComponents.AdvTree.Node
End Class
