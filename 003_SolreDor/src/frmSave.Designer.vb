<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmSave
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmSave))
        Me.LabelX7 = New DevComponents.DotNetBar.LabelX()
        Me.chkDisableCopy = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkDisablePrint = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkDisableModify = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.txtUser1 = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.txtOwner1 = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.chkEncrypt = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.btnSave = New DevComponents.DotNetBar.ButtonX()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.lblUser = New DevComponents.DotNetBar.LabelX()
        Me.lblOwner = New DevComponents.DotNetBar.LabelX()
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX()
        Me.chkSearchablePDF = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chksaveToPDFA = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.txtUser2 = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.txtOwner2 = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.lblConfirmPwd = New DevComponents.DotNetBar.LabelX()
        Me.lblConfirmUserPwd = New DevComponents.DotNetBar.LabelX()
        Me.ButtonX1 = New DevComponents.DotNetBar.ButtonX()
        Me.LabelX2 = New DevComponents.DotNetBar.LabelX()
        Me.SuspendLayout()
        '
        'LabelX7
        '
        Me.LabelX7.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX7.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelX7.FontBold = True
        Me.LabelX7.ForeColor = System.Drawing.Color.Gold
        Me.LabelX7.Location = New System.Drawing.Point(12, 242)
        Me.LabelX7.Name = "LabelX7"
        Me.LabelX7.Size = New System.Drawing.Size(221, 21)
        Me.LabelX7.TabIndex = 39
        Me.LabelX7.Text = "Digital Rights Management"
        '
        'chkDisableCopy
        '
        Me.chkDisableCopy.BackColor = System.Drawing.Color.Transparent
        Me.chkDisableCopy.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.chkDisableCopy.CheckSignSize = New System.Drawing.Size(24, 24)
        Me.chkDisableCopy.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkDisableCopy.Location = New System.Drawing.Point(35, 266)
        Me.chkDisableCopy.Name = "chkDisableCopy"
        Me.chkDisableCopy.Size = New System.Drawing.Size(141, 33)
        Me.chkDisableCopy.Style = DevComponents.DotNetBar.eDotNetBarStyle.VS2012
        Me.chkDisableCopy.TabIndex = 6
        Me.chkDisableCopy.Text = "Disable Cut/Copy"
        Me.chkDisableCopy.TextColor = System.Drawing.Color.White
        '
        'chkDisablePrint
        '
        Me.chkDisablePrint.BackColor = System.Drawing.Color.Transparent
        Me.chkDisablePrint.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.chkDisablePrint.CheckSignSize = New System.Drawing.Size(24, 24)
        Me.chkDisablePrint.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkDisablePrint.Location = New System.Drawing.Point(228, 269)
        Me.chkDisablePrint.Name = "chkDisablePrint"
        Me.chkDisablePrint.Size = New System.Drawing.Size(141, 30)
        Me.chkDisablePrint.Style = DevComponents.DotNetBar.eDotNetBarStyle.VS2012
        Me.chkDisablePrint.TabIndex = 7
        Me.chkDisablePrint.Text = "Disable Print"
        Me.chkDisablePrint.TextColor = System.Drawing.Color.White
        '
        'chkDisableModify
        '
        Me.chkDisableModify.BackColor = System.Drawing.Color.Transparent
        Me.chkDisableModify.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.chkDisableModify.CheckSignSize = New System.Drawing.Size(24, 24)
        Me.chkDisableModify.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkDisableModify.Location = New System.Drawing.Point(405, 266)
        Me.chkDisableModify.Name = "chkDisableModify"
        Me.chkDisableModify.Size = New System.Drawing.Size(141, 33)
        Me.chkDisableModify.Style = DevComponents.DotNetBar.eDotNetBarStyle.VS2012
        Me.chkDisableModify.TabIndex = 8
        Me.chkDisableModify.Text = "Disable Modify"
        Me.chkDisableModify.TextColor = System.Drawing.Color.White
        '
        'txtUser1
        '
        Me.txtUser1.BackColor = System.Drawing.Color.White
        Me.txtUser1.Border.Class = "TextBoxBorder"
        Me.txtUser1.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.txtUser1.DisabledBackColor = System.Drawing.Color.White
        Me.txtUser1.ForeColor = System.Drawing.Color.Black
        Me.txtUser1.Location = New System.Drawing.Point(338, 158)
        Me.txtUser1.Name = "txtUser1"
        Me.txtUser1.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtUser1.PreventEnterBeep = True
        Me.txtUser1.Size = New System.Drawing.Size(139, 20)
        Me.txtUser1.TabIndex = 9
        Me.txtUser1.Visible = False
        '
        'txtOwner1
        '
        Me.txtOwner1.BackColor = System.Drawing.Color.White
        Me.txtOwner1.Border.Class = "TextBoxBorder"
        Me.txtOwner1.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.txtOwner1.DisabledBackColor = System.Drawing.Color.White
        Me.txtOwner1.ForeColor = System.Drawing.Color.Black
        Me.txtOwner1.Location = New System.Drawing.Point(147, 158)
        Me.txtOwner1.Name = "txtOwner1"
        Me.txtOwner1.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtOwner1.PreventEnterBeep = True
        Me.txtOwner1.Size = New System.Drawing.Size(139, 20)
        Me.txtOwner1.TabIndex = 4
        Me.txtOwner1.Visible = False
        '
        'chkEncrypt
        '
        Me.chkEncrypt.BackColor = System.Drawing.Color.Transparent
        Me.chkEncrypt.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.chkEncrypt.CheckSignSize = New System.Drawing.Size(24, 24)
        Me.chkEncrypt.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkEncrypt.Location = New System.Drawing.Point(35, 145)
        Me.chkEncrypt.Name = "chkEncrypt"
        Me.chkEncrypt.Size = New System.Drawing.Size(96, 33)
        Me.chkEncrypt.Style = DevComponents.DotNetBar.eDotNetBarStyle.VS2012
        Me.chkEncrypt.TabIndex = 3
        Me.chkEncrypt.Text = "Encrypt"
        Me.chkEncrypt.TextColor = System.Drawing.Color.White
        '
        'btnSave
        '
        Me.btnSave.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnSave.BackColor = System.Drawing.Color.DarkSlateGray
        Me.btnSave.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnSave.Location = New System.Drawing.Point(424, 12)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(112, 48)
        Me.btnSave.Style = DevComponents.DotNetBar.eDotNetBarStyle.Metro
        Me.btnSave.Symbol = Global.Microsoft.VisualBasic.ChrW(&HF01C)
        Me.btnSave.SymbolColor = System.Drawing.Color.White
        Me.btnSave.TabIndex = 11
        Me.btnSave.Text = "Save"
        '
        'lblUser
        '
        Me.lblUser.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblUser.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUser.FontBold = True
        Me.lblUser.ForeColor = System.Drawing.Color.White
        Me.lblUser.Location = New System.Drawing.Point(338, 131)
        Me.lblUser.Name = "lblUser"
        Me.lblUser.Size = New System.Drawing.Size(106, 21)
        Me.lblUser.TabIndex = 0
        Me.lblUser.Text = "User Password"
        Me.lblUser.Visible = False
        '
        'lblOwner
        '
        Me.lblOwner.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblOwner.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOwner.FontBold = True
        Me.lblOwner.ForeColor = System.Drawing.Color.White
        Me.lblOwner.Location = New System.Drawing.Point(147, 131)
        Me.lblOwner.Name = "lblOwner"
        Me.lblOwner.Size = New System.Drawing.Size(119, 21)
        Me.lblOwner.TabIndex = 0
        Me.lblOwner.Text = "Owner Password"
        Me.lblOwner.Visible = False
        '
        'LabelX1
        '
        Me.LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelX1.FontBold = True
        Me.LabelX1.ForeColor = System.Drawing.Color.Gold
        Me.LabelX1.Location = New System.Drawing.Point(12, 115)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New System.Drawing.Size(297, 21)
        Me.LabelX1.TabIndex = 50
        Me.LabelX1.Text = "Document Security and Digital Rights"
        '
        'chkSearchablePDF
        '
        Me.chkSearchablePDF.BackColor = System.Drawing.Color.Transparent
        Me.chkSearchablePDF.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.chkSearchablePDF.CheckSignSize = New System.Drawing.Size(24, 24)
        Me.chkSearchablePDF.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkSearchablePDF.Location = New System.Drawing.Point(263, 63)
        Me.chkSearchablePDF.Name = "chkSearchablePDF"
        Me.chkSearchablePDF.Size = New System.Drawing.Size(138, 33)
        Me.chkSearchablePDF.Style = DevComponents.DotNetBar.eDotNetBarStyle.VS2012
        Me.chkSearchablePDF.TabIndex = 2
        Me.chkSearchablePDF.Text = "Searchable PDF"
        Me.chkSearchablePDF.TextColor = System.Drawing.Color.White
        '
        'chksaveToPDFA
        '
        Me.chksaveToPDFA.BackColor = System.Drawing.Color.Transparent
        Me.chksaveToPDFA.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.chksaveToPDFA.CheckSignSize = New System.Drawing.Size(24, 24)
        Me.chksaveToPDFA.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chksaveToPDFA.Location = New System.Drawing.Point(81, 63)
        Me.chksaveToPDFA.Name = "chksaveToPDFA"
        Me.chksaveToPDFA.Size = New System.Drawing.Size(138, 33)
        Me.chksaveToPDFA.Style = DevComponents.DotNetBar.eDotNetBarStyle.VS2012
        Me.chksaveToPDFA.TabIndex = 1
        Me.chksaveToPDFA.Text = "Save to PDF/A"
        Me.chksaveToPDFA.TextColor = System.Drawing.Color.White
        '
        'txtUser2
        '
        Me.txtUser2.BackColor = System.Drawing.Color.White
        Me.txtUser2.Border.Class = "TextBoxBorder"
        Me.txtUser2.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.txtUser2.DisabledBackColor = System.Drawing.Color.White
        Me.txtUser2.ForeColor = System.Drawing.Color.Black
        Me.txtUser2.Location = New System.Drawing.Point(338, 207)
        Me.txtUser2.Name = "txtUser2"
        Me.txtUser2.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtUser2.PreventEnterBeep = True
        Me.txtUser2.Size = New System.Drawing.Size(139, 20)
        Me.txtUser2.TabIndex = 10
        Me.txtUser2.Visible = False
        '
        'txtOwner2
        '
        Me.txtOwner2.BackColor = System.Drawing.Color.White
        Me.txtOwner2.Border.Class = "TextBoxBorder"
        Me.txtOwner2.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.txtOwner2.DisabledBackColor = System.Drawing.Color.White
        Me.txtOwner2.ForeColor = System.Drawing.Color.Black
        Me.txtOwner2.Location = New System.Drawing.Point(147, 207)
        Me.txtOwner2.Name = "txtOwner2"
        Me.txtOwner2.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtOwner2.PreventEnterBeep = True
        Me.txtOwner2.Size = New System.Drawing.Size(139, 20)
        Me.txtOwner2.TabIndex = 5
        Me.txtOwner2.Visible = False
        '
        'lblConfirmPwd
        '
        Me.lblConfirmPwd.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblConfirmPwd.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblConfirmPwd.FontBold = True
        Me.lblConfirmPwd.ForeColor = System.Drawing.Color.White
        Me.lblConfirmPwd.Location = New System.Drawing.Point(147, 184)
        Me.lblConfirmPwd.Name = "lblConfirmPwd"
        Me.lblConfirmPwd.Size = New System.Drawing.Size(119, 21)
        Me.lblConfirmPwd.TabIndex = 0
        Me.lblConfirmPwd.Text = "Confirm Password"
        Me.lblConfirmPwd.Visible = False
        '
        'lblConfirmUserPwd
        '
        Me.lblConfirmUserPwd.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblConfirmUserPwd.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblConfirmUserPwd.FontBold = True
        Me.lblConfirmUserPwd.ForeColor = System.Drawing.Color.White
        Me.lblConfirmUserPwd.Location = New System.Drawing.Point(338, 184)
        Me.lblConfirmUserPwd.Name = "lblConfirmUserPwd"
        Me.lblConfirmUserPwd.Size = New System.Drawing.Size(119, 21)
        Me.lblConfirmUserPwd.TabIndex = 0
        Me.lblConfirmUserPwd.Text = "Confirm Password"
        Me.lblConfirmUserPwd.Visible = False
        '
        'ButtonX1
        '
        Me.ButtonX1.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.ButtonX1.BackColor = System.Drawing.Color.DarkSlateGray
        Me.ButtonX1.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonX1.Location = New System.Drawing.Point(424, 80)
        Me.ButtonX1.Name = "ButtonX1"
        Me.ButtonX1.Size = New System.Drawing.Size(112, 34)
        Me.ButtonX1.Style = DevComponents.DotNetBar.eDotNetBarStyle.Metro
        Me.ButtonX1.Symbol = Global.Microsoft.VisualBasic.ChrW(&HF00D)
        Me.ButtonX1.SymbolColor = System.Drawing.Color.White
        Me.ButtonX1.TabIndex = 51
        Me.ButtonX1.Text = "Cancel"
        '
        'LabelX2
        '
        Me.LabelX2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX2.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelX2.FontBold = True
        Me.LabelX2.ForeColor = System.Drawing.Color.Gold
        Me.LabelX2.Location = New System.Drawing.Point(12, 25)
        Me.LabelX2.Name = "LabelX2"
        Me.LabelX2.Size = New System.Drawing.Size(297, 21)
        Me.LabelX2.TabIndex = 52
        Me.LabelX2.Text = "Document Saving"
        '
        'frmSave
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(84, Byte), Integer), CType(CType(113, Byte), Integer), CType(CType(145, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(555, 314)
        Me.Controls.Add(Me.LabelX2)
        Me.Controls.Add(Me.ButtonX1)
        Me.Controls.Add(Me.lblConfirmUserPwd)
        Me.Controls.Add(Me.lblConfirmPwd)
        Me.Controls.Add(Me.chksaveToPDFA)
        Me.Controls.Add(Me.chkSearchablePDF)
        Me.Controls.Add(Me.LabelX1)
        Me.Controls.Add(Me.lblUser)
        Me.Controls.Add(Me.lblOwner)
        Me.Controls.Add(Me.LabelX7)
        Me.Controls.Add(Me.chkDisablePrint)
        Me.Controls.Add(Me.chkDisableModify)
        Me.Controls.Add(Me.chkDisableCopy)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.txtUser2)
        Me.Controls.Add(Me.txtUser1)
        Me.Controls.Add(Me.chkEncrypt)
        Me.Controls.Add(Me.txtOwner1)
        Me.Controls.Add(Me.txtOwner2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSave"
        Me.Text = "Save and Security"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LabelX7 As DevComponents.DotNetBar.LabelX
    Friend WithEvents chkDisableCopy As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents chkDisablePrint As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents chkDisableModify As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents txtUser1 As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents txtOwner1 As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents chkEncrypt As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents btnSave As DevComponents.DotNetBar.ButtonX
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents lblUser As DevComponents.DotNetBar.LabelX
    Friend WithEvents lblOwner As DevComponents.DotNetBar.LabelX
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents chkSearchablePDF As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents chksaveToPDFA As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents txtUser2 As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents txtOwner2 As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents lblConfirmPwd As DevComponents.DotNetBar.LabelX
    Friend WithEvents lblConfirmUserPwd As DevComponents.DotNetBar.LabelX
    Friend WithEvents ButtonX1 As DevComponents.DotNetBar.ButtonX
    Friend WithEvents LabelX2 As DevComponents.DotNetBar.LabelX
End Class
