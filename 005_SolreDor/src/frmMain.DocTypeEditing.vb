' Loads a sample document into the mining viewer, applies the profile's image enhancements and
' previews its barcode and OCR-zone results. The profile-editing controls around that preview are
' handled here as well. The browse and edit handlers both leave the displayed first page in the
' shared mvarrenderpage handle. Rotation, the barcode read, the zone overlay and the
' enhance-preview copy all read that handle afterwards, so each release-then-recreate pair has to
' stay in order. Paste helpers append placeholder tokens such as %bar1 or %date to the file-name
' and folder-name templates. Zone buttons switch the viewer into area selection and set
' myTextControl, and Escape returns both viewers to default mouse mode.
Imports GdPicture14
Imports System.IO
Imports Newtonsoft.Json
Imports nsoftware.CloudStorage
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Windows.Forms
Imports System.Drawing
Imports DevComponents.DotNetBar
Imports DevComponents.AdvTree
Imports SolreDor.ModuleComm
Imports DevComponents.DotNetBar.Rendering

Partial Public Class frmMain

    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Opens one sample file and rebuilds the preview from it. Images are loaded through GdPicture
    ''' imaging, and the profile's enhancements are applied to every frame. PDFs are loaded into
    ''' GDcurrentPDF, and only page 1 is rasterised at IRSession.RenderDPI. Both paths then show
    ''' page 1, optionally auto-rotate it, copy it for the enhance viewer, and run the barcode and
    ''' zone previews the mining profile enables. Any exception resets the cursor and shows its
    ''' message.
    ''' </summary>
    Private Sub btnDocTypeBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowseForSample.Click

        ' Filled by GDOCRGetAnchorZone on the anchor path and used later when the anchor box is
        ' drawn.
        Dim intAnchorWidth As Integer
        Dim intAnchorHeight As Integer
        Dim intPagecount As Integer
        ' Receive the confidence and status reported by the anchor OCR call.
        Dim intOCRConfidence As Integer
        Dim intOCRStatus As Integer

        Try


            ' Unique temp name for the TIFF handed to the barcode reader; it is deleted straight
            ' after reading.
            Dim strFile As String = Temp_Path() & Guid.NewGuid.ToString & ".tif"

            Using OFD As New System.Windows.Forms.OpenFileDialog
                OFD.Filter = "pdf files | *.pdf"
                ' The filter in effect accepts PDF plus PNG, JPG/JPEG and TIF/TIFF, which are
                ' exactly the extensions the Select Case below handles.
                OFD.Filter = IRSession.ProductName & " Picture Import (pdf, tif, jpg, png)|*.pdf; *.png; *.jpg; *.jpeg;*.tif; *.tiff"

                OFD.Multiselect = False
                ' Previous barcode results are cleared up front, so stale values never stay beside
                ' a newly chosen file.
                txtBarcodeConfidence.Text = ""
                txtBarcodeExtraction.Text = ""
                txtBarcodeType.Text = ""

                If OFD.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then

                    ' The edit handler sets this same tag from a profile's stored sample path.
                    btnBrowseForSample.Tag = OFD.FileName
                    Dim filejustnow As String = OFD.FileName

                    CurrentDoc.FileName = filejustnow

                    ' GdPicture images are native handles held until released, so the old render
                    ' page is freed before a new one is assigned.
                    _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)
                    intCurrentPage = 1

                    lblSampleFile.Text = Path.GetFileName(filejustnow)
                    ' Uppercased so the Case labels match any casing, e.g. "scan.Tif" gives
                    ' ".TIF".
                    Dim imagetype As String = Path.GetExtension(filejustnow).ToUpper

                    Select Case imagetype
                        Case ".JPG", ".JPEG", ".PNG", ".TIF", ".TIFF"

                            CurrentDoc.isPDF = False

                            ' Frees the previously loaded document image before its handle is
                            ' replaced.
                            _gdPictureImaging.ReleaseGdPictureImage(CurrentDoc.GDImageID)
                            CurrentDoc.GDImageID = _gdPictureImaging.CreateGdPictureImageFromFile(filejustnow)

                            intPagecount = _gdPictureImaging.GetPageCount(CurrentDoc.GDImageID)

                            CurrentDoc.Pagecount = intPagecount

                            ' Enhancement modifies each frame of a multipage TIFF in place;
                            ' GdPicture page numbers are 1-based, hence 1 To intPagecount.
                            For intPage As Integer = 1 To intPagecount
                                _gdPictureImaging.SelectPage(CurrentDoc.GDImageID, intPage)

                                If DocTypeProps.enhanceProps.PerformAdaptiveBinarization Then


                                    ' Sensitivity is stored as a percentage and passed as a
                                    ' fraction; "/" yields a Double, so 35 becomes 0.35.
                                    _gdPictureImaging.ConvertTo1BppSauvola(CurrentDoc.GDImageID, DocTypeProps.enhanceProps.AdvSensitivity / 100, DocTypeProps.enhanceProps.AdvThreshold, DocTypeProps.enhanceProps.AdvSmoothKernel)

                                End If

                                'Page Thresholding
                                If DocTypeProps.enhanceProps.RemoveSpeckles Then


                                    _gdPictureImaging.FxBitonalDespeckleAdvanced(CurrentDoc.GDImageID, 0, DocTypeProps.enhanceProps.DespeckleStrength)

                                End If


                                If DocTypeProps.enhanceProps.StraightenPage Then
                                    _gdPictureImaging.AutoDeskew(CurrentDoc.GDImageID)
                                End If

                                If DocTypeProps.enhanceProps.AutoCrop Then
                                    ' Black borders are cropped before white ones, so both a dark
                                    ' frame and the margin inside it are trimmed.
                                    _gdPictureImaging.CropBlackBorders(CurrentDoc.GDImageID, 75, 1)
                                    _gdPictureImaging.CropWhiteBorders(CurrentDoc.GDImageID, 99, 1)
                                End If

                            Next intPage

                            ' The loop leaves the image on its last frame. Reselecting page 1
                            ' before cloning gives the render handle a standalone copy of the
                            ' enhanced first page.
                            _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)
                            _gdPictureImaging.SelectPage(CurrentDoc.GDImageID, 1)
                            mvarrenderpage = _gdPictureImaging.CreateClonedGdPictureImage(CurrentDoc.GDImageID)

                            Dim intWidth As Integer = _gdPictureImaging.GetWidth(mvarrenderpage)
                            Dim intHeight As Integer = _gdPictureImaging.GetHeight(mvarrenderpage)
                            Dim intHorizontalDPI As Integer = CInt(_gdPictureImaging.GetHorizontalResolution(mvarrenderpage))
                            Dim intVerticalDPI As Integer = CInt(_gdPictureImaging.GetVerticalResolution(mvarrenderpage))

                            ' A field-1 zone location starting with "aocr" (any case) anchors the
                            ' field to a word found by OCR. The word comes from GetAnchorString,
                            ' and its position is then located on page 1.
                            If MiningProps.Fields(1).zoneLocation.ToLower.StartsWith("aocr") Then

                                MiningProps.HasAnchorString = True
                                MiningProps.AnchorString = GetAnchorString(MiningProps.Fields(1).zoneLocation)
                                popupNotification("OCRing for Zone Anchor Word")

                                ' Whitelist that limits anchor recognition to letters, digits and
                                ' a few punctuation marks.
                                Dim strCharacters As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789()-',"
                                ' The anchor rectangle is set before the OCR call that follows.
                                IRServices.GDSetOCRROI(MiningProps.AnchorROI.X, MiningProps.AnchorROI.Y, MiningProps.AnchorROI.Width, MiningProps.AnchorROI.Height)
                                Dim strAnchorText As String = IRServices.GDOcrClipboard("", mvarrenderpage, intOCRConfidence, intOCRStatus, strCharacters)
                                ' Anchor left and top are written straight into MiningProps; width
                                ' and height come back in locals for drawing the anchor box later.
                                IRServices.GDOCRGetAnchorZone(MiningProps.AnchorLeft, MiningProps.AnchorTop, intAnchorWidth, intAnchorHeight)

                            End If

                            Dim strPDFFile As String = Temp_Path() & Path.GetFileNameWithoutExtension(filejustnow) & ".pdf"

                            ' The wait cursor is reset at the end of the Using block or in the
                            ' Catch.
                            Me.Cursor = Cursors.WaitCursor
                            _gdPictureImaging.SelectPage(mvarrenderpage, 1)
                            _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)
                            ' The render page is rebuilt once more from the enhanced document
                            ' image after the anchor pass.
                            mvarrenderpage = _gdPictureImaging.CreateClonedGdPictureImage(CurrentDoc.GDImageID)

                        Case ".PDF"

                            ' The PDF path applies no enhancement, and only the first page is
                            ' rasterised below.
                            GDcurrentPDF.LoadFromFile(OFD.FileName, False)

                            GDcurrentPDF.SelectPage(1)
                            ' Centimetre units with a top-left origin set the coordinate
                            ' convention for later PDF measurements.
                            GDcurrentPDF.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitCentimeter)
                            GDcurrentPDF.SetOrigin(PdfOrigin.PdfOriginTopLeft)

                            intPagecount = GDcurrentPDF.GetPageCount
                            CurrentDoc.Pagecount = intPagecount
                            CurrentDoc.isPDF = True

                            _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)

                            mvarrenderpage = GDcurrentPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True)

                    End Select


                    ' Both branches meet here with page 1 in mvarrenderpage.
                    gdviewerminingOverview.DisplayFromGdPictureImage(mvarrenderpage)
                    intCurrentPage = 1

                    ' Orientation is detected by OCR on a full-size clone of the render page, held
                    ' in _document, and the render page itself is then turned upright.
                    If DocTypeProps.enhanceProps.AutoRotate Then

                        Dim dblAngle As Integer = 0
                        Dim imgWidth As Integer
                        Dim imgHeight As Integer

                        _gdPictureOcr.SetROI(0, 0, 0, 0)
                        SetOcrParameters("ABCDEFGHIJKLMNOPQRSTUVWXYZ1234567890.")
                        imgWidth = _gdPictureImaging.GetWidth(mvarrenderpage)
                        imgHeight = _gdPictureImaging.GetHeight(mvarrenderpage)
                        _document.ImageId = _gdPictureImaging.CreateClonedGdPictureImageArea(mvarrenderpage, 0, 0, imgWidth, imgHeight)
                        _gdPictureOcr.SetImage(_document.ImageId)

                        If _gdPictureOcr.GetStat = GdPictureStatus.OK Then

                            ' The detected angle is in degrees; 0 or any other value outside
                            ' 90/180/270 leaves the page unrotated.
                            dblAngle = _gdPictureOcr.GetOrientation()

                        End If

                        ' Each rotation undoes the detected one. A page detected at 90 gets
                        ' Rotate270FlipNone (270 clockwise, i.e. 90 counter-clockwise), and one
                        ' detected at 270 gets 90 clockwise.
                        If dblAngle = 90 Then
                            _gdPictureImaging.Rotate(mvarrenderpage, System.Drawing.RotateFlipType.Rotate270FlipNone)
                            ' intCurrentPage is 1 at this point, so the message always names page
                            ' 1.
                            popupNotification("   Rotated page " & intCurrentPage.ToString & " 90 degrees")
                        ElseIf dblAngle = 180 Then
                            _gdPictureImaging.Rotate(mvarrenderpage, System.Drawing.RotateFlipType.Rotate180FlipNone)
                            popupNotification("   Rotated page " & intCurrentPage.ToString & " 180 degrees")
                        ElseIf dblAngle = 270 Then
                            _gdPictureImaging.Rotate(mvarrenderpage, System.Drawing.RotateFlipType.Rotate90FlipNone)
                            popupNotification("   Rotated Page " & intCurrentPage.ToString & " 270 degrees")
                        End If

                        ' The OCR result is discarded and _document closed once the angle is
                        ' known.
                        _document.DiscardOcrResult()
                        _document.Close()

                    End If

                    gdviewerminingOverview.DisplayPage(1)
                    gdviewerminingOverview.SetZoomWidthViewer()
                    gdviewerminingOverview.SetVScrollBarPosition(0)
                    ' The enhance "before" viewer gets its own copy of the possibly rotated page,
                    ' independent of mvarrenderpage.
                    _gdPictureImaging.ReleaseGdPictureImage(m_thresholdedimage)

                    m_thresholdedimage = _gdPictureImaging.CreateClonedGdPictureImage(mvarrenderpage)
                    GdViewerEnhanceBefore.DisplayFromGdPictureImage(m_thresholdedimage)
                    GdViewerEnhanceBefore.DisplayPage(1)
                    GdViewerEnhanceBefore.SetZoomWidthViewer()
                    GdViewerEnhanceBefore.SetVScrollBarPosition(0)

                    tsLabelIndexProfile.Visible = True
                    WriteLog(" x:" & ("" & _gdPictureImaging.GetWidth(mvarrenderpage).ToString) & "Y:" & _gdPictureImaging.GetHeight(mvarrenderpage).ToString, 3)
                    ' Status text reports the render page's resolution and bit depth.
                    tsLabelIndexProfile.Text = "Resolution: " & _gdPictureImaging.GetHorizontalResolution(mvarrenderpage) & " dpi. x " & _gdPictureImaging.GetVerticalResolution(mvarrenderpage) & " dpi. bit depth: " & _gdPictureImaging.GetBitDepth(mvarrenderpage) & " bpp."

                    ' Next is enabled only for multipage files. The page button then reads e.g.
                    ' "1of3" for a three-page TIFF.
                    If intPagecount > 1 Then
                        btnDocTypeNext.Enabled = True
                    End If

                    btnDocTypePage.Text = "1of" & intPagecount.ToString
                    btnDocTypePage.Refresh()

                    If MiningProps.BarcodeMining Then

                        ' The barcode reader works from a file, so the render page is written to
                        ' the temp TIFF, read as page 1 of 1 and then deleted.
                        _gdPictureImaging.SaveAsTIFF(mvarrenderpage, strFile, TiffCompression.TiffCompressionAUTO)
                        ' Processing settings for the profile's DocumentType are reloaded before
                        ' the read, and the settings UI is refreshed from them.
                        DocTypeProps = LoadProcessingSettings(MiningProps.DocumentType)
                        LoadProcessingSettingsUI()

                        ' Slot 1 is emptied first, so a read that finds nothing shows blank fields
                        ' instead of an earlier result.
                        IRServices.PageConfidence(1) = ""
                        IRServices.PageBarcodeValue(1) = ""
                        IRServices.PageBarcodeType(1) = ""

                        IRServices.ReadBarcodes(strFile, 1, 1)
                        File.Delete(strFile)
                        txtBarcodeConfidence.Text = IRServices.PageConfidence(1)
                        txtBarcodeExtraction.Text = IRServices.PageBarcodeValue(1)
                        txtBarcodeType.Text = IRServices.PageBarcodeType(1)
                        displayBarcodeRegionsinViewerFromGDImage(mvarrenderpage, IRServices.PageBarcodePositions(1), IRServices.PageConfidence(1), gdviewerminingOverview)
                    End If

                    ' Zones for page 1 are overlaid. When an anchor exists, its box is added in
                    ' red using the size found during the anchor OCR.
                    If MiningProps.TextMining Then
                        SetOCRProperties()
                        LoadOCRZones(MiningProps, 1)
                        If MiningProps.HasAnchorString Then
                            gdviewerminingOverview.AddRegion(MiningProps.AnchorString, MiningProps.AnchorLeft, MiningProps.AnchorTop, intAnchorWidth, intAnchorHeight, ForegroundMixMode.ForegroundMixModeMergePen, Color.Red)
                        End If
                    End If

                End If

                Me.Cursor = Cursors.Default
            End Using

        Catch ex As Exception
            ' The cursor is reset here too, because the wait cursor may already be set when an
            ' imaging call throws.
            Me.Cursor = Cursors.Default
            popupWarning(ex.Message)

        End Try

    End Sub


    ''' <summary>
    ''' Appends the token for the chosen entry; entry 0 clears the template and appends nothing.
    ''' </summary>
    Private Sub btnDocTypeNamePaste_Click(sender As Object, e As EventArgs) Handles btnDocTypeNamePaste.Click

        txtDocTypeFileName.Text += UpdateDocTypeName(cmbDocTypeFileName.SelectedIndex)

    End Sub

    ''' <summary>
    ''' Maps a combo index to a file-name token; indices outside 1 to 14 return "". Case 0 clears
    ''' the text box as a side effect, so the paste handler's += then adds "" to an already empty
    ''' field.
    ''' </summary>
    Private Function UpdateDocTypeName(intSelectedIndex As Integer) As String

        Try

            Dim strAdd As String = ""

            Select Case intSelectedIndex

                Case 0

                    txtDocTypeFileName.Text = ""

                Case 1

                    strAdd = "%bar1"
                Case 2

                    strAdd = "%bar2"

                Case 3

                    strAdd = "%bar3"
                Case 4

                    strAdd = "%zone1"
                Case 5

                    strAdd = "%zone2"

                Case 6

                    strAdd = "%zone3"

                Case 7

                    strAdd = "%zone4"
                Case 8

                    strAdd = "%zone5"

                Case 9

                    strAdd = "%date"

                ' Only the file-name list has %time, %page and %split, so from index 10 on the two
                ' combos map different tokens.
                Case 10
                    strAdd = "%time"

                Case 11
                    strAdd = "%page"

                Case 12
                    strAdd = "%split"

                Case 13
                    strAdd = "%month"

                Case 14

                    strAdd = "%year"

            End Select

            Return strAdd
        Catch ex As Exception

            ' Any error yields an empty token, so the caller's append does nothing.
            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Folder-template counterpart of the file-name paste.
    ''' </summary>
    Private Sub btnDocTypeFolderNamePaste_Click(sender As Object, e As EventArgs) Handles btnDocTypeFolderNamePaste.Click

        txtDocTypeFolderName.Text += UpdateDocTypeFolderName(cmbDocTypeFolderName.SelectedIndex)


    End Sub

    ''' <summary>
    ''' Folder-name mapping for indices 0 to 11. Index 10 gives %month here but %time in the
    ''' file-name list, so the two mappings cannot be swapped.
    ''' </summary>
    Private Function UpdateDocTypeFolderName(intSelectedIndex As Integer) As String

        Try

            Dim strAdd As String = ""

            Select Case intSelectedIndex

                Case 0

                    txtDocTypeFolderName.Text = ""

                Case 1

                    strAdd = "%bar1"

                Case 2

                    strAdd = "%bar2"

                Case 3

                    strAdd = "%bar3"

                Case 4

                    strAdd = "%zone1"

                Case 5

                    strAdd = "%zone2"

                Case 6

                    strAdd = "%zone3"

                Case 7

                    strAdd = "%zone4"

                Case 8

                    strAdd = "%zone5"

                Case 9

                    strAdd = "%date"

                Case 10

                    strAdd = "%month"

                Case 11

                    strAdd = "%year"

            End Select

            Return strAdd

        Catch ex As Exception

            Return ""

        End Try

    End Function

    ''' <summary>
    ''' Arms rectangle selection in the mining viewer and makes txtSimpleField1 the current target
    ''' in myTextControl; the other field buttons differ only in the text box.
    ''' </summary>
    Private Sub btnSetField1Zone_Click(sender As Object, e As EventArgs) Handles btnSetField1Zone.Click

        gdviewerminingOverview.MouseMode = ViewerMouseMode.ViewerMouseModeAreaSelection
        myTextControl = txtSimpleField1

    End Sub


    Private Sub btnSetField2Zone_Click(sender As Object, e As EventArgs) Handles btnSetField2Zone.Click

        gdviewerminingOverview.MouseMode = ViewerMouseMode.ViewerMouseModeAreaSelection
        myTextControl = txtSimpleField2

    End Sub

    Private Sub btnSetField3Zone_Click(sender As Object, e As EventArgs) Handles btnSetField3Zone.Click

        gdviewerminingOverview.MouseMode = ViewerMouseMode.ViewerMouseModeAreaSelection
        myTextControl = txtSimpleField3

    End Sub

    Private Sub btnSetField4Zone_Click(sender As Object, e As EventArgs) Handles btnSetField4Zone.Click

        gdviewerminingOverview.MouseMode = ViewerMouseMode.ViewerMouseModeAreaSelection
        myTextControl = txtSimpleField4

    End Sub

    Private Sub btnSetField5Zone_Click(sender As Object, e As EventArgs) Handles btnSetField5Zone.Click

        gdviewerminingOverview.MouseMode = ViewerMouseMode.ViewerMouseModeAreaSelection
        myTextControl = txtSimpleField5

    End Sub

    ''' <summary>
    ''' Blocked for freemium sessions. Otherwise it needs a selected node and an OK confirmation,
    ''' then deletes the profile by its node text and reloads the tree.
    ''' </summary>
    Private Sub btnDocTypeDelete_Click(sender As Object, e As EventArgs) Handles btnDocTypeDelete.Click

        If IRSession.isFreemium Then

            popupFreemium("This feature is only available with licensed versions of " & Application.ProductName)

            Return
        End If

        If AdvTreeDocTypes.SelectedNodes.Count = 0 Then

            popupNotification("Please select a document profile.")
            Return

        End If

        Dim result As DialogResult = MessageBox.Show("Are you sure you want to delete " & AdvTreeDocTypes.SelectedNode.Text & "?", "Delete Profile", MessageBoxButtons.OKCancel)

        If result = DialogResult.OK Then

            If Not IsNothing(AdvTreeDocTypes.SelectedNode) Then

                DBDeleteProfileSetting(AdvTreeDocTypes.SelectedNode.Text)

                reloadCurrentDBDocTypes()

            End If

        ElseIf result = DialogResult.Cancel Then


        End If

    End Sub


    Private Sub btnMiningZoomExtents_Click(sender As Object, e As EventArgs) Handles btnMiningZoomExtents.Click

        gdviewerminingOverview.SetZoomWidthViewer()

    End Sub

    Private Sub btnMiningZoomIn_Click(sender As Object, e As EventArgs) Handles btnMiningZoomIn.Click

        gdviewerminingOverview.ZoomIN()

    End Sub

    Private Sub btnMiningZoomOut_Click(sender As Object, e As EventArgs) Handles btnMiningZoomOut.Click

        gdviewerminingOverview.ZoomOUT()

    End Sub

    ''' <summary>
    ''' Rotates only the viewer's display by 90 degrees clockwise; the image handles are not
    ''' changed.
    ''' </summary>
    Private Sub btnMiningRotate_Click(sender As Object, e As EventArgs) Handles btnMiningRotate.Click

        gdviewerminingOverview.RotateView(System.Drawing.RotateFlipType.Rotate90FlipNone)

    End Sub


    ''' <summary>
    ''' The chosen destination goes into both the text box and MiningProps at once.
    ''' </summary>
    Private Sub btnBrowseFolder_Click(sender As Object, e As EventArgs) Handles btnBrowseFolder.Click

        If FolderBrowserDialog1.ShowDialog = DialogResult.OK Then

            txtDocTypeDestFolder.Text = FolderBrowserDialog1.SelectedPath
            MiningProps.DestinationFolder = txtDocTypeDestFolder.Text

        End If


    End Sub

    Private Sub btnBrowseSourceFolder_Click(sender As Object, e As EventArgs) Handles btnBrowseSourceFolder.Click

        If FolderBrowserDialog1.ShowDialog = DialogResult.OK Then

            txtDocTypeSourceFolder.Text = FolderBrowserDialog1.SelectedPath
            MiningProps.SourceFolder = txtDocTypeSourceFolder.Text

        End If


    End Sub

    ''' <summary>
    ''' Clears zones whenever the button's checked state changes.
    ''' </summary>
    Private Sub btnClearROI_CheckedChanged(sender As Object, e As EventArgs) Handles btnClearROI.CheckedChanged

        CLearZones()
    End Sub


    ''' <summary>
    ''' Index 0 empties the file-name template. Other choices call UpdateDocTypeName but discard its
    ''' token, so the template grows only through the paste button.
    ''' </summary>
    Private Sub cmbDocTypeFileName_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbDocTypeFileName.SelectedIndexChanged

        If sender.SelectedIndex = 0 Then
            txtDocTypeFileName.Text = ""

            Exit Sub
        End If

        UpdateDocTypeName(cmbDocTypeFileName.SelectedIndex)

    End Sub

    ''' <summary>
    ''' Same behaviour as the file-name combo, applied to the folder template.
    ''' </summary>
    Private Sub cmbDocTypeFolderName_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbDocTypeFolderName.SelectedIndexChanged

        If sender.SelectedIndex = 0 Then
            txtDocTypeFolderName.Text = ""

        End If

        If sender.SelectedIndex = 0 Then
            txtDocTypeFolderName.Text = ""

            Exit Sub

        End If

        UpdateDocTypeFolderName(cmbDocTypeFolderName.SelectedIndex)

    End Sub

    ''' <summary>
    ''' Switches the profile-editing controls together: True when editing starts, False when loading
    ''' a profile fails.
    ''' </summary>
    Private Sub enableDocTypeEditing(inMode As Boolean)

        Try

            btnDocTypeSaveProfile.Enabled = inMode

            btnSetField1Zone.Enabled = inMode
            btnSetField2Zone.Enabled = inMode
            btnSetField3Zone.Enabled = inMode

            btnDocTypeFolderNamePaste.Enabled = inMode
            btnDocTypeNamePaste.Enabled = inMode

            cmbDocTypeFileName.Enabled = inMode
            cmbDocTypeFolderName.Enabled = inMode
            txtDocTypeFileName.Enabled = inMode

            txtDocTypeFolderName.Enabled = inMode
            txtDocTypeDestFolder.Enabled = inMode

            btnBrowseFolder.Enabled = inMode
            btnClearROI.Enabled = inMode

        Catch ex As Exception


        End Try

    End Sub

    ''' <summary>
    ''' Opens the selected tree node for editing. A root node (no parent) stops once editing is
    ''' enabled. A node whose DataKeyString contains "doctype" toggles its expansion, loads the
    ''' profile from the database into MiningProps and the UI, and shows its stored sample (node
    ''' Tag) with the barcode and zone previews.
    ''' </summary>
    Private Sub btnDocTypeEdit_Click(sender As Object, e As EventArgs)

        Try

            Dim MyNode As New Node
            ' With no selection, MyNode is Nothing and the Parent check throws into the Catch,
            ' which disables editing again.
            MyNode = AdvTreeDocTypes.SelectedNode

            enableDocTypeEditing(True)

            If IsNothing(MyNode.Parent) Then

                Exit Sub

            End If

            lblProfileName.Text = MyNode.Text

            tsStatusLabel1.Text = "DocType: " & MyNode.Text
            gdviewerminingOverview.Tag = MyNode.TagString

            If AdvTreeDocTypes.SelectedNode.DataKeyString.ToLower.Contains("doctype") Then

                If AdvTreeDocTypes.SelectedNode.Expanded Then
                    AdvTreeDocTypes.SelectedNode.Collapse()
                Else

                    AdvTreeDocTypes.SelectedNode.Expand()

                End If
                CollapseMenuPanel()

                Dim samplefile As String = CStr(MyNode.Tag)
                btnBrowseForSample.Tag = samplefile
                ' The viewer is closed and zones cleared before the new settings load, so overlays
                ' from the previous profile don't carry over.
                gdviewerminingOverview.CloseDocument()
                CLearZones()
                LoadProfileDBSettings(AdvTreeDocTypes.SelectedNode.Text, MiningProps)
                LoadDocTypeUI(MiningProps)

                If File.Exists(samplefile) Then

                    ' Rendering relies on OpenPDFFile having loaded the sample into GDcurrentPDF.
                    OpenPDFFile(samplefile)
                    _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)
                    mvarrenderpage = GDcurrentPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True)

                    ' A non-OK status is reported but does not stop the method; whatever was
                    ' rendered is still displayed.
                    If Not GDcurrentPDF.GetStat = GdPictureStatus.OK Then
                        popupWarning(GDcurrentPDF.GetStat.ToString)
                    End If

                    gdviewerminingOverview.DisplayFromGdPictureImage(mvarrenderpage)
                    gdviewerminingOverview.SetZoomWidthViewer()
                    gdviewerminingOverview.SetVScrollBarPosition(0)

                    If MiningProps.BarcodeMining Then

                        ' Fixed temp name, overwritten on each edit.
                        Dim tempfile As String = Temp_Path() & "samplefile.tif"

                        _gdPictureImaging.SaveAsTIFF(mvarrenderpage, tempfile, TiffCompression.TiffCompressionAUTO)

                        IRServices.ReadBarcodes(tempfile, 1, 1)

                        txtBarcodeConfidence.Text = IRServices.PageConfidence(1)
                        txtBarcodeExtraction.Text = IRServices.PageBarcodeValue(1)
                        txtBarcodeType.Text = IRServices.PageBarcodeType(1)

                    End If

                    If MiningProps.TextMining Then
                        LoadOCRZones(MiningProps, 1)
                    End If

                Else
                    popupNotification("DocType (" & MyNode.Text & ") has no sample document.  Please select one")
                End If

                ' Relabels the save button to show that an existing profile is being updated.
                btnDocTypeSaveProfile.Text = "Update DocType"

                TabControlSettings.SelectedTab = TabSettingsMining

            ElseIf AdvTreeDocTypes.SelectedNode.DataKeyString.ToLower.Contains("document") Then

            End If

        Catch ex As Exception

            enableDocTypeEditing(False)
            popupWarning(ex.Message)

        End Try

    End Sub

    Private Sub btnMiningPan_Click(sender As Object, e As EventArgs) Handles btnMiningPan.Click

        gdviewerminingOverview.MouseMode = ViewerMouseMode.ViewerMouseModePan

    End Sub


    Private Sub btnClearROI_Click(sender As Object, e As EventArgs) Handles btnClearROI.Click

        CLearZones()

    End Sub

    Private Sub btnCheckForUpdates_Click_1(sender As Object, e As EventArgs)

    End Sub

    Private Sub btnIndexClose_Click(sender As Object, e As EventArgs) Handles btnIndexClose.Click

        Try


            ' Releases every GdPicture image in the process, so handles held elsewhere in the
            ' form, such as mvarrenderpage, no longer refer to live images.
            GdPicture14.GdPictureDocumentUtilities.ReleaseAllGdPictureImages()
            GdViewerIndexing.CloseDocument()

        Catch ex As Exception


        End Try

    End Sub

    ''' <summary>
    ''' Escape leaves area selection or pan in both viewers and hides the mouse hint label.
    ''' </summary>
    Private Sub frmMain_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp

        If e.KeyCode = Keys.Escape Then
            gdviewerminingOverview.MouseMode = ViewerMouseMode.ViewerMouseModeDefault
            GdViewerIndexing.MouseMode = ViewerMouseMode.ViewerMouseModeDefault
            lblMouse.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Same Escape handling, attached to the mining viewer's own KeyUp.
    ''' </summary>
    Private Sub gdviewerminingOverview_KeyUp(sender As Object, e As KeyEventArgs) Handles gdviewerminingOverview.KeyUp

        If e.KeyCode = Keys.Escape Then

            gdviewerminingOverview.MouseMode = ViewerMouseMode.ViewerMouseModeDefault
            GdViewerIndexing.MouseMode = ViewerMouseMode.ViewerMouseModeDefault
            lblMouse.Visible = False

        End If

    End Sub

End Class
