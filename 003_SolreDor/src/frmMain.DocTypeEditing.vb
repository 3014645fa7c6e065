' Lets the user pick a sample file for a document-type profile, clean it up, and preview barcode
' and zone OCR results on it in the mining overview viewer. An image sample is loaded into
' CurrentDoc.GDImageID and enhanced page by page. A PDF sample is opened in GDcurrentPDF and its
' first page is rendered. Either way, the page that is shown and read ends up in mvarrenderpage,
' and a clone of it in m_thresholdedimage feeds the before-enhancement viewer. Each of these
' handles is released before it is reassigned. Profile editing loads database settings into
' MiningProps and reruns the same previews on the stored sample.
Imports System.IO
Imports DevComponents.AdvTree
Imports GdPicture14
Imports SolreDor.EldaDorLib

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' GdPicture image ID of the page shown in gdviewerminingOverview and used for the barcode,
    ''' anchor and orientation OCR in this file; every reassignment here first releases the previous
    ''' ID.
    ''' </summary>
    Dim mvarrenderpage As Integer
    ''' <summary>
    ''' ID of a separate clone of mvarrenderpage shown in GdViewerEnhanceBefore, so replacing or
    ''' releasing mvarrenderpage never frees the image that viewer displays.
    ''' </summary>
    Private m_thresholdedimage As Integer
    ''' <summary>
    ''' Field text box tied to the zone button pressed last; set by the btnSetFieldNZone handlers
    ''' together with area-selection mode.
    ''' </summary>
    Private myTextControl As TextBox

    Private Sub btnDocTypeBrowse_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBrowseForSample.Click
        ' anchorLeft and anchorTop are filled by reference from GDOCRGetAnchorZone and later
        ' passed to AddRegion for the red anchor region; they stay 0 when field 1 is not an anchor
        ' zone.
        Dim anchorLeft As Integer
        Dim anchorTop As Integer
        Dim PageCount As Integer
        Try
            Dim filePath As String = ""
            ' A new GUID makes the temp TIFF name unique per browse; the file is written only for
            ' barcode reading and deleted right after.
            Dim sIndexTempfilename As String = Temp_Path() & System.Guid.NewGuid.ToString & ".tif"
            Dim PDFfilefullpath As String
            Using fd As OpenFileDialog = New OpenFileDialog()
                fd.Filter = "pdf files | *.pdf"
                ' This second assignment is the filter in effect: PDF, PNG, JPEG and TIFF,
                ' described with the product name.
                fd.Filter = IRSession.ProductName & " Picture Import (pdf, tif, jpg, png)|*.pdf; *.png; *.jpg; *.jpeg;*.tif; *.tiff"
                fd.Multiselect = False
                ' The barcode result boxes are cleared before the dialog opens, so they are empty
                ' even if the user cancels.
                txtBarcodeConfidence.Text = ""
                txtBarcodeExtraction.Text = ""
                txtBarcodeType.Text = ""
                If fd.ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
                    btnBrowseForSample.Tag = fd.FileName
                    PDFfilefullpath = fd.FileName
                    CurrentDoc.FileName = PDFfilefullpath
                    ' The old render is released before any new document is loaded, so a failed
                    ' load does not leave two renders alive.
                    _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)
                    intCurrentPage = 1
                    lblSampleFile.Text = Path.GetFileName(PDFfilefullpath)
                    ' The extension is uppercased so ".Tif" and ".TIF" reach the same case; only
                    ' the listed image extensions and ".PDF" are handled.
                    Dim imageFileExtension = Path.GetExtension(PDFfilefullpath).ToUpper()
                    Select Case imageFileExtension
                        Case ".JPG", ".JPEG", ".PNG", ".TIF", ".TIFF"
                            CurrentDoc.isPDF = False
                            ' The previous multipage image is released before CurrentDoc.GDImageID
                            ' is pointed at the new file.
                            _gdPictureImaging.ReleaseGdPictureImage(CurrentDoc.GDImageID)
                            CurrentDoc.GDImageID = _gdPictureImaging.CreateGdPictureImageFromFile(PDFfilefullpath)
                            PageCount = _gdPictureImaging.GetPageCount(CurrentDoc.GDImageID)
                            CurrentDoc.Pagecount = PageCount
                            ' Each page is enhanced in place, in a fixed order: binarize,
                            ' despeckle, deskew, then crop. Sauvola sensitivity is stored as a
                            ' percentage, so an AdvSensitivity of 35 is passed as 0.35F.
                            For page As Integer = 1 To PageCount
                                _gdPictureImaging.SelectPage(CurrentDoc.GDImageID, page)
                                If DocTypeProps.enhanceProps.PerformAdaptiveBinarization Then _gdPictureImaging.ConvertTo1BppSauvola(CurrentDoc.GDImageID, DocTypeProps.enhanceProps.AdvSensitivity / 100F, DocTypeProps.enhanceProps.AdvThreshold, DocTypeProps.enhanceProps.AdvSmoothKernel)
                                If DocTypeProps.enhanceProps.RemoveSpeckles Then _gdPictureImaging.FxBitonalDespeckleAdvanced(CurrentDoc.GDImageID, 0, DocTypeProps.enhanceProps.DespeckleStrength) 'Remove Speckles from the scanned area
                                If DocTypeProps.enhanceProps.StraightenPage Then _gdPictureImaging.AutoDeskew(CurrentDoc.GDImageID) 'Straighten scanned area and adjust the image with a filled area
                                If DocTypeProps.enhanceProps.AutoCrop = True Then
                                    _gdPictureImaging.CropBlackBorders(CurrentDoc.GDImageID, 75.0F, 1) 'Crop gray scale borders with blacks
                                    _gdPictureImaging.CropWhiteBorders(CurrentDoc.GDImageID, 99.0F, 1) 'Crop gray scale borders with whites
                                End If
                            Next page
                            ' Page 1 is reselected after the loop so that the clone taken for
                            ' display is the first page, not the last enhanced one.
                            _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)
                            _gdPictureImaging.SelectPage(CurrentDoc.GDImageID, 1)
                            mvarrenderpage = _gdPictureImaging.CreateClonedGdPictureImage(CurrentDoc.GDImageID)
                            Dim ImageWidth As Integer = _gdPictureImaging.GetWidth(mvarrenderpage)
                            Dim ImageHeight As Integer = _gdPictureImaging.GetHeight(mvarrenderpage)
                            Dim ImageHorRes As Integer = _gdPictureImaging.GetHorizontalResolution(mvarrenderpage)
                            Dim ImageVerRes As Integer = _gdPictureImaging.GetVerticalResolution(mvarrenderpage)
                            Dim anchorString As String
                            Dim horres As Integer
                            Dim ocrConfidence As Integer
                            Dim titlestring As String
                            Dim wsfield1 As String
                            ' When field 1's zone location begins with "aocr", in any letter case,
                            ' the field is anchored to a word. The anchor text is parsed from that
                            ' zone string, and the anchor ROI of the render is OCRed to find it.
                            If MiningProps.Fields(1).zoneLocation.ToLower.StartsWith("aocr") Then
                                MiningProps.HasAnchorString = True
                                MiningProps.AnchorString = GetAnchorString(MiningProps.Fields(1).zoneLocation)
                                popupNotification("OCRing for Zone Anchor Word")
                                ' Character whitelist for the anchor OCR: upper and lower case
                                ' letters, digits, parentheses, hyphen, apostrophe and comma.
                                wsfield1 = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789()-',"
                                IRServices.GDSetOCRROI(MiningProps.AnchorROI.X, MiningProps.AnchorROI.Y, MiningProps.AnchorROI.Width, MiningProps.AnchorROI.Height)
                                ' The OCR text is read from mvarrenderpage inside the ROI set on
                                ' the line above; horres and ocrConfidence are passed along with
                                ' it.
                                titlestring = IRServices.GDOcrClipboard("", mvarrenderpage, horres, ocrConfidence, wsfield1)
                                anchorString = titlestring
                                ' The stored AnchorLeft and AnchorTop go in, and anchorLeft and
                                ' anchorTop come back by reference for the AddRegion call in the
                                ' text-mining step.
                                IRServices.GDOCRGetAnchorZone(MiningProps.AnchorLeft, MiningProps.AnchorTop, anchorLeft, anchorTop)
                            End If
                            PDFfilefullpath = Temp_Path() & Path.GetFileNameWithoutExtension(PDFfilefullpath) & ".pdf"
                            ' The wait cursor stays on until the Default reset after the Using
                            ' body or in the Catch.
                            Cursor = System.Windows.Forms.Cursors.WaitCursor
                            ' mvarrenderpage is replaced by a fresh clone of CurrentDoc.GDImageID,
                            ' whose selected page is still 1 from the step above.
                            _gdPictureImaging.SelectPage(mvarrenderpage, 1)
                            _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)
                            mvarrenderpage = _gdPictureImaging.CreateClonedGdPictureImage(CurrentDoc.GDImageID)
                        Case ".PDF"
                            ' PDF branch: no enhancement settings are applied. Page 1 is selected
                            ' with point units and a top-left origin, then rendered at
                            ' IRSession.RenderDPI. For example, a 612-point-wide page at 200 dpi
                            ' becomes 612 / 72 × 200 = 1700 pixels wide.
                            GDcurrentPDF.LoadFromFile(fd.FileName, False)
                            GDcurrentPDF.SelectPage(1)
                            GDcurrentPDF.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitPoint)
                            GDcurrentPDF.SetOrigin(PdfOrigin.PdfOriginTopLeft) 'use this if initial rendering origin is wrong
                            PageCount = GDcurrentPDF.GetPageCount
                            CurrentDoc.Pagecount = PageCount
                            CurrentDoc.isPDF = True
                            _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)
                            mvarrenderpage = GDcurrentPDF.RenderPageToGdPictureImage(CType(IRSession.RenderDPI, Single), True)
                    End Select
                    ' Both branches meet here with mvarrenderpage holding page 1, which is what
                    ' the viewer and every later step use.
                    gdviewerminingOverview.DisplayFromGdPictureImage(mvarrenderpage)
                    intCurrentPage = 1
                    ' Orientation is detected by OCR on a whole-page clone held in
                    ' _document.ImageId rather than on mvarrenderpage itself, so the OCR engine
                    ' never owns the displayed image.
                    If DocTypeProps.enhanceProps.AutoRotate Then
                        Dim intRotation As Integer = 0
                        _gdPictureOcr.SetROI(0, 0, 0, 0)
                        SetOcrParameters("ABCDEFGHIJKLMNOPQRSTUVWXYZ1234567890.")
                        Dim ImageWidth As Integer = _gdPictureImaging.GetWidth(mvarrenderpage)
                        Dim ImageHeight As Integer = _gdPictureImaging.GetHeight(mvarrenderpage)
                        ' The area 0, 0, width, height covers the full page, so the clone is the
                        ' same size as the render.
                        _document.ImageId = _gdPictureImaging.CreateClonedGdPictureImageArea(mvarrenderpage, 0, 0, ImageWidth, ImageHeight)
                        _gdPictureOcr.SetImage(_document.ImageId)
                        If _gdPictureOcr.GetStat = GdPictureStatus.OK Then
                            intRotation = _gdPictureOcr.GetOrientation
                        End If

                        ' The detected orientation is undone by rotating the other way. A page
                        ' read as 90 gets Rotate270, and one read as 270 gets Rotate90. intRotation stays
                        ' 0 when OCR status is not OK, so nothing is rotated. Only mvarrenderpage
                        ' turns, never CurrentDoc.GDImageID or the PDF.
                        If intRotation = 90 Then
                            _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate270FlipNone)
                            popupNotification("   Rotated page " & intCurrentPage.ToString & " 90 degrees")
                        ElseIf intRotation = 180 Then
                            _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate180FlipNone)
                            popupNotification("   Rotated page " & intCurrentPage.ToString & " 180 degrees")
                        ElseIf intRotation = 270 Then
                            _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate90FlipNone)
                            popupNotification("   Rotated Page " & intCurrentPage.ToString & " 270 degrees")
                        End If
                        ' The OCR result and _document are discarded as soon as the orientation is
                        ' known; nothing else here reads them.
                        _document.DiscardOcrResult()
                        _document.Close()
                    End If
                    gdviewerminingOverview.DisplayPage(1)
                    gdviewerminingOverview.SetZoomWidthViewer()
                    gdviewerminingOverview.SetVScrollBarPosition(0)
                    ' The before-view gets a new clone taken after any rotation, and its previous
                    ' image is released first.
                    _gdPictureImaging.ReleaseGdPictureImage(m_thresholdedimage)
                    m_thresholdedimage = _gdPictureImaging.CreateClonedGdPictureImage(mvarrenderpage)
                    GdViewerEnhanceBefore.DisplayFromGdPictureImage(m_thresholdedimage)
                    GdViewerEnhanceBefore.DisplayPage(1)
                    GdViewerEnhanceBefore.SetZoomWidthViewer()
                    GdViewerEnhanceBefore.SetVScrollBarPosition(0)
                    tsLabelIndexProfile.Visible = True
                    ' Logged at level 3 in the form " x:<width>Y:<height>", for example "
                    ' x:1700Y:2200".
                    filePath = " x:" & _gdPictureImaging.GetWidth(mvarrenderpage).ToString & "Y:" & _gdPictureImaging.GetHeight(mvarrenderpage).ToString
                    WriteLog(filePath, 3)
                    ' Status text shows both resolutions and the bit depth, for example
                    ' "Resolution: 300 dpi. x 300 dpi. bit depth: 1 bpp." after binarization.
                    tsLabelIndexProfile.Text = "Resolution: " & _gdPictureImaging.GetHorizontalResolution(mvarrenderpage) & " dpi. x " & _gdPictureImaging.GetVerticalResolution(mvarrenderpage) & " dpi. bit depth: " & _gdPictureImaging.GetBitDepth(mvarrenderpage) & " bpp."
                    ' Next is enabled only when the sample has more than one page.
                    If PageCount > 1 Then
                        btnDocTypeNext.Enabled = True
                    End If
                    ' Page label in the form "1of<count>"; a three-page TIFF shows "1of3".
                    btnDocTypePage.Text = "1of" & PageCount.ToString
                    btnDocTypePage.Refresh()
                    ' Barcode preview: the render is saved to the temp TIFF, and settings for
                    ' MiningProps.DocumentType replace DocTypeProps after the enhancements above
                    ' already ran with the earlier values. The page 1 result slots are blanked so
                    ' stale values never show, page 1 alone is read, the temp file is deleted, and
                    ' the found regions are drawn on the overview.
                    If MiningProps.BarcodeMining = True Then
                        _gdPictureImaging.SaveAsTIFF(mvarrenderpage, sIndexTempfilename, TiffCompression.TiffCompressionAUTO)
                        DocTypeProps = LoadProcessingSettings(MiningProps.DocumentType)
                        LoadProcessingSettingsUI()
                        IRServices.PageConfidence(1) = ""
                        IRServices.PageText(1) = ""
                        IRServices.PageBarcodeType(1) = ""
                        Dim result As Integer = IRServices.ReadBarcodes(sIndexTempfilename, 1, 1)
                        File.Delete(sIndexTempfilename)
                        txtBarcodeConfidence.Text = IRServices.PageConfidence(1)
                        txtBarcodeExtraction.Text = IRServices.PageText(1)
                        txtBarcodeType.Text = IRServices.PageBarcodeType(1)
                        displayBarcodeRegionsinViewerFromGDImage(mvarrenderpage, IRServices.PageBarcodePositions(1), IRServices.PageConfidence(1), gdviewerminingOverview)
                    End If
                    ' Text-mining preview: OCR properties and page 1 zones are loaded, and when
                    ' field 1 is anchored, the anchor word is drawn as a red region named after
                    ' the anchor string.
                    If MiningProps.TextMining Then
                        SetOCRProperties()
                        LoadOCRZones(MiningProps, 1)
                        If MiningProps.HasAnchorString Then
                            gdviewerminingOverview.AddRegion(MiningProps.AnchorString, MiningProps.AnchorLeft, MiningProps.AnchorTop, anchorLeft, anchorTop, ForegroundMixMode.ForegroundMixModeMERGEPEN, Color.Red)
                        End If
                    End If
                End If
                ' Reached on both OK and Cancel, so the cursor is always restored when no
                ' exception occurs.
                Cursor = System.Windows.Forms.Cursors.Default
            End Using
        Catch ex As Exception
            ' Any failure resets the cursor and shows only the message; the Using block still
            ' disposes the dialog.
            Cursor = System.Windows.Forms.Cursors.Default
            popupWarning(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Appends the token for the chosen combo item to the file name template; index 9, for example,
    ''' appends "%date" to the current text.
    ''' </summary>
    Private Sub btnDocTypeNamePaste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDocTypeNamePaste.Click
        txtDocTypeFileName.Text &= UpdateDocTypeName(cmbDocTypeFileName.SelectedIndex)
    End Sub
    ''' <summary>
    ''' Maps a combo index to a placeholder token. Index 0 clears the file name box and returns an
    ''' empty string, and so does any index above 14, with the box left as it was.
    ''' </summary>
    Private Function UpdateDocTypeName(ByVal intSelectedIndex As Integer) As String
        Try
            Dim returnValue As String = ""
            ' Display the newly selected item in the text box.
            Select Case intSelectedIndex
                Case 0
                    txtDocTypeFileName.Text = ""
                Case 1
                    returnValue = "%bar1"
                Case 2
                    returnValue = "%bar2"
                Case 3
                    returnValue = "%bar3"
                Case 4
                    returnValue = "%zone1"
                Case 5
                    returnValue = "%zone2"
                Case 6
                    returnValue = "%zone3"
                Case 7
                    returnValue = "%zone4"
                Case 8
                    returnValue = "%zone5"
                Case 9
                    returnValue = "%date"
                Case 10
                    returnValue = "%time"
                Case 11
                    returnValue = "%page"
                Case 12 'split
                    returnValue = "%split"
                Case 13 ' month
                    returnValue = "%month"
                Case 14 ' year
                    returnValue = "%year"
            End Select
            Return returnValue
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Appends the folder token for the chosen combo item to the folder name template.
    ''' </summary>
    Private Sub btnDocTypeFolderNamePaste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDocTypeFolderNamePaste.Click
        txtDocTypeFolderName.Text &= UpdateDocTypeFolderName(cmbDocTypeFolderName.SelectedIndex)
    End Sub
    ''' <summary>
    ''' The folder list is shorter than the file name list: index 10 gives "%month" and 11 gives
    ''' "%year", and "%time", "%page" and "%split" are not offered. Index 0 clears the folder box,
    ''' and any other index returns an empty string.
    ''' </summary>
    Private Function UpdateDocTypeFolderName(ByVal intSelectedIndex As Integer) As String
        Try
            Dim returnvalue As String = ""
            ' Display the newly selected item in the text box.
            Select Case intSelectedIndex
                Case 0
                    txtDocTypeFolderName.Text = ""
                Case 1
                    returnvalue = "%bar1"
                Case 2
                    returnvalue = "%bar2"
                Case 3
                    returnvalue = "%bar3"
                Case 4
                    returnvalue = "%zone1"
                Case 5
                    returnvalue = "%zone2"
                Case 6
                    returnvalue = "%zone3"
                Case 7
                    returnvalue = "%zone4"
                Case 8
                    returnvalue = "%zone5"
                Case 9
                    returnvalue = "%date"
                Case 10
                    returnvalue = "%month"
                Case 11
                    returnvalue = "%year"
            End Select
            Return returnvalue
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Each zone button switches the overview to area selection and records the field text box that
    ''' the selection is for; Escape returns the viewer to the default mode.
    ''' </summary>
    Private Sub btnSetField1Zone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetField1Zone.Click
        gdviewerminingOverview.MouseMode = GdPicture14.ViewerMouseMode.MouseModeAreaSelection
        myTextControl = txtSimpleField1
    End Sub

    Private Sub btnSetField2Zone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetField2Zone.Click
        gdviewerminingOverview.MouseMode = GdPicture14.ViewerMouseMode.MouseModeAreaSelection
        myTextControl = txtSimpleField2
    End Sub

    Private Sub btnSetField3Zone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetField3Zone.Click
        gdviewerminingOverview.MouseMode = GdPicture14.ViewerMouseMode.MouseModeAreaSelection
        myTextControl = txtSimpleField3
    End Sub
    Private Sub btnSetField4Zone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetField4Zone.Click
        gdviewerminingOverview.MouseMode = GdPicture14.ViewerMouseMode.MouseModeAreaSelection
        myTextControl = txtSimpleField4
    End Sub

    Private Sub btnSetField5Zone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetField5Zone.Click
        gdviewerminingOverview.MouseMode = GdPicture14.ViewerMouseMode.MouseModeAreaSelection
        myTextControl = txtSimpleField5
    End Sub

    ''' <summary>
    ''' Deletion is refused in freemium mode and when no profile node is selected. After OK, the
    ''' profile is deleted by the node's display text and the tree is reloaded from the database.
    ''' </summary>
    Private Sub btnDocTypeDelete_Click(sender As Object, e As EventArgs) Handles btnDocTypeDelete.Click
        If IRSession.isFreemium Then
            popupFreemium("This feature is only available with licensed versions of " & Application.ProductName)
            Exit Sub
        End If
        If AdvTreeDocTypes.SelectedNodes.Count = 0 Then
            popupNotification("Please select a document profile.")
            Exit Sub
        End If
        Dim msgmsg As DialogResult = System.Windows.Forms.MessageBox.Show("Are you sure you want to delete " + AdvTreeDocTypes.SelectedNode.Text + "?", "Delete Profile", System.Windows.Forms.MessageBoxButtons.OKCancel)
        If msgmsg = DialogResult.OK Then
            If Not IsNothing(AdvTreeDocTypes.SelectedNode) Then
                DBDeleteProfileSetting(AdvTreeDocTypes.SelectedNode.Text)
                reloadCurrentDBDocTypes()
            End If
        ElseIf msgmsg = DialogResult.Cancel Then
        End If
    End Sub
    Private Sub btnMiningZoomExtents_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMiningZoomExtents.Click
        gdviewerminingOverview.SetZoomWidthViewer()
    End Sub

    Private Sub btnMiningZoomIn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMiningZoomIn.Click
        gdviewerminingOverview.ZoomIN()
    End Sub

    Private Sub btnMiningZoomOut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMiningZoomOut.Click
        gdviewerminingOverview.ZoomOUT()
    End Sub

    Private Sub btnMiningRotate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMiningRotate.Click
        ' Only the view is rotated; mvarrenderpage and the stored sample keep their orientation.
        gdviewerminingOverview.RotateView(RotateFlipType.Rotate90FlipNone)
    End Sub

    ''' <summary>
    ''' The chosen folder goes both to the text box and straight into MiningProps.DestinationFolder,
    ''' before any save.
    ''' </summary>
    Private Sub btnBrowseFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseFolder.Click
        If FolderBrowserDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            txtDocTypeDestFolder.Text = FolderBrowserDialog1.SelectedPath()
            MiningProps.DestinationFolder = txtDocTypeDestFolder.Text
        End If
    End Sub
    Private Sub btnBrowseSourceFolder_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnBrowseSourceFolder.Click
        If FolderBrowserDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            txtDocTypeSourceFolder.Text = FolderBrowserDialog1.SelectedPath()
            MiningProps.SourceFolder = txtDocTypeSourceFolder.Text
        End If
    End Sub

    ''' <summary>
    ''' Zones are cleared on CheckedChanged as well as on Click, so one press can clear them twice.
    ''' </summary>
    Private Sub btnClearROI_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClearROI.CheckedChanged
        Call CLearZones()
    End Sub

    ''' <summary>
    ''' Index 0 empties the file name template. Other indexes go through UpdateDocTypeName without
    ''' using its token, so tokens are added only by the paste button.
    ''' </summary>
    Private Sub cmbDocTypeFileName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbDocTypeFileName.SelectedIndexChanged
        If sender.SelectedIndex = 0 Then
            txtDocTypeFileName.Text = ""
        Else
            UpdateDocTypeName(cmbDocTypeFileName.SelectedIndex)
        End If
    End Sub
    ''' <summary>
    ''' As with the file name combo, index 0 empties the folder template, and tokens are appended
    ''' only by the paste button.
    ''' </summary>
    Private Sub cmbDocTypeFolderName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbDocTypeFolderName.SelectedIndexChanged
        If sender.SelectedIndex = 0 Then
            txtDocTypeFolderName.Text = ""
        End If
        If sender.SelectedIndex = 0 Then
            txtDocTypeFolderName.Text = ""
        Else
            UpdateDocTypeFolderName(cmbDocTypeFolderName.SelectedIndex)
        End If
    End Sub
    ''' <summary>
    ''' Enables or disables the profile editing controls together; the zone buttons for fields 4 and
    ''' 5 keep their current state.
    ''' </summary>
    Private Sub enableDocTypeEditing(ByVal inMode As Boolean)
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
    ''' Editing starts from the selected tree node. Editing is enabled before the parent check, so
    ''' choosing a root node returns with the controls enabled. Nodes whose DataKeyString contains
    ''' "doctype" toggle their expansion, load their profile by display text into MiningProps, and
    ''' show the sample path held in Tag. Nodes marked "document" do nothing.
    ''' </summary>
    Private Sub btnDocTypeEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim tmpFileName As String
            ' The new Node is replaced at once by the selected node; a missing selection ends in
            ' the Catch.
            Dim node As Node = New Node
            node = AdvTreeDocTypes.SelectedNode
            enableDocTypeEditing(True)
            If IsNothing(node.Parent) Then
                Return
            End If
            lblProfileName.Text = node.Text
            tsStatusLabel1.Text = "DocType: " + node.Text
            gdviewerminingOverview.Tag = node.TagString
            If AdvTreeDocTypes.SelectedNode.DataKeyString.ToLower.Contains("doctype") Then
                If AdvTreeDocTypes.SelectedNode.Expanded Then
                    AdvTreeDocTypes.SelectedNode.Collapse()
                Else
                    AdvTreeDocTypes.SelectedNode.Expand()
                End If
                CollapseMenuPanel()
                tmpFileName = node.Tag
                btnBrowseForSample.Tag = tmpFileName
                ' The previous document and zones are cleared before the profile settings are
                ' loaded, so the old sample's regions never overlay the new one.
                gdviewerminingOverview.CloseDocument()
                CLearZones()
                LoadProfileDBSettings(AdvTreeDocTypes.SelectedNode.Text, MiningProps)

                LoadDocTypeUI(MiningProps)
                If IO.File.Exists(tmpFileName) Then
                    OpenPDFFile(tmpFileName)
                    _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)
                    ' Only page 1 of the opened PDF is rendered; the previous render is released
                    ' first.
                    mvarrenderpage = GDcurrentPDF.RenderPageToGdPictureImage(CType(IRSession.RenderDPI, Single), True)
                    ' A bad render status shows the status name as a warning, but display and
                    ' mining continue with whatever image was returned.
                    If GDcurrentPDF.GetStat() <> GdPictureStatus.OK Then
                        popupWarning(GDcurrentPDF.GetStat.ToString)
                    End If
                    gdviewerminingOverview.DisplayFromGdPictureImage(mvarrenderpage)
                    gdviewerminingOverview.SetZoomWidthViewer()
                    gdviewerminingOverview.SetVScrollBarPosition(0)
                    If MiningProps.BarcodeMining = True Then
                        ' A fixed temp name is used here, so each edit overwrites the same file;
                        ' it is not deleted afterwards, unlike the GUID file in the browse
                        ' handler.
                        Dim sIndexTempfilename As String = Temp_Path() & "samplefile.tif"
                        _gdPictureImaging.SaveAsTIFF(mvarrenderpage, sIndexTempfilename, TiffCompression.TiffCompressionAUTO)
                        Dim result As Integer = IRServices.ReadBarcodes(sIndexTempfilename, 1, 1)
                        txtBarcodeConfidence.Text = IRServices.PageConfidence(1)
                        txtBarcodeExtraction.Text = IRServices.PageText(1)
                        txtBarcodeType.Text = IRServices.PageBarcodeType(1)
                    End If
                    If MiningProps.TextMining Then
                        LoadOCRZones(MiningProps, 1)
                    End If
                Else
                    popupNotification("DocType (" + node.Text + ") has no sample document.  Please select one")
                End If
                ' The save button's caption changes to show that saving updates an existing
                ' profile.
                btnDocTypeSaveProfile.Text = "Update DocType"
                TabControlSettings.SelectedTab = TabSettingsMining
            ElseIf AdvTreeDocTypes.SelectedNode.DataKeyString.ToLower.Contains("document") Then
            End If
        Catch ex As Exception
            ' On any error editing is switched off again before the message is shown.
            enableDocTypeEditing(False)
            popupWarning(ex.Message)
        End Try
    End Sub
    Private Sub btnMiningPan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMiningPan.Click
        gdviewerminingOverview.MouseMode = GdPicture14.ViewerMouseMode.MouseModePan
    End Sub
    Private Sub btnClearROI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClearROI.Click
        Call CLearZones()
    End Sub

    Private Sub btnCheckForUpdates_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub
    Private Sub btnIndexClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnIndexClose.Click
        Try
            ' Every GdPicture image held by the utilities is released, not just the indexing
            ' viewer's, and errors are ignored.
            GdPictureDocumentUtilities.ReleaseAllGdPictureImages()
            GdViewerIndexing.CloseDocument()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Escape, caught either by the form or by the overview viewer, returns both viewers to default
    ''' mouse mode and hides lblMouse.
    ''' </summary>
    Private Sub frmMain_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode = Keys.Escape Then
            gdviewerminingOverview.MouseMode = GdPicture14.ViewerMouseMode.MouseModeDefault ' disable any mouse mode that might be selected on the viewer
            GdViewerIndexing.MouseMode = GdPicture14.ViewerMouseMode.MouseModeDefault ' disable any mouse mode that might be selected on the viewer
            lblMouse.Visible = False
        End If
    End Sub
    Private Sub gdviewerminingOverview_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles gdviewerminingOverview.KeyUp
        If e.KeyCode = Keys.Escape Then
            gdviewerminingOverview.MouseMode = GdPicture14.ViewerMouseMode.MouseModeDefault ' disable any mouse mode that might be selected on the viewer
            GdViewerIndexing.MouseMode = GdPicture14.ViewerMouseMode.MouseModeDefault ' disable any mouse mode that might be selected on the viewer
            lblMouse.Visible = False
        End If
    End Sub
End Class
