Imports DevComponents.Editors
Imports DevComponents.DotNetBar

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Friend WithEvents rbOCRUseDocuFi As System.Windows.Forms.RadioButton
#End Region

End Class
