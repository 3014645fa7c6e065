' Drives the document-type profile screen of the main form: it loads a sample page into the mining
' viewer, edits and deletes saved profiles, and builds file and folder name patterns from
' placeholder tokens. Both the browse and edit handlers put the displayed page into the shared
' field mvarrenderpage, releasing the previous image first. Barcode reading, zone OCR and the
' before-enhancement viewer all work from that page. MiningProps holds the profile being edited
' and DocTypeProps holds its processing settings. The zone, zoom, pan and Escape handlers only
' change how gdviewerminingOverview responds to the mouse.
Option Strict Off
Option Explicit On
Imports GdPicture14
Imports SolreDor.EldaDorLib
Imports DevComponents.DotNetBar
Imports SoftekBarcode
Imports System.IO
Imports GdPicture14.TIFF
Imports GdPicture14.WIA
Imports SolreDor.IRFunctionLib
Imports System.Runtime
Imports SolreDor.EldaDorLib.EldaDorAPI

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Document Type Methods"
    ''' <summary>
    ''' Loads a sample file and prepares it for profile setup. Images are enhanced page by page and
    ''' page 1 is cloned for display. For PDFs, page 1 is rendered. The page is then optionally
    ''' auto-rotated, copied to the before viewer, and checked for barcodes and OCR zones. Any
    ''' exception resets the cursor and is shown.
    ''' </summary>
    Private Sub btnDocTypeBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseForSample.Click
        Try
            Dim intAnchorWidth As Integer
            Dim intAnchorHeight As Integer
            ' A new GUID per click gives each barcode pass its own temporary TIFF path, so an
            ' earlier file still on disk is never reused.
            Dim tempbarcodefile As String = Temp_Path() & System.Guid.NewGuid.ToString & ".tif"
            Using openFileDialog As OpenFileDialog = New OpenFileDialog()
                openFileDialog.Filter = "pdf files | *.pdf"
                openFileDialog.Filter = IRSession.ProductName & " Picture Import (pdf, tif, jpg, png)|*.pdf; *.png; *.jpg; *.jpeg;*.tif; *.tiff"
                openFileDialog.Multiselect = False
                ' The barcode result boxes are cleared before the dialog opens, so a cancelled or
                ' failed load never shows values from the previous sample.
                Me.txtBarcodeConfidence.Text = ""
                Me.txtBarcodeExtraction.Text = ""
                Me.txtBarcodeType.Text = ""
                If openFileDialog.ShowDialog(Me) = DialogResult.OK Then
                    ' The button's Tag keeps the chosen sample path. The edit handler sets the
                    ' same Tag from the profile node, so either handler can be the source of the
                    ' current sample.
                    Me.btnBrowseForSample.Tag = openFileDialog.FileName
                    Dim SampleFile As String = openFileDialog.FileName

                    Dim PageNumber As Int32
                    CurrentDoc.FileName = SampleFile
                    ' The previous display image is released before either branch makes a new one,
                    ' so each sample load keeps only one rendered page alive.
                    _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)
                    Me.intCurrentPage = 1

                    Me.lblSampleFile.Text = IO.Path.GetFileName(SampleFile)
                    Select Case IO.Path.GetExtension(SampleFile).ToUpper
                        Case ".JPG", ".JPEG", ".PNG", ".TIF", ".TIFF"
                            CurrentDoc.isPDF = False
                            ' CurrentDoc.GDImageID may still hold the last sample's image. It is
                            ' released before the handle is overwritten by the new load.
                            _gdPictureImaging.ReleaseGdPictureImage(CurrentDoc.GDImageID)
                            CurrentDoc.GDImageID = _gdPictureImaging.CreateGdPictureImageFromFile(SampleFile)

                            PageNumber = _gdPictureImaging.GetPageCount(CurrentDoc.GDImageID)
                            CurrentDoc.Pagecount = PageNumber
                            ' Each page is selected in turn, and the enabled steps run in a fixed
                            ' order: binarize, despeckle, deskew, crop. Despeckling uses the
                            ' bitonal routine, so it works on the binarized output when
                            ' binarization is on.
                            For cnt As Integer = 1 To PageNumber
                                _gdPictureImaging.SelectPage(CurrentDoc.GDImageID, cnt)
                                If DocTypeProps.enhanceProps.PerformAdaptiveBinarization Then
                                    ' AdvSensitivity is stored as a whole percentage and scaled to
                                    ' a fraction here. For example, a stored 30 is passed as 0.3.
                                    _gdPictureImaging.ConvertTo1BppSauvola(CurrentDoc.GDImageID, DocTypeProps.enhanceProps.AdvSensitivity / 100, DocTypeProps.enhanceProps.AdvThreshold, DocTypeProps.enhanceProps.AdvSmoothKernel)
                                End If
                                If DocTypeProps.enhanceProps.RemoveSpeckles Then
                                    _gdPictureImaging.FxBitonalDespeckleAdvanced(CurrentDoc.GDImageID, CType(0, DespeckleType), DocTypeProps.enhanceProps.DespeckleStrength)
                                End If
                                If DocTypeProps.enhanceProps.StraightenPage Then
                                    _gdPictureImaging.AutoDeskew(CurrentDoc.GDImageID)
                                End If
                                If DocTypeProps.enhanceProps.AutoCrop Then
                                    _gdPictureImaging.CropBlackBorders(CurrentDoc.GDImageID, 75, 1)
                                    _gdPictureImaging.CropWhiteBorders(CurrentDoc.GDImageID, 99, 1)
                                End If
                            Next
                            _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)
                            ' Page 1 is re-selected after the loop left the last page active, so
                            ' the clone below is of the first enhanced page.
                            _gdPictureImaging.SelectPage(CurrentDoc.GDImageID, 1)
                            mvarrenderpage = _gdPictureImaging.CreateClonedGdPictureImage(CurrentDoc.GDImageID)

                            Dim intWidth = _gdPictureImaging.GetWidth(mvarrenderpage)
                            Dim intHeight = _gdPictureImaging.GetHeight(mvarrenderpage)
                            Dim intHorzRes = CInt(_gdPictureImaging.GetHorizontalResolution(mvarrenderpage))
                            Dim intVertRes = CInt(_gdPictureImaging.GetVerticalResolution(mvarrenderpage))
                            ' A first mining field whose location starts with "aocr" (any case)
                            ' marks the profile as anchored. Its anchor word is then found by OCR
                            ' inside AnchorROI on the rendered page.
                            If MiningProps.Fields(1).zoneLocation.ToLower.StartsWith("aocr") Then
                                MiningProps.HasAnchorString = True
                                MiningProps.AnchorString = GetAnchorString(MiningProps.Fields(1).zoneLocation)

                                popupNotification("OCRing for Zone Anchor Word")
                                ' OCR is limited to letters, digits and a few punctuation marks,
                                ' which narrows the characters the anchor search can return.
                                Dim acceptedChars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789()-',"
                                Dim intTop As Integer
                                Dim intLeft As Integer
                                IRServices.GDSetOCRROI(MiningProps.AnchorROI.X, MiningProps.AnchorROI.Y, MiningProps.AnchorROI.Width, MiningProps.AnchorROI.Height)
                                Dim results As String = IRServices.GDOcrClipboard("", mvarrenderpage, intTop, intLeft, acceptedChars)
                                ' The anchor's left and top go into MiningProps. Width and height
                                ' go into locals declared at the top of the method so they are
                                ' still in scope when the anchor region is drawn in the
                                ' text-mining step. Without an anchor they stay 0.
                                IRServices.GDOCRGetAnchorZone(MiningProps.AnchorLeft, MiningProps.AnchorTop, intAnchorWidth, intAnchorHeight)
                            End If

                            Dim mytempfile As String = Temp_Path() & IO.Path.GetFileNameWithoutExtension(SampleFile) & ".pdf"

                            ' The wait cursor is set only on the image path. It is reset once the
                            ' dialog block ends, or in the Catch.
                            Me.Cursor = Cursors.WaitCursor
                            _gdPictureImaging.SelectPage(mvarrenderpage, 1)
                            _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)
                            ' The display image is cloned again from the enhanced document, whose
                            ' selected page is still page 1.
                            mvarrenderpage = _gdPictureImaging.CreateClonedGdPictureImage(CurrentDoc.GDImageID)

                        Case ".PDF"
                            ' PDF samples are not enhanced here. Only page 1 is rendered, at the
                            ' session's RenderDPI, and GDcurrentPDF keeps the loaded file for
                            ' later use.
                            GDcurrentPDF.LoadFromFile(openFileDialog.FileName, False)
                            'SelectPage() must be called before loading informations about a particular Page
                            GDcurrentPDF.SelectPage(1)
                            PageNumber = GDcurrentPDF.GetPageCount
                            CurrentDoc.Pagecount = PageNumber
                            CurrentDoc.isPDF = True
                            _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)
                            mvarrenderpage = GDcurrentPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True, 0)

                    End Select
                    gdviewerminingOverview.DisplayFromGdPictureImage(mvarrenderpage)
                    Me.intCurrentPage = 1

                    'check if the scanned page is rotated and correct. Do same for the -source image
                    If DocTypeProps.enhanceProps.AutoRotate Then
                        ' The OCR region is reset before orientation detection so it is not
                        ' limited by a region set earlier.
                        _gdPictureOcr.SetROI(0, 0, 0, 0)
                        SetOcrParameters("ABCDEFGHIJKLMNOPQRSTUVWXYZ1234567890.")
                        Dim intRot As Integer = 0
                        Dim intWidth = _gdPictureImaging.GetWidth(mvarrenderpage)
                        Dim intheight = _gdPictureImaging.GetHeight(mvarrenderpage)
                        ' Orientation is detected on a full-size clone held by _document, so the
                        ' OCR engine never works on mvarrenderpage while it may be rotated.
                        _document.ImageId = _gdPictureImaging.CreateClonedGdPictureImageArea(mvarrenderpage, 0, 0, intWidth, intheight)
                        _gdPictureOcr.SetImage(_document.ImageId)
                        If _gdPictureOcr.GetStat = GdPicture14.GdPictureStatus.OK Then
                            ' intRot keeps its default of 0 when the OCR status is not OK, and
                            ' then no rotation is applied.
                            intRot = _gdPictureOcr.GetOrientation
                        End If
                        If intRot = 90 Then '3 o'clock to 12 o'clock
                            ' The correction is the reverse of the detected angle. For example, a
                            ' detected 90 is undone with Rotate270, which turns the page a further
                            ' 270 degrees, 360 in all.
                            _gdPictureImaging.Rotate(mvarrenderpage, System.Drawing.RotateFlipType.Rotate270FlipNone)
                            popupNotification("   Rotated page 1 90 degrees")
                        ElseIf intRot = 180 Then '6 o'clock to 12 o'clock
                            _gdPictureImaging.Rotate(mvarrenderpage, System.Drawing.RotateFlipType.Rotate180FlipNone)
                            popupNotification("   Rotated page 1 180 degrees")
                        ElseIf intRot = 270 Then '9 o'clock to 12 o'clock
                            _gdPictureImaging.Rotate(mvarrenderpage, System.Drawing.RotateFlipType.Rotate90FlipNone)
                            popupNotification("   Rotated Page 1 270 degrees")
                        End If
                        ' The OCR result and the detection clone are dropped. Only mvarrenderpage
                        ' carries the rotation on.
                        _document.DiscardOcrResult()
                        _document.Close()
                    End If

                    ' The viewer is re-shown at page 1 after the rotation step, fitted to width
                    ' and scrolled to the top.
                    gdviewerminingOverview.DisplayPage(1)
                    gdviewerminingOverview.SetZoomWidthViewer()
                    gdviewerminingOverview.SetVScrollBarPosition(0)


                    'create a carbon copy of the rendered file that mimics what the file will look like after image processing has taken place
                    'when indexing
                    _gdPictureImaging.ReleaseGdPictureImage(m_thresholdedimage)
                    ' m_thresholdedimage is a separate copy of the page for the before-enhancement
                    ' viewer, so changes made to that copy leave mvarrenderpage unchanged. Its old
                    ' image is released first.
                    m_thresholdedimage = _gdPictureImaging.CreateClonedGdPictureImage(mvarrenderpage)
                    Me.GdViewerEnhanceBefore.DisplayFromGdPictureImage(m_thresholdedimage)
                    Me.GdViewerEnhanceBefore.DisplayPage(1)
                    Me.GdViewerEnhanceBefore.SetZoomWidthViewer()
                    Me.GdViewerEnhanceBefore.SetVScrollBarPosition(0)
                    Me.tsLabelIndexProfile.Visible = True
                    ' Level 3 log entry of the rendered page's pixel size, after any rotation.
                    WriteLog(" x:" & _gdPictureImaging.GetWidth(mvarrenderpage).ToString & "Y:" & _gdPictureImaging.GetHeight(mvarrenderpage).ToString, 3)
                    Me.tsLabelIndexProfile.Text = "Resolution: " & _gdPictureImaging.GetHorizontalResolution(mvarrenderpage) & " dpi. x " & _gdPictureImaging.GetVerticalResolution(mvarrenderpage) & " dpi. bit depth: " & _gdPictureImaging.GetBitDepth(mvarrenderpage) & " bpp."
                    ' Next-page navigation is enabled only when the sample has more than one page.
                    If PageNumber > 1 Then
                        btnDocTypeNext.Enabled = True
                    End If
                    ' The label has no spaces. For example, a 3-page sample reads "1of3".
                    btnDocTypePage.Text = "1" & "of" & PageNumber.ToString
                    btnDocTypePage.Refresh()

                    If MiningProps.BarcodeMining Then
                        ' The rendered page is written to the temporary TIFF because ReadBarcodes
                        ' takes a file path, not an image handle.
                        _gdPictureImaging.SaveAsTIFF(mvarrenderpage, tempbarcodefile, TiffCompression.TiffCompressionAUTO)
                        ' Processing settings are reloaded for the profile's document type at this
                        ' point. The enhancement loop above had already used the DocTypeProps that
                        ' was current before the reload.
                        DocTypeProps = LoadProcessingSettings(MiningProps.DocumentType)
                        LoadBarcodeUI()
                        ' Page 1's confidence, value and type are blanked before reading, so a
                        ' page with no barcode shows empty boxes instead of older results.
                        IRServices.PageConfidence(1) = ""
                        IRServices(1) = ""
                        IRServices.PageBarcodeType(1) = ""
                        IRServices.ReadBarcodes(tempbarcodefile, 1, CLng(1), tsProgressBar)
                        ' The temporary TIFF is deleted once ReadBarcodes returns. Its results are
                        ' held in IRServices by page number.
                        IO.File.Delete(tempbarcodefile)

                        Me.txtBarcodeConfidence.Text = IRServices.PageConfidence(1)
                        Me.txtBarcodeExtraction.Text = IRServices(1)
                        Me.txtBarcodeType.Text = IRServices.PageBarcodeType(1)
                        ' Found barcode positions are drawn on the overview viewer over the same
                        ' page that was read.
                        displayBarcodeRegionsinViewerFromGDImage(mvarrenderpage, IRServices.PageBarcodePositions(1),
                             IRServices.PageConfidence(1), Me.gdviewerminingOverview)
                    End If

                    If MiningProps.TextMining Then
                        ' OCR settings are applied before the zones for page 1 are loaded from the
                        ' profile.
                        SetOCRProperties()
                        LoadOCRZones(MiningProps, 1)
                        If MiningProps.HasAnchorString Then
                            ' The anchor is drawn in red with a merge pen, using the width and
                            ' height found by the anchor OCR.
                            Me.gdviewerminingOverview.AddRegion(MiningProps.AnchorString, MiningProps.AnchorLeft, MiningProps.AnchorTop,
                       intAnchorWidth, intAnchorHeight, ForegroundMixMode.ForegroundMixModeMERGEPEN, Drawing.Color.Red)
                        End If
                    End If

                End If

                ' The cursor is restored whether or not the dialog was confirmed.
                Me.Cursor = Cursors.Default
            End Using
        Catch ex As Exception
            Me.Cursor = Cursors.Default
            popupWarning(ex.Message)
        End Try

    End Sub

    Private Sub btnDocTypeNamePaste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDocTypeNamePaste.Click
        ' The chosen token is appended to any existing pattern text. For example, "Inv_" plus
        ' index 9 gives "Inv_%date". Index 0 clears the box and appends nothing.
        Me.txtDocTypeFileName.Text &= UpdateDocTypeName(cmbDocTypeFileName.SelectedIndex)
    End Sub
    ''' <summary>
    ''' Maps a combo index to a file-name placeholder token. Index 0 clears txtDocTypeFileName and
    ''' returns "". Any index not listed, including -1 when nothing is selected, returns "". The
    ''' Case numbers must match the order of items in cmbDocTypeFileName.
    ''' </summary>
    Private Function UpdateDocTypeName(ByVal intSelectedIndex As Integer) As String
        Try
            Dim strToAdd As String = ""
            Select Case intSelectedIndex
                Case 0
                    Me.txtDocTypeFileName.Text = ""
                Case 1
                    strToAdd = "%bar1"
                Case 2
                    strToAdd = "%bar2"
                Case 3
                    strToAdd = "%bar3"
                Case 4
                    strToAdd = "%zone1"
                Case 5
                    strToAdd = "%zone2"
                Case 6
                    strToAdd = "%zone3"
                Case 7
                    strToAdd = "%zone4"
                Case 8
                    strToAdd = "%zone5"
                Case 9
                    strToAdd = "%date"
                Case 10
                    strToAdd = "%time"
                Case 11
                    strToAdd = "%page"
                Case 12
                    strToAdd = "%split"
                Case 13
                    strToAdd = "%month"
                Case 14
                    strToAdd = "%year"

            End Select
            Return strToAdd
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Sub btnDocTypeFolderNamePaste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDocTypeFolderNamePaste.Click
        Me.txtDocTypeFolderName.Text &= UpdateDocTypeFolderName(cmbDocTypeFolderName.SelectedIndex)
    End Sub

    ''' <summary>
    ''' Folder-name version of the token map. Its list is shorter and ordered differently from the
    ''' file-name list (10 is "%month", 11 is "%year", and there is no time, page or split token),
    ''' so its indexes must follow cmbDocTypeFolderName, not the file-name combo.
    ''' </summary>
    Private Function UpdateDocTypeFolderName(ByVal intSelectedIndex As Integer) As String
        Try
            Dim strToAdd As String = ""
            Select Case intSelectedIndex
                Case 0
                    Me.txtDocTypeFolderName.Text = ""
                Case 1
                    strToAdd = "%bar1"
                Case 2
                    strToAdd = "%bar2"
                Case 3
                    strToAdd = "%bar3"
                Case 4
                    strToAdd = "%zone1"
                Case 5
                    strToAdd = "%zone2"
                Case 6
                    strToAdd = "%zone3"
                Case 7
                    strToAdd = "%zone4"
                Case 8
                    strToAdd = "%zone5"
                Case 9
                    strToAdd = "%date"
                Case 10
                    strToAdd = "%month"
                Case 11
                    strToAdd = "%year"
            End Select
            Return strToAdd
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Sub btnSetField1Zone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetField1Zone.Click
        ' Puts the viewer into area-selection mode and stores txtSimpleField1 in myTextControl as
        ' the target field for the area drawn next. The other four zone buttons do the same for
        ' their own fields.
        Me.gdviewerminingOverview.MouseMode = ViewerMouseMode.MouseModeAreaSelection
        myTextControl = txtSimpleField1
    End Sub

    Private Sub btnSetField2Zone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetField2Zone.Click
        Me.gdviewerminingOverview.MouseMode = ViewerMouseMode.MouseModeAreaSelection
        myTextControl = txtSimpleField2
    End Sub

    Private Sub btnSetField3Zone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetField3Zone.Click
        Me.gdviewerminingOverview.MouseMode = ViewerMouseMode.MouseModeAreaSelection
        myTextControl = txtSimpleField3
    End Sub

    Private Sub btnSetField4Zone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetField4Zone.Click
        Me.gdviewerminingOverview.MouseMode = ViewerMouseMode.MouseModeAreaSelection
        myTextControl = txtSimpleField4
    End Sub

    Private Sub btnSetField5Zone_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetField5Zone.Click
        Me.gdviewerminingOverview.MouseMode = ViewerMouseMode.MouseModeAreaSelection
        myTextControl = txtSimpleField5
    End Sub

    Private Sub btnDocTypeDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDocTypeDelete.Click
        ' Freemium sessions are stopped before any tree or database work. The rest of the
        ' statement after the colon exits the handler.
        If IRSession.isFreemium Then popupFreemium("This feature is only available with licensed versions of " & Application.ProductName) : Exit Sub

        If Not IsNothing(AdvTreeDocTypes.SelectedNode) Then
            'check if folder or document selected.
            DBDeleteProfileSetting(AdvTreeDocTypes.SelectedNode.Text)
            reloadCurrentDBDocTypes()
        End If
    End Sub

    Private Sub btnMiningZoomExtents_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMiningZoomExtents.Click
        ' Fits the overview page to the viewer width, the same fit used after each sample load.
        Me.gdviewerminingOverview.SetZoomWidthViewer()
    End Sub

    Private Sub btnMiningZoomIn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMiningZoomIn.Click
        Me.gdviewerminingOverview.ZoomIN()
    End Sub

    Private Sub btnMiningZoomOut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMiningZoomOut.Click
        Me.gdviewerminingOverview.ZoomOUT()
    End Sub

    Private Sub btnMiningRotate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMiningRotate.Click
        ' Only the viewer's display is rotated. The underlying image is not changed.
        Me.gdviewerminingOverview.RotateView(Drawing.RotateFlipType.Rotate90FlipNone)
    End Sub

    Private Sub btnBrowseFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseFolder.Click
        If FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            Me.txtDocTypeDestFolder.Text = FolderBrowserDialog1.SelectedPath
            ' The chosen folder is copied into MiningProps at once, as well as into the text box,
            ' so it is part of the profile even before the form fields are read back.
            MiningProps.DestinationFolder = Me.txtDocTypeDestFolder.Text
        End If
    End Sub

    Private Sub btnBrowseSourceFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseSourceFolder.Click
        If FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            Me.txtDocTypeSourceFolder.Text = FolderBrowserDialog1.SelectedPath
            MiningProps.SourceFolder = Me.txtDocTypeSourceFolder.Text
        End If
    End Sub

    Private Sub btnClearROI_CheckedChanged(sender As Object, e As System.EventArgs) Handles btnClearROI.CheckedChanged
        ' Clears the drawn zones when the toggle's checked state changes, in either direction.
        ClearZones()
    End Sub

    Private Sub cmbDocTypeFileName_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbDocTypeFileName.SelectedIndexChanged
        ' Index 0 clears the pattern. Any other index runs the token lookup, but the token it
        ' returns is not used here. Text is appended only through the paste button.
        If sender.SelectedIndex = 0 Then
            txtDocTypeFileName.Text = ""
        Else
            UpdateDocTypeName(cmbDocTypeFileName.SelectedIndex)
        End If
    End Sub

    Private Sub cmbDocTypeFolderName_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbDocTypeFolderName.SelectedIndexChanged
        If sender.SelectedIndex = 0 Then
            txtDocTypeFolderName.Text = ""
        End If

        ' Index 0 clears the folder pattern. Other indexes run the folder token lookup without
        ' appending its result.
        If sender.SelectedIndex = 0 Then
            txtDocTypeFolderName.Text = ""
        Else
            UpdateDocTypeFolderName(cmbDocTypeFolderName.SelectedIndex)
        End If
    End Sub

    ''' <summary>
    ''' Turns the profile editing controls on or off as a group. The edit handler enables them
    ''' before loading and disables them when loading fails. Any exception here is ignored.
    ''' </summary>
    Private Sub enableDocTypeEditing(ByVal inMode As Boolean)
        Try
            Me.btnDocTypeSaveProfile.Enabled = inMode
            Me.btnSetField1Zone.Enabled = inMode
            Me.btnSetField2Zone.Enabled = inMode
            Me.btnSetField3Zone.Enabled = inMode
            Me.btnDocTypeFolderNamePaste.Enabled = inMode
            Me.btnDocTypeNamePaste.Enabled = inMode
            Me.cmbDocTypeFileName.Enabled = inMode
            Me.cmbDocTypeFolderName.Enabled = inMode
            Me.txtDocTypeFileName.Enabled = inMode
            Me.txtDocTypeFolderName.Enabled = inMode
            Me.txtDocTypeDestFolder.Enabled = inMode
            Me.btnBrowseFolder.Enabled = inMode
            Me.btnClearROI.Enabled = inMode
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Loads the selected doc-type profile for editing. Root nodes only enable the editing
    ''' controls. If no node is selected or the load fails, the Catch turns editing off and shows the error.
    ''' </summary>
    Private Sub btnDocTypeEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDocTypeEdit.Click
        Try
            ' When no node is selected, tnode becomes Nothing and reading tnode.Parent raises the
            ' exception that the Catch handles.
            Dim tnode As New DevComponents.AdvTree.Node
            tnode = AdvTreeDocTypes.SelectedNode
            enableDocTypeEditing(True)
            If IsNothing(tnode.Parent) Then
                'this is the document node.
            Else
                Me.lblProfileName.Text = tnode.Text
                ' The node's TagString travels with the viewer in its Tag. The sample path comes
                ' separately from the node's Tag.
                Me.gdviewerminingOverview.Tag = tnode.TagString
                ' Only nodes whose data key contains "doctype" (any case) load a profile. The
                ' "document" branch below does nothing.
                If AdvTreeDocTypes.SelectedNode.DataKeyString.ToLower.Contains("doctype") Then
                    'check if folder or document selected.
                    If AdvTreeDocTypes.SelectedNode.Expanded = True Then
                        AdvTreeDocTypes.SelectedNode.Collapse()
                    Else
                        AdvTreeDocTypes.SelectedNode.Expand()
                    End If
                    CollapseMenuPanel()
                    Dim sampleFileName As String = tnode.Tag
                    Me.btnBrowseForSample.Tag = sampleFileName
                    Me.gdviewerminingOverview.CloseDocument()
                    ClearZones()

                    ' Settings are loaded into MiningProps before LoadDocTypeUI is called with it,
                    ' so the form shows the stored profile and not the previous one.
                    LoadProfileDBSettings(AdvTreeDocTypes.SelectedNode.Text, MiningProps)
                    LoadDocTypeUI(MiningProps)

                    If IO.File.Exists(sampleFileName) Then
                        ' The sample is opened through the PDF path whatever its extension, and
                        ' page 1 is rendered at RenderDPI as in the browse handler.
                        OpenPDFFile(sampleFileName)
                        _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)
                        mvarrenderpage = GDcurrentPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True, 0)
                        ' A bad render status only raises a warning. The returned image is still
                        ' displayed.
                        If GDcurrentPDF.GetStat <> GdPicture14.GdPictureStatus.OK Then
                            popupWarning(GDcurrentPDF.GetStat.ToString)
                        End If
                        Me.gdviewerminingOverview.DisplayFromGdPictureImage(mvarrenderpage)
                        Me.gdviewerminingOverview.SetZoomWidthViewer()
                        Me.gdviewerminingOverview.SetVScrollBarPosition(0)

                        If MiningProps.BarcodeMining Then
                            ' Unlike the browse handler, this one writes the barcode page to one
                            ' fixed temporary name, so each edit overwrites the same file.
                            Dim tempbarcodefile As String = Temp_Path() & "samplefile.tif"
                            _gdPictureImaging.SaveAsTIFF(mvarrenderpage, tempbarcodefile, TiffCompression.TiffCompressionAUTO)
                            IRServices.ReadBarcodes(tempbarcodefile, 1, CLng(1), tsProgressBar)
                            ' Page 1's barcode results are copied into the boxes without first
                            ' blanking the IRServices entries for page 1.
                            Me.txtBarcodeConfidence.Text = IRServices.PageConfidence(1)
                            Me.txtBarcodeExtraction.Text = IRServices(1)
                            Me.txtBarcodeType.Text = IRServices.PageBarcodeType(1)

                        End If

                        If MiningProps.TextMining Then
                            LoadOCRZones(MiningProps, 1)
                        End If

                    Else
                        ' Editing goes on without a sample. The profile's settings are already
                        ' loaded, but nothing is rendered.
                        popupNotification("DocType (" & tnode.Text & ") has no sample document.  Please select one")
                    End If
                    ' The save button is relabelled so the next save is shown as an update of this
                    ' profile.
                    Me.btnDocTypeSaveProfile.Text = "Update DocType"
                    Me.TabControlSettings.SelectedTab = Me.TabSettingsMining
                ElseIf AdvTreeDocTypes.SelectedNode.DataKeyString.ToLower.Contains("document") Then
                End If
            End If
        Catch ex As Exception
            enableDocTypeEditing(False)
            popupWarning(ex.Message)
        End Try
    End Sub

    Private Sub btnMiningPan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMiningPan.Click
        Me.gdviewerminingOverview.MouseMode = ViewerMouseMode.MouseModePan
    End Sub

    Private Sub btnClearROI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClearROI.Click
        ClearZones()
    End Sub

    Private Sub btnCheckForUpdates_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub btnIndexClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnIndexClose.Click
        Try
            ' Releases every GdPicture image the process holds, not just the indexing one. Handles
            ' kept in fields such as mvarrenderpage no longer point to live images afterwards.
            GdPictureDocumentUtilities.ReleaseAllGdPictureImages()
            Me.GdViewerIndexing.CloseDocument()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub frmMain_KeyUp(sender As System.Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        ' Escape returns both viewers to the default mouse mode and hides the mouse hint label,
        ' which cancels a pending zone selection.
        If e.KeyCode = Keys.Escape Then
            gdviewerminingOverview.MouseMode = ViewerMouseMode.MouseModeDefault
            GdViewerIndexing.MouseMode = ViewerMouseMode.MouseModeDefault
            lblMouse.Visible = False
        End If
    End Sub

    Private Sub gdviewerminingOverview_KeyUp(sender As System.Object, e As System.Windows.Forms.KeyEventArgs) Handles gdviewerminingOverview.KeyUp
        ' The viewer handles Escape too, because key events go to the focused control. The form's
        ' own handler sees them only when the form has focus or key preview is on.
        If e.KeyCode = Keys.Escape Then
            gdviewerminingOverview.MouseMode = ViewerMouseMode.MouseModeDefault
            GdViewerIndexing.MouseMode = ViewerMouseMode.MouseModeDefault
            lblMouse.Visible = False
        End If
    End Sub
#End Region

End Class
