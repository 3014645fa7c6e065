<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEmail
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmEmail))
        Me.txtemailTo = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.LabelX1 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX2 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX3 = New DevComponents.DotNetBar.LabelX()
        Me.txtEmailCC = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.LabelX4 = New DevComponents.DotNetBar.LabelX()
        Me.txtEmailBOdy = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.btnSend = New DevComponents.DotNetBar.ButtonX()
        Me.chkEncrypt = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkDisableModify = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkDisableCopy = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkDisablePrint = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.txtemailSubject = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.exSecurity = New DevComponents.DotNetBar.ExpandablePanel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.LabelX9 = New DevComponents.DotNetBar.LabelX()
        Me.LabelX10 = New DevComponents.DotNetBar.LabelX()
        Me.lblconfirmUserPwd = New DevComponents.DotNetBar.LabelX()
        Me.lblconfirmPwd = New DevComponents.DotNetBar.LabelX()
        Me.chksaveToPDFA = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.chkSearchablePDF = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.lblUser = New DevComponents.DotNetBar.LabelX()
        Me.txtUser2 = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.txtUser1 = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.lblOwner = New DevComponents.DotNetBar.LabelX()
        Me.txtOwner2 = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.txtOwner1 = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.LabelX5 = New DevComponents.DotNetBar.LabelX()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.exSecurity.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtemailTo
        '
        Me.txtemailTo.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.txtemailTo.Border.Class = "TextBoxBorder"
        Me.txtemailTo.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.txtemailTo.DisabledBackColor = System.Drawing.Color.White
        Me.txtemailTo.ForeColor = System.Drawing.Color.Black
        Me.txtemailTo.Location = New System.Drawing.Point(89, 15)
        Me.txtemailTo.Name = "txtemailTo"
        Me.txtemailTo.PreventEnterBeep = True
        Me.txtemailTo.Size = New System.Drawing.Size(341, 20)
        Me.txtemailTo.TabIndex = 0
        '
        'LabelX1
        '
        '
        '
        '
        Me.LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelX1.FontBold = True
        Me.LabelX1.ForeColor = System.Drawing.Color.White
        Me.LabelX1.Location = New System.Drawing.Point(18, 13)
        Me.LabelX1.Name = "LabelX1"
        Me.LabelX1.Size = New System.Drawing.Size(44, 21)
        Me.LabelX1.TabIndex = 1
        Me.LabelX1.Text = "To:"
        '
        'LabelX2
        '
        '
        '
        '
        Me.LabelX2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX2.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelX2.FontBold = True
        Me.LabelX2.ForeColor = System.Drawing.Color.White
        Me.LabelX2.Location = New System.Drawing.Point(18, 85)
        Me.LabelX2.Name = "LabelX2"
        Me.LabelX2.Size = New System.Drawing.Size(72, 21)
        Me.LabelX2.TabIndex = 3
        Me.LabelX2.Text = "Subject:"
        '
        'LabelX3
        '
        '
        '
        '
        Me.LabelX3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX3.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelX3.FontBold = True
        Me.LabelX3.ForeColor = System.Drawing.Color.White
        Me.LabelX3.Location = New System.Drawing.Point(18, 49)
        Me.LabelX3.Name = "LabelX3"
        Me.LabelX3.Size = New System.Drawing.Size(44, 21)
        Me.LabelX3.TabIndex = 5
        Me.LabelX3.Text = "cc:"
        '
        'txtEmailCC
        '
        Me.txtEmailCC.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.txtEmailCC.Border.Class = "TextBoxBorder"
        Me.txtEmailCC.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.txtEmailCC.DisabledBackColor = System.Drawing.Color.White
        Me.txtEmailCC.ForeColor = System.Drawing.Color.Black
        Me.txtEmailCC.Location = New System.Drawing.Point(89, 51)
        Me.txtEmailCC.Name = "txtEmailCC"
        Me.txtEmailCC.PreventEnterBeep = True
        Me.txtEmailCC.Size = New System.Drawing.Size(341, 20)
        Me.txtEmailCC.TabIndex = 1
        '
        'LabelX4
        '
        '
        '
        '
        Me.LabelX4.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX4.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelX4.FontBold = True
        Me.LabelX4.ForeColor = System.Drawing.Color.White
        Me.LabelX4.Location = New System.Drawing.Point(18, 120)
        Me.LabelX4.Name = "LabelX4"
        Me.LabelX4.Size = New System.Drawing.Size(44, 21)
        Me.LabelX4.TabIndex = 7
        Me.LabelX4.Text = "Body:"
        '
        'txtEmailBOdy
        '
        Me.txtEmailBOdy.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.txtEmailBOdy.Border.Class = "TextBoxBorder"
        Me.txtEmailBOdy.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.txtEmailBOdy.DisabledBackColor = System.Drawing.Color.White
        Me.txtEmailBOdy.ForeColor = System.Drawing.Color.Black
        Me.txtEmailBOdy.Location = New System.Drawing.Point(89, 122)
        Me.txtEmailBOdy.Multiline = True
        Me.txtEmailBOdy.Name = "txtEmailBOdy"
        Me.txtEmailBOdy.PreventEnterBeep = True
        Me.txtEmailBOdy.Size = New System.Drawing.Size(341, 134)
        Me.txtEmailBOdy.TabIndex = 3
        '
        'btnSend
        '
        Me.btnSend.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnSend.BackColor = System.Drawing.Color.DarkSlateGray
        Me.btnSend.Location = New System.Drawing.Point(448, 21)
        Me.btnSend.Name = "btnSend"
        Me.btnSend.Size = New System.Drawing.Size(112, 39)
        Me.btnSend.Style = CType(8, DevComponents.DotNetBar.eDotNetBarStyle)
        Me.btnSend.Symbol = ChrW(&HF003)
        Me.btnSend.SymbolColor = System.Drawing.Color.White
        Me.btnSend.TabIndex = 11
        Me.btnSend.Text = "Send"
        '
        'chkEncrypt
        '
        Me.chkEncrypt.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.chkEncrypt.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.chkEncrypt.CheckSignSize = New System.Drawing.Size(24, 24)
        Me.chkEncrypt.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkEncrypt.Location = New System.Drawing.Point(42, 168)
        Me.chkEncrypt.Name = "chkEncrypt"
        Me.chkEncrypt.Size = New System.Drawing.Size(96, 33)
        Me.chkEncrypt.Style = CType(9, DevComponents.DotNetBar.eDotNetBarStyle)
        Me.chkEncrypt.TabIndex = 3
        Me.chkEncrypt.Text = "Encrypt"
        Me.chkEncrypt.TextColor = System.Drawing.Color.White
        '
        'chkDisableModify
        '
        Me.chkDisableModify.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.chkDisableModify.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.chkDisableModify.CheckSignSize = New System.Drawing.Size(24, 24)
        Me.chkDisableModify.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkDisableModify.Location = New System.Drawing.Point(419, 270)
        Me.chkDisableModify.Name = "chkDisableModify"
        Me.chkDisableModify.Size = New System.Drawing.Size(141, 33)
        Me.chkDisableModify.Style = CType(9, DevComponents.DotNetBar.eDotNetBarStyle)
        Me.chkDisableModify.TabIndex = 8
        Me.chkDisableModify.Text = "Disable Modify"
        Me.chkDisableModify.TextColor = System.Drawing.Color.White
        '
        'chkDisableCopy
        '
        Me.chkDisableCopy.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.chkDisableCopy.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.chkDisableCopy.CheckSignSize = New System.Drawing.Size(24, 24)
        Me.chkDisableCopy.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkDisableCopy.Location = New System.Drawing.Point(49, 270)
        Me.chkDisableCopy.Name = "chkDisableCopy"
        Me.chkDisableCopy.Size = New System.Drawing.Size(141, 33)
        Me.chkDisableCopy.Style = CType(9, DevComponents.DotNetBar.eDotNetBarStyle)
        Me.chkDisableCopy.TabIndex = 6
        Me.chkDisableCopy.Text = "Disable Cut/Copy"
        Me.chkDisableCopy.TextColor = System.Drawing.Color.White
        '
        'chkDisablePrint
        '
        Me.chkDisablePrint.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.chkDisablePrint.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.chkDisablePrint.CheckSignSize = New System.Drawing.Size(24, 24)
        Me.chkDisablePrint.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkDisablePrint.Location = New System.Drawing.Point(242, 273)
        Me.chkDisablePrint.Name = "chkDisablePrint"
        Me.chkDisablePrint.Size = New System.Drawing.Size(141, 30)
        Me.chkDisablePrint.Style = CType(9, DevComponents.DotNetBar.eDotNetBarStyle)
        Me.chkDisablePrint.TabIndex = 7
        Me.chkDisablePrint.Text = "Disable Print"
        Me.chkDisablePrint.TextColor = System.Drawing.Color.White
        '
        'txtemailSubject
        '
        Me.txtemailSubject.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.txtemailSubject.Border.Class = "TextBoxBorder"
        Me.txtemailSubject.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.txtemailSubject.DisabledBackColor = System.Drawing.Color.White
        Me.txtemailSubject.ForeColor = System.Drawing.Color.Black
        Me.txtemailSubject.Location = New System.Drawing.Point(89, 89)
        Me.txtemailSubject.Name = "txtemailSubject"
        Me.txtemailSubject.PreventEnterBeep = True
        Me.txtemailSubject.Size = New System.Drawing.Size(341, 20)
        Me.txtemailSubject.TabIndex = 2
        '
        'exSecurity
        '
        Me.exSecurity.CanvasColor = System.Drawing.Color.FromArgb(CType(CType(84, Byte), Integer), CType(CType(113, Byte), Integer), CType(CType(145, Byte), Integer))
        Me.exSecurity.CausesValidation = False
        Me.exSecurity.ColorSchemeStyle = CType(9, DevComponents.DotNetBar.eDotNetBarStyle)
        Me.exSecurity.Controls.Add(Me.Panel1)
        Me.exSecurity.DisabledBackColor = System.Drawing.Color.Empty
        Me.exSecurity.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.exSecurity.Expanded = False
        Me.exSecurity.ExpandedBounds = New System.Drawing.Rectangle(0, 46, 579, 301)
        Me.exSecurity.ExpandOnTitleClick = True
        Me.exSecurity.HideControlsWhenCollapsed = True
        Me.exSecurity.Location = New System.Drawing.Point(0, 321)
        Me.exSecurity.Name = "exSecurity"
        Me.exSecurity.Size = New System.Drawing.Size(579, 26)
        '
        '
        '
        Me.exSecurity.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.exSecurity.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.exSecurity.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.exSecurity.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText
        Me.exSecurity.Style.GradientAngle = 90
        Me.exSecurity.TabIndex = 37
        Me.exSecurity.TitleStyle.Alignment = System.Drawing.StringAlignment.Center
        Me.exSecurity.TitleStyle.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.exSecurity.TitleStyle.Border = DevComponents.DotNetBar.eBorderType.RaisedInner
        Me.exSecurity.TitleStyle.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.exSecurity.TitleStyle.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.exSecurity.TitleStyle.GradientAngle = 90
        Me.exSecurity.TitleText = "Email Composition"
        Me.exSecurity.Visible = False
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.FromArgb(CType(CType(84, Byte), Integer), CType(CType(113, Byte), Integer), CType(CType(145, Byte), Integer))
        Me.Panel1.Controls.Add(Me.txtemailTo)
        Me.Panel1.Controls.Add(Me.LabelX1)
        Me.Panel1.Controls.Add(Me.LabelX2)
        Me.Panel1.Controls.Add(Me.txtEmailCC)
        Me.Panel1.Controls.Add(Me.LabelX3)
        Me.Panel1.Controls.Add(Me.txtEmailBOdy)
        Me.Panel1.Controls.Add(Me.LabelX4)
        Me.Panel1.Controls.Add(Me.txtemailSubject)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(0, 26)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(579, 0)
        Me.Panel1.TabIndex = 4
        '
        'LabelX9
        '
        '
        '
        '
        Me.LabelX9.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX9.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelX9.FontBold = True
        Me.LabelX9.ForeColor = System.Drawing.Color.Gold
        Me.LabelX9.Location = New System.Drawing.Point(28, 123)
        Me.LabelX9.Name = "LabelX9"
        Me.LabelX9.Size = New System.Drawing.Size(297, 21)
        Me.LabelX9.TabIndex = 0
        Me.LabelX9.Text = "Document Security and Digital Rights"
        '
        'LabelX10
        '
        '
        '
        '
        Me.LabelX10.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX10.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelX10.FontBold = True
        Me.LabelX10.ForeColor = System.Drawing.Color.Gold
        Me.LabelX10.Location = New System.Drawing.Point(28, 245)
        Me.LabelX10.Name = "LabelX10"
        Me.LabelX10.Size = New System.Drawing.Size(221, 21)
        Me.LabelX10.TabIndex = 0
        Me.LabelX10.Text = "Digital Rights Management"
        '
        'lblconfirmUserPwd
        '
        '
        '
        '
        Me.lblconfirmUserPwd.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblconfirmUserPwd.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblconfirmUserPwd.FontBold = True
        Me.lblconfirmUserPwd.ForeColor = System.Drawing.Color.White
        Me.lblconfirmUserPwd.Location = New System.Drawing.Point(352, 193)
        Me.lblconfirmUserPwd.Name = "lblconfirmUserPwd"
        Me.lblconfirmUserPwd.Size = New System.Drawing.Size(119, 21)
        Me.lblconfirmUserPwd.TabIndex = 0
        Me.lblconfirmUserPwd.Text = "Confirm Password"
        Me.lblconfirmUserPwd.Visible = False
        '
        'lblconfirmPwd
        '
        '
        '
        '
        Me.lblconfirmPwd.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblconfirmPwd.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblconfirmPwd.FontBold = True
        Me.lblconfirmPwd.ForeColor = System.Drawing.Color.White
        Me.lblconfirmPwd.Location = New System.Drawing.Point(161, 192)
        Me.lblconfirmPwd.Name = "lblconfirmPwd"
        Me.lblconfirmPwd.Size = New System.Drawing.Size(119, 21)
        Me.lblconfirmPwd.TabIndex = 0
        Me.lblconfirmPwd.Text = "Confirm Password"
        Me.lblconfirmPwd.Visible = False
        '
        'chksaveToPDFA
        '
        Me.chksaveToPDFA.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.chksaveToPDFA.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.chksaveToPDFA.CheckSignSize = New System.Drawing.Size(24, 24)
        Me.chksaveToPDFA.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chksaveToPDFA.Location = New System.Drawing.Point(120, 70)
        Me.chksaveToPDFA.Name = "chksaveToPDFA"
        Me.chksaveToPDFA.Size = New System.Drawing.Size(138, 33)
        Me.chksaveToPDFA.Style = CType(9, DevComponents.DotNetBar.eDotNetBarStyle)
        Me.chksaveToPDFA.TabIndex = 1
        Me.chksaveToPDFA.Text = "Save to PDF/A"
        Me.chksaveToPDFA.TextColor = System.Drawing.Color.White
        '
        'chkSearchablePDF
        '
        Me.chkSearchablePDF.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.chkSearchablePDF.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.chkSearchablePDF.CheckSignSize = New System.Drawing.Size(24, 24)
        Me.chkSearchablePDF.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkSearchablePDF.Location = New System.Drawing.Point(285, 70)
        Me.chkSearchablePDF.Name = "chkSearchablePDF"
        Me.chkSearchablePDF.Size = New System.Drawing.Size(138, 33)
        Me.chkSearchablePDF.Style = CType(9, DevComponents.DotNetBar.eDotNetBarStyle)
        Me.chkSearchablePDF.TabIndex = 2
        Me.chkSearchablePDF.Text = "Searchable PDF"
        Me.chkSearchablePDF.TextColor = System.Drawing.Color.White
        '
        'lblUser
        '
        '
        '
        '
        Me.lblUser.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblUser.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUser.FontBold = True
        Me.lblUser.ForeColor = System.Drawing.Color.White
        Me.lblUser.Location = New System.Drawing.Point(352, 145)
        Me.lblUser.Name = "lblUser"
        Me.lblUser.Size = New System.Drawing.Size(139, 21)
        Me.lblUser.TabIndex = 0
        Me.lblUser.Text = "User Password"
        Me.lblUser.Visible = False
        '
        'txtUser2
        '
        Me.txtUser2.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.txtUser2.Border.Class = "TextBoxBorder"
        Me.txtUser2.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.txtUser2.DisabledBackColor = System.Drawing.Color.White
        Me.txtUser2.ForeColor = System.Drawing.Color.Black
        Me.txtUser2.Location = New System.Drawing.Point(352, 218)
        Me.txtUser2.Name = "txtUser2"
        Me.txtUser2.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtUser2.PreventEnterBeep = True
        Me.txtUser2.Size = New System.Drawing.Size(139, 20)
        Me.txtUser2.TabIndex = 10
        Me.txtUser2.Visible = False
        '
        'txtUser1
        '
        Me.txtUser1.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.txtUser1.Border.Class = "TextBoxBorder"
        Me.txtUser1.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.txtUser1.DisabledBackColor = System.Drawing.Color.White
        Me.txtUser1.ForeColor = System.Drawing.Color.Black
        Me.txtUser1.Location = New System.Drawing.Point(352, 171)
        Me.txtUser1.Name = "txtUser1"
        Me.txtUser1.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtUser1.PreventEnterBeep = True
        Me.txtUser1.Size = New System.Drawing.Size(139, 20)
        Me.txtUser1.TabIndex = 9
        Me.txtUser1.Visible = False
        '
        'lblOwner
        '
        '
        '
        '
        Me.lblOwner.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblOwner.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOwner.FontBold = True
        Me.lblOwner.ForeColor = System.Drawing.Color.White
        Me.lblOwner.Location = New System.Drawing.Point(161, 145)
        Me.lblOwner.Name = "lblOwner"
        Me.lblOwner.Size = New System.Drawing.Size(119, 21)
        Me.lblOwner.TabIndex = 0
        Me.lblOwner.Text = "Owner Password"
        Me.lblOwner.Visible = False
        '
        'txtOwner2
        '
        Me.txtOwner2.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.txtOwner2.Border.Class = "TextBoxBorder"
        Me.txtOwner2.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.txtOwner2.DisabledBackColor = System.Drawing.Color.White
        Me.txtOwner2.ForeColor = System.Drawing.Color.Black
        Me.txtOwner2.Location = New System.Drawing.Point(161, 218)
        Me.txtOwner2.Name = "txtOwner2"
        Me.txtOwner2.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtOwner2.PreventEnterBeep = True
        Me.txtOwner2.Size = New System.Drawing.Size(139, 20)
        Me.txtOwner2.TabIndex = 5
        Me.txtOwner2.Visible = False
        '
        'txtOwner1
        '
        Me.txtOwner1.BackColor = System.Drawing.Color.White
        '
        '
        '
        Me.txtOwner1.Border.Class = "TextBoxBorder"
        Me.txtOwner1.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.txtOwner1.DisabledBackColor = System.Drawing.Color.White
        Me.txtOwner1.ForeColor = System.Drawing.Color.Black
        Me.txtOwner1.Location = New System.Drawing.Point(161, 171)
        Me.txtOwner1.Name = "txtOwner1"
        Me.txtOwner1.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtOwner1.PreventEnterBeep = True
        Me.txtOwner1.Size = New System.Drawing.Size(139, 20)
        Me.txtOwner1.TabIndex = 4
        Me.txtOwner1.Visible = False
        '
        'LabelX5
        '
        '
        '
        '
        Me.LabelX5.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LabelX5.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelX5.FontBold = True
        Me.LabelX5.ForeColor = System.Drawing.Color.Gold
        Me.LabelX5.Location = New System.Drawing.Point(120, 21)
        Me.LabelX5.Name = "LabelX5"
        Me.LabelX5.Size = New System.Drawing.Size(231, 21)
        Me.LabelX5.TabIndex = 0
        Me.LabelX5.Text = "Email This Document"
        Me.LabelX5.Visible = False
        '
        'frmEmail
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(84, Byte), Integer), CType(CType(113, Byte), Integer), CType(CType(145, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(579, 347)
        Me.Controls.Add(Me.LabelX5)
        Me.Controls.Add(Me.exSecurity)
        Me.Controls.Add(Me.lblconfirmUserPwd)
        Me.Controls.Add(Me.chksaveToPDFA)
        Me.Controls.Add(Me.lblconfirmPwd)
        Me.Controls.Add(Me.chkDisablePrint)
        Me.Controls.Add(Me.chkSearchablePDF)
        Me.Controls.Add(Me.chkDisableCopy)
        Me.Controls.Add(Me.btnSend)
        Me.Controls.Add(Me.lblUser)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.chkDisableModify)
        Me.Controls.Add(Me.txtUser2)
        Me.Controls.Add(Me.txtUser1)
        Me.Controls.Add(Me.lblOwner)
        Me.Controls.Add(Me.txtOwner2)
        Me.Controls.Add(Me.txtOwner1)
        Me.Controls.Add(Me.chkEncrypt)
        Me.Controls.Add(Me.LabelX9)
        Me.Controls.Add(Me.LabelX10)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmEmail"
        Me.Text = "Send Mail"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.exSecurity.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents txtemailTo As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents LabelX2 As DevComponents.DotNetBar.LabelX
    Friend WithEvents txtEmailBOdy As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents LabelX3 As DevComponents.DotNetBar.LabelX
    Friend WithEvents txtEmailCC As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents LabelX4 As DevComponents.DotNetBar.LabelX
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents btnSend As DevComponents.DotNetBar.ButtonX
    Friend WithEvents chkEncrypt As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents chkDisableModify As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents chkDisableCopy As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents chkDisablePrint As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents txtemailSubject As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents exSecurity As DevComponents.DotNetBar.ExpandablePanel
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents lblUser As DevComponents.DotNetBar.LabelX
    Friend WithEvents txtUser2 As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents txtUser1 As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents lblOwner As DevComponents.DotNetBar.LabelX
    Friend WithEvents txtOwner2 As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents txtOwner1 As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents LabelX5 As DevComponents.DotNetBar.LabelX
    Friend WithEvents lblconfirmUserPwd As DevComponents.DotNetBar.LabelX
    Friend WithEvents lblconfirmPwd As DevComponents.DotNetBar.LabelX
    Friend WithEvents chksaveToPDFA As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents chkSearchablePDF As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents LabelX9 As DevComponents.DotNetBar.LabelX
    Friend WithEvents LabelX10 As DevComponents.DotNetBar.LabelX
End Class
