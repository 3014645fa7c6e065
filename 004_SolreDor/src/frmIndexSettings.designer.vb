<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmIndexSettings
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmIndexSettings))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblTitle = New System.Windows.Forms.Label
        Me.cmdCancel = New DevComponents.DotNetBar.ButtonX
        Me.cmdSave = New DevComponents.DotNetBar.ButtonX
        Me.btnIndexAdd = New DevComponents.DotNetBar.ButtonX
        Me.btnIndexEdit = New DevComponents.DotNetBar.ButtonX
        Me.btnIndexDelete = New DevComponents.DotNetBar.ButtonX
        Me.btnIndexUp = New DevComponents.DotNetBar.ButtonX
        Me.btnIndexDown = New DevComponents.DotNetBar.ButtonX
        Me.GdViewerZones = New GdPicture14.GdViewer
        Me.lblFieldName = New System.Windows.Forms.Label
        Me.lblFieldTitle = New System.Windows.Forms.Label
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog
        Me.lvfields = New DevComponents.DotNetBar.Controls.ListViewEx
        Me.exPanelROIOCR = New DevComponents.DotNetBar.ExpandablePanel
        Me.rtbROIOCR = New DevComponents.DotNetBar.Controls.RichTextBoxEx
        Me.ribbonBar5 = New DevComponents.DotNetBar.RibbonBar
        Me.btnIndexingFitWidth = New DevComponents.DotNetBar.ButtonItem
        Me.btnIndexZoomIn = New DevComponents.DotNetBar.ButtonItem
        Me.btnIndexZoomOut = New DevComponents.DotNetBar.ButtonItem
        Me.btnIndexZoomWindow = New DevComponents.DotNetBar.ButtonItem
        Me.btnIndexTurn = New DevComponents.DotNetBar.ButtonItem
        Me.btnIndexPan = New DevComponents.DotNetBar.ButtonItem
        Me.RibbonIO = New DevComponents.DotNetBar.RibbonBar
        Me.btnClearZones2 = New DevComponents.DotNetBar.ButtonItem
        Me.btnLoadSampleFile2 = New DevComponents.DotNetBar.ButtonItem
        Me.exPanelROIOCR.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.BackColor = System.Drawing.Color.Transparent
        Me.lblTitle.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.ForeColor = System.Drawing.Color.Orange
        Me.lblTitle.Location = New System.Drawing.Point(26, 30)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(94, 18)
        Me.lblTitle.TabIndex = 13
        Me.lblTitle.Text = "Index Fields" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'cmdCancel
        '
        Me.cmdCancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.cmdCancel.BackColor = System.Drawing.Color.Transparent
        Me.cmdCancel.ColorTable = CType(0, DevComponents.DotNetBar.eButtonColor)
        Me.cmdCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.Location = New System.Drawing.Point(694, 11)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Shape = New DevComponents.DotNetBar.RoundRectangleShapeDescriptor(2)
        Me.cmdCancel.Size = New System.Drawing.Size(116, 49)
        Me.cmdCancel.Symbol = Global.Microsoft.VisualBasic.ChrW(&HF011)
        Me.cmdCancel.SymbolSize = 32.0!
        Me.cmdCancel.TabIndex = 24
        Me.cmdCancel.Text = "Close"
        Me.cmdCancel.TextColor = System.Drawing.Color.White
        '
        'cmdSave
        '
        Me.cmdSave.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.cmdSave.BackColor = System.Drawing.Color.Transparent
        Me.cmdSave.ColorTable = CType(0, DevComponents.DotNetBar.eButtonColor)
        Me.cmdSave.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdSave.Location = New System.Drawing.Point(572, 11)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Shape = New DevComponents.DotNetBar.RoundRectangleShapeDescriptor(2)
        Me.cmdSave.Size = New System.Drawing.Size(116, 49)
        Me.cmdSave.Symbol = Global.Microsoft.VisualBasic.ChrW(&HF019)
        Me.cmdSave.SymbolSize = 32.0!
        Me.cmdSave.TabIndex = 23
        Me.cmdSave.Text = "Save"
        Me.cmdSave.TextColor = System.Drawing.Color.White
        '
        'btnIndexAdd
        '
        Me.btnIndexAdd.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnIndexAdd.BackColor = System.Drawing.Color.Transparent
        Me.btnIndexAdd.ColorTable = CType(0, DevComponents.DotNetBar.eButtonColor)
        Me.btnIndexAdd.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnIndexAdd.Location = New System.Drawing.Point(249, 11)
        Me.btnIndexAdd.Margin = New System.Windows.Forms.Padding(2)
        Me.btnIndexAdd.Name = "btnIndexAdd"
        Me.btnIndexAdd.Shape = New DevComponents.DotNetBar.RoundRectangleShapeDescriptor(2)
        Me.btnIndexAdd.Size = New System.Drawing.Size(87, 49)
        Me.btnIndexAdd.Symbol = Global.Microsoft.VisualBasic.ChrW(&HF067)
        Me.btnIndexAdd.SymbolSize = 32.0!
        Me.btnIndexAdd.TabIndex = 27
        Me.btnIndexAdd.Text = "Add"
        Me.btnIndexAdd.TextColor = System.Drawing.Color.White
        '
        'btnIndexEdit
        '
        Me.btnIndexEdit.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnIndexEdit.BackColor = System.Drawing.Color.Transparent
        Me.btnIndexEdit.ColorTable = CType(0, DevComponents.DotNetBar.eButtonColor)
        Me.btnIndexEdit.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnIndexEdit.Location = New System.Drawing.Point(351, 11)
        Me.btnIndexEdit.Margin = New System.Windows.Forms.Padding(2)
        Me.btnIndexEdit.Name = "btnIndexEdit"
        Me.btnIndexEdit.Shape = New DevComponents.DotNetBar.RoundRectangleShapeDescriptor(2)
        Me.btnIndexEdit.Size = New System.Drawing.Size(87, 49)
        Me.btnIndexEdit.Symbol = Global.Microsoft.VisualBasic.ChrW(&HF044)
        Me.btnIndexEdit.SymbolSize = 32.0!
        Me.btnIndexEdit.TabIndex = 28
        Me.btnIndexEdit.Text = "Edit"
        Me.btnIndexEdit.TextColor = System.Drawing.Color.White
        '
        'btnIndexDelete
        '
        Me.btnIndexDelete.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnIndexDelete.BackColor = System.Drawing.Color.Transparent
        Me.btnIndexDelete.ColorTable = CType(0, DevComponents.DotNetBar.eButtonColor)
        Me.btnIndexDelete.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnIndexDelete.Location = New System.Drawing.Point(456, 11)
        Me.btnIndexDelete.Margin = New System.Windows.Forms.Padding(2)
        Me.btnIndexDelete.Name = "btnIndexDelete"
        Me.btnIndexDelete.Shape = New DevComponents.DotNetBar.RoundRectangleShapeDescriptor(2)
        Me.btnIndexDelete.Size = New System.Drawing.Size(111, 49)
        Me.btnIndexDelete.Symbol = Global.Microsoft.VisualBasic.ChrW(&HF00D)
        Me.btnIndexDelete.SymbolSize = 32.0!
        Me.btnIndexDelete.TabIndex = 29
        Me.btnIndexDelete.Text = "Delete"
        Me.btnIndexDelete.TextColor = System.Drawing.Color.White
        '
        'btnIndexUp
        '
        Me.btnIndexUp.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnIndexUp.BackColor = System.Drawing.Color.Transparent
        Me.btnIndexUp.ColorTable = CType(0, DevComponents.DotNetBar.eButtonColor)
        Me.btnIndexUp.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnIndexUp.Location = New System.Drawing.Point(870, 91)
        Me.btnIndexUp.Margin = New System.Windows.Forms.Padding(2)
        Me.btnIndexUp.Name = "btnIndexUp"
        Me.btnIndexUp.Shape = New DevComponents.DotNetBar.RoundRectangleShapeDescriptor(2)
        Me.btnIndexUp.Size = New System.Drawing.Size(46, 36)
        Me.btnIndexUp.Symbol = Global.Microsoft.VisualBasic.ChrW(&HF062)
        Me.btnIndexUp.SymbolSize = 32.0!
        Me.btnIndexUp.TabIndex = 30
        Me.btnIndexUp.TextColor = System.Drawing.Color.White
        '
        'btnIndexDown
        '
        Me.btnIndexDown.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnIndexDown.BackColor = System.Drawing.Color.Transparent
        Me.btnIndexDown.ColorTable = CType(0, DevComponents.DotNetBar.eButtonColor)
        Me.btnIndexDown.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnIndexDown.Location = New System.Drawing.Point(870, 169)
        Me.btnIndexDown.Margin = New System.Windows.Forms.Padding(2)
        Me.btnIndexDown.Name = "btnIndexDown"
        Me.btnIndexDown.Shape = New DevComponents.DotNetBar.RoundRectangleShapeDescriptor(2)
        Me.btnIndexDown.Size = New System.Drawing.Size(46, 36)
        Me.btnIndexDown.Symbol = Global.Microsoft.VisualBasic.ChrW(&HF063)
        Me.btnIndexDown.SymbolSize = 32.0!
        Me.btnIndexDown.TabIndex = 31
        Me.btnIndexDown.TextColor = System.Drawing.Color.White
        '
        'GdViewerZones
        '
        Me.GdViewerZones.AllowDrop = True
        Me.GdViewerZones.AllowDropFile = False
        Me.GdViewerZones.AnimateGIF = False
        Me.GdViewerZones.AnnotationDropShadow = False
        Me.GdViewerZones.AnnotationResizeRotateHandlesColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.GdViewerZones.AnnotationResizeRotateHandlesScale = 1.0!
        Me.GdViewerZones.AnnotationSelectionLineColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.GdViewerZones.AutoScrollMargin = New System.Drawing.Size(0, 0)
        Me.GdViewerZones.AutoScrollMinSize = New System.Drawing.Size(0, 0)
        Me.GdViewerZones.BackColor = System.Drawing.Color.FromArgb(CType(CType(37, Byte), Integer), CType(CType(100, Byte), Integer), CType(CType(145, Byte), Integer))
        Me.GdViewerZones.BackgroundImage = Nothing
        Me.GdViewerZones.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.GdViewerZones.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.GdViewerZones.ContinuousViewMode = True
        Me.GdViewerZones.Cursor = System.Windows.Forms.Cursors.Hand
        Me.GdViewerZones.DisplayQuality = CType(4, GdPicture14.DisplayQuality)
        Me.GdViewerZones.DisplayQualityAuto = False
        Me.GdViewerZones.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.GdViewerZones.DocumentAlignment = CType(6, GdPicture14.ViewerDocumentAlignment)
        Me.GdViewerZones.DocumentPosition = CType(2, GdPicture14.ViewerDocumentPosition)
        Me.GdViewerZones.DrawPageBorders = True
        Me.GdViewerZones.EnableDeferredPainting = True
        Me.GdViewerZones.EnabledProgressBar = True
        Me.GdViewerZones.EnableICM = False
        Me.GdViewerZones.EnableMenu = True
        Me.GdViewerZones.EnableMouseWheel = True
        Me.GdViewerZones.EnableTextSelection = True
        Me.GdViewerZones.ForceScrollBars = False
        Me.GdViewerZones.ForceTemporaryMode = False
        Me.GdViewerZones.ForeColor = System.Drawing.Color.Black
        Me.GdViewerZones.Gamma = 1.0!
        Me.GdViewerZones.HQAnnotationRendering = True
        Me.GdViewerZones.IgnoreDocumentResolution = False
        Me.GdViewerZones.KeepDocumentPosition = False
        Me.GdViewerZones.Location = New System.Drawing.Point(0, 325)
        Me.GdViewerZones.LockViewer = False
        Me.GdViewerZones.MagnifierHeight = 90
        Me.GdViewerZones.MagnifierWidth = 160
        Me.GdViewerZones.MagnifierZoomX = 2.0!
        Me.GdViewerZones.MagnifierZoomY = 2.0!
        Me.GdViewerZones.MouseButtonForMouseMode = CType(1, GdPicture14.MouseButton)
        Me.GdViewerZones.MouseMode = GdPicture14.ViewerMouseMode.MouseModePan
        Me.GdViewerZones.MouseWheelMode = CType(0, GdPicture14.ViewerMouseWheelMode)
        Me.GdViewerZones.Name = "GdViewerZones"
        Me.GdViewerZones.PageBordersColor = System.Drawing.Color.Black
        Me.GdViewerZones.PageBordersPenSize = 1
        Me.GdViewerZones.PageDisplayMode = CType(0, GdPicture14.PageDisplayMode)
        Me.GdViewerZones.PdfDisplayFormField = True
        Me.GdViewerZones.PdfEnableFileLinks = True
        Me.GdViewerZones.PdfEnableLinks = True
        Me.GdViewerZones.PdfIncreaseTextContrast = False
        Me.GdViewerZones.PdfShowDialogForPassword = True
        Me.GdViewerZones.PdfShowOpenFileDialogForDecryption = True
        Me.GdViewerZones.PdfVerifyDigitalCertificates = False
        Me.GdViewerZones.RectBorderColor = System.Drawing.Color.Black
        Me.GdViewerZones.RectBorderSize = 1
        Me.GdViewerZones.RectIsEditable = True
        Me.GdViewerZones.RegionsAreEditable = True
        Me.GdViewerZones.RenderGdPictureAnnots = True
        Me.GdViewerZones.ScrollBars = False
        Me.GdViewerZones.ScrollLargeChange = CType(50, Short)
        Me.GdViewerZones.ScrollSmallChange = CType(1, Short)
        Me.GdViewerZones.SilentMode = False
        Me.GdViewerZones.Size = New System.Drawing.Size(957, 363)
        Me.GdViewerZones.TabIndex = 86
        Me.GdViewerZones.ViewRotation = System.Drawing.RotateFlipType.RotateNoneFlipNone
        Me.GdViewerZones.Zoom = 0.001
        Me.GdViewerZones.ZoomCenterAtMousePosition = False
        Me.GdViewerZones.ZoomMode = CType(2, GdPicture14.ViewerZoomMode)
        Me.GdViewerZones.ZoomStep = 25
        '
        'lblFieldName
        '
        Me.lblFieldName.AutoSize = True
        Me.lblFieldName.BackColor = System.Drawing.Color.Transparent
        Me.lblFieldName.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFieldName.ForeColor = System.Drawing.Color.LightSteelBlue
        Me.lblFieldName.Location = New System.Drawing.Point(223, 261)
        Me.lblFieldName.Name = "lblFieldName"
        Me.lblFieldName.Size = New System.Drawing.Size(44, 17)
        Me.lblFieldName.TabIndex = 89
        Me.lblFieldName.Text = "Name" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.lblFieldName.Visible = False
        '
        'lblFieldTitle
        '
        Me.lblFieldTitle.AutoSize = True
        Me.lblFieldTitle.BackColor = System.Drawing.Color.Transparent
        Me.lblFieldTitle.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFieldTitle.ForeColor = System.Drawing.Color.Orange
        Me.lblFieldTitle.Location = New System.Drawing.Point(26, 260)
        Me.lblFieldTitle.Name = "lblFieldTitle"
        Me.lblFieldTitle.Size = New System.Drawing.Size(149, 18)
        Me.lblFieldTitle.TabIndex = 90
        Me.lblFieldTitle.Text = "Field Name: <none>" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'lvfields
        '
        Me.lvfields.Border.Class = "ListViewBorder"
        Me.lvfields.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lvfields.DisabledBackColor = System.Drawing.Color.Empty
        Me.lvfields.Location = New System.Drawing.Point(12, 66)
        Me.lvfields.Name = "lvfields"
        Me.lvfields.Size = New System.Drawing.Size(841, 157)
        Me.lvfields.TabIndex = 91
        Me.lvfields.UseCompatibleStateImageBehavior = False
        Me.lvfields.View = System.Windows.Forms.View.Details
        '
        'exPanelROIOCR
        '
        Me.exPanelROIOCR.CanvasColor = System.Drawing.SystemColors.Control
        Me.exPanelROIOCR.ColorSchemeStyle = CType(9, DevComponents.DotNetBar.eDotNetBarStyle)
        Me.exPanelROIOCR.Controls.Add(Me.rtbROIOCR)
        Me.exPanelROIOCR.DisabledBackColor = System.Drawing.Color.Empty
        Me.exPanelROIOCR.Expanded = False
        Me.exPanelROIOCR.ExpandedBounds = New System.Drawing.Rectangle(0, 293, 346, 282)
        Me.exPanelROIOCR.ExpandOnTitleClick = True
        Me.exPanelROIOCR.HideControlsWhenCollapsed = True
        Me.exPanelROIOCR.Location = New System.Drawing.Point(0, 293)
        Me.exPanelROIOCR.Name = "exPanelROIOCR"
        Me.exPanelROIOCR.Size = New System.Drawing.Size(346, 26)
        Me.exPanelROIOCR.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.exPanelROIOCR.Style.BackColor1.ColorSchemePart = CType(51, DevComponents.DotNetBar.eColorSchemePart)
        Me.exPanelROIOCR.Style.BackColor2.ColorSchemePart = CType(52, DevComponents.DotNetBar.eColorSchemePart)
        Me.exPanelROIOCR.Style.Border = CType(1, DevComponents.DotNetBar.eBorderType)
        Me.exPanelROIOCR.Style.BorderColor.ColorSchemePart = CType(8, DevComponents.DotNetBar.eColorSchemePart)
        Me.exPanelROIOCR.Style.ForeColor.ColorSchemePart = CType(40, DevComponents.DotNetBar.eColorSchemePart)
        Me.exPanelROIOCR.Style.GradientAngle = 90
        Me.exPanelROIOCR.TabIndex = 126
        Me.exPanelROIOCR.TitleStyle.Alignment = System.Drawing.StringAlignment.Center
        Me.exPanelROIOCR.TitleStyle.BackColor1.ColorSchemePart = CType(51, DevComponents.DotNetBar.eColorSchemePart)
        Me.exPanelROIOCR.TitleStyle.BackColor2.ColorSchemePart = CType(52, DevComponents.DotNetBar.eColorSchemePart)
        Me.exPanelROIOCR.TitleStyle.Border = CType(7, DevComponents.DotNetBar.eBorderType)
        Me.exPanelROIOCR.TitleStyle.BorderColor.ColorSchemePart = CType(53, DevComponents.DotNetBar.eColorSchemePart)
        Me.exPanelROIOCR.TitleStyle.ForeColor.ColorSchemePart = CType(54, DevComponents.DotNetBar.eColorSchemePart)
        Me.exPanelROIOCR.TitleStyle.GradientAngle = 90
        Me.exPanelROIOCR.TitleText = "Show Extracted Text "
        Me.exPanelROIOCR.Visible = False
        '
        'rtbROIOCR
        '
        '
        '
        '
        Me.rtbROIOCR.BackgroundStyle.Class = "RichTextBoxBorder"
        Me.rtbROIOCR.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.rtbROIOCR.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtbROIOCR.Location = New System.Drawing.Point(0, 26)
        Me.rtbROIOCR.Name = "rtbROIOCR"
        Me.rtbROIOCR.Rtf = "{\rtf1\ansi\deff0\nouicompat{\fonttbl{\f0\fnil\fcharset0 Microsoft Sans Serif;}}" & _
            Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "{\*\generator Riched20 10.0.17134}\viewkind4\uc1 " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "\pard\f0\fs17\lang1033 RichT" & _
            "extBoxEx1\par" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "}" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.rtbROIOCR.Size = New System.Drawing.Size(346, 0)
        Me.rtbROIOCR.TabIndex = 4
        Me.rtbROIOCR.Text = "RichTextBoxEx1"
        '
        'ribbonBar5
        '
        Me.ribbonBar5.AutoOverflowEnabled = False
        Me.ribbonBar5.BackColor = System.Drawing.Color.FromArgb(CType(CType(37, Byte), Integer), CType(CType(100, Byte), Integer), CType(CType(145, Byte), Integer))
        Me.ribbonBar5.BackgroundHoverEnabled = False
        Me.ribbonBar5.BackgroundMouseOverStyle.BackColor = System.Drawing.Color.FromArgb(CType(CType(37, Byte), Integer), CType(CType(100, Byte), Integer), CType(CType(145, Byte), Integer))
        Me.ribbonBar5.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ribbonBar5.BackgroundStyle.BackColor = System.Drawing.Color.FromArgb(CType(CType(37, Byte), Integer), CType(CType(100, Byte), Integer), CType(CType(145, Byte), Integer))
        Me.ribbonBar5.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ribbonBar5.ContainerControlProcessDialogKey = True
        Me.ribbonBar5.DragDropSupport = True
        Me.ribbonBar5.FadeEffect = False
        Me.ribbonBar5.ForeColor = System.Drawing.Color.White
        Me.ribbonBar5.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnIndexingFitWidth, Me.btnIndexZoomIn, Me.btnIndexZoomOut, Me.btnIndexZoomWindow, Me.btnIndexTurn, Me.btnIndexPan})
        Me.ribbonBar5.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.ribbonBar5.Location = New System.Drawing.Point(546, 248)
        Me.ribbonBar5.Name = "ribbonBar5"
        Me.ribbonBar5.Size = New System.Drawing.Size(307, 71)
        Me.ribbonBar5.Style = CType(4, DevComponents.DotNetBar.eDotNetBarStyle)
        Me.ribbonBar5.TabIndex = 130
        Me.ribbonBar5.TabStop = False
        Me.ribbonBar5.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ribbonBar5.TitleStyle.TextAlignment = CType(1, DevComponents.DotNetBar.eStyleTextAlignment)
        Me.ribbonBar5.TitleStyle.TextColor = System.Drawing.Color.White
        Me.ribbonBar5.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ribbonBar5.TitleVisible = False
        '
        'btnIndexingFitWidth
        '
        Me.btnIndexingFitWidth.ForeColor = System.Drawing.Color.White
        Me.btnIndexingFitWidth.Image = CType(resources.GetObject("btnIndexingFitWidth.Image"), System.Drawing.Image)
        Me.btnIndexingFitWidth.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btnIndexingFitWidth.Name = "btnIndexingFitWidth"
        Me.btnIndexingFitWidth.RibbonWordWrap = False
        Me.btnIndexingFitWidth.Symbol = "57788"
        Me.btnIndexingFitWidth.SymbolColor = System.Drawing.Color.White
        Me.btnIndexingFitWidth.SymbolSet = DevComponents.DotNetBar.eSymbolSet.Material
        Me.btnIndexingFitWidth.SymbolSize = 30.0!
        Me.btnIndexingFitWidth.Text = "Extents"
        Me.btnIndexingFitWidth.Tooltip = "Fit the full extents of the documents"
        '
        'btnIndexZoomIn
        '
        Me.btnIndexZoomIn.ButtonStyle = CType(2, DevComponents.DotNetBar.eButtonStyle)
        Me.btnIndexZoomIn.ForeColor = System.Drawing.Color.White
        Me.btnIndexZoomIn.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btnIndexZoomIn.Name = "btnIndexZoomIn"
        Me.btnIndexZoomIn.Symbol = Global.Microsoft.VisualBasic.ChrW(&HF00E)
        Me.btnIndexZoomIn.SymbolColor = System.Drawing.Color.White
        Me.btnIndexZoomIn.SymbolSize = 30.0!
        Me.btnIndexZoomIn.Text = "In"
        Me.btnIndexZoomIn.Tooltip = "Zoom in by 50%"
        '
        'btnIndexZoomOut
        '
        Me.btnIndexZoomOut.ButtonStyle = CType(2, DevComponents.DotNetBar.eButtonStyle)
        Me.btnIndexZoomOut.ForeColor = System.Drawing.Color.White
        Me.btnIndexZoomOut.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btnIndexZoomOut.Name = "btnIndexZoomOut"
        Me.btnIndexZoomOut.Symbol = Global.Microsoft.VisualBasic.ChrW(&HF010)
        Me.btnIndexZoomOut.SymbolColor = System.Drawing.Color.White
        Me.btnIndexZoomOut.SymbolSize = 30.0!
        Me.btnIndexZoomOut.Text = "Out"
        Me.btnIndexZoomOut.Tooltip = "Zoom out by 50%"
        '
        'btnIndexZoomWindow
        '
        Me.btnIndexZoomWindow.ButtonStyle = CType(2, DevComponents.DotNetBar.eButtonStyle)
        Me.btnIndexZoomWindow.ForeColor = System.Drawing.Color.White
        Me.btnIndexZoomWindow.Image = CType(resources.GetObject("btnIndexZoomWindow.Image"), System.Drawing.Image)
        Me.btnIndexZoomWindow.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btnIndexZoomWindow.Name = "btnIndexZoomWindow"
        Me.btnIndexZoomWindow.Symbol = "59541"
        Me.btnIndexZoomWindow.SymbolColor = System.Drawing.Color.White
        Me.btnIndexZoomWindow.SymbolSet = DevComponents.DotNetBar.eSymbolSet.Material
        Me.btnIndexZoomWindow.SymbolSize = 30.0!
        Me.btnIndexZoomWindow.Text = "Window"
        Me.btnIndexZoomWindow.Tooltip = "Zoom to a designated Window"
        '
        'btnIndexTurn
        '
        Me.btnIndexTurn.ButtonStyle = CType(2, DevComponents.DotNetBar.eButtonStyle)
        Me.btnIndexTurn.ForeColor = System.Drawing.Color.White
        Me.btnIndexTurn.Image = CType(resources.GetObject("btnIndexTurn.Image"), System.Drawing.Image)
        Me.btnIndexTurn.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btnIndexTurn.Name = "btnIndexTurn"
        Me.btnIndexTurn.Symbol = Global.Microsoft.VisualBasic.ChrW(&HF01E)
        Me.btnIndexTurn.SymbolColor = System.Drawing.Color.White
        Me.btnIndexTurn.SymbolSize = 30.0!
        Me.btnIndexTurn.Text = "Rotate"
        Me.btnIndexTurn.Tooltip = "Rotate Clockwise"
        '
        'btnIndexPan
        '
        Me.btnIndexPan.ForeColor = System.Drawing.Color.White
        Me.btnIndexPan.Image = CType(resources.GetObject("btnIndexPan.Image"), System.Drawing.Image)
        Me.btnIndexPan.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btnIndexPan.Name = "btnIndexPan"
        Me.btnIndexPan.Symbol = "59551"
        Me.btnIndexPan.SymbolColor = System.Drawing.Color.White
        Me.btnIndexPan.SymbolSet = DevComponents.DotNetBar.eSymbolSet.Material
        Me.btnIndexPan.SymbolSize = 30.0!
        Me.btnIndexPan.Text = "Pan"
        Me.btnIndexPan.Tooltip = "Scroll on mouse moves"
        '
        'RibbonIO
        '
        Me.RibbonIO.AutoOverflowEnabled = False
        Me.RibbonIO.BackgroundHoverEnabled = False
        Me.RibbonIO.BackgroundMouseOverStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RibbonIO.BackgroundStyle.BackColor = System.Drawing.Color.FromArgb(CType(CType(37, Byte), Integer), CType(CType(100, Byte), Integer), CType(CType(145, Byte), Integer))
        Me.RibbonIO.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RibbonIO.ContainerControlProcessDialogKey = True
        Me.RibbonIO.DragDropSupport = True
        Me.RibbonIO.FadeEffect = False
        Me.RibbonIO.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnClearZones2, Me.btnLoadSampleFile2})
        Me.RibbonIO.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.RibbonIO.Location = New System.Drawing.Point(351, 248)
        Me.RibbonIO.Name = "RibbonIO"
        Me.RibbonIO.Size = New System.Drawing.Size(153, 71)
        Me.RibbonIO.Style = CType(4, DevComponents.DotNetBar.eDotNetBarStyle)
        Me.RibbonIO.TabIndex = 131
        Me.RibbonIO.TabStop = False
        Me.RibbonIO.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RibbonIO.TitleStyle.TextAlignment = CType(1, DevComponents.DotNetBar.eStyleTextAlignment)
        Me.RibbonIO.TitleStyle.TextColor = System.Drawing.Color.White
        Me.RibbonIO.TitleStyleMouseOver.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.RibbonIO.TitleVisible = False
        '
        'btnClearZones2
        '
        Me.btnClearZones2.ButtonStyle = CType(2, DevComponents.DotNetBar.eButtonStyle)
        Me.btnClearZones2.ForeColor = System.Drawing.Color.White
        Me.btnClearZones2.Image = CType(resources.GetObject("btnClearZones2.Image"), System.Drawing.Image)
        Me.btnClearZones2.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btnClearZones2.Name = "btnClearZones2"
        Me.btnClearZones2.RibbonWordWrap = False
        Me.btnClearZones2.Symbol = "58420"
        Me.btnClearZones2.SymbolColor = System.Drawing.Color.White
        Me.btnClearZones2.SymbolSet = DevComponents.DotNetBar.eSymbolSet.Material
        Me.btnClearZones2.SymbolSize = 30.0!
        Me.btnClearZones2.Text = "Clear Zones"
        Me.btnClearZones2.Tooltip = "Clear the input Fields"
        '
        'btnLoadSampleFile2
        '
        Me.btnLoadSampleFile2.ButtonStyle = CType(2, DevComponents.DotNetBar.eButtonStyle)
        Me.btnLoadSampleFile2.ForeColor = System.Drawing.Color.White
        Me.btnLoadSampleFile2.Image = CType(resources.GetObject("btnLoadSampleFile2.Image"), System.Drawing.Image)
        Me.btnLoadSampleFile2.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top
        Me.btnLoadSampleFile2.Name = "btnLoadSampleFile2"
        Me.btnLoadSampleFile2.RibbonWordWrap = False
        Me.btnLoadSampleFile2.Symbol = Global.Microsoft.VisualBasic.ChrW(&HF019)
        Me.btnLoadSampleFile2.SymbolColor = System.Drawing.Color.White
        Me.btnLoadSampleFile2.SymbolSize = 30.0!
        Me.btnLoadSampleFile2.Text = "Load Sample" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "File"
        Me.btnLoadSampleFile2.Tooltip = "OCR Field Capture"
        '
        'frmIndexSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(37, Byte), Integer), CType(CType(100, Byte), Integer), CType(CType(145, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(957, 688)
        Me.Controls.Add(Me.RibbonIO)
        Me.Controls.Add(Me.lblFieldName)
        Me.Controls.Add(Me.ribbonBar5)
        Me.Controls.Add(Me.exPanelROIOCR)
        Me.Controls.Add(Me.GdViewerZones)
        Me.Controls.Add(Me.lvfields)
        Me.Controls.Add(Me.lblFieldTitle)
        Me.Controls.Add(Me.btnIndexDown)
        Me.Controls.Add(Me.btnIndexUp)
        Me.Controls.Add(Me.btnIndexDelete)
        Me.Controls.Add(Me.btnIndexEdit)
        Me.Controls.Add(Me.btnIndexAdd)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdSave)
        Me.Controls.Add(Me.lblTitle)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmIndexSettings"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Index Field Settings"
        Me.exPanelROIOCR.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents cmdCancel As DevComponents.DotNetBar.ButtonX
    Friend WithEvents cmdSave As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btnIndexAdd As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btnIndexEdit As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btnIndexDelete As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btnIndexUp As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btnIndexDown As DevComponents.DotNetBar.ButtonX
    Friend WithEvents GdViewerZones As GdPicture14.GdViewer
    Friend WithEvents lblFieldName As System.Windows.Forms.Label
    Friend WithEvents lblFieldTitle As System.Windows.Forms.Label
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents lvfields As DevComponents.DotNetBar.Controls.ListViewEx
    Friend WithEvents exPanelROIOCR As DevComponents.DotNetBar.ExpandablePanel
    Friend WithEvents rtbROIOCR As DevComponents.DotNetBar.Controls.RichTextBoxEx
    Friend WithEvents ribbonBar5 As DevComponents.DotNetBar.RibbonBar
    Friend WithEvents btnIndexingFitWidth As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnIndexZoomIn As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnIndexZoomOut As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnIndexZoomWindow As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnIndexTurn As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnIndexPan As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents RibbonIO As DevComponents.DotNetBar.RibbonBar
    Friend WithEvents btnClearZones2 As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnLoadSampleFile2 As DevComponents.DotNetBar.ButtonItem
End Class
