<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmIndexField
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmIndexField))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtFieldName = New System.Windows.Forms.TextBox()
        Me.txtDisplayName = New System.Windows.Forms.TextBox()
        Me.combType = New System.Windows.Forms.ComboBox()
        Me.combShowUI = New System.Windows.Forms.ComboBox()
        Me.combAllowEmpty = New System.Windows.Forms.ComboBox()
        Me.combAllowModify = New System.Windows.Forms.ComboBox()
        Me.txtDefault = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.combControlType = New System.Windows.Forms.ComboBox()
        Me.ClientSideBar = New System.Windows.Forms.Panel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.GroupDropDownSettings = New System.Windows.Forms.GroupBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtDropDownTableName = New System.Windows.Forms.TextBox()
        Me.txtDropDownValueField = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtDropDownTextField = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.btnFieldNumerics = New DevComponents.DotNetBar.ButtonX()
        Me.btnLowerCase = New DevComponents.DotNetBar.ButtonX()
        Me.btnUpperCase = New DevComponents.DotNetBar.ButtonX()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.txtSpecialChars = New System.Windows.Forms.TextBox()
        Me.cmdCancel = New DevComponents.DotNetBar.ButtonX()
        Me.cmdOK = New DevComponents.DotNetBar.ButtonX()
        Me.txtRegex = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.btnPan = New DevComponents.DotNetBar.ButtonItem()
        Me.ButtonItem1 = New DevComponents.DotNetBar.ButtonItem()
        Me.ButtonItem2 = New DevComponents.DotNetBar.ButtonItem()
        Me.ButtonItem3 = New DevComponents.DotNetBar.ButtonItem()
        Me.ButtonItem4 = New DevComponents.DotNetBar.ButtonItem()
        Me.ExpandablePanel1 = New DevComponents.DotNetBar.ExpandablePanel()
        Me.btnRegexOneorMore = New DevComponents.DotNetBar.ButtonX()
        Me.btnRegexAny = New DevComponents.DotNetBar.ButtonX()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.rbRegexAfter = New System.Windows.Forms.RadioButton()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.numRegexMax = New System.Windows.Forms.NumericUpDown()
        Me.rbRegexBefore = New System.Windows.Forms.RadioButton()
        Me.NumRegexMin = New System.Windows.Forms.NumericUpDown()
        Me.btnRegexBetween = New DevComponents.DotNetBar.ButtonX()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.btnRegexUnl = New DevComponents.DotNetBar.ButtonX()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.btnRegexNumbers = New DevComponents.DotNetBar.ButtonX()
        Me.btnRegexChars = New DevComponents.DotNetBar.ButtonX()
        Me.ButtonX3 = New DevComponents.DotNetBar.ButtonX()
        Me.txtRegexOthers = New System.Windows.Forms.TextBox()
        Me.cmbFieldNameScripts = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.Clear = New DevComponents.Editors.ComboItem()
        Me.cmbBar1 = New DevComponents.Editors.ComboItem()
        Me.cmbBar2 = New DevComponents.Editors.ComboItem()
        Me.cmbBar3 = New DevComponents.Editors.ComboItem()
        Me.ComboItem17 = New DevComponents.Editors.ComboItem()
        Me.ComboItem18 = New DevComponents.Editors.ComboItem()
        Me.ComboItem19 = New DevComponents.Editors.ComboItem()
        Me.ComboItem20 = New DevComponents.Editors.ComboItem()
        Me.btnSettingsPasteFileName = New DevComponents.DotNetBar.ButtonX()
        Me.ClientSideBar.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.GroupDropDownSettings.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.ExpandablePanel1.SuspendLayout()
        CType(Me.numRegexMax, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumRegexMin, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.White
        Me.Label1.Location = New System.Drawing.Point(40, 35)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(85, 16)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Field Name:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.White
        Me.Label2.Location = New System.Drawing.Point(28, 12)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(99, 16)
        Me.Label2.TabIndex = 1
        Me.Label2.Text = "Display Name:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.Color.White
        Me.Label3.Location = New System.Drawing.Point(40, 75)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(75, 16)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Data Type:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.Color.White
        Me.Label4.Location = New System.Drawing.Point(40, 115)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(97, 16)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "Default Value:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.Color.White
        Me.Label5.Location = New System.Drawing.Point(40, 155)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(65, 16)
        Me.Label5.TabIndex = 4
        Me.Label5.Text = "Show UI:"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.ForeColor = System.Drawing.Color.White
        Me.Label6.Location = New System.Drawing.Point(5, 14)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(107, 16)
        Me.Label6.TabIndex = 5
        Me.Label6.Text = "Allow Changes:"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.Color.White
        Me.Label7.Location = New System.Drawing.Point(8, 55)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(79, 16)
        Me.Label7.TabIndex = 6
        Me.Label7.Text = "Mandatory:"
        '
        'txtFieldName
        '
        Me.txtFieldName.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFieldName.Location = New System.Drawing.Point(177, 35)
        Me.txtFieldName.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtFieldName.Name = "txtFieldName"
        Me.txtFieldName.Size = New System.Drawing.Size(301, 22)
        Me.txtFieldName.TabIndex = 7
        '
        'txtDisplayName
        '
        Me.txtDisplayName.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDisplayName.Location = New System.Drawing.Point(164, 12)
        Me.txtDisplayName.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtDisplayName.Name = "txtDisplayName"
        Me.txtDisplayName.Size = New System.Drawing.Size(301, 22)
        Me.txtDisplayName.TabIndex = 8
        '
        'combType
        '
        Me.combType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.combType.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.combType.FormattingEnabled = True
        Me.combType.Location = New System.Drawing.Point(178, 75)
        Me.combType.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.combType.Name = "combType"
        Me.combType.Size = New System.Drawing.Size(167, 24)
        Me.combType.TabIndex = 9
        '
        'combShowUI
        '
        Me.combShowUI.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.combShowUI.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.combShowUI.FormattingEnabled = True
        Me.combShowUI.Location = New System.Drawing.Point(176, 155)
        Me.combShowUI.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.combShowUI.Name = "combShowUI"
        Me.combShowUI.Size = New System.Drawing.Size(169, 24)
        Me.combShowUI.TabIndex = 13
        '
        'combAllowEmpty
        '
        Me.combAllowEmpty.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.combAllowEmpty.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.combAllowEmpty.FormattingEnabled = True
        Me.combAllowEmpty.Location = New System.Drawing.Point(149, 47)
        Me.combAllowEmpty.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.combAllowEmpty.Name = "combAllowEmpty"
        Me.combAllowEmpty.Size = New System.Drawing.Size(147, 24)
        Me.combAllowEmpty.TabIndex = 14
        '
        'combAllowModify
        '
        Me.combAllowModify.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.combAllowModify.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.combAllowModify.FormattingEnabled = True
        Me.combAllowModify.Location = New System.Drawing.Point(146, 6)
        Me.combAllowModify.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.combAllowModify.Name = "combAllowModify"
        Me.combAllowModify.Size = New System.Drawing.Size(150, 24)
        Me.combAllowModify.TabIndex = 15
        '
        'txtDefault
        '
        Me.txtDefault.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDefault.Location = New System.Drawing.Point(177, 115)
        Me.txtDefault.Name = "txtDefault"
        Me.txtDefault.Size = New System.Drawing.Size(300, 22)
        Me.txtDefault.TabIndex = 16
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.Color.White
        Me.Label8.Location = New System.Drawing.Point(28, 52)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(103, 16)
        Me.Label8.TabIndex = 17
        Me.Label8.Text = "Input Box Type"
        '
        'combControlType
        '
        Me.combControlType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.combControlType.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.combControlType.FormattingEnabled = True
        Me.combControlType.Location = New System.Drawing.Point(164, 49)
        Me.combControlType.Name = "combControlType"
        Me.combControlType.Size = New System.Drawing.Size(169, 24)
        Me.combControlType.TabIndex = 18
        '
        'ClientSideBar
        '
        Me.ClientSideBar.Controls.Add(Me.Panel2)
        Me.ClientSideBar.Controls.Add(Me.GroupDropDownSettings)
        Me.ClientSideBar.Controls.Add(Me.GroupBox1)
        Me.ClientSideBar.Controls.Add(Me.Label2)
        Me.ClientSideBar.Controls.Add(Me.combControlType)
        Me.ClientSideBar.Controls.Add(Me.txtDisplayName)
        Me.ClientSideBar.Controls.Add(Me.Label8)
        Me.ClientSideBar.Location = New System.Drawing.Point(9, 270)
        Me.ClientSideBar.Name = "ClientSideBar"
        Me.ClientSideBar.Size = New System.Drawing.Size(654, 289)
        Me.ClientSideBar.TabIndex = 19
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.combAllowModify)
        Me.Panel2.Controls.Add(Me.combAllowEmpty)
        Me.Panel2.Controls.Add(Me.Label6)
        Me.Panel2.Controls.Add(Me.Label7)
        Me.Panel2.Location = New System.Drawing.Point(18, 87)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(315, 87)
        Me.Panel2.TabIndex = 21
        '
        'GroupDropDownSettings
        '
        Me.GroupDropDownSettings.Controls.Add(Me.Label9)
        Me.GroupDropDownSettings.Controls.Add(Me.Label11)
        Me.GroupDropDownSettings.Controls.Add(Me.txtDropDownTableName)
        Me.GroupDropDownSettings.Controls.Add(Me.txtDropDownValueField)
        Me.GroupDropDownSettings.Controls.Add(Me.Label10)
        Me.GroupDropDownSettings.Controls.Add(Me.txtDropDownTextField)
        Me.GroupDropDownSettings.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupDropDownSettings.ForeColor = System.Drawing.Color.Orange
        Me.GroupDropDownSettings.Location = New System.Drawing.Point(344, 49)
        Me.GroupDropDownSettings.Name = "GroupDropDownSettings"
        Me.GroupDropDownSettings.Size = New System.Drawing.Size(302, 138)
        Me.GroupDropDownSettings.TabIndex = 20
        Me.GroupDropDownSettings.TabStop = False
        Me.GroupDropDownSettings.Text = "Drop Down Box Settings"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.ForeColor = System.Drawing.Color.White
        Me.Label9.Location = New System.Drawing.Point(13, 33)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(81, 15)
        Me.Label9.TabIndex = 0
        Me.Label9.Text = "Source Table"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.ForeColor = System.Drawing.Color.White
        Me.Label11.Location = New System.Drawing.Point(13, 101)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(95, 15)
        Me.Label11.TabIndex = 5
        Me.Label11.Text = "Item Value Field"
        '
        'txtDropDownTableName
        '
        Me.txtDropDownTableName.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDropDownTableName.Location = New System.Drawing.Point(124, 29)
        Me.txtDropDownTableName.Name = "txtDropDownTableName"
        Me.txtDropDownTableName.Size = New System.Drawing.Size(164, 22)
        Me.txtDropDownTableName.TabIndex = 1
        '
        'txtDropDownValueField
        '
        Me.txtDropDownValueField.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDropDownValueField.Location = New System.Drawing.Point(124, 97)
        Me.txtDropDownValueField.Name = "txtDropDownValueField"
        Me.txtDropDownValueField.Size = New System.Drawing.Size(164, 22)
        Me.txtDropDownValueField.TabIndex = 4
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.ForeColor = System.Drawing.Color.White
        Me.Label10.Location = New System.Drawing.Point(13, 69)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(88, 15)
        Me.Label10.TabIndex = 2
        Me.Label10.Text = "Item Text Field"
        '
        'txtDropDownTextField
        '
        Me.txtDropDownTextField.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDropDownTextField.Location = New System.Drawing.Point(124, 65)
        Me.txtDropDownTextField.Name = "txtDropDownTextField"
        Me.txtDropDownTextField.Size = New System.Drawing.Size(164, 22)
        Me.txtDropDownTextField.TabIndex = 3
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.btnFieldNumerics)
        Me.GroupBox1.Controls.Add(Me.btnLowerCase)
        Me.GroupBox1.Controls.Add(Me.btnUpperCase)
        Me.GroupBox1.Controls.Add(Me.Label13)
        Me.GroupBox1.Controls.Add(Me.txtSpecialChars)
        Me.GroupBox1.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox1.ForeColor = System.Drawing.Color.Orange
        Me.GroupBox1.Location = New System.Drawing.Point(31, 193)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(501, 87)
        Me.GroupBox1.TabIndex = 22
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Allowable Characters"
        Me.GroupBox1.Visible = False
        '
        'btnFieldNumerics
        '
        Me.btnFieldNumerics.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnFieldNumerics.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueOrb
        Me.btnFieldNumerics.Location = New System.Drawing.Point(377, 57)
        Me.btnFieldNumerics.Name = "btnFieldNumerics"
        Me.btnFieldNumerics.Size = New System.Drawing.Size(84, 22)
        Me.btnFieldNumerics.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btnFieldNumerics.TabIndex = 59
        Me.btnFieldNumerics.Text = "Numerics"
        '
        'btnLowerCase
        '
        Me.btnLowerCase.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnLowerCase.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueOrb
        Me.btnLowerCase.Location = New System.Drawing.Point(241, 57)
        Me.btnLowerCase.Name = "btnLowerCase"
        Me.btnLowerCase.Size = New System.Drawing.Size(102, 22)
        Me.btnLowerCase.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btnLowerCase.TabIndex = 58
        Me.btnLowerCase.Text = "lower case"
        '
        'btnUpperCase
        '
        Me.btnUpperCase.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnUpperCase.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueOrb
        Me.btnUpperCase.Location = New System.Drawing.Point(99, 57)
        Me.btnUpperCase.Name = "btnUpperCase"
        Me.btnUpperCase.Size = New System.Drawing.Size(108, 22)
        Me.btnUpperCase.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btnUpperCase.TabIndex = 57
        Me.btnUpperCase.Text = "UPPER CASE"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label13.ForeColor = System.Drawing.Color.White
        Me.Label13.Location = New System.Drawing.Point(13, 33)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(71, 15)
        Me.Label13.TabIndex = 0
        Me.Label13.Text = "Characters"
        '
        'txtSpecialChars
        '
        Me.txtSpecialChars.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSpecialChars.Location = New System.Drawing.Point(101, 29)
        Me.txtSpecialChars.Name = "txtSpecialChars"
        Me.txtSpecialChars.Size = New System.Drawing.Size(383, 22)
        Me.txtSpecialChars.TabIndex = 1
        '
        'cmdCancel
        '
        Me.cmdCancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.cmdCancel.BackColor = System.Drawing.Color.Transparent
        Me.cmdCancel.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.cmdCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.Location = New System.Drawing.Point(533, 13)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Shape = New DevComponents.DotNetBar.RoundRectangleShapeDescriptor(2)
        Me.cmdCancel.Size = New System.Drawing.Size(116, 44)
        Me.cmdCancel.Symbol = ChrW(&HF00D)
        Me.cmdCancel.SymbolSize = 32.0!
        Me.cmdCancel.TabIndex = 26
        Me.cmdCancel.Text = "Close"
        Me.cmdCancel.TextColor = System.Drawing.Color.White
        '
        'cmdOK
        '
        Me.cmdOK.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.cmdOK.BackColor = System.Drawing.Color.Transparent
        Me.cmdOK.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.cmdOK.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOK.Location = New System.Drawing.Point(533, 75)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Shape = New DevComponents.DotNetBar.RoundRectangleShapeDescriptor(2)
        Me.cmdOK.Size = New System.Drawing.Size(116, 44)
        Me.cmdOK.Symbol = ChrW(&HF019)
        Me.cmdOK.SymbolSize = 32.0!
        Me.cmdOK.TabIndex = 25
        Me.cmdOK.Text = "Save"
        Me.cmdOK.TextColor = System.Drawing.Color.White
        '
        'txtRegex
        '
        Me.txtRegex.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRegex.Location = New System.Drawing.Point(175, 198)
        Me.txtRegex.Name = "txtRegex"
        Me.txtRegex.Size = New System.Drawing.Size(300, 22)
        Me.txtRegex.TabIndex = 29
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.ForeColor = System.Drawing.Color.White
        Me.Label12.Location = New System.Drawing.Point(38, 198)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(109, 16)
        Me.Label12.TabIndex = 28
        Me.Label12.Text = "Validation Rule:"
        '
        'btnPan
        '
        Me.btnPan.Image = CType(resources.GetObject("btnPan.Image"), System.Drawing.Image)
        Me.btnPan.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btnPan.Name = "btnPan"
        Me.btnPan.Symbol = "59551"
        Me.btnPan.SymbolSet = DevComponents.DotNetBar.eSymbolSet.Material
        Me.btnPan.SymbolSize = 32.0!
        Me.btnPan.Text = "Pan"
        Me.btnPan.Tooltip = "Scroll on mouse moves"
        '
        'ButtonItem1
        '
        Me.ButtonItem1.Image = CType(resources.GetObject("ButtonItem1.Image"), System.Drawing.Image)
        Me.ButtonItem1.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.ButtonItem1.Name = "ButtonItem1"
        Me.ButtonItem1.Symbol = "59551"
        Me.ButtonItem1.SymbolSet = DevComponents.DotNetBar.eSymbolSet.Material
        Me.ButtonItem1.SymbolSize = 32.0!
        Me.ButtonItem1.Text = "Pan"
        Me.ButtonItem1.Tooltip = "Scroll on mouse moves"
        '
        'ButtonItem2
        '
        Me.ButtonItem2.Image = CType(resources.GetObject("ButtonItem2.Image"), System.Drawing.Image)
        Me.ButtonItem2.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.ButtonItem2.Name = "ButtonItem2"
        Me.ButtonItem2.Symbol = "59551"
        Me.ButtonItem2.SymbolSet = DevComponents.DotNetBar.eSymbolSet.Material
        Me.ButtonItem2.SymbolSize = 32.0!
        Me.ButtonItem2.Text = "Pan"
        Me.ButtonItem2.Tooltip = "Scroll on mouse moves"
        '
        'ButtonItem3
        '
        Me.ButtonItem3.Image = CType(resources.GetObject("ButtonItem3.Image"), System.Drawing.Image)
        Me.ButtonItem3.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.ButtonItem3.Name = "ButtonItem3"
        Me.ButtonItem3.Symbol = "59551"
        Me.ButtonItem3.SymbolSet = DevComponents.DotNetBar.eSymbolSet.Material
        Me.ButtonItem3.SymbolSize = 32.0!
        Me.ButtonItem3.Text = "Pan"
        Me.ButtonItem3.Tooltip = "Scroll on mouse moves"
        '
        'ButtonItem4
        '
        Me.ButtonItem4.Image = CType(resources.GetObject("ButtonItem4.Image"), System.Drawing.Image)
        Me.ButtonItem4.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.ButtonItem4.Name = "ButtonItem4"
        Me.ButtonItem4.Symbol = "59551"
        Me.ButtonItem4.SymbolSet = DevComponents.DotNetBar.eSymbolSet.Material
        Me.ButtonItem4.SymbolSize = 32.0!
        Me.ButtonItem4.Text = "Pan"
        Me.ButtonItem4.Tooltip = "Scroll on mouse moves"
        '
        'ExpandablePanel1
        '
        Me.ExpandablePanel1.CanvasColor = System.Drawing.Color.LightGray
        Me.ExpandablePanel1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.ExpandablePanel1.Controls.Add(Me.btnRegexOneorMore)
        Me.ExpandablePanel1.Controls.Add(Me.btnRegexAny)
        Me.ExpandablePanel1.Controls.Add(Me.Label14)
        Me.ExpandablePanel1.Controls.Add(Me.rbRegexAfter)
        Me.ExpandablePanel1.Controls.Add(Me.Label15)
        Me.ExpandablePanel1.Controls.Add(Me.numRegexMax)
        Me.ExpandablePanel1.Controls.Add(Me.rbRegexBefore)
        Me.ExpandablePanel1.Controls.Add(Me.NumRegexMin)
        Me.ExpandablePanel1.Controls.Add(Me.btnRegexBetween)
        Me.ExpandablePanel1.Controls.Add(Me.Label16)
        Me.ExpandablePanel1.Controls.Add(Me.btnRegexUnl)
        Me.ExpandablePanel1.Controls.Add(Me.Label17)
        Me.ExpandablePanel1.Controls.Add(Me.Label18)
        Me.ExpandablePanel1.Controls.Add(Me.btnRegexNumbers)
        Me.ExpandablePanel1.Controls.Add(Me.btnRegexChars)
        Me.ExpandablePanel1.Controls.Add(Me.ButtonX3)
        Me.ExpandablePanel1.Controls.Add(Me.txtRegexOthers)
        Me.ExpandablePanel1.DisabledBackColor = System.Drawing.Color.Empty
        Me.ExpandablePanel1.ExpandButtonAlignment = DevComponents.DotNetBar.eTitleButtonAlignment.Left
        Me.ExpandablePanel1.Expanded = False
        Me.ExpandablePanel1.ExpandedBounds = New System.Drawing.Rectangle(243, 233, 398, 203)
        Me.ExpandablePanel1.ExpandOnTitleClick = True
        Me.ExpandablePanel1.HideControlsWhenCollapsed = True
        Me.ExpandablePanel1.Location = New System.Drawing.Point(243, 233)
        Me.ExpandablePanel1.Name = "ExpandablePanel1"
        Me.ExpandablePanel1.Size = New System.Drawing.Size(398, 26)
        Me.ExpandablePanel1.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.ExpandablePanel1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.ExpandablePanel1.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.ExpandablePanel1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.ExpandablePanel1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.BarDockedBorder
        Me.ExpandablePanel1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.ItemText
        Me.ExpandablePanel1.Style.GradientAngle = 90
        Me.ExpandablePanel1.TabIndex = 77
        Me.ExpandablePanel1.TitleStyle.Alignment = System.Drawing.StringAlignment.Center
        Me.ExpandablePanel1.TitleStyle.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.ExpandablePanel1.TitleStyle.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.ExpandablePanel1.TitleStyle.Border = DevComponents.DotNetBar.eBorderType.RaisedInner
        Me.ExpandablePanel1.TitleStyle.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.ExpandablePanel1.TitleStyle.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.ExpandablePanel1.TitleStyle.GradientAngle = 90
        Me.ExpandablePanel1.TitleText = "Validation Script Editor"
        '
        'btnRegexOneorMore
        '
        Me.btnRegexOneorMore.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnRegexOneorMore.BackColor = System.Drawing.Color.Transparent
        Me.btnRegexOneorMore.ColorTable = DevComponents.DotNetBar.eButtonColor.Flat
        Me.btnRegexOneorMore.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRegexOneorMore.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btnRegexOneorMore.Location = New System.Drawing.Point(154, 141)
        Me.btnRegexOneorMore.Name = "btnRegexOneorMore"
        Me.btnRegexOneorMore.Size = New System.Drawing.Size(71, 49)
        Me.btnRegexOneorMore.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btnRegexOneorMore.Symbol = ChrW(&HF067)
        Me.btnRegexOneorMore.SymbolColor = System.Drawing.Color.Maroon
        Me.btnRegexOneorMore.SymbolSize = 24.0!
        Me.btnRegexOneorMore.TabIndex = 120
        Me.btnRegexOneorMore.Text = "One or More"
        Me.btnRegexOneorMore.TextColor = System.Drawing.Color.Maroon
        '
        'btnRegexAny
        '
        Me.btnRegexAny.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnRegexAny.BackColor = System.Drawing.Color.Transparent
        Me.btnRegexAny.ColorTable = DevComponents.DotNetBar.eButtonColor.Flat
        Me.btnRegexAny.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRegexAny.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btnRegexAny.Location = New System.Drawing.Point(94, 82)
        Me.btnRegexAny.Name = "btnRegexAny"
        Me.btnRegexAny.Size = New System.Drawing.Size(44, 49)
        Me.btnRegexAny.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btnRegexAny.Symbol = ChrW(&HF069)
        Me.btnRegexAny.SymbolColor = System.Drawing.Color.Maroon
        Me.btnRegexAny.SymbolSize = 24.0!
        Me.btnRegexAny.TabIndex = 119
        Me.btnRegexAny.Text = "Any"
        Me.btnRegexAny.TextColor = System.Drawing.Color.Maroon
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.BackColor = System.Drawing.Color.Transparent
        Me.Label14.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label14.ForeColor = System.Drawing.Color.Black
        Me.Label14.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label14.Location = New System.Drawing.Point(344, 170)
        Me.Label14.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label14.Name = "Label14"
        Me.Label14.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label14.Size = New System.Drawing.Size(34, 15)
        Me.Label14.TabIndex = 115
        Me.Label14.Text = "Max:"
        Me.Label14.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'rbRegexAfter
        '
        Me.rbRegexAfter.AutoSize = True
        Me.rbRegexAfter.BackColor = System.Drawing.Color.Transparent
        Me.rbRegexAfter.Checked = True
        Me.rbRegexAfter.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rbRegexAfter.Location = New System.Drawing.Point(306, 42)
        Me.rbRegexAfter.Name = "rbRegexAfter"
        Me.rbRegexAfter.Size = New System.Drawing.Size(58, 20)
        Me.rbRegexAfter.TabIndex = 118
        Me.rbRegexAfter.TabStop = True
        Me.rbRegexAfter.Text = "After"
        Me.rbRegexAfter.UseVisualStyleBackColor = False
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.BackColor = System.Drawing.Color.Transparent
        Me.Label15.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label15.ForeColor = System.Drawing.Color.Black
        Me.Label15.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label15.Location = New System.Drawing.Point(344, 141)
        Me.Label15.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label15.Name = "Label15"
        Me.Label15.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label15.Size = New System.Drawing.Size(30, 15)
        Me.Label15.TabIndex = 114
        Me.Label15.Text = "Min:"
        Me.Label15.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'numRegexMax
        '
        Me.numRegexMax.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numRegexMax.Location = New System.Drawing.Point(290, 164)
        Me.numRegexMax.Maximum = New Decimal(New Integer() {50, 0, 0, 0})
        Me.numRegexMax.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numRegexMax.Name = "numRegexMax"
        Me.numRegexMax.Size = New System.Drawing.Size(48, 25)
        Me.numRegexMax.TabIndex = 113
        Me.numRegexMax.Value = New Decimal(New Integer() {10, 0, 0, 0})
        '
        'rbRegexBefore
        '
        Me.rbRegexBefore.AutoSize = True
        Me.rbRegexBefore.BackColor = System.Drawing.Color.Transparent
        Me.rbRegexBefore.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rbRegexBefore.Location = New System.Drawing.Point(231, 42)
        Me.rbRegexBefore.Name = "rbRegexBefore"
        Me.rbRegexBefore.Size = New System.Drawing.Size(72, 20)
        Me.rbRegexBefore.TabIndex = 117
        Me.rbRegexBefore.Text = "Before"
        Me.rbRegexBefore.UseVisualStyleBackColor = False
        '
        'NumRegexMin
        '
        Me.NumRegexMin.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NumRegexMin.Location = New System.Drawing.Point(290, 136)
        Me.NumRegexMin.Maximum = New Decimal(New Integer() {20, 0, 0, 0})
        Me.NumRegexMin.Name = "NumRegexMin"
        Me.NumRegexMin.Size = New System.Drawing.Size(48, 25)
        Me.NumRegexMin.TabIndex = 112
        Me.NumRegexMin.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'btnRegexBetween
        '
        Me.btnRegexBetween.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnRegexBetween.BackColor = System.Drawing.Color.Transparent
        Me.btnRegexBetween.ColorTable = DevComponents.DotNetBar.eButtonColor.Flat
        Me.btnRegexBetween.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRegexBetween.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btnRegexBetween.Location = New System.Drawing.Point(231, 141)
        Me.btnRegexBetween.Name = "btnRegexBetween"
        Me.btnRegexBetween.Size = New System.Drawing.Size(57, 49)
        Me.btnRegexBetween.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btnRegexBetween.Symbol = ChrW(&HF012)
        Me.btnRegexBetween.SymbolColor = System.Drawing.Color.Maroon
        Me.btnRegexBetween.SymbolSize = 24.0!
        Me.btnRegexBetween.TabIndex = 111
        Me.btnRegexBetween.Text = "Between{}"
        Me.btnRegexBetween.TextColor = System.Drawing.Color.Maroon
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.BackColor = System.Drawing.Color.Transparent
        Me.Label16.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label16.ForeColor = System.Drawing.Color.DarkBlue
        Me.Label16.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label16.Location = New System.Drawing.Point(5, 47)
        Me.Label16.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label16.Name = "Label16"
        Me.Label16.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label16.Size = New System.Drawing.Size(196, 16)
        Me.Label16.TabIndex = 102
        Me.Label16.Text = "Location of Extraction Results"
        Me.Label16.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'btnRegexUnl
        '
        Me.btnRegexUnl.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnRegexUnl.BackColor = System.Drawing.Color.Transparent
        Me.btnRegexUnl.ColorTable = DevComponents.DotNetBar.eButtonColor.Flat
        Me.btnRegexUnl.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRegexUnl.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btnRegexUnl.Location = New System.Drawing.Point(89, 141)
        Me.btnRegexUnl.Name = "btnRegexUnl"
        Me.btnRegexUnl.Size = New System.Drawing.Size(59, 49)
        Me.btnRegexUnl.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btnRegexUnl.Symbol = ChrW(&HF1E9)
        Me.btnRegexUnl.SymbolColor = System.Drawing.Color.Maroon
        Me.btnRegexUnl.SymbolSize = 24.0!
        Me.btnRegexUnl.TabIndex = 110
        Me.btnRegexUnl.Text = "Unlimited"
        Me.btnRegexUnl.TextColor = System.Drawing.Color.Maroon
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.BackColor = System.Drawing.Color.Transparent
        Me.Label17.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label17.ForeColor = System.Drawing.Color.DarkBlue
        Me.Label17.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label17.Location = New System.Drawing.Point(4, 98)
        Me.Label17.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label17.Name = "Label17"
        Me.Label17.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label17.Size = New System.Drawing.Size(80, 16)
        Me.Label17.TabIndex = 108
        Me.Label17.Text = "Characters:"
        Me.Label17.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.BackColor = System.Drawing.Color.Transparent
        Me.Label18.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label18.ForeColor = System.Drawing.Color.DarkBlue
        Me.Label18.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label18.Location = New System.Drawing.Point(5, 153)
        Me.Label18.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label18.Name = "Label18"
        Me.Label18.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label18.Size = New System.Drawing.Size(79, 16)
        Me.Label18.TabIndex = 109
        Me.Label18.Text = "Repititions:"
        Me.Label18.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'btnRegexNumbers
        '
        Me.btnRegexNumbers.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnRegexNumbers.BackColor = System.Drawing.Color.Transparent
        Me.btnRegexNumbers.ColorTable = DevComponents.DotNetBar.eButtonColor.Flat
        Me.btnRegexNumbers.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRegexNumbers.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btnRegexNumbers.Location = New System.Drawing.Point(146, 82)
        Me.btnRegexNumbers.Name = "btnRegexNumbers"
        Me.btnRegexNumbers.Size = New System.Drawing.Size(44, 49)
        Me.btnRegexNumbers.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btnRegexNumbers.Symbol = ChrW(&HF162)
        Me.btnRegexNumbers.SymbolColor = System.Drawing.Color.Maroon
        Me.btnRegexNumbers.SymbolSize = 24.0!
        Me.btnRegexNumbers.TabIndex = 104
        Me.btnRegexNumbers.Text = "[0-9]"
        Me.btnRegexNumbers.TextColor = System.Drawing.Color.Maroon
        '
        'btnRegexChars
        '
        Me.btnRegexChars.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnRegexChars.BackColor = System.Drawing.Color.Transparent
        Me.btnRegexChars.ColorTable = DevComponents.DotNetBar.eButtonColor.Flat
        Me.btnRegexChars.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRegexChars.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btnRegexChars.Location = New System.Drawing.Point(198, 82)
        Me.btnRegexChars.Name = "btnRegexChars"
        Me.btnRegexChars.Size = New System.Drawing.Size(57, 49)
        Me.btnRegexChars.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btnRegexChars.Symbol = ChrW(&HF15D)
        Me.btnRegexChars.SymbolColor = System.Drawing.Color.Maroon
        Me.btnRegexChars.SymbolSize = 24.0!
        Me.btnRegexChars.TabIndex = 105
        Me.btnRegexChars.Text = "[a-zA-Z]"
        Me.btnRegexChars.TextColor = System.Drawing.Color.Maroon
        '
        'ButtonX3
        '
        Me.ButtonX3.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.ButtonX3.BackColor = System.Drawing.Color.Transparent
        Me.ButtonX3.ColorTable = DevComponents.DotNetBar.eButtonColor.Flat
        Me.ButtonX3.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonX3.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.ButtonX3.Location = New System.Drawing.Point(263, 82)
        Me.ButtonX3.Name = "ButtonX3"
        Me.ButtonX3.Size = New System.Drawing.Size(47, 49)
        Me.ButtonX3.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.ButtonX3.Symbol = ChrW(&HF120)
        Me.ButtonX3.SymbolColor = System.Drawing.Color.Maroon
        Me.ButtonX3.SymbolSize = 24.0!
        Me.ButtonX3.TabIndex = 106
        Me.ButtonX3.Text = "Others"
        Me.ButtonX3.TextColor = System.Drawing.Color.Maroon
        '
        'txtRegexOthers
        '
        Me.txtRegexOthers.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRegexOthers.Location = New System.Drawing.Point(317, 93)
        Me.txtRegexOthers.Margin = New System.Windows.Forms.Padding(4)
        Me.txtRegexOthers.Name = "txtRegexOthers"
        Me.txtRegexOthers.Size = New System.Drawing.Size(57, 22)
        Me.txtRegexOthers.TabIndex = 107
        '
        'cmbFieldNameScripts
        '
        Me.cmbFieldNameScripts.DisplayMember = "Text"
        Me.cmbFieldNameScripts.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmbFieldNameScripts.Font = New System.Drawing.Font("Segoe UI", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbFieldNameScripts.ForeColor = System.Drawing.Color.Black
        Me.cmbFieldNameScripts.FormattingEnabled = True
        Me.cmbFieldNameScripts.ItemHeight = 24
        Me.cmbFieldNameScripts.Items.AddRange(New Object() {Me.Clear, Me.cmbBar1, Me.cmbBar2, Me.cmbBar3, Me.ComboItem17, Me.ComboItem18, Me.ComboItem19, Me.ComboItem20})
        Me.cmbFieldNameScripts.Location = New System.Drawing.Point(353, 82)
        Me.cmbFieldNameScripts.Name = "cmbFieldNameScripts"
        Me.cmbFieldNameScripts.Size = New System.Drawing.Size(149, 30)
        Me.cmbFieldNameScripts.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.cmbFieldNameScripts.TabIndex = 81
        Me.cmbFieldNameScripts.Text = "Naming Scripts"
        '
        'Clear
        '
        Me.Clear.Text = "Clear"
        '
        'cmbBar1
        '
        Me.cmbBar1.Text = "1st Barcode"
        '
        'cmbBar2
        '
        Me.cmbBar2.Text = "2nd Barcode"
        '
        'cmbBar3
        '
        Me.cmbBar3.Text = "3rd Barcode"
        '
        'ComboItem17
        '
        Me.ComboItem17.Text = "Date"
        '
        'ComboItem18
        '
        Me.ComboItem18.Text = "Time"
        '
        'ComboItem19
        '
        Me.ComboItem19.Text = "Page"
        '
        'ComboItem20
        '
        Me.ComboItem20.Text = "Split"
        '
        'btnSettingsPasteFileName
        '
        Me.btnSettingsPasteFileName.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnSettingsPasteFileName.BackColor = System.Drawing.Color.Transparent
        Me.btnSettingsPasteFileName.ColorTable = DevComponents.DotNetBar.eButtonColor.Flat
        Me.btnSettingsPasteFileName.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btnSettingsPasteFileName.Location = New System.Drawing.Point(483, 115)
        Me.btnSettingsPasteFileName.Name = "btnSettingsPasteFileName"
        Me.btnSettingsPasteFileName.Size = New System.Drawing.Size(21, 32)
        Me.btnSettingsPasteFileName.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled
        Me.btnSettingsPasteFileName.Symbol = "57894"
        Me.btnSettingsPasteFileName.SymbolColor = System.Drawing.Color.White
        Me.btnSettingsPasteFileName.SymbolSet = DevComponents.DotNetBar.eSymbolSet.Material
        Me.btnSettingsPasteFileName.SymbolSize = 16.0!
        Me.btnSettingsPasteFileName.TabIndex = 82
        Me.btnSettingsPasteFileName.TextColor = System.Drawing.Color.White
        '
        'frmIndexField
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.SteelBlue
        Me.ClientSize = New System.Drawing.Size(675, 567)
        Me.Controls.Add(Me.btnSettingsPasteFileName)
        Me.Controls.Add(Me.cmbFieldNameScripts)
        Me.Controls.Add(Me.ExpandablePanel1)
        Me.Controls.Add(Me.txtRegex)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.ClientSideBar)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.txtDefault)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.combShowUI)
        Me.Controls.Add(Me.combType)
        Me.Controls.Add(Me.txtFieldName)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label1)
        Me.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ForeColor = System.Drawing.Color.Navy
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmIndexField"
        Me.Text = "Index Field Editor"
        Me.ClientSideBar.ResumeLayout(False)
        Me.ClientSideBar.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.GroupDropDownSettings.ResumeLayout(False)
        Me.GroupDropDownSettings.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ExpandablePanel1.ResumeLayout(False)
        Me.ExpandablePanel1.PerformLayout()
        CType(Me.numRegexMax, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumRegexMin, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtFieldName As System.Windows.Forms.TextBox
    Friend WithEvents txtDisplayName As System.Windows.Forms.TextBox
    Friend WithEvents combType As System.Windows.Forms.ComboBox
    Friend WithEvents combShowUI As System.Windows.Forms.ComboBox
    Friend WithEvents combAllowEmpty As System.Windows.Forms.ComboBox
    Friend WithEvents combAllowModify As System.Windows.Forms.ComboBox
    Friend WithEvents txtDefault As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents combControlType As System.Windows.Forms.ComboBox
    Friend WithEvents ClientSideBar As System.Windows.Forms.Panel
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents txtDropDownTableName As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents txtDropDownValueField As System.Windows.Forms.TextBox
    Friend WithEvents txtDropDownTextField As System.Windows.Forms.TextBox
    Friend WithEvents GroupDropDownSettings As System.Windows.Forms.GroupBox
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents cmdCancel As DevComponents.DotNetBar.ButtonX
    Friend WithEvents cmdOK As DevComponents.DotNetBar.ButtonX
    Friend WithEvents txtRegex As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents btnPan As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents ButtonItem1 As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents ButtonItem2 As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents ButtonItem3 As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents ButtonItem4 As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents txtSpecialChars As System.Windows.Forms.TextBox
    Friend WithEvents btnUpperCase As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btnFieldNumerics As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btnLowerCase As DevComponents.DotNetBar.ButtonX
    Friend WithEvents ExpandablePanel1 As DevComponents.DotNetBar.ExpandablePanel
    Friend WithEvents btnRegexOneorMore As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btnRegexAny As DevComponents.DotNetBar.ButtonX
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents rbRegexAfter As System.Windows.Forms.RadioButton
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents numRegexMax As System.Windows.Forms.NumericUpDown
    Friend WithEvents rbRegexBefore As System.Windows.Forms.RadioButton
    Friend WithEvents NumRegexMin As System.Windows.Forms.NumericUpDown
    Friend WithEvents btnRegexBetween As DevComponents.DotNetBar.ButtonX
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents btnRegexUnl As DevComponents.DotNetBar.ButtonX
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents btnRegexNumbers As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btnRegexChars As DevComponents.DotNetBar.ButtonX
    Friend WithEvents ButtonX3 As DevComponents.DotNetBar.ButtonX
    Friend WithEvents txtRegexOthers As System.Windows.Forms.TextBox
    Friend WithEvents cmbFieldNameScripts As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents Clear As DevComponents.Editors.ComboItem
    Friend WithEvents cmbBar1 As DevComponents.Editors.ComboItem
    Friend WithEvents cmbBar2 As DevComponents.Editors.ComboItem
    Friend WithEvents cmbBar3 As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem17 As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem18 As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem19 As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem20 As DevComponents.Editors.ComboItem
    Friend WithEvents btnSettingsPasteFileName As DevComponents.DotNetBar.ButtonX
End Class
