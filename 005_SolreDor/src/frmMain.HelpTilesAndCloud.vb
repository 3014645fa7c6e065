' Connects the main form's settings controls, ribbon tabs, help tiles and cloud-storage list to
' the shared profile objects DocTypeProps and MiningProps, to GdPicture imaging and to ModDB. Most
' handlers copy a control's new state straight into a profile field. A few also rerun
' ProcessOCRTest or redraw viewer regions so the preview reflects the change. The two enhancement
' previews share m_thresholdedimage: dfLoadAdaptiveResults rebuilds it from m_currentImage, and
' dfLoadEnhancementResults works on clones of it. The cloud handlers change entries through ModDB
' or frmCloudStorage and then reload the list view from the database.
Imports System.IO
Imports DevComponents.DotNetBar

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Form Events"

    ''' <summary>
    ''' sender is read late-bound, so any control with a Checked property works here. The flag is
    ''' written before ProcessOCRTest runs, so a test that reads enhanceProps sees the new value.
    ''' </summary>
    Private Sub chkSmoothOCRTest_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkOCRZoneSmooth.CheckedChanged
        DocTypeProps.enhanceProps.ZoneSmoothEdges = sender.checked
        ProcessOCRTest()
    End Sub

    ''' <summary>
    ''' Remembers which region the user picked, so the delete-zone button just enabled here knows
    ''' its target.
    ''' </summary>
    Private Sub gdviewerminingOverview_RegionSelectedByUser(ByVal RegionID As Integer) Handles gdviewerminingOverview.RegionSelectedByUser
        btnDocTypeDeleteZone.Enabled = True
        mvarSelectedRegion = RegionID
        popupNotification("ZoneAnchor:" & gdviewerminingOverview.GetRegionName(RegionID))
    End Sub

    ''' <summary>
    ''' One handler serves all five zone boxes. It does nothing unless text mining is on. Each box's
    ''' Tag holds "1" or "0", and MandatoryZones is rebuilt from all five Tags in zone order. For
    ''' example, with zones 1 and 3 ticked and the others cleared, it becomes "1|0|1|0|0". A box
    ''' that was never toggled contributes whatever its Tag already holds.
    ''' </summary>
    Private Sub chkZone1_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkZone1.CheckedChanged, chkZone2.CheckedChanged, chkZone3.CheckedChanged, chkZone4.CheckedChanged, chkZone5.CheckedChanged
        If MiningProps.TextMining Then
            If sender.checked Then
                sender.textcolor = Color.LightGreen
                sender.Tag = "1"
                popupNotification("This zone is required input")
            Else
                sender.textcolor = Color.White
                sender.Tag = "0"
                popupWarning("This zone is not required")
            End If
            DocTypeProps.MandatoryZones = chkZone1.Tag & "|" & chkZone2.Tag & "|" & chkZone3.Tag & "|" & chkZone4.Tag & "|" & chkZone5.Tag
        End If
    End Sub

    Private Sub txtOCRSettingsRegex_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtOCRSettingsRegex.TextChanged

        Try
            ' The combo is zero-based and Fields is read from one, so the first entry maps to
            ' Fields(1). With nothing selected, SelectedIndex is -1 and the index becomes 0. Any
            ' failure in the lookup is ignored, so typing never raises an error.
            Dim selectedZone As Integer = cmbZoneSelector.SelectedIndex + 1
            MiningProps.Fields(selectedZone).RegexRule = txtOCRSettingsRegex.Text
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Keeps only the ASCII letters A–Z and a–z, the same set the anchor OCR whitelist uses. For
    ''' example, typing "ab1c" removes the "1". The reassignment re-enters this handler with "abc",
    ''' which stores AnchorString. The outer call then stores the same text again.
    ''' </summary>
    Private Sub txtAnchorWord_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtAnchorWord.TextChanged
        Dim alphabet As String = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ"
        Dim anchor As String = txtAnchorWord.Text
        For Each letter As Char In anchor
            If Not alphabet.Contains(letter) Then
                ' This removes the first rejected character. Assigning Text raises this handler
                ' again, so the shortened text is checked once more.
                txtAnchorWord.Text = anchor.Remove(anchor.IndexOf(letter), 1)
                ' Puts the caret back at the end, because replacing Text would otherwise move it.
                txtAnchorWord.Select(txtAnchorWord.Text.Length, 0)
                Exit For
            End If
        Next
        MiningProps.AnchorString = txtAnchorWord.Text
    End Sub

    ''' <summary>
    ''' mvarAnchorROIRegion is the region id returned by DisplayBoxes in the show-anchors handler.
    ''' Before that handler has run, it holds its default value.
    ''' </summary>
    Private Sub btnAnchorROI_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAnchorROI.Click
        gdviewerminingOverview.SetRegionEditable(mvarAnchorROIRegion, True)
    End Sub

    ''' <summary>
    ''' The whole action only runs after the user answers Yes to the confirmation box.
    ''' </summary>
    Private Sub btnQCClearAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear2.Click
        Try
            If MsgBox("Are you sure you want to permanently remove all quality control files?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                ' The database is cleared first. If that throws, the catch skips the UI reset and
                ' shows the error, so the tree still lists the files.
                ModDB.dbClearQCFiles()
                ' Only the children of the first root node are cleared, so the root itself stays
                ' in place.
                TreeGXQA.Nodes(0).Nodes.Clear()
                ' Both viewers are closed so that neither keeps showing a page from a file that
                ' was just removed.
                GdViewerIndexing.CloseDocument()
                GdViewerIndexing.Clear()
                GDcurrentPDF.CloseDocument()
                txtQCReason.Text = ""
                TreeGXQA.Refresh()
            End If

        Catch ex As Exception
            popupWarning("Warning " & ex.Message)
        End Try
    End Sub


    Private Sub txtQAFolder_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtQAFolder.TextChanged
        ' The QC folder follows every keystroke, including half-typed paths.
        QCFolder = sender.text
    End Sub

    Private Sub chkRejectIfNoFirstPageBC_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkRejectIfNoFirstPageBC.CheckedChanged
        DocTypeProps.RejectOnNoFirstPageBardcode = sender.checked
    End Sub

    ''' <summary>
    ''' Ticking the box OCRs the anchor region of the current render page using a letters-only
    ''' whitelist. It then draws boxes for the anchor word on the overview viewer. The region id
    ''' that DisplayBoxes returns is kept for btnAnchorROI. Unticking the box hides the word box and
    ''' removes every region from the viewer, not only the anchor boxes. Any exception, including an
    ''' OCR failure, ends the handler silently before any boxes are drawn.
    ''' </summary>
    Private Sub chkShowAnchors_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkShowAnchors.CheckedChanged
        Dim intImageRenderDPIHorizontallyx As Integer
        Dim intImageRenderDPIVerticallyy As Integer
        Dim intAnchorOcrX As Integer
        Dim intAnchorOcrY As Integer
        Try

            MiningProps.HasAnchorString = sender.checked
            If sender.checked Then
                txtAnchorWord.Visible = True
                If MiningProps.HasAnchorString Then
                    popupNotification("OCRing for Zone Anchors")
                    ' Lets the toast paint before the OCR call blocks the UI thread.
                    Application.DoEvents()

                    Dim imageWidth = _gdPictureImaging.GetWidth(mvarrenderpage)
                    Dim imageHeight = _gdPictureImaging.GetHeight(mvarrenderpage)
                    ' The page's DPI values are kept so that DisplayBoxes can place the boxes on
                    ' the rendered page.
                    intImageRenderDPIHorizontallyx = CInt(_gdPictureImaging.GetHorizontalResolution(mvarrenderpage))
                    intImageRenderDPIVerticallyy = CInt(_gdPictureImaging.GetVerticalResolution(mvarrenderpage))
                    Dim whitelist As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"
                    ' The OCR is limited to the rectangle stored in MiningProps.AnchorROI.
                    IRServices.GDSetOCRROI(MiningProps.AnchorROI.X, MiningProps.AnchorROI.Y, MiningProps.AnchorROI.Width, MiningProps.AnchorROI.Height)
                    IRServices.GDOcrClipboard("", mvarrenderpage, intAnchorOcrX, intAnchorOcrY, whitelist)

                End If

                mvarAnchorROIRegion = IRServices.DisplayBoxes(gdviewerminingOverview, intImageRenderDPIHorizontallyx, intImageRenderDPIVerticallyy, MiningProps.AnchorString)
            Else
                gdviewerminingOverview.RemoveAllRegions()
                txtAnchorWord.Visible = False

            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub chkOCRZoneDespeckle_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkOCRZoneDespeckle.CheckedChanged
        DocTypeProps.enhanceProps.ZoneRemoveSpeckles = sender.checked
        ProcessOCRTest()
    End Sub


    Private Sub cmbPrivacyWorkflow_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbPrivacyWorkflow.SelectedIndexChanged
        ' Both the identity-settings group and the pattern combo are rebuilt from the database for
        ' the workflow name now shown in the combo.
        ModDB.dbBuildPrivacyUI(gboxIDentitySettings, cmbPrivacyWorkflow.Text)
        ModDB.dbGetPrivacyStrings(ComboPatterns, cmbPrivacyWorkflow.Text)

    End Sub

    Private Sub AdvTreeDocTypes_NodeClick(ByVal sender As System.Object, ByVal e As DevComponents.AdvTree.TreeNodeMouseEventArgs) Handles AdvTreeDocTypes.NodeClick

        ' The TryCast result is replaced right away, so the node used is the tree's current
        ' selection, not the event sender.
        Dim selectednode As DevComponents.AdvTree.Node = TryCast(sender, DevComponents.AdvTree.Node)
        selectednode = AdvTreeDocTypes.SelectedNode
        btnSaveDocType.Tag = "Update"
        RibbonBarProfiles.Refresh()
        RibbonPanel5.Refresh()
        enableDocTypeEditing(True)
        ' Clicking a top-level node still enables editing and marks the save button as an update.
        ' Only a child node resets to page 1 and loads the document type by its text.
        If Not IsNothing(selectednode.Parent) Then
            intCurrentPage = 1
            LoadDocType(selectednode.Text)
        End If

    End Sub

    ''' <summary>
    ''' ToastBackColor is set before Show, so each helper chooses its own colour. This red warning
    ''' uses a 5000 timeout, longer than the 4000 used by the other two helpers. Afterwards it sets
    ''' the colour back to light blue.
    ''' </summary>
    Private Sub popupWarning(ByVal inString As String)
        Try
            ToastNotification.ToastBackColor = Color.Red
            ToastNotification.Show(Me, inString, My.Resources._513_light_bulb, 5000, CType(4, eToastGlowColor), eToastPosition.MiddleCenter)
            ToastNotification.ToastBackColor = Color.LightBlue
        Catch
            ' This could go wrong if something is left un-disposed
        End Try

    End Sub

    Private Sub popupNotification(ByVal inString As String)
        Try
            ToastNotification.ToastBackColor = Color.DarkGreen
            ToastNotification.Show(Me, inString, My.Resources._513_light_bulb, 4000, CType(4, eToastGlowColor), eToastPosition.MiddleCenter)
        Catch
            ' This could go wrong if something is left un-disposed
        End Try

    End Sub

    ''' <summary>
    ''' This is the same as popupNotification except for the purple colour and its position at the
    ''' top centre.
    ''' </summary>
    Private Sub popupFreemium(ByVal inString As String)
        Try
            ToastNotification.ToastBackColor = Color.MediumPurple
            ToastNotification.Show(Me, inString, My.Resources._513_light_bulb, 4000, CType(4, eToastGlowColor), eToastPosition.TopCenter)
        Catch
            ' This could go wrong if something is left un-disposed
        End Try

    End Sub


    ''' <summary>
    ''' Builds the "after" preview. If no thresholded base exists yet, it loads one from the sample
    ''' file. It then clones that base and applies the chosen filters to the clone only. Because the
    ''' base is never changed, repeated slider moves always start from the same image. With adaptive
    ''' cleanup on, Bradley is used for simple thresholding and Sauvola otherwise. With it off, AT
    ''' is used. The sensitivity slider is divided by 100, so 35 becomes 0.35.
    ''' </summary>
    Private Sub dfLoadEnhancementResults()

        Try
            If m_thresholdedimage = 0 Then
                m_thresholdedimage = _gdPictureImaging.CreateGdPictureImageFromFile(MiningProps.SampleFile)
                _gdPictureImaging.GetStat()

            End If

            ' Set the mouse pointer to an hourglass, in case this takes a little time.
            Me.Cursor = Cursors.WaitCursor

            Dim newimage As Integer = _gdPictureImaging.CreateClonedGdPictureImage(m_thresholdedimage)
            ' previewImage is Static, so it keeps the last displayed clone between calls. It is
            ' released before the new clone replaces it, which leaves at most one preview image
            ' held at a time.
            Static previewImage As Integer

            If chkPerformAdaptiveCleanup.Checked Then
                If chkSettingsSimpleThresholding.Checked Then

                    _gdPictureImaging.ConvertTo1BppBradley(newimage, sldSettingsThreshold.Value)
                Else

                    _gdPictureImaging.ConvertTo1BppSauvola(newimage, sldSettingsSensitivity.Value / 100, sldSettingsThreshold.Value, intSettingsSmoothingKernel.Value)
                End If
            Else
                _gdPictureImaging.ConvertTo1BppAT(newimage, sldSettingsThreshold.Value)
            End If

            Dim HasEdgeSmoothing As Boolean = chkSettingsSmoothEdges.Checked

            If chkSettingsDespeckle.Checked Then
                ' When despeckle is on, the advanced pass runs at the slider strength and is
                ' followed by the vigorous pass.
                _gdPictureImaging.FxBitonalDespeckleAdvanced(newimage, CType(0, GdPicture14.DespeckleType), sldSettingsDespeckleStrength.Value)
                _gdPictureImaging.FxBitonalVigorousDespeckle(newimage, True)

            End If

            If chkSettingsDeskew.Checked Then
                _gdPictureImaging.AutoDeskew(newimage)
            End If


            If chkSettingsThicken.Checked Then
                _gdPictureImaging.FxBitonalDilate8(newimage)
            End If

            GdViewerEnhanceAfter.Clear()
            If previewImage <> 0 Then _gdPictureImaging.ReleaseGdPictureImage(previewImage)
            previewImage = newimage
            If newimage > 0 Then
                GdViewerEnhanceAfter.DisplayFromGdPictureImage(newimage)
                Dim iLeft, iTop, iWidth As Integer, iHeight As Integer
                ' The after viewer is zoomed to the exact area shown in the before viewer, so the
                ' two previews line up.
                GdViewerEnhanceBefore.GetDisplayedArea(iLeft, iTop, iWidth, iHeight)
                GdViewerEnhanceAfter.ZoomArea(iLeft, iTop, iWidth, iHeight)
                GdViewerEnhanceAfter.Refresh()

            End If

            Me.Cursor = Cursors.Default        ' Restore the appearance of the pointer
        Catch ex As Exception
            popupWarning("Warning " & ex.Message)
            ' The cursor is reset on both paths, so a failure never leaves the wait cursor
            ' showing.
            Me.Cursor = Cursors.Default        ' Restore the appearance of the pointer

        End Try

    End Sub

    Private Sub cmbSKewTolerance_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbSKewTolerance.ValueChanged
        ' If Value is fractional, Convert.ToInt32 rounds it to the nearest integer, with ties
        ' going to the even number.
        DocTypeProps.SkewTolerance = Convert.ToInt32(cmbSKewTolerance.Value)

    End Sub


    Private Sub AdvTreeRoot_NodeClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AdvTreeRoot.NodeClick
        lblProfileName.Text = "None Selected"
    End Sub

    ''' <summary>
    ''' Either change of state jumps to the mining settings tab. The same is done for the
    ''' text-mining box below.
    ''' </summary>
    Private Sub ChkMineForBarcodes_CheckedChanged(ByVal sender As System.Object, ByVal e As DevComponents.DotNetBar.CheckBoxChangeEventArgs) Handles chkMineForBarcodes.CheckedChanged
        TabControlSettings.SelectedTab = TabSettingsMining
    End Sub


    Private Sub RibbonTabHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RibbonTabHelp.Click
        tabMain.SelectedTab = TabItemHelp
        ' Moves the main container down so it starts just below the ribbon.
        scMain.Top = RibbonControlMain.Height
    End Sub

    Private Sub RibbonTabProcess_Click(sender As Object, e As EventArgs) Handles RibbonTabProcess.Click
        tabMain.SelectedTab = TabItemWatch
        scHome.SplitterDistance = 25
        HideMenuPanel()
        LoadWatch()

    End Sub


    Private Sub ChkOCRMining_CheckedChanged(ByVal sender As System.Object, ByVal e As DevComponents.DotNetBar.CheckBoxChangeEventArgs) Handles chkTextMining.CheckedChanged
        TabControlSettings.SelectedTab = TabSettingsMining
    End Sub


    Private Sub RibbonTabPrivacy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles RibbonTabPrivacy.Click
        tabMain.SelectedTab = tabAuditor
        ' The audit tree is filled using the current search text and date before the layout is
        ' adjusted.
        ModDB.FillNOdeWithPrivacyInfractions(AdvTreeAuditUsers, ModDB.strPrivacyAuditConn, txtAuditSearch.Text, DateInputAuditor.Value)
        scHome.SplitterDistance = 105
        HideMenuPanel()
    End Sub

    Private Sub RadioButton2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton2.CheckedChanged

    End Sub

    Private Sub chkShowAnchors_CheckedChanged(sender As Object, e As DevComponents.DotNetBar.CheckBoxChangeEventArgs)


    End Sub

    Private Sub RibbonTabBookmarks_Click(sender As Object, e As EventArgs) Handles RibbonTabBookmarks.Click
        scHome.SplitterDistance = 105

    End Sub

    Private Sub RibbonBarHelp_ItemClick(sender As Object, e As EventArgs) Handles RibbonBarHelp.ItemClick

    End Sub
#End Region


#Region "BasicControllerEnhancementCode"

    ''' <summary>
    ''' Each help tile opens the same training page with the system's default handler for web
    ''' addresses. If that fails to start, the failure is ignored.
    ''' </summary>
    Private Sub mtLoadingFiles_Click(sender As Object, e As EventArgs) Handles mtLoadingFiles.Click

        Try
            Process.Start("https://www.vendor.example/help/imageramp-training")
        Catch ex As Exception

        End Try

    End Sub

#End Region

    Private Sub mtDocSizing_Click(sender As Object, e As EventArgs) Handles mtDocSizing.Click
        Try
            Process.Start("https://www.vendor.example/help/imageramp-training")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub mtManagePages_Click(sender As Object, e As EventArgs) Handles mtManagePages.Click
        Try
            Process.Start("https://www.vendor.example/help/imageramp-training")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub mtAnnotating_Click(sender As Object, e As EventArgs) Handles mtAnnotating.Click
        Try
            Process.Start("https://www.vendor.example/help/imageramp-training")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub mtPrivacy_Click(sender As Object, e As EventArgs) Handles mtPrivacy.Click
        Try
            Process.Start("https://www.vendor.example/help/imageramp-training")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub mtScanSnap_Click(sender As Object, e As EventArgs) Handles mtScanSnap.Click
        Try
            Process.Start("https://www.vendor.example/help/imageramp-training")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub mtSecurity_Click(sender As Object, e As EventArgs) Handles mtSecurity.Click
        Try
            Process.Start("https://www.vendor.example/help/imageramp-training")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub mtPrint_Click(sender As Object, e As EventArgs) Handles mtPrint.Click
        Try
            Process.Start("https://www.vendor.example/help/imageramp-training")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub mtNLP_Click(sender As Object, e As EventArgs) Handles mtNLP.Click

    End Sub



    ''' <summary>
    ''' When the selection clears, SelectedItems(0) throws and the catch skips enabling the buttons.
    ''' The delete and edit handlers disable the buttons themselves.
    ''' </summary>
    Private Sub lvCloudStorage_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvCloudStorage.SelectedIndexChanged
        Try
            Dim strCloudID As String = lvCloudStorage.SelectedItems(0).Tag
            Dim intSelectedIndex As Integer = lvCloudStorage.SelectedIndices(0)
            btnCloudDelete.Enabled = True
            btnCloudEdit.Enabled = True

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Every field starts empty except the cloud name, which is taken from the selected row if
    ''' there is one. The dialog is modal. The list is reloaded once it closes, whatever the user
    ''' chose.
    ''' </summary>
    Private Sub btnCloudAdd_Click(sender As Object, e As EventArgs) Handles btnCloudAdd2.Click
        Dim strTitle As String = ""
        Dim strADsPath As String = ""
        Dim strUsername As String = ""
        Dim strPassword As String = ""
        Dim strFieldNameUsr As String = ""
        Dim strFieldNamepwd As String = ""
        Dim strCloudName As String = ""

        If lvCloudStorage.SelectedItems.Count > 0 Then
            strCloudName = lvCloudStorage.Items(lvCloudStorage.SelectedIndices(0)).Text
        End If

        Dim dlgCloudSTorage As New frmCloudStorage("Add", strFieldNameUsr, strCloudName, strFieldNamepwd, strTitle, strADsPath, strUsername, strPassword)
        dlgCloudSTorage.ShowDialog()
        ModDB.dbFillLVwithCloudStorage(lvCloudStorage, indexConnString)

    End Sub

    Private Sub btnCloudDelete_Click(sender As Object, e As EventArgs) Handles btnCloudDelete.Click
        If lvCloudStorage.SelectedItems.Count > 0 Then
            ' The row is removed from the list only when the database delete reports success. The
            ' buttons are disabled either way.
            If ModDB.DBDeleteCloudStorageByIndex(lvCloudStorage.SelectedItems(0).Tag) Then

                lvCloudStorage.Items.Remove(lvCloudStorage.SelectedItems(0))
            End If
            btnCloudEdit.Enabled = False
            btnCloudDelete.Enabled = False
        Else
            MsgBox("Warning, no cloud storage item was selected to delete")
        End If
    End Sub

    Private Sub btnCloudEdit_Click(sender As Object, e As EventArgs) Handles btnCloudEdit.Click
        If lvCloudStorage.SelectedItems.Count > 0 Then
            ' The row's Tag holds the storage id, and sub-items 1 to 3 hold the name, type and
            ' extra value. The row therefore needs at least four columns.
            Dim CCID As String = lvCloudStorage.SelectedItems(0).Tag.ToString
            Dim strCloudName As String = lvCloudStorage.SelectedItems(0).SubItems(1).Text.ToString
            Dim strCloudType As String = lvCloudStorage.SelectedItems(0).SubItems(2).Text.ToString
            Dim strExtra As String = lvCloudStorage.SelectedItems(0).SubItems(3).Text

            Dim strTitle As String = ""
            Dim strADsPath As String = ""
            Dim strUsername As String = ""
            Dim strPassword As String = ""
            ' The title, path, username and password start out empty. They are passed with the id
            ' and type to dbGetCloudStorageData before being handed to the dialog.
            ModDB.dbGetCloudStorageData(CCID, strCloudType, strTitle, strADsPath, strUsername, strPassword)
            Dim strCloudName2 As String = lvCloudStorage.Items(lvCloudStorage.SelectedIndices(0)).Text
            Dim dlgCloudSTorage As New frmCloudStorage(CCID, strCloudName, strCloudType, strExtra, strTitle, strADsPath, strUsername, strPassword)
            dlgCloudSTorage.ShowDialog()
            ModDB.dbFillLVwithCloudStorage(lvCloudStorage, indexConnString)
            btnCloudEdit.Enabled = False
            btnCloudDelete.Enabled = False

        Else
            MsgBox("Warning, no cloud storage item was selected to edit")

        End If

    End Sub

    ''' <summary>
    ''' Rebuilds m_thresholdedimage from the current page. This becomes the base that
    ''' dfLoadEnhancementResults later clones. The previous base is released first so that its
    ''' handle is not kept. If cloning fails and returns 0, the method exits before the wait cursor
    ''' is set. The mapping is the reverse of the enhancement preview: simple thresholding uses AT
    ''' here, and the adaptive setting uses Sauvola. Despeckle strength comes from DocTypeProps, not
    ''' from the slider.
    ''' </summary>
    Private Sub dfLoadAdaptiveResults()

        Try
            Dim newpagesize As Long
            Dim ExtraImageRAMPTIFFPath As String = Temp_Path() & "OriginalPage.jpg"

            If selectedPage = 0 Then selectedPage = 1

            If m_thresholdedimage <> 0 Then _gdPictureImaging.ReleaseGdPictureImage(m_thresholdedimage)
            m_thresholdedimage = _gdPictureImaging.CreateClonedGdPictureImage(m_currentImage)

            If m_thresholdedimage = 0 Then
                _gdPictureImaging.GetStat()
                _gdPictureImaging.GetWidth(m_currentImage)
                _gdPictureImaging.GetHeight(m_currentImage)
                Exit Sub

            End If

            ' Set the mouse pointer to an hourglass, in case this takes a little time.
            Me.Cursor = Cursors.WaitCursor

            If Not chkSettingsSimpleThresholding.Checked Then
                _gdPictureImaging.ConvertTo1BppSauvola(m_thresholdedimage, sldSettingsSensitivity.Value / 100, sldSettingsThreshold.Value, intSettingsSmoothingKernel.Value)
            Else
                _gdPictureImaging.ConvertTo1BppAT(m_thresholdedimage, sldSettingsThreshold.Value)
            End If
            If chkSettingsDespeckle.Checked Then _gdPictureImaging.FxBitonalDespeckleAdvanced(m_thresholdedimage, CType(0, GdPicture14.DespeckleType), DocTypeProps.enhanceProps.DespeckleStrength)
            If chkSettingsThicken.Checked Then _gdPictureImaging.FxBitonalDilate8(m_thresholdedimage)

            Dim _tiffcompression As GdPicture14.TiffCompression = GdPicture14.TiffCompression.TiffCompressionCCITT4
            ' The thresholded page is saved with CCITT4 TIFF compression so its file size can be
            ' measured.
            _gdPictureImaging.SaveAsTIFF(m_thresholdedimage, ExtraImageRAMPTIFFPath, _tiffcompression)

            Dim intbackgroundcolor As Integer = _gdPictureImaging.CountUniqueColors(m_thresholdedimage)
            If intbackgroundcolor > 1000 Then intbackgroundcolor = intbackgroundcolor / 1000

            Dim fi As New FileInfo(ExtraImageRAMPTIFFPath)

            ' The estimated page size in KB is the file length divided by 1024 plus 40. For a
            ' 102400-byte file that gives 140. The dial shows the percentage saved against
            ' OriginalPageSize. With an original of 500, that is (500−140)×100/500 = 72.
            newpagesize = fi.Length / 1024 + 40
            CircProgThreshold.Value = ((OriginalPageSize - newpagesize) * 100) / OriginalPageSize

            Me.Cursor = Cursors.Default        ' Restore the appearance of the pointer
        Catch ex As Exception
            popupWarning("Warning " & ex.Message)
            Me.Cursor = Cursors.Default        ' Restore the appearance of the pointer

        End Try

    End Sub

    Private Sub btnRefreshProfiles_Click(sender As Object, e As EventArgs) Handles btnRefreshProfiles.Click
        reloadCurrentDBDocTypes()
    End Sub

    Private Sub cmbSourceCloud_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbSourceCloud.SelectedIndexChanged
        Try

            ' Returns early on an empty name, since lookups by name need a value.
            If IsNothing(cmbSourceCloud.Text) = True Then Exit Sub
            If cmbSourceCloud.Text = "" Then Exit Sub
            Me.Cursor = Cursors.WaitCursor
            IRSession.strCloudName = cmbSourceCloud.Text
            ' Loads the storage type and four fields by name, and tells the worker thread which
            ' cloud type to use.
            ModDB.dbGetCloudStorageDatabyName(IRSession.strCloudName, IRSession.strCloudType, oathfield1, oathfield2, oathfield3, oathfield4)
            clsWorkerThread.CloudType = IRSession.strCloudType
            ' The type is lower-cased, so matching ignores case. If the type is Nothing, ToLower
            ' throws and the error appears in a message box.
            Select Case IRSession.strCloudType.ToLower
                Case "amazons3"

                Case "dropbox"
                    ' A Dropbox token already held in the session replaces the fourth stored
                    ' field.
                    If IRSession.DropBoxAuth = "" Then
                    Else
                        oathfield4 = IRSession.DropBoxAuth
                    End If

                Case "sharepoint"
                    ' For SharePoint, the four fields are read in order as the address, the user,
                    ' the password and the folder.
                    IRSession.SharepointURI = oathfield1
                    IRSession.SharepointUser = oathfield2
                    IRSession.SharepointPwd = oathfield3
                    IRSession.SharepointFolder = oathfield4

                Case "ftp", "sftp"

            End Select

            ' The source folder is marked with a prefix, so choosing "Box1" shows
            ' "CloudService:Box1".
            txtDocTypeSourceFolder.Text = "CloudService:" & cmbSourceCloud.Text
            Me.Cursor = Cursors.Default    ' Restore the appearance of the pointer

        Catch ex As Exception
            Me.Cursor = Cursors.Default    ' Restore the appearance of the pointer

            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub chkDestCloud_CheckedChanged(sender As Object, e As EventArgs) Handles chkDestCloud.CheckedChanged
        ' While cloud output is chosen, the folder box is narrowed and disabled, and the
        ' destination combo is shown aligned with it. The combo is loaded with destination
        ' sources. Unticking restores the folder box width to the group width minus 300 and hides
        ' the combo.
        If chkDestCloud.Checked Then
            txtDocTypeDestFolder.Width = 300
            cmbDestCloud.Visible = True
            txtDocTypeDestFolder.Enabled = False
            cmbDestCloud.Top = txtDocTypeDestFolder.Top
            ModDB.DBLoadCloudSourcestoComboBox(cmbDestCloud, "Destination")
        Else
            txtDocTypeDestFolder.Width = gboxFolder.Width - 300
            cmbDestCloud.Visible = False
            txtDocTypeDestFolder.Enabled = True

        End If
    End Sub
End Class
