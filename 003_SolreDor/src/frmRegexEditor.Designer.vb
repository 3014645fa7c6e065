Imports DevComponents.DotNetBar

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmRegexEditor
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
        Me.txtRegexString = New System.Windows.Forms.TextBox()
        Me.cmdCancel = New DevComponents.DotNetBar.ButtonX()
        Me.cmdOK = New DevComponents.DotNetBar.ButtonX()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtOCRChars = New System.Windows.Forms.TextBox()
        Me.btnAddNumeric = New DevComponents.DotNetBar.ButtonX()
        Me.btnAddUpper = New DevComponents.DotNetBar.ButtonX()
        Me.btnLowerCase = New DevComponents.DotNetBar.ButtonX()
        Me.lblZoneName = New System.Windows.Forms.Label()
        Me.txtZoneDisplayName = New System.Windows.Forms.TextBox()
        CType(Me.numRegexMax, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.NumRegexMin, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnRegexOneorMore
        '
        Me.btnRegexOneorMore.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnRegexOneorMore.BackColor = System.Drawing.Color.Transparent
        Me.btnRegexOneorMore.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueOrb
        Me.btnRegexOneorMore.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRegexOneorMore.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btnRegexOneorMore.Location = New System.Drawing.Point(175, 220)
        Me.btnRegexOneorMore.Name = "btnRegexOneorMore"
        Me.btnRegexOneorMore.Size = New System.Drawing.Size(71, 49)
        Me.btnRegexOneorMore.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.btnRegexOneorMore.Symbol = ChrW(&HF067)
        Me.btnRegexOneorMore.SymbolColor = System.Drawing.Color.White
        Me.btnRegexOneorMore.SymbolSize = 24.0!
        Me.btnRegexOneorMore.TabIndex = 137
        Me.btnRegexOneorMore.Text = "One or More"
        Me.btnRegexOneorMore.TextColor = System.Drawing.Color.White
        '
        'btnRegexAny
        '
        Me.btnRegexAny.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnRegexAny.BackColor = System.Drawing.Color.Transparent
        Me.btnRegexAny.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueOrb
        Me.btnRegexAny.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRegexAny.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btnRegexAny.Location = New System.Drawing.Point(115, 161)
        Me.btnRegexAny.Name = "btnRegexAny"
        Me.btnRegexAny.Size = New System.Drawing.Size(44, 49)
        Me.btnRegexAny.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.btnRegexAny.Symbol = ChrW(&HF069)
        Me.btnRegexAny.SymbolColor = System.Drawing.Color.White
        Me.btnRegexAny.SymbolSize = 24.0!
        Me.btnRegexAny.TabIndex = 136
        Me.btnRegexAny.Text = "Any"
        Me.btnRegexAny.TextColor = System.Drawing.Color.White
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.BackColor = System.Drawing.Color.Transparent
        Me.Label14.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label14.ForeColor = System.Drawing.Color.White
        Me.Label14.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label14.Location = New System.Drawing.Point(365, 249)
        Me.Label14.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label14.Name = "Label14"
        Me.Label14.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label14.Size = New System.Drawing.Size(34, 15)
        Me.Label14.TabIndex = 133
        Me.Label14.Text = "Max:"
        Me.Label14.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'rbRegexAfter
        '
        Me.rbRegexAfter.AutoSize = True
        Me.rbRegexAfter.BackColor = System.Drawing.Color.Transparent
        Me.rbRegexAfter.Checked = True
        Me.rbRegexAfter.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rbRegexAfter.Location = New System.Drawing.Point(327, 121)
        Me.rbRegexAfter.Name = "rbRegexAfter"
        Me.rbRegexAfter.Size = New System.Drawing.Size(58, 20)
        Me.rbRegexAfter.TabIndex = 135
        Me.rbRegexAfter.TabStop = True
        Me.rbRegexAfter.Text = "After"
        Me.rbRegexAfter.UseVisualStyleBackColor = False
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.BackColor = System.Drawing.Color.Transparent
        Me.Label15.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label15.ForeColor = System.Drawing.Color.White
        Me.Label15.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label15.Location = New System.Drawing.Point(365, 220)
        Me.Label15.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label15.Name = "Label15"
        Me.Label15.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label15.Size = New System.Drawing.Size(30, 15)
        Me.Label15.TabIndex = 132
        Me.Label15.Text = "Min:"
        Me.Label15.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'numRegexMax
        '
        Me.numRegexMax.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.numRegexMax.Location = New System.Drawing.Point(311, 243)
        Me.numRegexMax.Maximum = New Decimal(New Integer() {50, 0, 0, 0})
        Me.numRegexMax.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numRegexMax.Name = "numRegexMax"
        Me.numRegexMax.Size = New System.Drawing.Size(48, 25)
        Me.numRegexMax.TabIndex = 131
        Me.numRegexMax.Value = New Decimal(New Integer() {10, 0, 0, 0})
        '
        'rbRegexBefore
        '
        Me.rbRegexBefore.AutoSize = True
        Me.rbRegexBefore.BackColor = System.Drawing.Color.Transparent
        Me.rbRegexBefore.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rbRegexBefore.Location = New System.Drawing.Point(252, 121)
        Me.rbRegexBefore.Name = "rbRegexBefore"
        Me.rbRegexBefore.Size = New System.Drawing.Size(72, 20)
        Me.rbRegexBefore.TabIndex = 134
        Me.rbRegexBefore.Text = "Before"
        Me.rbRegexBefore.UseVisualStyleBackColor = False
        '
        'NumRegexMin
        '
        Me.NumRegexMin.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.NumRegexMin.Location = New System.Drawing.Point(311, 215)
        Me.NumRegexMin.Maximum = New Decimal(New Integer() {20, 0, 0, 0})
        Me.NumRegexMin.Name = "NumRegexMin"
        Me.NumRegexMin.Size = New System.Drawing.Size(48, 25)
        Me.NumRegexMin.TabIndex = 130
        Me.NumRegexMin.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'btnRegexBetween
        '
        Me.btnRegexBetween.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnRegexBetween.BackColor = System.Drawing.Color.Transparent
        Me.btnRegexBetween.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueOrb
        Me.btnRegexBetween.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRegexBetween.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btnRegexBetween.Location = New System.Drawing.Point(252, 220)
        Me.btnRegexBetween.Name = "btnRegexBetween"
        Me.btnRegexBetween.Size = New System.Drawing.Size(57, 49)
        Me.btnRegexBetween.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.btnRegexBetween.Symbol = ChrW(&HF012)
        Me.btnRegexBetween.SymbolColor = System.Drawing.Color.White
        Me.btnRegexBetween.SymbolSize = 24.0!
        Me.btnRegexBetween.TabIndex = 129
        Me.btnRegexBetween.Text = "Between{}"
        Me.btnRegexBetween.TextColor = System.Drawing.Color.White
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.BackColor = System.Drawing.Color.Transparent
        Me.Label16.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label16.ForeColor = System.Drawing.Color.AliceBlue
        Me.Label16.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label16.Location = New System.Drawing.Point(26, 126)
        Me.Label16.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label16.Name = "Label16"
        Me.Label16.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label16.Size = New System.Drawing.Size(196, 16)
        Me.Label16.TabIndex = 121
        Me.Label16.Text = "Location of Extraction Results"
        Me.Label16.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'btnRegexUnl
        '
        Me.btnRegexUnl.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnRegexUnl.BackColor = System.Drawing.Color.Transparent
        Me.btnRegexUnl.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueOrb
        Me.btnRegexUnl.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRegexUnl.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btnRegexUnl.Location = New System.Drawing.Point(110, 220)
        Me.btnRegexUnl.Name = "btnRegexUnl"
        Me.btnRegexUnl.Size = New System.Drawing.Size(59, 49)
        Me.btnRegexUnl.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.btnRegexUnl.Symbol = ChrW(&HF1E9)
        Me.btnRegexUnl.SymbolColor = System.Drawing.Color.White
        Me.btnRegexUnl.SymbolSize = 24.0!
        Me.btnRegexUnl.TabIndex = 128
        Me.btnRegexUnl.Text = "Unlimited"
        Me.btnRegexUnl.TextColor = System.Drawing.Color.White
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.BackColor = System.Drawing.Color.Transparent
        Me.Label17.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label17.ForeColor = System.Drawing.Color.AliceBlue
        Me.Label17.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label17.Location = New System.Drawing.Point(25, 177)
        Me.Label17.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label17.Name = "Label17"
        Me.Label17.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label17.Size = New System.Drawing.Size(80, 16)
        Me.Label17.TabIndex = 126
        Me.Label17.Text = "Characters:"
        Me.Label17.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.BackColor = System.Drawing.Color.Transparent
        Me.Label18.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label18.ForeColor = System.Drawing.Color.AliceBlue
        Me.Label18.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label18.Location = New System.Drawing.Point(26, 232)
        Me.Label18.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label18.Name = "Label18"
        Me.Label18.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label18.Size = New System.Drawing.Size(79, 16)
        Me.Label18.TabIndex = 127
        Me.Label18.Text = "Repititions:"
        Me.Label18.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'btnRegexNumbers
        '
        Me.btnRegexNumbers.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnRegexNumbers.BackColor = System.Drawing.Color.Transparent
        Me.btnRegexNumbers.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueOrb
        Me.btnRegexNumbers.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRegexNumbers.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btnRegexNumbers.Location = New System.Drawing.Point(167, 161)
        Me.btnRegexNumbers.Name = "btnRegexNumbers"
        Me.btnRegexNumbers.Size = New System.Drawing.Size(44, 49)
        Me.btnRegexNumbers.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.btnRegexNumbers.Symbol = ChrW(&HF162)
        Me.btnRegexNumbers.SymbolColor = System.Drawing.Color.White
        Me.btnRegexNumbers.SymbolSize = 24.0!
        Me.btnRegexNumbers.TabIndex = 122
        Me.btnRegexNumbers.Text = "[0-9]"
        Me.btnRegexNumbers.TextColor = System.Drawing.Color.White
        '
        'btnRegexChars
        '
        Me.btnRegexChars.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnRegexChars.BackColor = System.Drawing.Color.Transparent
        Me.btnRegexChars.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueOrb
        Me.btnRegexChars.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRegexChars.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btnRegexChars.Location = New System.Drawing.Point(219, 161)
        Me.btnRegexChars.Name = "btnRegexChars"
        Me.btnRegexChars.Size = New System.Drawing.Size(57, 49)
        Me.btnRegexChars.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.btnRegexChars.Symbol = ChrW(&HF15D)
        Me.btnRegexChars.SymbolColor = System.Drawing.Color.White
        Me.btnRegexChars.SymbolSize = 24.0!
        Me.btnRegexChars.TabIndex = 123
        Me.btnRegexChars.Text = "[a-zA-Z]"
        Me.btnRegexChars.TextColor = System.Drawing.Color.White
        '
        'ButtonX3
        '
        Me.ButtonX3.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.ButtonX3.BackColor = System.Drawing.Color.Transparent
        Me.ButtonX3.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueOrb
        Me.ButtonX3.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ButtonX3.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.ButtonX3.Location = New System.Drawing.Point(284, 161)
        Me.ButtonX3.Name = "ButtonX3"
        Me.ButtonX3.Size = New System.Drawing.Size(47, 49)
        Me.ButtonX3.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.ButtonX3.Symbol = ChrW(&HF120)
        Me.ButtonX3.SymbolColor = System.Drawing.Color.White
        Me.ButtonX3.SymbolSize = 24.0!
        Me.ButtonX3.TabIndex = 124
        Me.ButtonX3.Text = "Others"
        Me.ButtonX3.TextColor = System.Drawing.Color.White
        '
        'txtRegexOthers
        '
        Me.txtRegexOthers.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRegexOthers.Location = New System.Drawing.Point(338, 172)
        Me.txtRegexOthers.Margin = New System.Windows.Forms.Padding(4)
        Me.txtRegexOthers.Name = "txtRegexOthers"
        Me.txtRegexOthers.Size = New System.Drawing.Size(57, 22)
        Me.txtRegexOthers.TabIndex = 125
        '
        'txtRegexString
        '
        Me.txtRegexString.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRegexString.Location = New System.Drawing.Point(46, 82)
        Me.txtRegexString.Margin = New System.Windows.Forms.Padding(4)
        Me.txtRegexString.Name = "txtRegexString"
        Me.txtRegexString.Size = New System.Drawing.Size(434, 22)
        Me.txtRegexString.TabIndex = 138
        '
        'cmdCancel
        '
        Me.cmdCancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.cmdCancel.BackColor = System.Drawing.Color.Transparent
        Me.cmdCancel.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.cmdCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.Location = New System.Drawing.Point(95, 404)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Shape = New DevComponents.DotNetBar.RoundRectangleShapeDescriptor(2)
        Me.cmdCancel.Size = New System.Drawing.Size(116, 44)
        Me.cmdCancel.Symbol = ChrW(&HF00D)
        Me.cmdCancel.SymbolSize = 32.0!
        Me.cmdCancel.TabIndex = 140
        Me.cmdCancel.Text = "Close"
        Me.cmdCancel.TextColor = System.Drawing.Color.White
        '
        'cmdOK
        '
        Me.cmdOK.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.cmdOK.BackColor = System.Drawing.Color.Transparent
        Me.cmdOK.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.cmdOK.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOK.Location = New System.Drawing.Point(264, 404)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Shape = New DevComponents.DotNetBar.RoundRectangleShapeDescriptor(2)
        Me.cmdOK.Size = New System.Drawing.Size(116, 44)
        Me.cmdOK.Symbol = ChrW(&HF019)
        Me.cmdOK.SymbolSize = 32.0!
        Me.cmdOK.TabIndex = 139
        Me.cmdOK.Text = "Save"
        Me.cmdOK.TextColor = System.Drawing.Color.White
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.AliceBlue
        Me.Label1.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label1.Location = New System.Drawing.Point(25, 60)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(90, 16)
        Me.Label1.TabIndex = 141
        Me.Label1.Text = "Regex Script"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.AliceBlue
        Me.Label2.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label2.Location = New System.Drawing.Point(26, 294)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(132, 16)
        Me.Label2.TabIndex = 143
        Me.Label2.Text = "Allowed OCR Chars"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtOCRChars
        '
        Me.txtOCRChars.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtOCRChars.Location = New System.Drawing.Point(47, 316)
        Me.txtOCRChars.Margin = New System.Windows.Forms.Padding(4)
        Me.txtOCRChars.Name = "txtOCRChars"
        Me.txtOCRChars.Size = New System.Drawing.Size(433, 22)
        Me.txtOCRChars.TabIndex = 142
        '
        'btnAddNumeric
        '
        Me.btnAddNumeric.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnAddNumeric.BackColor = System.Drawing.Color.Transparent
        Me.btnAddNumeric.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueOrb
        Me.btnAddNumeric.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnAddNumeric.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btnAddNumeric.Location = New System.Drawing.Point(99, 343)
        Me.btnAddNumeric.Name = "btnAddNumeric"
        Me.btnAddNumeric.Size = New System.Drawing.Size(76, 49)
        Me.btnAddNumeric.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.btnAddNumeric.Symbol = ChrW(&HF162)
        Me.btnAddNumeric.SymbolColor = System.Drawing.Color.White
        Me.btnAddNumeric.SymbolSize = 24.0!
        Me.btnAddNumeric.TabIndex = 144
        Me.btnAddNumeric.Text = "Numeric"
        Me.btnAddNumeric.TextColor = System.Drawing.Color.White
        '
        'btnAddUpper
        '
        Me.btnAddUpper.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnAddUpper.BackColor = System.Drawing.Color.Transparent
        Me.btnAddUpper.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueOrb
        Me.btnAddUpper.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnAddUpper.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btnAddUpper.Location = New System.Drawing.Point(181, 343)
        Me.btnAddUpper.Name = "btnAddUpper"
        Me.btnAddUpper.Size = New System.Drawing.Size(95, 49)
        Me.btnAddUpper.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.btnAddUpper.Symbol = "57427"
        Me.btnAddUpper.SymbolColor = System.Drawing.Color.White
        Me.btnAddUpper.SymbolSet = DevComponents.DotNetBar.eSymbolSet.Material
        Me.btnAddUpper.SymbolSize = 24.0!
        Me.btnAddUpper.TabIndex = 145
        Me.btnAddUpper.Text = "Upper Case"
        Me.btnAddUpper.TextColor = System.Drawing.Color.White
        '
        'btnLowerCase
        '
        Me.btnLowerCase.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnLowerCase.BackColor = System.Drawing.Color.Transparent
        Me.btnLowerCase.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueOrb
        Me.btnLowerCase.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnLowerCase.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btnLowerCase.Location = New System.Drawing.Point(282, 343)
        Me.btnLowerCase.Name = "btnLowerCase"
        Me.btnLowerCase.Size = New System.Drawing.Size(95, 49)
        Me.btnLowerCase.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2010
        Me.btnLowerCase.Symbol = "57414"
        Me.btnLowerCase.SymbolColor = System.Drawing.Color.White
        Me.btnLowerCase.SymbolSet = DevComponents.DotNetBar.eSymbolSet.Material
        Me.btnLowerCase.SymbolSize = 24.0!
        Me.btnLowerCase.TabIndex = 146
        Me.btnLowerCase.Text = "Lower Case"
        Me.btnLowerCase.TextColor = System.Drawing.Color.White
        '
        'lblZoneName
        '
        Me.lblZoneName.AutoSize = True
        Me.lblZoneName.BackColor = System.Drawing.Color.Transparent
        Me.lblZoneName.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblZoneName.ForeColor = System.Drawing.Color.AliceBlue
        Me.lblZoneName.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblZoneName.Location = New System.Drawing.Point(26, 23)
        Me.lblZoneName.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblZoneName.Name = "lblZoneName"
        Me.lblZoneName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblZoneName.Size = New System.Drawing.Size(130, 16)
        Me.lblZoneName.TabIndex = 148
        Me.lblZoneName.Text = "Zone Display Name"
        Me.lblZoneName.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtZoneDisplayName
        '
        Me.txtZoneDisplayName.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtZoneDisplayName.Location = New System.Drawing.Point(164, 21)
        Me.txtZoneDisplayName.Margin = New System.Windows.Forms.Padding(4)
        Me.txtZoneDisplayName.Name = "txtZoneDisplayName"
        Me.txtZoneDisplayName.Size = New System.Drawing.Size(160, 22)
        Me.txtZoneDisplayName.TabIndex = 147
        '
        'frmRegexEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.SteelBlue
        Me.ClientSize = New System.Drawing.Size(505, 454)
        Me.Controls.Add(Me.lblZoneName)
        Me.Controls.Add(Me.txtZoneDisplayName)
        Me.Controls.Add(Me.btnLowerCase)
        Me.Controls.Add(Me.btnAddUpper)
        Me.Controls.Add(Me.btnAddNumeric)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtOCRChars)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.txtRegexString)
        Me.Controls.Add(Me.btnRegexOneorMore)
        Me.Controls.Add(Me.btnRegexAny)
        Me.Controls.Add(Me.Label14)
        Me.Controls.Add(Me.rbRegexAfter)
        Me.Controls.Add(Me.Label15)
        Me.Controls.Add(Me.numRegexMax)
        Me.Controls.Add(Me.rbRegexBefore)
        Me.Controls.Add(Me.NumRegexMin)
        Me.Controls.Add(Me.btnRegexBetween)
        Me.Controls.Add(Me.Label16)
        Me.Controls.Add(Me.btnRegexUnl)
        Me.Controls.Add(Me.Label17)
        Me.Controls.Add(Me.Label18)
        Me.Controls.Add(Me.btnRegexNumbers)
        Me.Controls.Add(Me.btnRegexChars)
        Me.Controls.Add(Me.ButtonX3)
        Me.Controls.Add(Me.txtRegexOthers)
        Me.Name = "frmRegexEditor"
        Me.Text = "Regular Expression Editor"
        CType(Me.numRegexMax, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.NumRegexMin, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnRegexOneorMore As ButtonX
    Friend WithEvents btnRegexAny As ButtonX
    Friend WithEvents Label14 As Label
    Friend WithEvents rbRegexAfter As RadioButton
    Friend WithEvents Label15 As Label
    Friend WithEvents numRegexMax As NumericUpDown
    Friend WithEvents rbRegexBefore As RadioButton
    Friend WithEvents NumRegexMin As NumericUpDown
    Friend WithEvents btnRegexBetween As ButtonX
    Friend WithEvents Label16 As Label
    Friend WithEvents btnRegexUnl As ButtonX
    Friend WithEvents Label17 As Label
    Friend WithEvents Label18 As Label
    Friend WithEvents btnRegexNumbers As ButtonX
    Friend WithEvents btnRegexChars As ButtonX
    Friend WithEvents ButtonX3 As ButtonX
    Friend WithEvents txtRegexOthers As TextBox
    Friend WithEvents txtRegexString As TextBox
    Friend WithEvents cmdCancel As ButtonX
    Friend WithEvents cmdOK As ButtonX
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents txtOCRChars As TextBox
    Friend WithEvents btnAddNumeric As ButtonX
    Friend WithEvents btnAddUpper As ButtonX
    Friend WithEvents btnLowerCase As ButtonX
    Friend WithEvents lblZoneName As Label
    Friend WithEvents txtZoneDisplayName As TextBox
End Class
