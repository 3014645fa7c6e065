' Runs the main form's menu panel, its Settings tabs and the privacy auditor, and gates several
' features on flags in IRSession. Clicking a user node in the auditor tree stores that user's key
' in lblAuditTitle.Tag. The five count tiles then reuse that key to filter the suspect list, so a
' user must be picked before the tiles give meaningful results. The pattern editor moves between
' "Save" and "Update" modes through the text of btnPrivacySaveNewPattern. After each change it
' rebuilds the identity settings and pattern combos from the database. The mining tab cuts the
' selected page region to a temp TIFF and passes it to OCR.
Imports System.IO

Imports Newtonsoft.Json.Linq
Imports System.Object
Imports DevComponents.AdvTree
Imports GdPicture14
Imports DevComponents.DotNetBar
Imports SolreDor.EldaDorLib

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Control Region"

    ''' <summary>
    ''' Shows the left panel and unlocks the splitter, then calls RepositionTopMenu so the top menu
    ''' follows the new layout; any error appears in a message box.
    ''' </summary>
    Private Sub ExpandMenuPanel()
        Try
            scMain.Panel1Collapsed = False
            scMain.IsSplitterFixed = False
            RepositionTopMenu()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Hides and locks the left panel, then repositions the menu. It has no Try block, so any
    ''' exception reaches the caller.
    ''' </summary>
    Private Sub CollapseMenuPanel()
        scMain.Panel1Collapsed = True
        scMain.IsSplitterFixed = True
        RepositionTopMenu()
    End Sub

    ''' <summary>
    ''' Hides the panel but leaves IsSplitterFixed as it was, unlike CollapseMenuPanel.
    ''' </summary>
    Private Sub HideMenuPanel()
        scMain.Panel1Collapsed = True
        RepositionTopMenu()
    End Sub

#End Region

#Region "Settings Management"

    Private Sub tabItemBarcodes_Click(sender As Object, e As EventArgs) Handles tabSettingsBarcodes.Click
        TabControlSettings.SelectedTab = tabSettingsBarcodes
    End Sub

    ''' <summary>
    ''' Selects the ID inspector tab only when IRSession.isPrivacy is set; otherwise a warning is
    ''' shown and the current tab stays selected.
    ''' </summary>
    Private Sub tabitemidinspector_Click(sender As Object, e As EventArgs) Handles TabSettingsIDInspector.Click
        If IRSession.isPrivacy Then
            TabControlSettings.SelectedTab = TabSettingsIDInspector
        Else
            popupWarning("Inspection functionality is not enabled for this license.")
        End If

    End Sub

    ''' <summary>
    ''' Setting the zone selector to index 0 before ProcessOCRTest makes the test start on the first
    ''' zone, so cmbZoneSelector needs at least one entry.
    ''' </summary>
    Private Sub btnSettingsOCR_Click(sender As Object, e As EventArgs) Handles TabSettingsOCR.Click
        TabControlSettings.SelectedTab = TabSettingsOCR
        cmbZoneSelector.SelectedIndex = 0
        ProcessOCRTest()
    End Sub

    Private Sub tabitememail_Click(sender As Object, e As EventArgs) Handles TabSettingsEmail.Click
        TabControlSettings.SelectedTab = TabSettingsEmail
    End Sub

    ''' <summary>
    ''' Opens Settings on the IO tab with both left panels collapsed and animations turned off; any
    ''' exception is swallowed.
    ''' </summary>
    Private Sub TabSettings_Click(sender As Object, e As EventArgs) Handles RibbonTabSettings.Click
        Dim blAuthorized As Boolean = IRSession.Authorized

        Try
            HideMenuPanel()
            DisableAnimations()

            tabMain.SelectedTab = TabSettingsRight
            TabControlSettings.SelectedTab = tabSettingsIO
            TabControlSettings.Visible = True
            scMain.Panel1Collapsed = True
            scSettingsMain.Panel1Collapsed = True

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' sender.value is read late-bound from the debugger NumericUpDown. The status box is shown
    ''' only for levels above 0.
    ''' </summary>
    Private Sub NumericUpDown2_ValueChanged(sender As Object, e As EventArgs) Handles NumericDebugger.ValueChanged
        IRSession.loggingLevel = sender.value 'set the global loggingLevel with the value set by the numericUpDown on the Settings form.
        If IRSession.loggingLevel > 0 Then
            RTBStatus.Visible = True
        Else
            RTBStatus.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' A message is kept only when its level is at or below the session level. For example, with
    ''' loggingLevel 2, messages at levels 0–2 are written and level 3 is skipped. WriteLog receives
    ''' the session level, not the message level.
    ''' </summary>
    Private Sub WriteDebug(Instring As String, debuglevel As Integer)
        If debuglevel <= IRSession.loggingLevel Then
            WriteLog(Instring, IRSession.loggingLevel)
            RTBStatus.Text += Instring & vbCrLf
        End If
    End Sub

    ''' <summary>
    ''' Keeps the session flag and DocTypeProps.AuditInfractions in step, so both read the same
    ''' checkbox state.
    ''' </summary>
    Private Sub chkAuditInfractions_CheckedChanged(sender As Object, e As EventArgs) Handles chkAuditInfractions.CheckedChanged
        IRSession.AuditInfractions = chkAuditInfractions.Checked
        DocTypeProps.AuditInfractions = chkAuditInfractions.Checked
    End Sub

    ''' <summary>
    ''' Refills the auditor tree from the audit connection, filtered by the search text and the
    ''' chosen date.
    ''' </summary>
    Private Sub btnIdentitySearch_Click(sender As Object, e As EventArgs) Handles btnIdentitySearch.Click
        FillNodeWithPrivacyInfractions(AdvTreeAuditUsers, strPrivacyAuditConn, txtAuditSearch.Text, DateInputAuditor.Value)
    End Sub

    ''' <summary>
    ''' The node Tag prefix chooses the action. "User" nodes load that user's counts and
    ''' infractions, and "Doc" nodes open the stored document in the viewer.
    ''' </summary>
    Private Sub AdvTreeAuditUsers_NodeClick(sender As Object, e As TreeNodeMouseEventArgs) Handles AdvTreeAuditUsers.NodeClick
        Dim strnodeGUID As String
        Dim intnumSSNs As Integer
        Dim intnumCards As Integer
        Dim intnumEmails As Integer
        Dim intnumDomains As Integer
        Dim intnumOthers As Integer
        Try

            If Not IsNothing(e.Node.Tag) Then
                If e.Node.Tag.StartsWith("User") Then
                    tabControlAuditor.SelectedTab = tabAuditInfractions
                    ' The user key is field 0 of DataKeyString under a "|" delimiter. It is also
                    ' stored in lblAuditTitle.Tag so that later tile clicks filter on the same
                    ' user.
                    strnodeGUID = GetDataKey(e.Node.DataKeyString, 0, "|")
                    lblAuditTitle.Text = e.Node.Text
                    lblAuditTitle.Tag = strnodeGUID
                    e.Node.Expand()
                    'fill privacy tiles
                    dbGetPrivacyDetails(IRampAuditDB, strnodeGUID, intnumSSNs, intnumCards, intnumEmails, intnumDomains, intnumOthers)
                    ' The five counters are handed to dbGetPrivacyDetails before FillAuditTiles
                    ' shows them, and the suspect list first opens with the "All" filter.
                    FillAuditTiles(intnumSSNs, intnumCards, intnumEmails, intnumDomains, intnumOthers)
                    FillRTBWithDetailInfractions(lvAuditSuspects, strPrivacyAuditConn, lblAuditTitle.Tag, "All")
                ElseIf e.Node.Tag.startswith("Doc") Then
                    ' Document nodes carry their file path in Tag field 2 and their lookup key in
                    ' field 3, with "|" as the delimiter.
                    Dim documentPath As String = GetDataKey(e.Node.Tag, 2, "|")
                    Dim documentKey As String = GetDataKey(e.Node.Tag, 3, "|")
                    Dim inputPageCount As Integer = 0
                    ' The privacy lookup runs only when a key is present; otherwise inputPageCount
                    ' stays 0.
                    If Not documentKey = "" Then dbGetPrivacyStringsbyGUID(strPrivacyAuditConn, documentKey, inputPageCount)
                    ' The viewer loads the file only if it exists on disk; otherwise the
                    ' previously shown document stays in view.
                    If File.Exists((documentPath)) Then
                        GdViewerAuditor.DisplayFromFile(documentPath)
                        For i = 0 To inputPageCount - 1
                        Next

                    End If

                End If

            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' One handler serves all five tiles. Each tile's Tag supplies the category text for the label
    ''' and the filter for the list, scoped to the user key held in lblAuditTitle.Tag.
    ''' </summary>
    Private Sub mtEmails_Click(sender As Object, e As EventArgs) Handles mtSSns.Click, mtCCards.Click, mtEmails.Click, mtURLs.Click, mtOthers.Click
        lblSuspectInfractions.Text = sender.tag & " Suspect Infractions"
        FillRTBWithDetailInfractions(lvAuditSuspects, strPrivacyAuditConn, lblAuditTitle.Tag, sender.tag)
    End Sub

    ''' <summary>
    ''' Each tile shows its count as large bold markup and takes colour 19 for zero or colour 8 for
    ''' any other value. For example, 0 SSNs and 3 cards colour the SSN tile 19 and the card tile 8.
    ''' </summary>
    Private Sub FillAuditTiles(inSSN As Integer, inCCard As Integer, inEmail As Integer, inDomains As Integer, inOthers As Integer)
        mtSSns.Text = "<br/><b><font size=""+8"">" & inSSN.ToString & "</font><br/></b>"
        mtCCards.Text = "<br/><b><font size=""+8"">" & inCCard.ToString & "</font><br/></b>"
        mtEmails.Text = "<br/><b><font size=""+8"">" & inEmail.ToString & "</font><br/></b>"
        mtURLs.Text = "<br/><b><font size=""+8"">" & inDomains.ToString & "</font><br/></b>"
        mtOthers.Text = "<br/><b><font size=""+8"">" & inOthers.ToString & "</font><br/></b>"

        If inSSN = 0 Then
            mtSSns.TileColor = 19
        Else
            mtSSns.TileColor = 8
        End If

        If inCCard = 0 Then
            mtCCards.TileColor = 19
        Else
            mtCCards.TileColor = 8
        End If

        If inEmail = 0 Then
            mtEmails.TileColor = 19
        Else
            mtEmails.TileColor = 8
        End If

        If inDomains = 0 Then
            mtURLs.TileColor = 19
        Else
            mtURLs.TileColor = 8
        End If

        If inOthers = 0 Then
            mtOthers.TileColor = 19
        Else
            mtOthers.TileColor = 8
        End If

    End Sub

    ''' <summary>
    ''' The rule values are fixed here as integers used as booleans, where nonzero means checked.
    ''' Changing a checkbox state raises its CheckedChanged handler, which also updates the matching
    ''' IRSession and DocTypeProps flags.
    ''' </summary>
    Private Sub loadprivacyAuditRules()
        Dim bcontrolaudit As Integer
        Dim bcontroldetails As Integer
        Dim bPrivacyPolicy As Integer
        Try

            bcontrolaudit = 1
            bcontroldetails = 1
            bPrivacyPolicy = 0
            If bcontrolaudit Then
                chkAuditInfractions.Checked = True
            Else
                chkAuditInfractions.Checked = False
            End If

            If bcontroldetails Then
                chkAuditDetails.Checked = True
            Else
                chkAuditDetails.Checked = False
            End If
            ' A policy value of 0 selects the first control method in the combo.
            cmbPrivacyControlMethod.SelectedIndex = bPrivacyPolicy
        Catch ex As Exception
            WriteDebug("  loadprivacyAuditRules:" & ex.Message, 0)
        End Try


    End Sub

    ''' <summary>
    ''' Reads the first selected row; column 2 is converted implicitly to Integer, so non-numeric
    ''' text raises an error that appears in a message box.
    ''' </summary>
    Private Sub LvAuditSuspects_ItemSelectionChanged(sender As Object, e As ListViewItemSelectionChangedEventArgs) Handles lvAuditSuspects.ItemSelectionChanged
        Dim strSuspect As String
        Dim intCount As Integer
        Try
            If lvAuditSuspects.SelectedItems.Count > 0 Then
                Dim selectedItem As ListViewItem = lvAuditSuspects.SelectedItems(0)
                strSuspect = selectedItem.Text
                intCount = selectedItem.SubItems(2).Text
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

#End Region

#Region "Redaction Settings"

    ''' <summary>
    ''' Both group boxes become visible only when bit 0 of FeatureSet is set. For example,
    ''' FeatureSet 5 shows them and FeatureSet 4 hides them.
    ''' </summary>
    Private Sub BtnNewPatternCancel_Click(sender As Object, e As EventArgs) Handles btnNewPatternCancel.Click
        gboxPrivAuditor.Visible = (IRSession.FeatureSet And 1) <> 0
        gBoxTargetDatabase.Visible = (IRSession.FeatureSet And 1) <> 0
    End Sub

    ''' <summary>
    ''' The button text sets the mode. "Save" comes from the new-pattern button and "Update" from
    ''' choosing an existing pattern in ComboPatterns.
    ''' </summary>
    Private Sub btnPrivacySaveNewPattern_Click(sender As Object, e As EventArgs) Handles btnPrivacySaveNewPattern.Click

        btnPrivacySaveNewPattern.Visible = True
        gboxPrivAuditor.Visible = (IRSession.FeatureSet And 1) <> 0
        gBoxTargetDatabase.Visible = (IRSession.FeatureSet And 1) <> 0
        ' Save requires a name and a script. A failed check exits before the fields are cleared,
        ' so the user can correct the input.
        If btnPrivacySaveNewPattern.Text = "Save" Then
            If txtPrivacyName.Text = "" Then
                ToastNotification.Show(Me, "Please enter a new Privacy Pattern nName.", My.Resources._513_light_bulb, 3000, eToastGlowColor.Green, eToastPosition.MiddleCenter)
                Exit Sub
            ElseIf txtPrivacyScript.Text = "" Then
                ToastNotification.Show(Me, "Please enter a valid Privacy Pattern Script.", My.Resources._513_light_bulb, 3000, eToastGlowColor.Green, eToastPosition.MiddleCenter)
                Exit Sub
            End If
            DBAddPrivacyScript(txtPrivacyName.Text, cmbPrivacyWorkflow.Text, txtPrivacyDescription.Text, txtPrivacyScript.Text, chkPrivacyActive.Checked, chkPrivacyVisible.Checked, cmbPrivacyMasking.Text)
            ' After an insert, the identity checkboxes and both pattern combos are rebuilt so the
            ' new pattern appears everywhere.
            dbBuildPrivacyUI(gboxIDentitySettings, cmbPrivacyWorkflow.Text)
            dbGetPrivacyStrings(comboRegex, cmbPrivacyWorkflow.Text)
            dbGetPrivacyStrings(ComboPatterns, cmbPrivacyWorkflow.Text)

        ElseIf btnPrivacySaveNewPattern.Text = "Update" Then

            ' An update locates the pattern by the name currently in ComboPatterns, so a renamed
            ' pattern is keyed by its old name.
            DBUpdatePrivacyScript(ComboPatterns.Text, txtPrivacyName.Text, txtPrivacyDescription.Text, txtPrivacyScript.Text, chkPrivacyActive.Checked, chkPrivacyVisible.Checked, cmbPrivacyMasking.Text)
            dbBuildPrivacyUI(gboxIDentitySettings, cmbPrivacyWorkflow.Text)

        End If
        ' In both modes the editor fields are then locked and emptied until another pattern is
        ' chosen or a new one is started.
        txtPrivacyName.Enabled = False
        txtPrivacyScript.Enabled = False
        txtPrivacyDescription.Enabled = False

        txtPrivacyName.Text = ""
        txtPrivacyScript.Text = ""
        txtPrivacyDescription.Text = ""

    End Sub

    ''' <summary>
    ''' Freemium sessions are stopped here. Otherwise the pattern editor replaces the auditor and
    ''' target database boxes, with its fields locked until a pattern is picked.
    ''' </summary>
    Private Sub btnNewPrivacyPattern_Click(sender As Object, e As EventArgs) Handles btnNewPrivacyPattern.Click
        If IRSession.isFreemium Then
            popupFreemium("This feature is only available with licensed versions of " & Application.ProductName)
            Exit Sub
        End If

        grpPrivacyPattern.Visible = True
        gBoxTargetDatabase.Visible = False
        gboxPrivAuditor.Visible = False
        Dim scriptCount As Integer = ComboPatterns.Items.Count

        txtPrivacyName.Enabled = False
        txtPrivacyScript.Enabled = False
        txtPrivacyDescription.Enabled = False
        ' Each control in gboxIDentitySettings must be a CheckBoxX for this cast to succeed.
        For Each obj As Object In gboxIDentitySettings.Controls

            Dim check As DevComponents.DotNetBar.Controls.CheckBoxX = CType(obj, DevComponents.DotNetBar.Controls.CheckBoxX)
        Next

    End Sub

    ''' <summary>
    ''' Loads the chosen pattern's stored fields and flags into the editor and switches the save
    ''' button into update mode.
    ''' </summary>
    Private Sub ComboPatterns_SelectedValueChanged(sender As Object, e As EventArgs) Handles ComboPatterns.SelectedValueChanged
        Dim strname As String = sender.text
        dbGetPrivacyData(strname, txtPrivacyName.Text, txtPrivacyDescription.Text, cmbPrivacyMasking.Text, txtPrivacyScript.Text, chkPrivacyActive, chkPrivacyVisible)

        btnPrivacySaveNewPattern.Text = "Update"
        txtPrivacyName.Enabled = True
        txtPrivacyScript.Enabled = True
        txtPrivacyDescription.Enabled = True

    End Sub

    ''' <summary>
    ''' Text "Save" is set last because clearing SelectedIndex can raise SelectedValueChanged, and
    ''' that handler sets the button back to "Update".
    ''' </summary>
    Private Sub ButtonX2_Click(sender As Object, e As EventArgs) Handles btnNewRedactionPattern.Click

        ComboPatterns.Text = "<New Pattern>"
        ComboPatterns.SelectedIndex = -1
        txtPrivacyName.Text = ""
        txtPrivacyName.Enabled = True
        txtPrivacyScript.Enabled = True
        txtPrivacyDescription.Enabled = True

        txtPrivacyDescription.Text = ""
        txtPrivacyScript.Text = ""
        ' New patterns start out active and visible.
        chkPrivacyActive.Checked = True
        chkPrivacyVisible.Checked = True
        btnPrivacySaveNewPattern.Text = "Save"
    End Sub

#End Region

    ''' <summary>
    ''' Copies the OCR options into IRServices so that later OCR calls use the current settings.
    ''' Note that AutoRotate comes from OCRAutoRotate and OCRisOther from OCRisOthers.
    ''' </summary>
    Private Sub SetOCRProperties()
        'loads ocr properties
        IRServices.OCRSpecialChars = OCRSettings.OCRSpecialChars
        IRServices.OCRDespeckle = OCRSettings.OCRDespeckle
        IRServices.OCRisNumeric = OCRSettings.OCRisNumeric
        IRServices.OCRisUpper = OCRSettings.OCRisUpper
        IRServices.OCRisLower = OCRSettings.OCRisLower
        IRServices.AutoRotate = OCRSettings.OCRAutoRotate
        IRServices.OCRisOther = OCRSettings.OCRisOthers
        IRServices.OCRRemoveGridLines = OCRSettings.OCRRemoveGridLines
        IRServices.OCRRemUnderlines = OCRSettings.OCRRemUnderlines
        IRServices.OCRThickenCharacters = OCRSettings.OCRThickenCharacters
    End Sub

#Region "Session Management"

    ''' <summary>
    ''' The layout is stored on every keystroke, so DocTypeProps always holds the box's current
    ''' text.
    ''' </summary>
    Private Sub TxtBookmarkLayout_TextChanged(sender As Object, e As EventArgs) Handles txtBookmarkLayout.TextChanged
        DocTypeProps.bookmarkLayout = txtBookmarkLayout.Text
    End Sub

    Private Sub ChkControlPrivacyInfractionOutput_CheckedChanged(sender As Object, e As EventArgs) Handles chkControlPrivacyInfractionOutput.CheckedChanged
        IRSession.controlPrivacyInfractions = chkControlPrivacyInfractionOutput.Checked
    End Sub

    Private Sub ChkAuditDetails_CheckedChanged(sender As Object, e As EventArgs) Handles chkAuditDetails.CheckedChanged
        IRSession.AuditDetails = chkAuditDetails.Checked
    End Sub

#End Region

    ''' <summary>
    ''' Deletes the pattern named in ComboPatterns, rebuilds the identity UI and both combos, then
    ''' clears the editor. Any error is swallowed.
    ''' </summary>
    Private Sub BtnScriptDelete_Click(sender As Object, e As EventArgs) Handles btnScriptDelete.Click
        Try
            oadbDeleteScript(ComboPatterns.Text)

            dbBuildPrivacyUI(gboxIDentitySettings, cmbPrivacyWorkflow.Text)
            dbGetPrivacyStrings(ComboPatterns, cmbPrivacyWorkflow.Text)

            dbGetPrivacyStrings(comboRegex, cmbPrivacyWorkflow.Text)

            txtPrivacyName.Text = ""
            txtPrivacyScript.Text = ""
            ComboPatterns.Text = ""
            txtPrivacyDescription.Text = ""
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Process.Start opens the PDF in whatever application is registered for that file type.
    ''' </summary>
    Private Sub BTNUsersManual_Click(sender As Object, e As EventArgs) Handles btnUsersManual.Click
        Try
            ' The manual is expected next to the executable. If it is missing, the error is shown.
            System.Diagnostics.Process.Start(Application.StartupPath & "\EldaDorComposerManual.pdf")
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Text mining is available only when the license grants ZoneOCR. With a loaded page and an ROI
    ''' of positive width and height, the region is clipped and can be OCR'd.
    ''' </summary>
    Private Sub BtnMiningSettings_Click(sender As Object, e As EventArgs) Handles TabSettingsMining.Click
        If Not IRSession.ZoneOCR Then
            popupWarning("Text mining is not included with this license.")
            Exit Sub
        End If
        TabControlSettings.SelectedTab = TabSettingsMining
        TabControlExtraction.SelectedTab = TabItemExtractText
        If GDcurrentPDF.GetPageCount <> 0 AndAlso (CurrentDoc.ROIWidth > 0 And CurrentDoc.ROIHeight > 0) Then
            Dim strOCR As String = ""
            Dim filePath = Temp_Path() & "ZoneClip.tif"
            Dim outOCRResult As Integer

            Dim clipWidth As Single
            Dim clipHeight As Single
            Dim x1 As Single
            Dim y1 As Single
            Dim pagewidth As Single = _gdPictureImaging.GetWidth(mvarrenderpage)
            Dim pageheight As Single = _gdPictureImaging.GetHeight(mvarrenderpage)
            ' ROI values are fractions of the rendered page. For example, ROILeft 0.1 and ROIWidth
            ' 0.5 on a 2000-pixel page give x1 = 200 and a clip width of 1000.
            x1 = CurrentDoc.ROILeft * pagewidth
            clipWidth = CurrentDoc.ROIWidth * pagewidth

            y1 = CurrentDoc.ROITop * pageheight
            clipHeight = CurrentDoc.ROIHeight * pageheight

            ' The cloned area is saved as a CCITT4 TIFF in the temp folder and released right
            ' after, so the image handle is not kept.
            Dim blankid As Integer = _gdPictureImaging.CreateClonedGdPictureImageArea(mvarrenderpage, CInt(x1), CInt(y1), CInt(clipWidth), CInt(clipHeight))
            _gdPictureImaging.SaveAsTIFF(blankid, filePath, TiffCompression.TiffCompressionCCITT4)
            _gdPictureImaging.ReleaseGdPictureImage(blankid)

            ' The clip file is written every time, but OCR runs only when TextMining is on. A mode
            ' of "tesseract", matched case-insensitively, selects Tesseract; any other mode uses
            ' the Nicom call.
            If MiningProps.TextMining Then
                If OCRSettings.OCRMode.ToLower = "tesseract" Then
                    strOCR = IRServices.OCRTesseractClipboard(filePath)
                Else
                    strOCR = IRServices.OCRNicomClipboard(filePath, outOCRResult, "")
                End If
                ' The recognised text is stored as page 1's OCR text.
                IRServices.PageOCRText(1) = strOCR
            End If


            gdviewerminingOverview.MouseMode = ViewerMouseMode.MouseModeDefault


        End If

    End Sub


    ''' <summary>
    ''' Stores the press position in form-level fields for use by other handlers.
    ''' </summary>
    Private Sub GdViewerMiningOverview_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles gdviewerminingOverview.MouseDown
        mousedownx = e.X
        mousedowny = e.Y
    End Sub
End Class
