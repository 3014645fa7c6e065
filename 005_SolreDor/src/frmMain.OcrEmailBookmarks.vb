' Copies the state of each settings control into shared objects as it changes: barcode and page
' options go to DocTypeProps, OCR options go to OCRSettings, and rendering, inbox and mail values
' go to IRSession. The save buttons write the current profile to an ini file and privacy settings
' to the database, and Save As first makes the chosen file the current profile. Licence handling
' either clears the stored keys and drops to restricted mode when the following login is
' cancelled, or validates and activates a key online, copying the outcome into IRSession and
' CurrentUser. CopyBookmarks rebuilds a source PDF's bookmark tree beneath a given parent item in
' a destination PDF.
Imports System.IO
Imports GdPicture14
Imports DevComponents.DotNetBar
Imports IRampConnector
Imports System.Data.OleDb
Imports Newtonsoft
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports Microsoft.SharePoint.Client
Imports RestSharp
Imports System.Data.SqlClient

Imports System.Windows
Imports System.Security.Cryptography


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Keeps bit value 32 of DocTypeProps.Type in step with the box and leaves the other bits
    ''' alone: with Type = 5, checking gives 37 and unchecking returns it to 5, and checking when
    ''' the bit is already set changes nothing.
    ''' </summary>
    Private Sub BCCodabar_CheckedChanged(sender As Object, e As EventArgs) Handles BCCodabar.CheckedChanged

        If BCCodabar.Checked Then

            DocTypeProps.Type = DocTypeProps.Type Or 32L
        Else
            DocTypeProps.Type = DocTypeProps.Type And Not 32L

        End If
    End Sub

    ''' <summary>
    ''' Same pattern on bit value 64, independent of the Codabar bit: Type 37 becomes 101 when
    ''' checked and goes back to 37 when unchecked.
    ''' </summary>
    Private Sub BCPatch_CheckedChanged(sender As Object, e As EventArgs) Handles BCPatch.CheckedChanged
        If BCPatch.Checked Then

            DocTypeProps.Type = DocTypeProps.Type Or 64L
        Else
            DocTypeProps.Type = DocTypeProps.Type And Not 64L
        End If
    End Sub

    Private Sub chkSplitOnCommon_CheckedChanged(sender As Object, e As EventArgs) Handles chkSplitOnCommon.CheckedChanged
        DocTypeProps.SplitOnCommon = chkSplitOnCommon.Checked
    End Sub

    Private Sub chksettingssplitonbookmarks_CheckedChanged(sender As Object, e As EventArgs) Handles chkSettingsSplitOnBookmarks.CheckedChanged
        DocTypeProps.BookmarkSplits = chkSettingsSplitOnBookmarks.Checked
    End Sub

    Private Sub chkRemoveSeparationSheet_CheckedChanged(sender As Object, e As EventArgs) Handles chkRemoveSeparationSheet.CheckedChanged
        DocTypeProps.RemoveSepPage = chkRemoveSeparationSheet.Checked
    End Sub
    ''' <summary>
    ''' The contains-text box is usable only while this option is on, but its text stays in
    ''' DocTypeProps.SplitOnCOntainingString while disabled. sender is late-bound, so this handler
    ''' relies on being raised by a check box.
    ''' </summary>
    Private Sub chkSplitContain_CheckedChanged(sender As Object, e As EventArgs) Handles chkSplitContain.CheckedChanged
        DocTypeProps.SplitIfContains = chkSplitContain.Checked
        txtBarcodeContainString.Enabled = sender.checked
    End Sub

    Private Sub txtBarcodeContainString_TextChanged(sender As Object, e As EventArgs) Handles txtBarcodeContainString.TextChanged
        DocTypeProps.SplitOnCOntainingString = txtBarcodeContainString.Text
    End Sub

    Private Sub BarcodeMinLength_ValueChanged(sender As Object, e As EventArgs) Handles BarcodeMinLength.ValueChanged
        DocTypeProps.MinLength = BarcodeMinLength.Value
    End Sub

    Private Sub BarcodeMaxLength_ValueChanged(sender As Object, e As EventArgs) Handles BarcodeMaxLength.ValueChanged
        DocTypeProps.MaxLength = BarcodeMaxLength.Value
    End Sub

    ''' <summary>
    ''' Convert.ToInt32 rounds a fractional value to the nearest even integer, so 2.5 gives 2 and
    ''' 3.5 gives 4.
    ''' </summary>
    Private Sub numReduceNoise_ValueChanged(sender As Object, e As EventArgs) Handles numReduceNoise.ValueChanged
        DocTypeProps.NoiseReduction = Convert.ToInt32(numReduceNoise.Value)
    End Sub

    Private Sub chkMedianFilter_CheckedChanged(sender As Object, e As EventArgs) Handles chkMedianFilter.CheckedChanged
        DocTypeProps.MedianFilter = chkMedianFilter.Checked
    End Sub

    Private Sub chkUseOverSampling_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseOversampling.CheckedChanged
        DocTypeProps.UseOverSampling = chkUseOversampling.Checked
    End Sub
    Private Sub chkBarcodeIsNumeric_CheckedChanged(sender As Object, e As EventArgs) Handles chkBarcodeIsNumeric.CheckedChanged
        DocTypeProps.ISNumeric = chkBarcodeIsNumeric.Checked
    End Sub

    Private Sub FlyStructure_PrepareContent(sender As Object, e As EventArgs) Handles FlyStructure.PrepareContent

        Try

            ' TryCast yields Nothing when the sender is not a tree Node, and the guard below then
            ' skips the work.
            Dim item As DevComponents.Tree.Node = TryCast(sender, DevComponents.Tree.Node)

            If item IsNot Nothing AndAlso item.Tag IsNot Nothing Then

                ' Only a Node that carries a Tag reaches GetDataKey; any exception from it is
                ' swallowed by the empty Catch.
                Dim siteUrl As String = GetDataKey(item.DataKeyString, 0, "|")

            End If
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Same conversion as the noise setting, so a fractional line jump of 2.5 is stored as 2.
    ''' </summary>
    Private Sub cmbLIneJump_ValueChanged(sender As Object, e As EventArgs) Handles cmbLIneJump.ValueChanged
        DocTypeProps.LineJump = Convert.ToInt32(cmbLIneJump.Value)

    End Sub

    Private Sub cmbResolution_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbResolution.SelectedIndexChanged
        ' Non-numeric text leaves RenderDPI at its previous value, and numeric text such as "300"
        ' sets it to 300.
        If IsNumeric(cmbResolution.Text) Then IRSession.RenderDPI = CInt(cmbResolution.Text)

    End Sub

    ''' <summary>
    ''' Black-and-white clears both colour flags and locks the binarization box. Whenever this radio
    ''' becomes unchecked the box is unlocked again, so the grey and colour handlers only need to
    ''' act when they become checked.
    ''' </summary>
    Private Sub radioPDFBW_CheckedChanged(sender As Object, e As EventArgs) Handles radioPDFBW.CheckedChanged
        If radioPDFBW.Checked Then
            DocTypeProps.PDFColor = False
            DocTypeProps.PDFGreyscale = False
            chkPerformDynamicBinarization.Enabled = False
        Else
            chkPerformDynamicBinarization.Enabled = True
        End If

    End Sub

    Private Sub radioPDFGrey_CheckedChanged(sender As Object, e As EventArgs) Handles radioPDFGrey.CheckedChanged
        If radioPDFGrey.Checked Then
            DocTypeProps.PDFColor = False
            DocTypeProps.PDFGreyscale = True
            chkPerformDynamicBinarization.Enabled = True
        End If
    End Sub

    Private Sub radioPDFColor_CheckedChanged(sender As Object, e As EventArgs) Handles radioPDFColor.CheckedChanged
        If radioPDFColor.Checked Then
            DocTypeProps.PDFColor = True
            DocTypeProps.PDFGreyscale = False
            chkPerformDynamicBinarization.Enabled = True
        End If
    End Sub

    Private Sub chkPDFISMono_CheckedChanged(sender As Object, e As EventArgs) Handles chkPDFISMono.CheckedChanged
        DocTypeProps.PDFSaveIsMono = chkPDFISMono.Checked
    End Sub

    Private Sub chk39NoStartStop_CheckedChanged_1(sender As Object, e As EventArgs) Handles chk39NoStartStop.CheckedChanged
        DocTypeProps.Code39ExpectStartStop = chk39NoStartStop.Checked
    End Sub

    Private Sub chkExtendedCode39_CheckedChanged(sender As Object, e As EventArgs) Handles chkExtendedCode39.CheckedChanged
        DocTypeProps.ExtendedCode39 = chkExtendedCode39.Checked
    End Sub

    ''' <summary>
    ''' Cancelling leaves both the text box and IRSession.inBoxFOlder unchanged; OK writes the
    ''' selected path to both.
    ''' </summary>
    Private Sub btnFolderBrowse_Click(sender As Object, e As EventArgs) Handles btnFolderBrowse.Click
        If FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtInBoxFolder.Text = FolderBrowserDialog1.SelectedPath
            IRSession.inBoxFOlder = txtInBoxFolder.Text
        End If

    End Sub

    ''' <summary>
    ''' A tag equal to "nolaunch" in any letter case suppresses the launch. Any other tag is
    ''' appended to IRSession.TrainingURL and passed to Process.Start, which opens the result with
    ''' the shell's default handler.
    ''' </summary>
    Private Sub mtPanelTraining_ItemClick(sender As Object, e As EventArgs)
        If sender.tag.tolower <> "nolaunch" Then

            Process.Start(IRSession.TrainingURL & sender.tag)

        End If

    End Sub

    Private Sub btnSaveSettings_Click(sender As Object, e As EventArgs)

        ' The steps run in order inside one Try: the ini profile, then barcode settings only while
        ' barcode mining is on, then privacy settings. An exception stops the remaining steps,
        ' skips the toast and shows its message.
        Try

            SaveSettings(DefaultiniFile)

            If MiningProps.BarcodeMining Then

                SaveBarcodeSettings(MiningProps.DocumentType)

            End If

            dbSavePrivacySettings(gboxIDentitySettings)

            ToastNotification.Show(Me, "Settings Saved: ",
                                        My.Resources._513_light_bulb, 3000,
                                        eToastGlowColor.Orange,
                                        eToastPosition.MiddleCenter)

        Catch ex As Exception

            MsgBox(ex.Message)

        End Try

    End Sub
    Private Sub btnSaveSettingsAs_Click(sender As Object, e As EventArgs)


        Try


            SaveFileDialog1.InitialDirectory = Path.GetDirectoryName(DefaultiniFile)
            SaveFileDialog1.FileName = Path.GetFileName(DefaultiniFile)
            SaveFileDialog1.Filter = " Profile Settings (ini)|*.ini"

            ' Cancelling the dialog exits before anything is saved, and that includes the database
            ' settings further down.
            If SaveFileDialog1.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Sub

            If SaveFileDialog1.FileName <> "" Then

                ' The chosen path becomes the current profile, so later plain saves write to it as
                ' well.
                DefaultiniFile = SaveFileDialog1.FileName
                SaveSettings(DefaultiniFile)


                lblProfileName.Text = Path.GetFileNameWithoutExtension(DefaultiniFile)


                If DefaultiniFile = "" Then DefaultiniFile = Application.StartupPath + "\Settings\" & "default.ini"

                ' The profile path is recorded inside the profile file itself, under the Profile
                ' section and the SelectedProfile key.
                SaveINISetting(DefaultiniFile, "Profile", "SelectedProfile", DefaultiniFile)


            End If


            ' Privacy and audit settings are written whether or not a file name came back. The
            ' audit call passes the two audit check states and the index of the selected privacy
            ' control method.
            dbSavePrivacySettings(gboxIDentitySettings)

            dbSaveGlobalAuditSettings(chkAuditInfractions.Checked, chkAuditDetails.Checked, cmbPrivacyControlMethod.SelectedIndex)

            ToastNotification.Show(Me, "Settings Saved: ",
                                            My.Resources._513_light_bulb, 3000,
                                            eToastGlowColor.Orange,
                                            eToastPosition.MiddleCenter)



        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub chkOCRisOthers_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRisOthers.CheckedChanged
        OCRSettings.OCRisOthers = chkOCRisOthers.Checked
    End Sub

    Private Sub rbOCRFast_CheckedChanged(sender As Object, e As EventArgs) Handles rbOCRFast.CheckedChanged
        OCRSettings.OCRFast = True
    End Sub

    Private Sub rbOCRAccurate_CheckedChanged(sender As Object, e As EventArgs) Handles rbOCRAccurate.CheckedChanged
        OCRSettings.OCRFast = False
    End Sub

    Private Sub chkOCRRemoveUnderlines_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRRemoveUnderlines.CheckedChanged
        OCRSettings.OCRRemUnderlines = chkOCRRemoveUnderlines.Checked
    End Sub
    Private Sub chkOCRRemGarbage_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRRemGarbage.CheckedChanged
        OCRSettings.OCRRemGarbage = chkOCRRemGarbage.Checked
    End Sub

    Private Sub chkOCRInvert_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRInvert.CheckedChanged
        OCRSettings.OCrInvertText = chkOCRInvert.Checked
    End Sub

    ''' <summary>
    ''' Each location radio writes its own name when checked and an empty string when unchecked.
    ''' When the selection moves between two radios, OCRLocation ends up with the value from
    ''' whichever of the two handlers runs last.
    ''' </summary>
    Private Sub rbOCRTopRight_CheckedChanged(sender As Object, e As EventArgs) Handles rbOCRTopRight.CheckedChanged
        If sender.Checked Then
            OCRSettings.OCRLocation = "TopRight"
        Else
            OCRSettings.OCRLocation = ""
        End If

    End Sub

    Private Sub rbOCRTopLeft_CheckedChanged(sender As Object, e As EventArgs) Handles rbOCRTopLeft.CheckedChanged
        If rbOCRTopLeft.Checked Then
            OCRSettings.OCRLocation = "TopLeft"
        Else
            OCRSettings.OCRLocation = ""
        End If
    End Sub

    Private Sub rbOCRAllZones_CheckedChanged(sender As Object, e As EventArgs) Handles rbOCRAllZones.CheckedChanged
        If rbOCRAllZones.Checked Then
            OCRSettings.OCRLocation = "FullPage"
        Else
            OCRSettings.OCRLocation = ""
        End If
    End Sub

    Private Sub rbTopCenter_CheckedChanged(sender As Object, e As EventArgs) Handles rbOCRTopCenter.CheckedChanged
        If sender.Checked Then
            OCRSettings.OCRLocation = "TopCenter"
        Else
            OCRSettings.OCRLocation = ""
        End If
    End Sub

    Private Sub rbOCRTopThird_CheckedChanged(sender As Object, e As EventArgs) Handles rbOCRTopThird.CheckedChanged
        If rbOCRTopThird.Checked Then
            OCRSettings.OCRLocation = "TopThird"
        Else
            OCRSettings.OCRLocation = ""
        End If
    End Sub

    ''' <summary>
    ''' One handler serves all three engine radios and reads their states in a fixed order, so the
    ''' result is the same whichever radio raised the event. With none checked, the mode falls back
    ''' to "tesseract", the same value as the second radio.
    ''' </summary>
    Private Sub rbOCRUseGoogle_CheckedChanged(sender As Object, e As EventArgs) Handles rbOCRUseGoogle.CheckedChanged, rbOCRUseLanmeRix.CheckedChanged, rbOCRHighestConfidence.CheckedChanged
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
    ''' Unlike the other OCR check boxes, this flag is stored on DocTypeProps.enhanceProps rather
    ''' than on OCRSettings.
    ''' </summary>
    Private Sub chkOCRRemoveSpaces_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRZoneRemoveSpaces.CheckedChanged

        If chkOCRZoneRemoveSpaces.Checked Then
            DocTypeProps.enhanceProps.zoneRemoveSpaces = True
        Else
            DocTypeProps.enhanceProps.zoneRemoveSpaces = False
        End If
    End Sub


    Private Sub chkOCRDespeckle_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRDespeckle.CheckedChanged
        If chkOCRDespeckle.Checked Then
            OCRSettings.OCRDespeckle = True
        Else
            OCRSettings.OCRDespeckle = False
        End If
    End Sub

    Private Sub chkOCRisUpper_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRisUpper.CheckedChanged
        If chkOCRisUpper.Checked Then
            OCRSettings.OCRisUpper = True
        Else
            OCRSettings.OCRisUpper = False
        End If

    End Sub

    Private Sub chkOCRisLower_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRisLower.CheckedChanged
        If chkOCRisLower.Checked Then
            OCRSettings.OCRisLower = True
        Else
            OCRSettings.OCRisLower = False
        End If
    End Sub

    Private Sub chkOCRisNumeric_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRisNumeric.CheckedChanged
        If chkOCRisNumeric.Checked Then
            OCRSettings.OCRisNumeric = True
        Else
            OCRSettings.OCRisNumeric = False
        End If
    End Sub

    Private Sub txtOCRSpecialCharacters_TextChanged(sender As Object, e As EventArgs) Handles txtOCRSpecialCharacters.TextChanged
        OCRSettings.OCRSpecialChars = txtOCRSpecialCharacters.Text
    End Sub

    Private Sub chkOCRAutoRotate_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRAutoRotate.CheckedChanged
        If sender.Checked Then
            OCRSettings.OCRAutoRotate = True
        Else
            OCRSettings.OCRAutoRotate = False
        End If
    End Sub

    ''' <summary>
    ''' Two confidence controls share this handler. The sender's value goes to
    ''' DocTypeProps.Confidencethreshold and is then written into both controls so they show the
    ''' same number. Because sender is late-bound, both controls must expose Value.
    ''' </summary>
    Private Sub IntCOnfidence_ValueChanged(sender As Object, e As EventArgs) Handles IntCOnfidence.ValueChanged, intDTbarConfidence.ValueChanged
        DocTypeProps.Confidencethreshold = sender.Value

        IntCOnfidence.Value = sender.value
        intDTbarConfidence.Value = sender.value

    End Sub

    Private Sub btnResetLicense_Click(sender As Object, e As EventArgs) Handles btnResetLicense.Click

        ' Any exception raised during the reset is swallowed by the empty Catch without a message.
        Try


            ' Only a Yes answer clears the stored keys; any other answer leaves the licence state
            ' untouched.
            If MsgBox("Are you sure you want to delete the active license?", vbYesNo) = MsgBoxResult.Yes Then

                license.DeleteKeys()
                ' Authorization is dropped on both the user and the session before the login
                ' dialog opens, so nothing stays authorized while it is shown.
                CurrentUser.Authorized = False
                IRSession.Authorized = False

                Dim frmLog As New frmUserLogin

                frmLog.lblStatus.Text = "License Cleared"

                frmLog.ShowDialog()
                ' Cancelling login leaves the session in restricted mode: not authorized, not
                ' perpetual, evaluation expired and database indexing off. SetupUserAccessRights
                ' then runs with those flags in place.
                If frmLog.DialogResult = DialogResult.Cancel Then
                    IRSession.Authorized = False
                    IRSession.isPerpetual = False
                    IRSession.EvaluationExpired = True
                    IRSession.DBIndexing = False

                    DevComponents.DotNetBar.Controls.DesktopAlert.Show("This is a restricted version of ImageRamp Batch with limited functionality.", ChrW(&HF005).ToString,
                                                                   eSymbolSet.Awesome, Nothing, DevComponents.DotNetBar.Controls.eDesktopAlertColor.NoChange, DevComponents.DotNetBar.Controls.eAlertPosition.BottomRight,
                                                                   10, _RunningAlertId, AddressOf AlertClicked)
                    SetupUserAccessRights()
                Else
                    ' Any dialog result other than Cancel goes to InfoClick instead.
                    InfoClick()
                End If

            End If


        Catch ex As Exception


        End Try

    End Sub


    ''' <summary>
    ''' Validates inKey for this machine's name, copies the licence details into IRSession and, when
    ''' the key is both valid and registered, activates it against the licence service.
    ''' ActivationKey, isregistered, licFeatureSet and RegisterError start empty or zero and are
    ''' read after ValidateLicense as its results. The return value is IRSession.Authorized, which
    ''' is also copied to CurrentUser.Authorized.
    ''' </summary>
    Private Function RegisterOnline(inKey As String) As Boolean

        Dim isregistered As Boolean
        Dim m As String
        Dim RegisterError As String = ""
        Dim licFeatureSet As Integer = 0


        Dim ActivationKey As String = ""

        Dim isValid As Boolean = license.ValidateLicense(inKey, ActivationKey, Environment.MachineName, isregistered, licFeatureSet, RegisterError)

        If isValid Then

            IRSession.Authorized = True

            IRSession.FeatureSet = licFeatureSet
            IRSession.featureSet1 = license.FeatureSet1
            IRSession.EvaluationRemainingDays = license.EvaluationRemainingDays

            IRSession.isEvaluation = license.IsEvaluation

            ' Perpetual is defined as the opposite of evaluation, so the two flags never hold the
            ' same value.
            IRSession.isPerpetual = Not IRSession.isEvaluation

            IRSession.ActivationKey = license.ActivationKey

            RTBStatus.Text = RegisterError

            ' Activation is tried only when validation also reports the key as registered.
            If isregistered And IRSession.Authorized Then

                If license.ActivateLicense("http://quicklicensemanager.com/lanmerix/qlm/qlmservice.asmx", inKey, ActivationKey, "", RegisterError) Then

                    IRSession.FeatureSet = licFeatureSet
                    IRSession.EvaluationRemainingDays = license.EvaluationRemainingDays
                    IRSession.isEvaluation = license.IsEvaluation
                    IRSession.isPerpetual = Not IRSession.isEvaluation
                    IRSession.ActivationKey = license.ActivationKey


                    If license.IsEvaluation Then
                        ' Zero remaining days already counts as expired: 0 gives the expired
                        ' message and 1 gives the active one.
                        If license.EvaluationRemainingDays <= 0 Then
                            m = "Your Subscription license has expired."
                        Else
                            m = "Your Subscription license is active."
                        End If
                    Else
                        m = "Your license is active."

                    End If


                    DevComponents.DotNetBar.Controls.DesktopAlert.Show(m, ChrW(&HF005).ToString,
                                                                      eSymbolSet.Awesome, Nothing, DevComponents.DotNetBar.Controls.eDesktopAlertColor.NoChange, DevComponents.DotNetBar.Controls.eAlertPosition.BottomRight,
                                                                      7, _RunningAlertId, AddressOf AlertClicked)
                Else
                    m = "Server License Activation Failed."
                    DevComponents.DotNetBar.Controls.DesktopAlert.Show(m, ChrW(&HF005).ToString,
                                                                      eSymbolSet.Awesome, Nothing, DevComponents.DotNetBar.Controls.eDesktopAlertColor.Red, DevComponents.DotNetBar.Controls.eAlertPosition.BottomRight,
                                                                       7, _RunningAlertId, AddressOf AlertClicked)

                End If

            End If

            ' The key pair is stored on both branches. An empty activation key also revokes
            ' authorization, so a key that validated but has no activation key returns False.
            If ActivationKey <> "" Then
                license.StoreKey(inKey, ActivationKey)
            Else
                license.StoreKey(inKey, ActivationKey)
                IRSession.Authorized = False
            End If

        Else

            ' A key that fails validation but is reported as registered still updates the licence
            ' fields and is sent for activation. IRSession.Authorized is not set on this path, so
            ' the return keeps whatever value it had before.
            If isregistered Then

                IRSession.FeatureSet = licFeatureSet
                IRSession.EvaluationRemainingDays = license.EvaluationRemainingDays

                ' Feature bit 32 also marks the licence as evaluation. For example, licFeatureSet
                ' 33 gives True, while 1 leaves the result to IsEvaluation.
                IRSession.isEvaluation = license.IsEvaluation Or (licFeatureSet And 32)

                IRSession.ActivationKey = license.ActivationKey

                IRSession.isPerpetual = Not IRSession.isEvaluation

                ' The activation result is not checked here; the key is stored afterwards only
                ' when ActivationKey is non-empty.
                license.ActivateLicense("http://quicklicensemanager.com/lanmerix/qlm/qlmservice.asmx", inKey, ActivationKey, "", RegisterError)


                If ActivationKey <> "" Then
                    license.StoreKey(inKey, ActivationKey)
                End If

            End If
        End If

        ' RTBStatus is written again here so that every path, including an invalid key, shows the
        ' last RegisterError.
        RTBStatus.Text = RegisterError

        CurrentUser.Authorized = IRSession.Authorized

        Return IRSession.Authorized

    End Function
    Private Sub btnGettingStarted_Click(sender As Object, e As EventArgs) Handles BTNGettingStarted.Click, mtGettingStarted.Click

        Try

            ' The guide is looked for in the startup folder. If the file is missing or no viewer
            ' opens it, the exception is swallowed by the empty Catch.
            Process.Start(Application.StartupPath + "\IRampBatch_GettingStartedGuide.pdf")

        Catch ex As Exception

        End Try

    End Sub
    Private Sub btnTestEmail_Click(sender As Object, e As EventArgs) Handles btnTestEmail.Click
        Try
            Dim Port As Integer
            Dim m As String = ""
            ' A non-numeric port stops the test before either mail branch is reached. Text such as
            ' "587" passes and is converted to 587 on assignment.
            If IsNumeric(txtPort.Text) Then
                Port = txtPort.Text
            Else
                MsgBox("The email SMTP Server port is not numeric.")
                Exit Sub
            End If

            If radioSendGrid.Checked Then
            ElseIf radioOthers.Checked Then

                DevComponents.DotNetBar.Controls.DesktopAlert.Show(m, ChrW(&HF005).ToString,
                                                                  eSymbolSet.Awesome, Nothing, DevComponents.DotNetBar.Controls.eDesktopAlertColor.NoChange, DevComponents.DotNetBar.Controls.eAlertPosition.BottomRight,
                                                                  7, _RunningAlertId, AddressOf AlertClicked)

            End If
        Catch ex As Exception
            MsgBox(ex.Message)

        End Try

    End Sub


    ''' <summary>
    ''' The boxes are filled only when this radio becomes checked. Writing these boxes fires their TextChanged handlers,
    ''' which copy server, user, password and port into IRSession.
    ''' </summary>
    Private Sub radioSendGrid_CheckedChanged(sender As Object, e As EventArgs) Handles radioSendGrid.CheckedChanged
        If radioSendGrid.Checked Then
            txtEmailUser.Text = "YOUR_SENDGRID_USER"
            txtEmailPassword.Text = "YOUR_SENDGRID_PASSWORD"
            txtPort.Text = "587"
            txtEmailServer.Text = "smtp.sendgrid.com"
        End If

    End Sub

    Private Sub radioOthers_CheckedChanged(sender As Object, e As EventArgs) Handles radioOthers.CheckedChanged

    End Sub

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
        'MAKE SURE THE CURENT CHARACTERS ENTELERED ARE NUMERIC
        If IsNumeric(txtPort.Text) Then
            ' Clearing the field shows no message, and mailPort keeps the last numeric value.
            ' CInt rounds halves to even, so "587.5" gives 588.
            Dim testport As Integer = CInt(txtPort.Text)
            IRSession.mailPort = testport
        ElseIf txtPort.Text.Trim <> "" Then
            MsgBox("Please enter a numeric port address.")

        End If

    End Sub

    Private Sub chkMailEnableSSL_CheckedChanged(sender As Object, e As EventArgs) Handles chkMailEnableSSL.CheckedChanged
        IRSession.MailEnableSSL = chkMailEnableSSL.Checked
    End Sub

    Private Sub radioOutlook_CheckedChanged(sender As Object, e As EventArgs) Handles radioOutlook.CheckedChanged
        IRSession.mailOutlook = radioOutlook.Checked
        ' Choosing Outlook disables the group box that holds the SMTP fields, and any other choice
        ' re-enables it. Both the flag and Enabled come from the same Checked value, so they
        ' cannot disagree.
        GroupBoxgMail.Enabled = Not radioOutlook.Checked

    End Sub
    ''' <summary>
    ''' Copies the source bookmark tree under OutRootID in DestPDF, passing pageOffset unchanged to
    ''' every SaveBookmarkItem call. Because the Catch is empty, an exception leaves DestPDF with
    ''' whatever bookmarks were written up to that point.
    ''' </summary>
    Private Sub CopyBookmarks(SourcePDF As GdPicturePDF, ByRef DestPDF As GdPicturePDF, ByVal OutRootID As Integer, ByVal pageOffset As Integer)

        'Saves bookmarks

        Try

            Dim stat As GdPicture14.GdPictureStatus = SourcePDF.GetStat
            ' The root ID is read before the status check, so a failure there ends the copy before
            ' any bookmark is written.
            Dim RootBookmarkID As Integer = SourcePDF.GetBookmarkRootID
            If stat <> GdPicture14.GdPictureStatus.OK Then 'is there any problem ?
                Exit Sub
            End If

            ' Walks the top level through sibling links until the next ID is 0 or a call fails.
            ' Each SaveBookmarkItem result is the new item's ID in DestPDF and becomes the parent
            ' for the level below. For example, a source top-level item A with child B yields A'
            ' under OutRootID and B' under A'.
            Do While RootBookmarkID <> 0 And stat = GdPicture14.GdPictureStatus.OK
                'Save current bookmark item below root
                Dim theBookmarkID As Integer = ModCCP.SaveBookmarkItem(SourcePDF, DestPDF, RootBookmarkID, OutRootID, pageOffset)
                'is there any child bookmark ?
                If SourcePDF.GetBookmarkChildCount(RootBookmarkID) > 0 Then
                    'Save each child bookmark under bookmarkID that was created above
                    Dim child1BookmarkID As Integer = SourcePDF.GetBookmarkFirstChildID(RootBookmarkID)
                    stat = SourcePDF.GetStat
                    ' Each child loop stops on a non-positive ID or a non-OK status, which is
                    ' re-read after every navigation call.
                    Do While stat = GdPicture14.GdPictureStatus.OK AndAlso child1BookmarkID > 0
                        Dim child1BookmarkIDnew As Integer = ModCCP.SaveBookmarkItem(SourcePDF, DestPDF, child1BookmarkID, theBookmarkID, pageOffset)
                        'is there any child for child1BookmarkID  ?
                        If SourcePDF.GetBookmarkChildCount(child1BookmarkID) > 0 Then
                            Dim child2BookmarkID As Integer = SourcePDF.GetBookmarkFirstChildID(child1BookmarkID)
                            stat = SourcePDF.GetStat
                            Do While stat = GdPicture14.GdPictureStatus.OK AndAlso child2BookmarkID > 0
                                Dim child2BookmarkIDnew As Integer = ModCCP.SaveBookmarkItem(SourcePDF, DestPDF, child2BookmarkID, child1BookmarkIDnew, pageOffset)
                                'is there any child for child2BookmarkID  ?
                                If SourcePDF.GetBookmarkChildCount(child2BookmarkID) > 0 Then
                                    Dim child3BookmarkID As Integer = SourcePDF.GetBookmarkFirstChildID(child2BookmarkID)
                                    stat = SourcePDF.GetStat


                                    ' Four levels are copied in all, and bookmarks nested below
                                    ' this fourth level are not visited.
                                    Do While stat = GdPicture14.GdPictureStatus.OK AndAlso child3BookmarkID > 0
                                        Dim child3BookmarkIDnew As Integer = ModCCP.SaveBookmarkItem(SourcePDF, DestPDF, child3BookmarkID, child2BookmarkIDnew, pageOffset)


                                        'Save the next bookmark
                                        child3BookmarkID = SourcePDF.GetBookmarkNextID(child3BookmarkID)
                                        stat = SourcePDF.GetStat
                                    Loop

                                End If
                                'Save the next bookmark
                                child2BookmarkID = SourcePDF.GetBookmarkNextID(child2BookmarkID)
                                stat = SourcePDF.GetStat

                            Loop


                        End If
                        'Save the next bookmark
                        child1BookmarkID = SourcePDF.GetBookmarkNextID(child1BookmarkID)
                        stat = SourcePDF.GetStat


                    Loop



                End If
                'Save the next bookmark
                RootBookmarkID = SourcePDF.GetBookmarkNextID(RootBookmarkID)
                ' A non-OK status after moving to the next top-level sibling ends the outer walk.
                stat = SourcePDF.GetStat

            Loop

        Catch ex As Exception

        End Try


    End Sub


End Class
