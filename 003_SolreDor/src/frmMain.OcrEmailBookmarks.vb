' Event handlers for the main form copy each control change straight into shared settings objects
' (DocTypeProps, OCRSettings, IRSession), so those objects hold the current UI state that later
' saves and processing read. Barcode types are kept as bit flags in DocTypeProps.Type. OCR zone,
' engine and cleanup options go to OCRSettings, and mail, resolution and folder choices go to
' IRSession. The save buttons write the profile to an ini file and the privacy settings to the
' database. The license handlers validate, activate and store keys and set the session's
' authorization flags. CopyBookmarks rebuilds a source PDF's outline inside a destination PDF.
Imports System.IO
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports DevComponents.Tree
Imports GdPicture14

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' DocTypeProps.Type is a bit mask with one bit for each barcode checkbox. Checking ORs the bit
    ''' in, and unchecking clears only that bit with And Not, so the other types are left alone. For
    ''' example, Type &amp;H24 with this box unchecked becomes &amp;H20.
    ''' </summary>
    Private Sub bc128_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BC128.CheckedChanged
        ' sender is read late-bound as Object here, which needs Option Strict Off. The sibling
        ' handlers read their own control instead.
        If sender.Checked Then
            DocTypeProps.Type = DocTypeProps.Type Or &H4
        Else
            DocTypeProps.Type = DocTypeProps.Type And Not &H4
        End If
    End Sub

    ''' <summary>
    ''' Owns bit &amp;H8 of the barcode type mask. Same set and clear pattern as bc128: Type &amp;H4
    ''' becomes &amp;H0C when checked and goes back to &amp;H4 when unchecked.
    ''' </summary>
    Private Sub BC25Int_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BC25Int.CheckedChanged
        If (BC25Int.Checked = True) Then
            DocTypeProps.Type = DocTypeProps.Type Or &H8
        Else
            DocTypeProps.Type = DocTypeProps.Type And Not &H8
        End If
    End Sub

    ''' <summary>
    ''' Owns bit &amp;H20 of the barcode type mask. For example, &amp;H0C with Codabar checked
    ''' becomes &amp;H2C.
    ''' </summary>
    Private Sub BCCodabar_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BCCodabar.CheckedChanged
        If (BCCodabar.Checked = True) Then
            DocTypeProps.Type = DocTypeProps.Type Or &H20
        Else
            DocTypeProps.Type = DocTypeProps.Type And Not &H20
        End If
    End Sub

    ''' <summary>
    ''' Owns bit &amp;H40 of the barcode type mask. Checking it after Codabar turns &amp;H20 into
    ''' &amp;H60, and unchecking clears &amp;H40 again.
    ''' </summary>
    Private Sub BCPatch_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BCPatch.CheckedChanged
        If (BCPatch.Checked = True) Then
            DocTypeProps.Type = DocTypeProps.Type Or &H40
        Else
            DocTypeProps.Type = DocTypeProps.Type And Not &H40
        End If
    End Sub
    Private Sub chkSplitOnCommon_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSplitOnCommon.CheckedChanged
        DocTypeProps.SplitOnCommon = chkSplitOnCommon.Checked
    End Sub
    Private Sub chksettingssplitonbookmarks_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSettingsSplitOnBookmarks.CheckedChanged
        DocTypeProps.BookmarkSplits = chkSettingsSplitOnBookmarks.Checked
    End Sub

    Private Sub chkRemoveSeparationSheet_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkRemoveSeparationSheet.CheckedChanged
        DocTypeProps.RemoveSepPage = chkRemoveSeparationSheet.Checked
    End Sub
    ''' <summary>
    ''' The contains-string box is enabled only while this option is on. Its text stays in
    ''' DocTypeProps.SplitOnCOntainingString even after the box is disabled.
    ''' </summary>
    Private Sub chkSplitContain_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSplitContain.CheckedChanged
        DocTypeProps.SplitIfContains = chkSplitContain.Checked
        txtBarcodeContainString.Enabled = sender.checked
    End Sub

    ''' <summary>
    ''' Runs on every keystroke, so the stored string always matches the box's current text. An
    ''' empty box stores an empty string.
    ''' </summary>
    Private Sub txtBarcodeContainString_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtBarcodeContainString.TextChanged
        DocTypeProps.SplitOnCOntainingString = txtBarcodeContainString.Text
    End Sub

    ''' <summary>
    ''' The min and max length handlers each store their own value without comparing it to the other
    ''' one. Any check that min is not above max has to happen wherever these are used.
    ''' </summary>
    Private Sub BarcodeMinLength_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BarcodeMinLength.ValueChanged
        DocTypeProps.MinLength = BarcodeMinLength.Value
    End Sub

    Private Sub BarcodeMaxLength_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BarcodeMaxLength.ValueChanged
        DocTypeProps.MaxLength = BarcodeMaxLength.Value
    End Sub

    Private Sub numReduceNoise_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numReduceNoise.ValueChanged
        DocTypeProps.NoiseReduction = numReduceNoise.Value
    End Sub

    Private Sub chkMedianFilter_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkMedianFilter.CheckedChanged
        DocTypeProps.MedianFilter = chkMedianFilter.Checked
    End Sub

    Private Sub chkUseOverSampling_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkUseOversampling.CheckedChanged
        DocTypeProps.UseOverSampling = chkUseOversampling.Checked
    End Sub

    Private Sub chkBarcodeIsNumeric_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkBarcodeIsNumeric.CheckedChanged
        DocTypeProps.ISNumeric = chkBarcodeIsNumeric.Checked
    End Sub

    ''' <summary>
    ''' The node's DataKeyString is split on "|" and its first field is read only when the sender is
    ''' a Node with a Tag. Any exception inside is swallowed, so the handler never surfaces an
    ''' error.
    ''' </summary>
    Private Sub FlyStructure_PrepareContent(ByVal sender As Object, ByVal e As EventArgs) Handles FlyStructure.PrepareContent
        Try
            Dim nd As Node = TryCast(sender, Node)
            If nd IsNot Nothing Then
                If nd.Tag IsNot Nothing Then
                    Dim currentNode As String = GetDataKey(nd.DataKeyString, 0, "|")
                End If
            End If
        Catch
        End Try
    End Sub

    Private Sub cmbLIneJump_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbLIneJump.ValueChanged
        DocTypeProps.LineJump = cmbLIneJump.Value
    End Sub

    ''' <summary>
    ''' Only numeric text reaches RenderDPI. The text is converted implicitly, so a typed entry such
    ''' as "abc" leaves the previous DPI unchanged.
    ''' </summary>
    Private Sub cmbResolution_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbResolution.SelectedIndexChanged
        If IsNumeric(cmbResolution.Text) Then
            IRSession.RenderDPI = cmbResolution.Text
        End If
    End Sub

    ''' <summary>
    ''' Black-and-white clears both the colour and greyscale flags and disables dynamic
    ''' binarization. Unchecking this button re-enables binarization, and the grey or colour handler
    ''' then sets its own flags.
    ''' </summary>
    Private Sub radioPDFBW_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles radioPDFBW.CheckedChanged
        If (radioPDFBW.Checked = True) Then
            DocTypeProps.PDFColor = False
            DocTypeProps.PDFGreyscale = False
            chkPerformDynamicBinarization.Enabled = False
        Else
            chkPerformDynamicBinarization.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Acts only on check. On uncheck it does nothing and leaves the flags to whichever PDF radio
    ''' becomes checked.
    ''' </summary>
    Private Sub radioPDFGrey_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles radioPDFGrey.CheckedChanged
        If (radioPDFGrey.Checked = True) Then
            DocTypeProps.PDFColor = False
            DocTypeProps.PDFGreyscale = True
            chkPerformDynamicBinarization.Enabled = True
        End If
    End Sub

    Private Sub radioPDFColor_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles radioPDFColor.CheckedChanged
        If (radioPDFColor.Checked = True) Then
            DocTypeProps.PDFColor = True
            DocTypeProps.PDFGreyscale = False
            chkPerformDynamicBinarization.Enabled = True
        End If
    End Sub

    Private Sub chkPDFISMono_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkPDFISMono.CheckedChanged
        DocTypeProps.PDFSaveIsMono = chkPDFISMono.Checked
    End Sub

    Private Sub chk39NoStartStop_CheckedChanged_1(sender As System.Object, e As System.EventArgs) Handles chk39NoStartStop.CheckedChanged
        DocTypeProps.Code39ExpectStartStop = chk39NoStartStop.Checked
    End Sub
    Private Sub chkExtendedCode39_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkExtendedCode39.CheckedChanged
        DocTypeProps.ExtendedCode39 = chkExtendedCode39.Checked
    End Sub
    ''' <summary>
    ''' Both the text box and IRSession.inBoxFOlder are updated only when the dialog returns OK.
    ''' Cancelling keeps the previous folder.
    ''' </summary>
    Private Sub btnFolderBrowse_Click(sender As System.Object, e As System.EventArgs) Handles btnFolderBrowse.Click
        Dim result As DialogResult = FolderBrowserDialog1.ShowDialog()
        If result = Windows.Forms.DialogResult.OK Then
            txtInBoxFolder.Text = FolderBrowserDialog1.SelectedPath
            IRSession.inBoxFOlder = txtInBoxFolder.Text
        End If
    End Sub
    ''' <summary>
    ''' A tag of "nolaunch" in any letter case suppresses the launch. Any other tag is appended to
    ''' IRSession.TrainingURL, and the result is passed to Process.Start, which opens it with the
    ''' system's default handler.
    ''' </summary>
    Private Sub mtPanelTraining_ItemClick(sender As Object, e As EventArgs)
        Dim wrkPRocess As Boolean = False
        If sender.tag.tolower <> "nolaunch" Then
            System.Diagnostics.Process.Start(IRSession.TrainingURL & sender.tag)
        End If
    End Sub
    Private Sub btnSaveSettings_Click(sender As System.Object, e As System.EventArgs)
        ' The main profile is saved first. Barcode settings are saved only while barcode mining is
        ' on. The toast follows the privacy save, so any exception skips the toast and shows its
        ' message instead.
        Try
            SaveSettings(DefaultiniFile)
            If MiningProps.BarcodeMining Then
                SaveBarcodeSettings(MiningProps.DocumentType)
            End If

            dbSavePrivacySettings(gboxIDentitySettings)
            Call ToastNotification.Show(Me, "Settings Saved: ", My.Resources._513_light_bulb, 3000, eToastGlowColor.Orange, eToastPosition.MiddleCenter)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The dialog starts at the current profile's folder and file name. Cancelling exits before
    ''' anything is saved, including the privacy and audit settings.
    ''' </summary>
    Private Sub btnSaveSettingsAs_Click(sender As System.Object, e As System.EventArgs)
        Try
            SaveFileDialog1.InitialDirectory = Path.GetDirectoryName(DefaultiniFile)
            SaveFileDialog1.FileName = Path.GetFileName(DefaultiniFile)
            SaveFileDialog1.Filter = " Profile Settings (ini)|*.ini"
            If SaveFileDialog1.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Sub
            If SaveFileDialog1.FileName <> "" Then
                ' The chosen file becomes the active profile, and its settings are written there
                ' before the label is renamed.
                DefaultiniFile = SaveFileDialog1.FileName
                SaveSettings(DefaultiniFile)

                lblProfileName.Text = Path.GetFileNameWithoutExtension(DefaultiniFile)
                If DefaultiniFile = "" Then DefaultiniFile = Application.StartupPath & "\Settings\default.ini"
                ' The selected-profile entry is written into the newly saved file itself, under
                ' section Profile, key SelectedProfile.
                SaveINISetting(DefaultiniFile, "Profile", "SelectedProfile", DefaultiniFile)

            End If

            ' Runs after any OK result. Unlike btnSaveSettings_Click, this handler also saves the
            ' global audit choices and the privacy control method index.
            dbSavePrivacySettings(gboxIDentitySettings)
            dbSaveGlobalAuditSettings(chkAuditInfractions.Checked, chkAuditDetails.Checked, cmbPrivacyControlMethod.SelectedIndex)
            Call ToastNotification.Show(Me, "Settings Saved: ", My.Resources._513_light_bulb, 3000, eToastGlowColor.Orange, eToastPosition.MiddleCenter)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Private Sub chkOCRisOthers_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkOCRisOthers.CheckedChanged
        OCRSettings.OCRisOthers = chkOCRisOthers.Checked
    End Sub
    ''' <summary>
    ''' Sets OCRFast to True on both check and uncheck. Paired with rbOCRAccurate_CheckedChanged,
    ''' the final value is whichever of the two handlers runs last.
    ''' </summary>
    Private Sub rbOCRFast_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbOCRFast.CheckedChanged
        OCRSettings.OCRFast = True
    End Sub
    ''' <summary>
    ''' Sets False on both check and uncheck, so it relies on the same event order as
    ''' rbOCRFast_CheckedChanged.
    ''' </summary>
    Private Sub rbOCRAccurate_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbOCRAccurate.CheckedChanged
        OCRSettings.OCRFast = False
    End Sub
    Private Sub chkOCRRemoveUnderlines_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkOCRRemoveUnderlines.CheckedChanged
        OCRSettings.OCRRemUnderlines = chkOCRRemoveUnderlines.Checked
    End Sub
    Private Sub chkOCRRemGarbage_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkOCRRemGarbage.CheckedChanged
        OCRSettings.OCRRemGarbage = chkOCRRemGarbage.Checked
    End Sub
    Private Sub chkOCRInvert_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkOCRInvert.CheckedChanged
        OCRSettings.OCrInvertText = chkOCRInvert.Checked
    End Sub
    ''' <summary>
    ''' Each OCR location radio writes "" when it is unchecked and its own name when it is checked.
    ''' The final OCRLocation is correct only if the button being unchecked raises its event before
    ''' the button being checked. If the order were reversed, the location would end up empty.
    ''' </summary>
    Private Sub rbOCRTopRight_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbOCRTopRight.CheckedChanged
        If sender.Checked Then
            OCRSettings.OCRLocation = "TopRight"
        Else
            OCRSettings.OCRLocation = ""
        End If
    End Sub
    Private Sub rbOCRTopLeft_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbOCRTopLeft.CheckedChanged
        If rbOCRTopLeft.Checked Then
            OCRSettings.OCRLocation = "TopLeft"
        Else
            OCRSettings.OCRLocation = ""
        End If
    End Sub
    Private Sub rbOCRAllZones_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbOCRAllZones.CheckedChanged
        If rbOCRAllZones.Checked Then
            OCRSettings.OCRLocation = "FullPage"
        Else
            OCRSettings.OCRLocation = ""
        End If
    End Sub
    Private Sub rbTopCenter_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbOCRTopCenter.CheckedChanged
        If sender.Checked Then
            OCRSettings.OCRLocation = "TopCenter"
        Else
            OCRSettings.OCRLocation = ""
        End If
    End Sub
    Private Sub rbOCRTopThird_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbOCRTopThird.CheckedChanged
        If rbOCRTopThird.Checked Then
            OCRSettings.OCRLocation = "TopThird"
        Else
            OCRSettings.OCRLocation = ""
        End If
    End Sub
    ''' <summary>
    ''' One handler serves all three engine radios. It reads every button's state instead of the
    ''' sender's, so the result does not depend on event order. When none is checked, the mode falls
    ''' back to "tesseract".
    ''' </summary>
    Private Sub rbOCRUseGoogle_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbOCRUseGoogle.CheckedChanged, rbOCRUseLanmeRix.CheckedChanged, rbOCRHighestConfidence.CheckedChanged
        If rbOCRUseLanmeRix.Checked Then
            OCRSettings.OCRMode = "lanmerix"
        ElseIf rbOCRUseGoogle.Checked Then
            OCRSettings.OCRMode = "tesseract"
        ElseIf rbOCRHighestConfidence.Checked Then
            OCRSettings.OCRMode = "dual"
        Else
            OCRSettings.OCRMode = "tesseract"
        End If

    End Sub
    ''' <summary>
    ''' These option handlers copy the checkbox state directly. zoneRemoveSpaces goes to
    ''' DocTypeProps.enhanceProps, while the other OCR flags go to OCRSettings.
    ''' </summary>
    Private Sub chkOCRRemoveSpaces_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkOCRZoneRemoveSpaces.CheckedChanged
        If chkOCRZoneRemoveSpaces.Checked Then
            DocTypeProps.enhanceProps.zoneRemoveSpaces = True
        Else
            DocTypeProps.enhanceProps.zoneRemoveSpaces = False
        End If
    End Sub
    Private Sub chkOCRDespeckle_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkOCRDespeckle.CheckedChanged
        If chkOCRDespeckle.Checked Then
            OCRSettings.OCRDespeckle = True
        Else
            OCRSettings.OCRDespeckle = False
        End If
    End Sub
    Private Sub chkOCRisUpper_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkOCRisUpper.CheckedChanged
        If chkOCRisUpper.Checked Then
            OCRSettings.OCRisUpper = True
        Else
            OCRSettings.OCRisUpper = False
        End If
    End Sub
    Private Sub chkOCRisLower_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkOCRisLower.CheckedChanged
        If chkOCRisLower.Checked Then
            OCRSettings.OCRisLower = True
        Else
            OCRSettings.OCRisLower = False
        End If
    End Sub
    Private Sub chkOCRisNumeric_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkOCRisNumeric.CheckedChanged
        If chkOCRisNumeric.Checked Then
            OCRSettings.OCRisNumeric = True
        Else
            OCRSettings.OCRisNumeric = False
        End If
    End Sub
    ''' <summary>
    ''' The special-character text is stored as typed, on every keystroke, with no filtering.
    ''' </summary>
    Private Sub txtOCRSpecialCharacters_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtOCRSpecialCharacters.TextChanged
        OCRSettings.OCRSpecialChars = txtOCRSpecialCharacters.Text
    End Sub
    Private Sub chkOCRAutoRotate_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkOCRAutoRotate.CheckedChanged
        If sender.Checked Then
            OCRSettings.OCRAutoRotate = True
        Else
            OCRSettings.OCRAutoRotate = False
        End If
    End Sub

    ''' <summary>
    ''' Both confidence controls share this handler. The changed value becomes the threshold and is
    ''' written back into both controls so they stay in step. sender is read late-bound.
    ''' </summary>
    Private Sub IntCOnfidence_ValueChanged(sender As Object, e As EventArgs) Handles IntCOnfidence.ValueChanged, intDTbarConfidence.ValueChanged
        DocTypeProps.Confidencethreshold = sender.Value
        IntCOnfidence.Value = sender.value
        intDTbarConfidence.Value = sender.value
    End Sub

    ''' <summary>
    ''' After the keys are deleted, both the user and the session are deauthorized before the login
    ''' dialog opens. Cancelling the login puts the session into the restricted evaluation-expired
    ''' state with database indexing off, shows an alert and reapplies access rights. Any other
    ''' result calls InfoClick. All exceptions are swallowed.
    ''' </summary>
    Private Sub btnResetLicense_Click(sender As Object, e As EventArgs) Handles btnResetLicense.Click
        Try
            Dim response As MsgBoxResult = MsgBox("Are you sure you want to delete the active license?", MsgBoxStyle.YesNo)
            If response = MsgBoxResult.Yes Then
                license.DeleteKeys()
                CurrentUser.Authorized = False
                IRSession.Authorized = False
                Dim frmLogin As New frmUserLogin
                frmLogin.lblStatus.Text = "License Cleared"
                frmLogin.ShowDialog()
                If frmLogin.DialogResult = Windows.Forms.DialogResult.Cancel Then
                    IRSession.Authorized = False
                    IRSession.isPerpetual = False
                    IRSession.EvaluationExpired = True
                    IRSession.DBIndexing = False

                    Dim toolTipText As String
                    toolTipText = "This is a restricted version of ImageRamp Batch with limited functionality."
                    DesktopAlert.Show(toolTipText, ChrW(&HF005).ToString(), eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.Red, eAlertPosition.BottomRight, 10, _RunningAlertId, _
                                      AddressOf AlertClicked)
                    SetupUserAccessRights()
                Else
                    InfoClick()

                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' licenseKey, result, FeatureSet and Status are read after ValidateLicense, so the code relies
    ''' on that call filling them in. The return value mirrors IRSession.Authorized, which is also
    ''' copied to CurrentUser.
    ''' </summary>
    Private Function RegisterOnline(ByVal inKey As String) As Boolean
        Dim Status As String = ""
        Dim result As Boolean
        Dim msg As String
        Dim FeatureSet As Integer = 0
        Dim licenseKey As String = ""


        ' Validation success authorizes the session and copies the license's feature and
        ' evaluation data into it. Perpetual is defined as the opposite of evaluation.
        If license.ValidateLicense(inKey, licenseKey, Environment.MachineName, result, FeatureSet, Status) Then
            IRSession.Authorized = True
            IRSession.FeatureSet = FeatureSet
            IRSession.featureSet1 = license.FeatureSet1
            IRSession.EvaluationRemainingDays = license.EvaluationRemainingDays
            IRSession.isEvaluation = license.IsEvaluation
            IRSession.isPerpetual = Not (IRSession.isEvaluation)
            IRSession.ActivationKey = license.ActivationKey
            RTBStatus.Text = Status
            ' Online activation is tried only when the result flag is also True. Its success path
            ' refreshes the session fields and chooses a message. An evaluation with more than 0
            ' remaining days reads as active, one with 0 or fewer reads as expired, and a
            ' non-evaluation license reads as active.
            If result = True And IRSession.Authorized = True Then
                If license.ActivateLicense("http://quicklicensemanager.com/lanmerix/qlm/qlmservice.asmx", inKey, licenseKey, "", Status) Then
                    IRSession.FeatureSet = FeatureSet
                    IRSession.EvaluationRemainingDays = license.EvaluationRemainingDays
                    IRSession.isEvaluation = license.IsEvaluation
                    IRSession.isPerpetual = Not (IRSession.isEvaluation)
                    IRSession.ActivationKey = license.ActivationKey
                    If license.IsEvaluation Then
                        If license.EvaluationRemainingDays > 0 Then
                            msg = "Your Subscription license is active."
                        Else
                            msg = "Your Subscription license has expired."

                        End If
                    Else
                        msg = "Your license is active."
                    End If
                    DesktopAlert.Show(msg, ChrW(&HF005).ToString(), eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.Red, eAlertPosition.BottomRight, 7, _RunningAlertId, _
                                          AddressOf AlertClicked)

                Else
                    msg = "Server License Activation Failed."
                    DesktopAlert.Show(msg, ChrW(&HF005).ToString(), eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.DarkRed, eAlertPosition.BottomRight, 7, _RunningAlertId, _
                                          AddressOf AlertClicked)
                End If
            End If

            ' The key pair is stored in both branches. An empty licenseKey still revokes the
            ' session authorization granted above.
            If licenseKey <> "" Then
                license.StoreKey(inKey, licenseKey)
            Else
                license.StoreKey(inKey, licenseKey)
                IRSession.Authorized = False
            End If
        ElseIf result = True Then
            IRSession.FeatureSet = FeatureSet
            IRSession.EvaluationRemainingDays = license.EvaluationRemainingDays
            ' A Boolean ORed with an integer is nonzero when either is set. For example,
            ' IsEvaluation False with FeatureSet 33 gives 0 Or 32 = 32, which is True. With
            ' FeatureSet 1, it gives 0, which is False.
            IRSession.isEvaluation = license.IsEvaluation Or (FeatureSet And 32)
            IRSession.ActivationKey = license.ActivationKey
            'if license is perperual then not evaluation
            IRSession.isPerpetual = Not (IRSession.isEvaluation)
            ' The activation result is ignored in this branch. Only a non-empty licenseKey is
            ' stored.
            license.ActivateLicense("http://quicklicensemanager.com/lanmerix/qlm/qlmservice.asmx", inKey, licenseKey, "", Status)
            If licenseKey <> "" Then
                license.StoreKey(inKey, licenseKey)
            End If
        End If
        RTBStatus.Text = Status
        CurrentUser.Authorized = IRSession.Authorized
        Return IRSession.Authorized
    End Function

    ''' <summary>
    ''' The guide is opened from the startup folder with its default handler. A missing file or a
    ''' missing viewer raises an exception that is swallowed silently.
    ''' </summary>
    Private Sub btnGettingStarted_Click(sender As Object, e As EventArgs) Handles BTNGettingStarted.Click, mtGettingStarted.Click
        Try
            System.Diagnostics.Process.Start(Application.StartupPath & "\IRampBatch_GettingStartedGuide.pdf")
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Tests email setings
    ''' </summary>
    Private Sub btnTestEmail_Click(sender As Object, e As EventArgs) Handles btnTestEmail.Click
        Try
            Dim port As Integer = 587
            Dim toolTipText As String = ""
            ' The port defaults to 587 but is replaced by the box's value whenever that value is
            ' numeric. Non-numeric text stops the test before anything else runs.
            If IsNumeric(txtPort.Text) Then
                port = txtPort.Text
            Else
                MsgBox("The email SMTP Server port is not numeric.")
                Exit Sub
            End If
            If Not radioSendGrid.Checked Then
                If radioOthers.Checked Then
                    DesktopAlert.Show(toolTipText, ChrW(&HF005).ToString(), eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.Red, eAlertPosition.BottomRight, 7, _RunningAlertId, _
                                             AddressOf AlertClicked)
                Else

                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub radioSendGrid_CheckedChanged(sender As Object, e As EventArgs) Handles radioSendGrid.CheckedChanged
        ' This fills the boxes only on check. Each assignment also raises that box's TextChanged
        ' handler, so IRSession's server, user, password and port (587) are overwritten too.
        If radioSendGrid.Checked Then
            txtEmailUser.Text = "<SENDGRID_USERNAME>"
            txtEmailPassword.Text = "<SENDGRID_PASSWORD>"
            txtPort.Text = "587"
            txtEmailServer.Text = "smtp.sendgrid.com"
        End If
    End Sub

    Private Sub radioOthers_CheckedChanged(sender As Object, e As EventArgs) Handles radioOthers.CheckedChanged

    End Sub

    ''' <summary>
    ''' The mail handlers copy each box into IRSession on every keystroke, so the session tracks
    ''' partial input while the user types.
    ''' </summary>
    Private Sub txtEmailServer_TextChanged(sender As Object, e As EventArgs) Handles txtEmailServer.TextChanged
        IRSession.mailServer = txtEmailServer.Text
    End Sub

    Private Sub txtEmailUser_TextChanged(sender As Object, e As EventArgs) Handles txtEmailUser.TextChanged
        IRSession.MailUser = txtEmailUser.Text
    End Sub

    Private Sub txtEmailPassword_TextChanged(sender As Object, e As EventArgs) Handles txtEmailPassword.TextChanged
        IRSession.MailPWD = txtEmailPassword.Text
    End Sub

    Private Sub txtPort_TextChanged(sender As Object, e As EventArgs) Handles txtPort.TextChanged
        ' Only numeric text updates mailPort, so the last valid port is kept. Clearing the box
        ' shows no message.
        If IsNumeric(txtPort.Text) Then
            Dim portNumber As Integer = txtPort.Text
            IRSession.mailPort = portNumber
        ElseIf txtPort.Text.Trim <> "" Then
            MsgBox("Please enter a numeric port address.")
        End If
    End Sub

    Private Sub chkMailEnableSSL_CheckedChanged(sender As Object, e As EventArgs) Handles chkMailEnableSSL.CheckedChanged
        IRSession.MailEnableSSL = chkMailEnableSSL.Checked
    End Sub

    ''' <summary>
    ''' Choosing Outlook disables the SMTP group box. The SMTP values already in IRSession are kept,
    ''' not cleared.
    ''' </summary>
    Private Sub radioOutlook_CheckedChanged(sender As Object, e As EventArgs) Handles radioOutlook.CheckedChanged
        IRSession.mailOutlook = radioOutlook.Checked
        GroupBoxgMail.Enabled = Not (radioOutlook.Checked)
    End Sub

    ''' <summary>
    ''' Recreates the source outline under OutRootID in DestPDF. Each SaveBookmarkItem call returns
    ''' an ID that becomes the parent of that item's children, which keeps the nesting intact. Depth
    ''' is fixed at four levels: root-level items plus three levels of children. pageOffset is
    ''' passed unchanged to every item.
    ''' </summary>
    Private Sub CopyBookmarks(ByVal SourcePDF As GdPicture14.GdPicturePDF, ByRef DestPDF As GdPicture14.GdPicturePDF, ByVal OutRootID As Integer, ByVal pageOffset As Integer)
        Try
            Dim i As Integer = 0
            Dim str As String = "SaveBookmarks"
            Dim Stat As GdPictureStatus
            Dim bmID, bmID1, bmID2, bmID3 As Integer
            Stat = SourcePDF.GetStat
            bmID = SourcePDF.GetBookmarkRootID
            ' The walk starts only when the source reports OK after the root ID lookup. A root ID
            ' of 0 means there are no bookmarks, and the loop is skipped.
            If Stat = GdPictureStatus.OK Then
                ' Each level walks siblings with GetBookmarkNextID and rechecks GetStat after
                ' every library call. A non-OK status or an ID of 0 or below ends that level, and
                ' control returns to the parent's next sibling.
                While (bmID <> 0 And Stat = GdPictureStatus.OK)
                    Dim lastRootBM As Integer = SaveBookmarkItem(SourcePDF, DestPDF, bmID, OutRootID, pageOffset)
                    Dim cCount As Integer = SourcePDF.GetBookmarkChildCount(bmID)
                    If cCount > 0 Then
                        ' The first child is copied under lastRootBM, the destination ID of the
                        ' bookmark just saved. Without this, children would attach to the wrong
                        ' parent.
                        bmID1 = SourcePDF.GetBookmarkFirstChildID(bmID)
                        Stat = SourcePDF.GetStat
                        While (Stat = GdPictureStatus.OK AndAlso bmID1 > 0)
                            Dim lastChildBM1 As Integer = SaveBookmarkItem(SourcePDF, DestPDF, bmID1, lastRootBM, pageOffset)
                            cCount = SourcePDF.GetBookmarkChildCount(bmID1)
                            If cCount > 0 Then
                                bmID2 = SourcePDF.GetBookmarkFirstChildID(bmID1)
                                Stat = SourcePDF.GetStat
                                While (Stat = GdPictureStatus.OK AndAlso bmID2 > 0)
                                    Dim lastChildBM2 As Integer = SaveBookmarkItem(SourcePDF, DestPDF, bmID2, lastChildBM1, pageOffset)
                                    cCount = SourcePDF.GetBookmarkChildCount(bmID2)
                                    If cCount > 0 Then
                                        bmID3 = SourcePDF.GetBookmarkFirstChildID(bmID2)
                                        Stat = SourcePDF.GetStat
                                        While (Stat = GdPictureStatus.OK AndAlso bmID3 > 0)
                                            Dim lastChildBM3 As Integer = SaveBookmarkItem(SourcePDF, DestPDF, bmID3, lastChildBM2, pageOffset)
                                            bmID3 = SourcePDF.GetBookmarkNextID(bmID3)
                                            Stat = SourcePDF.GetStat
                                        End While
                                    End If
                                    bmID2 = SourcePDF.GetBookmarkNextID(bmID2)
                                    Stat = SourcePDF.GetStat
                                End While
                            End If
                            bmID1 = SourcePDF.GetBookmarkNextID(bmID1)
                            Stat = SourcePDF.GetStat
                        End While
                    End If
                    bmID = SourcePDF.GetBookmarkNextID(bmID)
                    Stat = SourcePDF.GetStat
                End While
            End If
        Catch ex As Exception
            Return
        End Try
    End Sub

End Class
