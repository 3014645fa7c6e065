<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSearchFilter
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblZoneName = New System.Windows.Forms.Label()
        Me.txtFilterName = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnCloseForm = New DevComponents.DotNetBar.ButtonX()
        Me.btnSaveFilter = New DevComponents.DotNetBar.ButtonX()
        Me.txtSearchString = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'lblZoneName
        '
        Me.lblZoneName.AutoSize = True
        Me.lblZoneName.BackColor = System.Drawing.Color.Transparent
        Me.lblZoneName.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblZoneName.ForeColor = System.Drawing.Color.AliceBlue
        Me.lblZoneName.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblZoneName.Location = New System.Drawing.Point(33, 33)
        Me.lblZoneName.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblZoneName.Name = "lblZoneName"
        Me.lblZoneName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblZoneName.Size = New System.Drawing.Size(131, 16)
        Me.lblZoneName.TabIndex = 157
        Me.lblZoneName.Text = "Search Filter Name"
        Me.lblZoneName.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtFilterName
        '
        Me.txtFilterName.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFilterName.Location = New System.Drawing.Point(186, 30)
        Me.txtFilterName.Margin = New System.Windows.Forms.Padding(4)
        Me.txtFilterName.Name = "txtFilterName"
        Me.txtFilterName.Size = New System.Drawing.Size(199, 22)
        Me.txtFilterName.TabIndex = 156
        Me.txtFilterName.Text = "<new script name>"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.AliceBlue
        Me.Label1.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label1.Location = New System.Drawing.Point(41, 72)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(94, 16)
        Me.Label1.TabIndex = 155
        Me.Label1.Text = "Search Script"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'btnCloseForm
        '
        Me.btnCloseForm.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnCloseForm.BackColor = System.Drawing.Color.Transparent
        Me.btnCloseForm.ColorTable = DevComponents.DotNetBar.eButtonColor.Orange
        Me.btnCloseForm.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCloseForm.Location = New System.Drawing.Point(180, 122)
        Me.btnCloseForm.Name = "btnCloseForm"
        Me.btnCloseForm.Shape = New DevComponents.DotNetBar.RoundRectangleShapeDescriptor(2)
        Me.btnCloseForm.Size = New System.Drawing.Size(116, 44)
        Me.btnCloseForm.Symbol = ChrW(&HF00D)
        Me.btnCloseForm.SymbolSize = 32.0!
        Me.btnCloseForm.TabIndex = 154
        Me.btnCloseForm.Text = "Close"
        Me.btnCloseForm.TextColor = System.Drawing.Color.White
        '
        'btnSaveFilter
        '
        Me.btnSaveFilter.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnSaveFilter.BackColor = System.Drawing.Color.Transparent
        Me.btnSaveFilter.ColorTable = DevComponents.DotNetBar.eButtonColor.Orange
        Me.btnSaveFilter.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSaveFilter.Location = New System.Drawing.Point(349, 122)
        Me.btnSaveFilter.Name = "btnSaveFilter"
        Me.btnSaveFilter.Shape = New DevComponents.DotNetBar.RoundRectangleShapeDescriptor(2)
        Me.btnSaveFilter.Size = New System.Drawing.Size(116, 44)
        Me.btnSaveFilter.Symbol = ChrW(&HF019)
        Me.btnSaveFilter.SymbolSize = 32.0!
        Me.btnSaveFilter.TabIndex = 153
        Me.btnSaveFilter.Text = "Save"
        Me.btnSaveFilter.TextColor = System.Drawing.Color.White
        '
        'txtSearchString
        '
        Me.txtSearchString.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSearchString.Location = New System.Drawing.Point(180, 69)
        Me.txtSearchString.Margin = New System.Windows.Forms.Padding(4)
        Me.txtSearchString.Name = "txtSearchString"
        Me.txtSearchString.Size = New System.Drawing.Size(486, 22)
        Me.txtSearchString.TabIndex = 152
        '
        'frmSearchFilter
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.SteelBlue
        Me.ClientSize = New System.Drawing.Size(679, 185)
        Me.Controls.Add(Me.lblZoneName)
        Me.Controls.Add(Me.txtFilterName)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnCloseForm)
        Me.Controls.Add(Me.btnSaveFilter)
        Me.Controls.Add(Me.txtSearchString)
        Me.Name = "frmSearchFilter"
        Me.Text = "Edit Search Filter"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblZoneName As System.Windows.Forms.Label
    Friend WithEvents txtFilterName As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnCloseForm As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btnSaveFilter As DevComponents.DotNetBar.ButtonX
    Friend WithEvents txtSearchString As System.Windows.Forms.TextBox
End Class
