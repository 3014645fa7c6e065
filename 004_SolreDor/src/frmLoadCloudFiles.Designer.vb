<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLoadCloudFiles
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
        Me.lvCloudConnections = New System.Windows.Forms.ListView()
        Me.colCloudID = New System.Windows.Forms.ColumnHeader()
        Me.colCloudName = New System.Windows.Forms.ColumnHeader()
        Me.colCloudType = New System.Windows.Forms.ColumnHeader()
        Me.colCloudLocation = New System.Windows.Forms.ColumnHeader()
        Me.lvCloudFiles = New System.Windows.Forms.ListView()
        Me.colFileName = New System.Windows.Forms.ColumnHeader()
        Me.pnlBottom = New System.Windows.Forms.FlowLayoutPanel()
        Me.btnCancel = New DevComponents.DotNetBar.ButtonX()
        Me.btnOK = New DevComponents.DotNetBar.ButtonX()
        Me.txtFileName = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.lblFileName = New DevComponents.DotNetBar.LabelX()
        Me.lblStatus = New DevComponents.DotNetBar.LabelX()
        Me.pnlBottom.SuspendLayout()
        Me.SuspendLayout()
        '
        'lvCloudConnections
        '
        Me.lvCloudConnections.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colCloudID, Me.colCloudName, Me.colCloudType, Me.colCloudLocation})
        Me.lvCloudConnections.Dock = System.Windows.Forms.DockStyle.Top
        Me.lvCloudConnections.FullRowSelect = True
        Me.lvCloudConnections.HideSelection = False
        Me.lvCloudConnections.MultiSelect = False
        Me.lvCloudConnections.Name = "lvCloudConnections"
        Me.lvCloudConnections.Size = New System.Drawing.Size(520, 130)
        Me.lvCloudConnections.TabIndex = 0
        Me.lvCloudConnections.View = System.Windows.Forms.View.Details
        Me.colCloudID.Text = "ID"
        Me.colCloudName.Text = "Connection"
        Me.colCloudName.Width = 150
        Me.colCloudType.Text = "Type"
        Me.colCloudType.Width = 90
        Me.colCloudLocation.Text = "Location"
        Me.colCloudLocation.Width = 200
        '
        'lvCloudFiles
        '
        Me.lvCloudFiles.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colFileName})
        Me.lvCloudFiles.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvCloudFiles.FullRowSelect = True
        Me.lvCloudFiles.HideSelection = False
        Me.lvCloudFiles.MultiSelect = False
        Me.lvCloudFiles.Name = "lvCloudFiles"
        Me.lvCloudFiles.TabIndex = 1
        Me.lvCloudFiles.View = System.Windows.Forms.View.Details
        Me.colFileName.Text = "File"
        Me.colFileName.Width = 480
        '
        'pnlBottom
        '
        Me.pnlBottom.Controls.Add(Me.btnCancel)
        Me.pnlBottom.Controls.Add(Me.btnOK)
        Me.pnlBottom.Controls.Add(Me.txtFileName)
        Me.pnlBottom.Controls.Add(Me.lblFileName)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlBottom.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(520, 34)
        Me.pnlBottom.TabIndex = 2
        '
        'btnCancel
        '
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 25)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "Cancel"
        '
        'btnOK
        '
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 25)
        Me.btnOK.TabIndex = 2
        Me.btnOK.Text = "OK"
        '
        'txtFileName
        '
        Me.txtFileName.Name = "txtFileName"
        Me.txtFileName.Size = New System.Drawing.Size(250, 22)
        Me.txtFileName.TabIndex = 1
        '
        'lblFileName
        '
        Me.lblFileName.Name = "lblFileName"
        Me.lblFileName.Size = New System.Drawing.Size(60, 22)
        Me.lblFileName.TabIndex = 0
        Me.lblFileName.Text = "File name"
        '
        'lblStatus
        '
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(520, 22)
        Me.lblStatus.TabIndex = 3
        '
        'frmLoadCloudFiles
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(520, 360)
        Me.Controls.Add(Me.lvCloudFiles)
        Me.Controls.Add(Me.lvCloudConnections)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.pnlBottom)
        Me.Name = "frmLoadCloudFiles"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Cloud Files"
        Me.pnlBottom.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents lvCloudConnections As System.Windows.Forms.ListView
    Friend WithEvents colCloudID As System.Windows.Forms.ColumnHeader
    Friend WithEvents colCloudName As System.Windows.Forms.ColumnHeader
    Friend WithEvents colCloudType As System.Windows.Forms.ColumnHeader
    Friend WithEvents colCloudLocation As System.Windows.Forms.ColumnHeader
    Friend WithEvents lvCloudFiles As System.Windows.Forms.ListView
    Friend WithEvents colFileName As System.Windows.Forms.ColumnHeader
    Friend WithEvents pnlBottom As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents btnCancel As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btnOK As DevComponents.DotNetBar.ButtonX
    Friend WithEvents txtFileName As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents lblFileName As DevComponents.DotNetBar.LabelX
    Friend WithEvents lblStatus As DevComponents.DotNetBar.LabelX
End Class
