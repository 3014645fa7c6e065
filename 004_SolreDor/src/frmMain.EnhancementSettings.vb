' Handles the main form's processing-settings controls: each handler copies a checkbox, slider,
' number box or combo value into the shared DocTypeProps, enhanceProps, MiningProps, IndexProps or
' OCRSettings objects. Image-enhancement changes then call dfLoadEnhancementResults to re-render
' the before/after preview, and OCR-zone changes call ProcessOCRTest. UpdateTileCounts fills the
' dashboard tiles with counts from the audit database. Paired image viewers are kept in step by
' copying one viewer's displayed area onto the other. Zone selection and deletion keep the
' overview viewer's regions, the per-zone UI fields and MiningProps.Fields (indexed from 1) in
' agreement. Small helpers show coloured toast messages.
Imports System.Data.SqlClient
Imports System.Drawing.Drawing2D
Imports restsharp
Imports SoftekBarcodeNet
Imports System.text

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs six COUNT queries against the audit connection and writes each result into a tile as
    ''' text markup. The Processed tile combines two counts: Completed files, then Split documents
    ''' on a second line.
    ''' </summary>
    Private Sub UpdateTileCounts()
        Try
            Dim dsResults As New DataSet

            Dim sQuery As String = "SELECT count(ID) as SearchCount FROM DocsProcessed WHERE STATUS='QC' "
            Dim intCount As Integer

            Dim s1 As String
            s1 = ""



            dsResults = ModDB.getDataSet(sQuery & s1, ModDB.strPrivacyAuditConn, ModCCP.IRSession.AuditDBType)
            ' Only the first query stops the method when no table comes back, so no tile changes.
            ' The later queries fall back to a count of 0 instead.
            If dsResults.Tables.Count = 0 Then
                Exit Sub
            End If

            ' A COUNT query returns one row even when nothing matches, so Rows(0) holds the count,
            ' which is 0 in that case.
            intCount = dsResults.Tables(0).Rows(0).Item("SearchCount")
            mtQA.Text = "<br/><b><font size=""+8""> " & intCount.ToString & "</font><br/></b>"

            dsResults = ModDB.getDataSet("SELECT count(ID) as SearchCount FROM DocsProcessed WHERE STATUS='Completed' " & s1, ModDB.strPrivacyAuditConn, ModCCP.IRSession.AuditDBType)
            intCount = 0
            If dsResults.Tables.Count <> 0 Then
                intCount = dsResults.Tables(0).Rows(0).Item("SearchCount")
            End If
            mtProcessed.Text = "<b><font size=""+6""> " & intCount.ToString & " Files</font></b>"

            dsResults = ModDB.getDataSet("SELECT count(ID) as SearchCount FROM DocsProcessed WHERE STATUS='Split' " & s1, ModDB.strPrivacyAuditConn, ModCCP.IRSession.AuditDBType)
            intCount = 0
            If dsResults.Tables.Count <> 0 Then
                intCount = dsResults.Tables(0).Rows(0).Item("SearchCount")
            End If
            mtProcessed.Text &= "<br/><b><font size=""+5""> " & intCount.ToString & " Splits</font></b>"




            ' LIKE '%Rejected%' counts every status that contains Rejected anywhere, not just an
            ' exact match.
            dsResults = ModDB.getDataSet("SELECT count(ID) as SearchCount FROM DocsProcessed WHERE STATUS LIKE '%Rejected%' " & s1, ModDB.strPrivacyAuditConn, ModCCP.IRSession.AuditDBType)
            intCount = 0
            If dsResults.Tables.Count <> 0 Then
                intCount = dsResults.Tables(0).Rows(0).Item("SearchCount")
            End If


            mtRejects.Text = "<br/><b><font size=""+8""> " & intCount.ToString & "</font><br/></b>"

            dsResults = ModDB.getDataSet("SELECT count(ID) as SearchCount FROM DocsProcessed WHERE STATUS='Pending' " & s1, ModDB.strPrivacyAuditConn, ModCCP.IRSession.AuditDBType)
            intCount = 0
            If dsResults.Tables.Count <> 0 Then
                intCount = dsResults.Tables(0).Rows(0).Item("SearchCount")
            End If


            mtPendingTasks.Text = "<br/><b><font size=""+8""> " & intCount.ToString & "</font><br/></b>"


            ' This count covers the whole FileInfractions table, with no status filter.
            dsResults = ModDB.getDataSet("SELECT count(ID) as SearchCount FROM FileInfractions  " & s1, ModDB.strPrivacyAuditConn, ModCCP.IRSession.AuditDBType)
            intCount = 0
            If dsResults.Tables.Count <> 0 Then
                intCount = dsResults.Tables(0).Rows(0).Item("SearchCount")
            End If


            mtPrivacyAudit.Text = "<br/><b><font size=""+4""> " & intCount.ToString & " Files</font><br/></b>"


        Catch ex As Exception


        End Try

    End Sub

    ''' <summary>
    ''' Each enhancement handler below follows the same pattern: store the new value in
    ''' DocTypeProps.enhanceProps, then call dfLoadEnhancementResults so the preview shows the
    ''' effect.
    ''' </summary>
    Private Sub intSettingsSmoothingKernel_ValueChanged(sender As Object, e As EventArgs) Handles intSettingsSmoothingKernel.ValueChanged

        DocTypeProps.enhanceProps.AdvSmoothKernel = sender.value
        dfLoadEnhancementResults()

    End Sub

    Private Sub chkSettingsDeskew_CheckedChanged(sender As Object, e As EventArgs) Handles chkSettingsDeskew.CheckedChanged
        DocTypeProps.enhanceProps.StraightenPage = sender.checked
        dfLoadEnhancementResults()
    End Sub

    Private Sub chkSettingsDespeckle_CheckedChanged(sender As Object, e As EventArgs) Handles chkSettingsDespeckle.CheckedChanged
        DocTypeProps.enhanceProps.RemoveSpeckles = sender.checked
        dfLoadEnhancementResults()
    End Sub

    ''' <summary>
    ''' This checkbox and chkPerformDynamicBinarization both write PerformAdaptiveBinarization, so
    ''' whichever was changed last sets the value.
    ''' </summary>
    Private Sub chkPerformAdaptiveCleanup_CheckedChanged(sender As Object, e As EventArgs) Handles chkPerformAdaptiveCleanup.CheckedChanged
        DocTypeProps.enhanceProps.PerformAdaptiveBinarization = sender.checked
        dfLoadEnhancementResults()
    End Sub

    ''' <summary>
    ''' This handler only stores the value and updates the label. The preview re-renders in the
    ''' MouseUp handler, so dragging the slider gives one re-render when the mouse is released
    ''' rather than one per step.
    ''' </summary>
    Private Sub sldSettingsDespeckleStrength_ValueChanged(sender As Object, e As EventArgs) Handles sldSettingsDespeckleStrength.ValueChanged
        DocTypeProps.enhanceProps.DespeckleStrength = sldSettingsDespeckleStrength.Value
        lblDespeckleKernel.Text = "Strength:" & DocTypeProps.enhanceProps.DespeckleStrength.ToString
    End Sub

    ''' <summary>
    ''' The stored ratio is in tenths of a percent, and the label shows it divided by 10. For
    ''' example, 955 is displayed as "more than 95.5% white."
    ''' </summary>
    Private Sub IntegerInput1_ValueChanged(sender As Object, e As EventArgs) Handles intSettingsBlankPageRatio.ValueChanged
        DocTypeProps.enhanceProps.BlankRatio = intSettingsBlankPageRatio.Value
        Dim my As Double = sender.value
        my = my / 10
        chkSettingsRemoveBlankPages.Text = "Remove Blank Pages" & vbCrLf & "more than " & my.ToString("###.#") & "% white."
    End Sub

    Private Sub chkPerformDynamicBinarization_CheckedChanged(sender As Object, e As EventArgs) Handles chkPerformDynamicBinarization.CheckedChanged


        DocTypeProps.enhanceProps.PerformAdaptiveBinarization = sender.checked
        dfLoadEnhancementResults()
    End Sub

    ''' <summary>
    ''' Simple thresholding turns off the sensitivity slider while it is checked, and turns it back
    ''' on when unchecked.
    ''' </summary>
    Private Sub chkSettingsSimpleThresholding_CheckedChanged(sender As Object, e As EventArgs) Handles chkSettingsSimpleThresholding.CheckedChanged
        sldSettingsSensitivity.Enabled = Not sender.checked
        DocTypeProps.enhanceProps.SimpleThresholding = sender.checked
        dfLoadEnhancementResults()
    End Sub

    Private Sub chkSettingsStampFiles_CheckedChanged(sender As Object, e As EventArgs) Handles chkSettingsStampFiles.CheckedChanged
        DocTypeProps.StampBarcodes = sender.checked
    End Sub

    Private Sub sldSettingsDespeckleStrength_MouseUp(sender As Object, e As MouseEventArgs) Handles sldSettingsDespeckleStrength.MouseUp
        dfLoadEnhancementResults()
    End Sub

    Private Sub chkSettingsStampShowText_CheckedChanged(sender As Object, e As EventArgs) Handles chkSettingsStampShowText.CheckedChanged
        DocTypeProps.StampShowText = sender.checked
    End Sub

    Private Sub chkSettingsDisplayVertical_CheckedChanged_1(sender As Object, e As EventArgs) Handles chkSettingsDisplayVertical.CheckedChanged
        DocTypeProps.StampVertical = sender.checked
    End Sub

    ''' <summary>
    ''' Index 0 gives Code128 and 1 gives Code39. Every other index, including -1 when nothing is
    ''' selected, gives QRcode.
    ''' </summary>
    Private Sub cmbSettingsStampEncoding_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbSettingsStampEncoding.SelectedIndexChanged
        If cmbSettingsStampEncoding.SelectedIndex = 0 Then
            DocTypeProps.StampEncoding = "Code128"
        ElseIf cmbSettingsStampEncoding.SelectedIndex = 1 Then
            DocTypeProps.StampEncoding = "Code39"
        Else
            DocTypeProps.StampEncoding = "QRcode"
        End If

    End Sub

    Private Sub intInputSettingsStampYPosition_ValueChanged(sender As Object, e As EventArgs) Handles intInputSettingsStampYPosition.ValueChanged
        DocTypeProps.StampYpos = sender.value

    End Sub

    Private Sub intInputSettingsStampxPosition_ValueChanged(sender As Object, e As EventArgs) Handles intInputSettingsStampXPosition.ValueChanged
        DocTypeProps.StampXpos = sender.value
    End Sub

    Private Sub txtSeparatorScript_TextChanged_1(sender As Object, e As EventArgs) Handles txtSeparatorScript.TextChanged
        DocTypeProps.SeparatorScript = txtSeparatorScript.Text
    End Sub



    ''' <summary>
    ''' Copies the area shown in the before viewer onto the after viewer, so both show the same part
    ''' of the page once the user releases the mouse.
    ''' </summary>
    Private Sub GdViewerEnhanceBefore_MouseUp(sender As Object, e As MouseEventArgs) Handles GdViewerEnhanceBefore.MouseUp
        Dim intstartx As Integer
        Dim intstarty As Integer
        Dim intendy As Integer
        Dim intendx As Integer

        GdViewerEnhanceBefore.GetDisplayedArea(intstartx, intstarty, intendx, intendy)
        GdViewerEnhanceAfter.ZoomArea(intstartx, intstarty, intendx, intendy)
    End Sub

    Private Sub chkSettingsThicken_CheckedChanged(sender As Object, e As EventArgs) Handles chkSettingsThicken.CheckedChanged
        DocTypeProps.enhanceProps.ZoneThickenCharacters = sender.checked
        dfLoadEnhancementResults()
    End Sub

    Private Sub chkSettingsSmoothEdges_CheckedChanged(sender As Object, e As EventArgs) Handles chkSettingsSmoothEdges.CheckedChanged
        DocTypeProps.enhanceProps.ZoneSmoothEdges = sender.checked
        dfLoadEnhancementResults()
    End Sub

    ''' <summary>
    ''' Putting a preset token into the script box raises txtSeparatorScript_TextChanged, which
    ''' stores it in DocTypeProps.SeparatorScript. An index outside 0–2 leaves the text as it is.
    ''' </summary>
    Private Sub cmbStampingScript_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbStampingScript.SelectedIndexChanged
        Select Case cmbStampingScript.SelectedIndex
            Case 0
                txtSeparatorScript.Text = "%filename"
            Case 1
                txtSeparatorScript.Text = "%fullpath"
            Case 2
                txtSeparatorScript.Text = "%filepath"
        End Select


    End Sub

    ''' <summary>
    ''' Any click on the tab strip switches to the Help tab.
    ''' </summary>
    Private Sub tabMain_Click(sender As Object, e As EventArgs) Handles tabMain.Click
        tabMain.SelectedTab = TabItemHelp
    End Sub

    ''' <summary>
    ''' Keeps the after viewer in step with the before viewer whenever the before viewer's zoom
    ''' changes.
    ''' </summary>
    Private Sub GdViewerEnhanceBefore_AfterZoomChange() Handles GdViewerEnhanceBefore.AfterZoomChange
        Dim intstartx As Integer
        Dim intstarty As Integer
        Dim intendy As Integer
        Dim intendx As Integer

        GdViewerEnhanceBefore.GetDisplayedArea(intstartx, intstarty, intendx, intendy)
        GdViewerEnhanceAfter.ZoomArea(intstartx, intstarty, intendx, intendy)
    End Sub

    ''' <summary>
    ''' The combo is zero-based but MiningProps.Fields is used from 1, so index 0 maps to zone 1.
    ''' </summary>
    Private Sub cmbZoneSelector_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbZoneSelector.SelectedIndexChanged
        Try
            Dim selectedZone = cmbZoneSelector.SelectedIndex + 1
            Dim iLeft, iTop, iWidth, iHeight As Integer
            Dim iPage As Integer = 1


            ' The selected zone is recorded before the Fields check. Even when the method exits
            ' early, the form-level selection follows the combo.
            mvarselectedzone = selectedZone
            ' With no fields defined, the method returns before ProcessOCRTest runs.
            If IsNothing(MiningProps.Fields) Then Exit Sub
            If Not IsNothing(MiningProps.Fields(selectedZone).zoneLocation) Then

                Dim strLocation As String = MiningProps.Fields(selectedZone).zoneLocation
                GetZoneLocations(strLocation, iLeft, iTop, iWidth, iHeight, iPage)


                ' Setting this text raises txtOCRSettingsRegex_TextChanged, which writes the same
                ' rule back to the same zone.
                txtOCRSettingsRegex.Text = MiningProps.Fields(selectedZone).RegexRule


                ' When the zone lies on a page other than the selected one, the anchor is
                ' recomputed and the location parsed again before that page is selected. Otherwise
                ' the zone's page is selected again.
                If iPage <> _gdPictureImaging.GetSelectedPage(m_currentImage) Then
                    locGetAnchorPoint(MiningProps, MiningProps.Fields(selectedZone).zoneLocation, m_currentImage)
                    GetZoneLocations(strLocation, iLeft, iTop, iWidth, iHeight, iPage)
                    _gdPictureImaging.SelectPage(m_currentImage, iPage)
                Else
                    _gdPictureImaging.SelectPage(m_currentImage, iPage)
                End If


                ' The previous clip is released before a new one is cloned, so each selection
                ' holds only one clip image.
                _gdPictureImaging.ReleaseGdPictureImage(mvarOCRClip)
                mvarOCRClip = _gdPictureImaging.CreateClonedGdPictureImageArea(m_currentImage, iLeft, iTop, iWidth, iHeight)
                ' The clip is also written to ocrClip.tif in the application folder, overwriting
                ' the file on each selection.
                _gdPictureImaging.SaveAsTIFF(mvarOCRClip, ModCCP.App_Path & "\" & "ocrClip.tif", GdPicture14.TiffCompression.TiffCompressionCCITT4)

                GdViewerOCROriginal.DisplayFromGdPictureImage(mvarOCRClip)
                GdViewerOCROriginal.SetZoomFitViewer()

            End If

            ' Runs whether or not the zone has a location, so the OCR test refreshes on every zone
            ' change once fields exist.
            ProcessOCRTest()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' For a location string that does not start with "aocr" (case is ignored), the anchor offsets
    ''' are reset to 0. Any other string leaves AnchorLeft and AnchorTop as they were.
    ''' </summary>
    Private Sub locGetAnchorPoint(ByRef inMiningProp As MiningDef, ByVal zone1string As String, ByVal ImageID As Integer)
        Try

            Dim localstopwatch As New Stopwatch

            If Not zone1string.ToLower.StartsWith("aocr") Then
                inMiningProp.AnchorLeft = 0
                inMiningProp.AnchorTop = 0
                Exit Sub
            End If


        Catch ex As Exception

        End Try

    End Sub

    Private Sub chkPreserveProperties_CheckedChanged(sender As Object, e As EventArgs) Handles chkPreserveProperties.CheckedChanged
        IndexProps.PreserveIndexValues = sender.checked
    End Sub

    ''' <summary>
    ''' The processed OCR viewer follows the original viewer's zoom only when the processed viewer's
    ''' last status is OK.
    ''' </summary>
    Private Sub GdViewerOCROriginal_AfterZoomChange() Handles GdViewerOCROriginal.AfterZoomChange
        Dim intstartx As Integer
        Dim intstarty As Integer
        Dim intendy As Integer
        Dim intendx As Integer
        Try

            GdViewerOCROriginal.GetDisplayedArea(intstartx, intstarty, intendx, intendy)
            If GdViewerOCRImageProcessed.GetStat = GdPicture14.GdPictureStatus.OK Then
                GdViewerOCRImageProcessed.ZoomArea(intstartx, intstarty, intendx, intendy)
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Scrolling the original OCR viewer is mirrored onto the processed viewer, with the same
    ''' status check as the zoom handler.
    ''' </summary>
    Private Sub GdViewerOCROriginal_ScrollViewer() Handles GdViewerOCROriginal.ScrollViewer
        Dim intstartx As Integer
        Dim intstarty As Integer
        Dim intendy As Integer
        Dim intendx As Integer
        Try

            GdViewerOCROriginal.GetDisplayedArea(intstartx, intstarty, intendx, intendy)
            If GdViewerOCRImageProcessed.GetStat = GdPicture14.GdPictureStatus.OK Then
                GdViewerOCRImageProcessed.ZoomArea(intstartx, intstarty, intendx, intendy)
            End If


        Catch ex As Exception

        End Try


    End Sub

    Private Sub GdViewerOCRImageProcessed_ScrollViewer() Handles GdViewerOCRImageProcessed.ScrollViewer
        Dim intstartx As Integer
        Dim intstarty As Integer
        Dim intendy As Integer
        Dim intendx As Integer
        Try


            GdViewerOCRImageProcessed.GetDisplayedArea(intstartx, intstarty, intendx, intendy)
            If GdViewerOCROriginal.GetStat = GdPicture14.GdPictureStatus.OK Then
            End If


        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Stores BlankPageSize, not BlankRatio, and divides by 10 for the label the same way as the
    ''' handler above.
    ''' </summary>
    Private Sub intInputBlankPageRatio_ValueChanged(sender As Object, e As EventArgs)
        DocTypeProps.enhanceProps.BlankPageSize = sender.value
        Dim my As Double = sender.value
        my = my / 10
        chkSettingsRemoveBlankPages.Text = "Remove Blank Pages" & vbCrLf & "more than " & my.ToString("###.#") & "white."
    End Sub

    Private Sub chkSupressCSVColumns_CheckedChanged(sender As Object, e As EventArgs) Handles chkSupressCSVColumns.CheckedChanged
        DocTypeProps.RemoveCSVHeader = sender.checked

    End Sub

    ''' <summary>
    ''' Stores the position in the list, not the item text, so reordering the list items changes
    ''' what the stored numbers mean.
    ''' </summary>
    Private Sub chkSaveCSVFrequency_SelectedIndexChanged(sender As Object, e As EventArgs) Handles chkSaveCSVFrequency.SelectedIndexChanged
        DocTypeProps.SaveCSVFrequency = chkSaveCSVFrequency.SelectedIndex
    End Sub

    Private Sub btnDocTypeDeleteZone_Click(sender As Object, e As EventArgs) Handles btnDocTypeDeleteZone.Click
        'which region is selected?


        Dim intRegionId As Integer
        Dim blnSelected As Boolean
        ' Checks regions 1 to 5 and stops at the first selected one. When none is selected the
        ' loop ends with intRegionId at 6, and blnSelected is False.
        For intRegionId = 1 To 5
            blnSelected = gdviewerminingOverview.GetRegionSelected(intRegionIDs(intRegionId))
            If blnSelected Then
                Exit For
            End If
        Next

        ' Removes the region from the overview viewer and clears that zone's location, OCR
        ' characters and regex. Fields share their numbering with intRegionIDs.
        If blnSelected Then
            gdviewerminingOverview.RemoveRegionByID(intRegionIDs(intRegionId))
            MiningProps.Fields(intRegionId).zoneLocation = ""
            MiningProps.Fields(intRegionId).ocrChars = ""
            MiningProps.Fields(intRegionId).RegexRule = ""

        End If


        ' The delete button is disabled in both cases. It is enabled again when the user selects a
        ' region in the overview viewer.
        btnDocTypeDeleteZone.Enabled = False
        If Not blnSelected Then Exit Sub

        ' Clears the matching simple-field tag and the regex label so the zone UI agrees with the
        ' cleared field.
        Select Case intRegionId
            Case 1
                txtSimpleField1.Tag = ""
                lblZone1Regex.Text = ""
            Case 2
                txtSimpleField2.Tag = ""
                lblZone2Regex.Text = ""
            Case 3
                txtSimpleField3.Tag = ""
                lblZone3Regex.Text = ""
            Case 4
                txtSimpleField4.Tag = ""
                lblZone4Regex.Text = ""

            Case 5
                txtSimpleField5.Tag = ""
                lblZone5Regex.Text = ""
        End Select


        MiningProps.Fields(intRegionId).zoneLocation = ""

    End Sub

    ''' <summary>
    ''' OCR-zone handlers store the option and then run ProcessOCRTest, so the processed zone image
    ''' updates at once.
    ''' </summary>
    Private Sub chkOCRThickenCharacters_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRThickenCharacters.CheckedChanged
        DocTypeProps.enhanceProps.ZoneThickenCharacters = chkOCRThickenCharacters.Checked
        ProcessOCRTest()
    End Sub

    ''' <summary>
    ''' Remove-grid-lines is stored in two places, the OCR settings and the zone enhancement
    ''' properties.
    ''' </summary>
    Private Sub chkOCRRemoveGridLines_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRZoneRemoveLines.CheckedChanged
        OCRSettings.OCRRemoveGridLines = sender.Checked
        DocTypeProps.enhanceProps.ZoneRemoveLines = sender.Checked

        ProcessOCRTest()
    End Sub

    Private Sub chkExpandOCRTest_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRZoneThicken.CheckedChanged

        DocTypeProps.enhanceProps.ZoneThickenCharacters = chkOCRZoneThicken.Checked
        ProcessOCRTest()
    End Sub

    ''' <summary>
    ''' Reacts to Click rather than CheckedChanged, and does not re-render the preview.
    ''' </summary>
    Private Sub chkSettingsAutoCrop_Click(sender As Object, e As EventArgs) Handles chkSettingsAutoCrop.Click
        DocTypeProps.enhanceProps.AutoCrop = sender.checked
    End Sub

    Private Sub chkSmoothOCRTest_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRZoneSmooth.CheckedChanged

        DocTypeProps.enhanceProps.ZoneSmoothEdges = sender.checked
        ProcessOCRTest()


    End Sub

    ''' <summary>
    ''' Remembers the region the user selected, enables the delete button, and shows the region's
    ''' name in a toast.
    ''' </summary>
    Private Sub gdviewerminingOverview_RegionSelectedByUser(RegionID As Integer) Handles gdviewerminingOverview.RegionSelectedByUser


        btnDocTypeDeleteZone.Enabled = True


        mvarSelectedRegion = RegionID
        popupNotification("ZoneAnchor:" & gdviewerminingOverview.GetRegionName(RegionID))

    End Sub

    ''' <summary>
    ''' One handler serves all five zone checkboxes. It only acts when text mining is on, and marks
    ''' each box required ("1") or not ("0") in its Tag.
    ''' </summary>
    Private Sub chkZone1_CheckedChanged(sender As Object, e As EventArgs) Handles chkZone5.CheckedChanged, chkZone4.CheckedChanged, chkZone3.CheckedChanged, chkZone2.CheckedChanged, chkZone1.CheckedChanged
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

            ' The tags are joined in zone order. For example, zones 1 and 3 required and the
            ' others cleared gives "1|0|1|0|0".
            DocTypeProps.MandatoryZones = chkZone1.Tag & "|" & chkZone2.Tag & "|" & chkZone3.Tag & "|" & chkZone4.Tag & "|" & chkZone5.Tag
        End If
    End Sub

    Private Sub txtOCRSettingsRegex_TextChanged(sender As Object, e As EventArgs) Handles txtOCRSettingsRegex.TextChanged
        Try

            ' Uses the same 1-based zone mapping as cmbZoneSelector. A missing field or a combo
            ' with no selection raises an exception, which is caught here.
            Dim selectedZone = cmbZoneSelector.SelectedIndex + 1

            MiningProps.Fields(selectedZone).RegexRule = txtOCRSettingsRegex.Text

        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnAnchorROI_Click(sender As Object, e As EventArgs) Handles btnAnchorROI.Click
        gdviewerminingOverview.SetRegionEditable(mvarAnchorROIRegion, True)

    End Sub

    ''' <summary>
    ''' Only after the user confirms does it clear the QC files in the database, empty the first
    ''' tree node's children and close both document viewers. Any failure is shown as a warning
    ''' toast.
    ''' </summary>
    Private Sub btnQCClearAll_Click(sender As Object, e As EventArgs) Handles btnClear2.Click


        Try

            If MsgBox("Are you sure you want to permanently remove all quality control files?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then

                dbClearQCFiles()
                TreeGXQA.Nodes(0).Nodes.Clear()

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

    Private Sub chkRejectIfNoFirstPageBC_CheckedChanged(sender As Object, e As EventArgs) Handles chkRejectIfNoFirstPageBC.CheckedChanged
        DocTypeProps.RejectOnNoFirstPageBardcode = sender.checked
    End Sub

    Private Sub chkOCRZoneDespeckle_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRZoneDespeckle.CheckedChanged
        DocTypeProps.enhanceProps.ZoneRemoveSpeckles = sender.checked
        ProcessOCRTest()
    End Sub

    ''' <summary>
    ''' The sender is replaced by the tree's selected node. Editing is enabled for any node, but
    ''' only a node with a parent loads a document type, starting again at page 1.
    ''' </summary>
    Private Sub AdvTreeDocTypes_NodeClick(sender As Object, e As DevComponents.AdvTree.TreeNodeMouseEventArgs) Handles AdvTreeDocTypes.NodeClick


        Dim boundNode As DevComponents.AdvTree.Node = TryCast(sender, DevComponents.AdvTree.Node)

        boundNode = AdvTreeDocTypes.SelectedNode
        enableDocTypeEditing(True)


        If Not IsNothing(boundNode.Parent) Then
            intCurrentPage = 1

            LoadDocType(boundNode.Text)
        End If
    End Sub




    ''' <summary>
    ''' ToastBackColor is a shared setting, so it is set to red before showing the message and then
    ''' set to LightBlue for later toasts. The warning stays for 5000 ms.
    ''' </summary>
    Private Sub popupWarning(inString As String)
        Try

            DevComponents.DotNetBar.ToastNotification.ToastBackColor = System.Drawing.Color.Red

            DevComponents.DotNetBar.ToastNotification.Show(Me, inString, My.Resources._513_light_bulb, 5000, DevComponents.DotNetBar.eToastGlowColor.Orange, DevComponents.DotNetBar.eToastPosition.MiddleCenter)

            DevComponents.DotNetBar.ToastNotification.ToastBackColor = System.Drawing.Color.LightBlue

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Shows a dark-green toast for 4000 ms. The colour is not reset afterwards, so later toasts
    ''' keep it until another helper sets a colour.
    ''' </summary>
    Private Sub popupNotification(inString As String)
        Try

            DevComponents.DotNetBar.ToastNotification.ToastBackColor = System.Drawing.Color.DarkGreen

            DevComponents.DotNetBar.ToastNotification.Show(Me, inString, My.Resources._513_light_bulb, 4000, DevComponents.DotNetBar.eToastGlowColor.Orange, DevComponents.DotNetBar.eToastPosition.MiddleCenter)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Like popupNotification, but purple and shown at the top centre instead of the middle.
    ''' </summary>
    Private Sub popupFreemium(inString As String)
        Try

            DevComponents.DotNetBar.ToastNotification.ToastBackColor = System.Drawing.Color.MediumPurple

            DevComponents.DotNetBar.ToastNotification.Show(Me, inString, My.Resources._513_light_bulb, 4000, DevComponents.DotNetBar.eToastGlowColor.Orange, DevComponents.DotNetBar.eToastPosition.TopCenter)
        Catch ex As Exception

        End Try
    End Sub


End Class
