<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProcessing
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblProcessing = New DevComponents.DotNetBar.LabelX()
        Me.pbProcessing = New System.Windows.Forms.ProgressBar()
        Me.SuspendLayout()
        '
        'lblProcessing
        '
        Me.lblProcessing.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblProcessing.Name = "lblProcessing"
        Me.lblProcessing.TabIndex = 0
        Me.lblProcessing.Text = "Processing..."
        '
        'pbProcessing
        '
        Me.pbProcessing.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pbProcessing.Name = "pbProcessing"
        Me.pbProcessing.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.pbProcessing.TabIndex = 1
        '
        'frmProcessing
        '
        Me.ClientSize = New System.Drawing.Size(320, 80)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblProcessing)
        Me.Controls.Add(Me.pbProcessing)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "frmProcessing"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Processing"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents lblProcessing As DevComponents.DotNetBar.LabelX
    Friend WithEvents pbProcessing As System.Windows.Forms.ProgressBar
End Class
