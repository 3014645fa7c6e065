<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmUserLogin
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmUserLogin))
        Me.txtEmail = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX()
        Me.lblPWDLicense = New DevComponents.DotNetBar.LabelX()
        Me.btnRegister = New DevComponents.DotNetBar.ButtonX()
        Me.lblStatus = New DevComponents.DotNetBar.LabelX()
        Me.lblexpiredText = New DevComponents.DotNetBar.LabelX()
        Me.LBLTitle = New DevComponents.DotNetBar.LabelX()
        Me.btnCancel = New DevComponents.DotNetBar.ButtonX()
        Me.txtPassword = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.SuspendLayout()
        '
        'txtEmail
        '
        '
        '
        '
        Me.txtEmail.Border.Class = "TextBoxBorder"
        Me.txtEmail.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.txtEmail.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtEmail.Location = New System.Drawing.Point(236, 176)
        Me.txtEmail.Name = "txtEmail"
        Me.txtEmail.PreventEnterBeep = True
        Me.txtEmail.Size = New System.Drawing.Size(370, 24)
        Me.txtEmail.TabIndex = 0
        '
        'LabelX1
        '
        Me.LabelX1.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelX1.ForeColor = System.Drawing.Color.White
        Me.LabelX1.Location = New System.Drawing.Point(140, 176)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New System.Drawing.Size(78, 24)
        Me.LabelX1.TabIndex = 2
        Me.LabelX1.Text = "Email"
        Me.LabelX1.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'lblPWDLicense
        '
        Me.lblPWDLicense.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.lblPWDLicense.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblPWDLicense.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPWDLicense.ForeColor = System.Drawing.Color.White
        Me.lblPWDLicense.Location = New System.Drawing.Point(126, 221)
        Me.lblPWDLicense.Name = "lblPWDLicense"
        Me.lblPWDLicense.Size = New System.Drawing.Size(96, 24)
        Me.lblPWDLicense.TabIndex = 4
        Me.lblPWDLicense.Text = "License Key"
        Me.lblPWDLicense.TextAlignment = System.Drawing.StringAlignment.Far
        '
        'btnRegister
        '
        Me.btnRegister.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnRegister.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btnRegister.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRegister.Location = New System.Drawing.Point(338, 259)
        Me.btnRegister.Name = "btnRegister"
        Me.btnRegister.Size = New System.Drawing.Size(178, 55)
        Me.btnRegister.Style = DevComponents.DotNetBar.eDotNetBarStyle.OfficeMobile2014
        Me.btnRegister.Symbol = ChrW(&HF09C)
        Me.btnRegister.TabIndex = 5
        Me.btnRegister.Text = "Activate License"
        Me.btnRegister.Tooltip = "Activate a full 30 day trial license and register with us."
        '
        'lblStatus
        '
        Me.lblStatus.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.lblStatus.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblStatus.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.ForeColor = System.Drawing.Color.LightGray
        Me.lblStatus.Location = New System.Drawing.Point(12, 334)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(618, 89)
        Me.lblStatus.TabIndex = 6
        Me.lblStatus.Text = "Status"
        Me.lblStatus.TextLineAlignment = System.Drawing.StringAlignment.Near
        Me.lblStatus.WordWrap = True
        '
        'lblexpiredText
        '
        Me.lblexpiredText.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.lblexpiredText.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblexpiredText.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblexpiredText.ForeColor = System.Drawing.Color.Snow
        Me.lblexpiredText.Location = New System.Drawing.Point(64, 44)
        Me.lblexpiredText.Name = "lblexpiredText"
        Me.lblexpiredText.Size = New System.Drawing.Size(566, 109)
        Me.lblexpiredText.TabIndex = 8
        Me.lblexpiredText.Text = resources.GetString("lblexpiredText.Text")
        Me.lblexpiredText.WordWrap = True
        '
        'LBLTitle
        '
        Me.LBLTitle.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LBLTitle.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LBLTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LBLTitle.ForeColor = System.Drawing.Color.Orange
        Me.LBLTitle.Location = New System.Drawing.Point(66, 1)
        Me.LBLTitle.Name = "LBLTitle"
        Me.LBLTitle.Size = New System.Drawing.Size(505, 36)
        Me.LBLTitle.TabIndex = 57
        Me.LBLTitle.Text = "ImageRamp Series License Activation"
        '
        'btnCancel
        '
        Me.btnCancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnCancel.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.btnCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancel.Location = New System.Drawing.Point(215, 259)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(105, 55)
        Me.btnCancel.Style = DevComponents.DotNetBar.eDotNetBarStyle.OfficeMobile2014
        Me.btnCancel.Symbol = ChrW(&HF09C)
        Me.btnCancel.TabIndex = 58
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.Tooltip = "Cancel the registration process and usage is restricted."
        '
        'txtPassword
        '
        '
        '
        '
        Me.txtPassword.Border.Class = "TextBoxBorder"
        Me.txtPassword.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.txtPassword.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPassword.Location = New System.Drawing.Point(236, 221)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PreventEnterBeep = True
        Me.txtPassword.Size = New System.Drawing.Size(402, 22)
        Me.txtPassword.TabIndex = 1
        Me.txtPassword.Text = "YOUR-LICENSE-KEY"
        '
        'frmUserLogin
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.SteelBlue
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ClientSize = New System.Drawing.Size(650, 468)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.LBLTitle)
        Me.Controls.Add(Me.lblexpiredText)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.btnRegister)
        Me.Controls.Add(Me.lblPWDLicense)
        Me.Controls.Add(Me.LabelX1)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.txtEmail)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmUserLogin"
        Me.Text = "ImageRamp Series License Activation"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents txtEmail As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents lblPWDLicense As DevComponents.DotNetBar.LabelX
    Friend WithEvents btnRegister As DevComponents.DotNetBar.ButtonX
    Friend WithEvents lblStatus As DevComponents.DotNetBar.LabelX
    Friend WithEvents lblexpiredText As DevComponents.DotNetBar.LabelX
    Friend WithEvents LBLTitle As DevComponents.DotNetBar.LabelX
    Friend WithEvents btnCancel As DevComponents.DotNetBar.ButtonX
    Friend WithEvents txtPassword As DevComponents.DotNetBar.Controls.TextBoxX
End Class
