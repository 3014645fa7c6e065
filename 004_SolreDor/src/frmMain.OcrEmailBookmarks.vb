' Copies the state of the main form's option controls into the shared settings objects
' DocTypeProps, OCRSettings, IRSession and MiningProps, and saves those settings to an ini profile
' and the privacy store. It also resets and registers the license, handles the email options, and
' opens the help and auditor pages. The PDF bookmark routines use GdPicture to walk a source
' document's bookmark tree by first-child and next-sibling IDs, stopping when an ID is 0.
' ParseBookmarkstoGDBmrk rebuilds each bookmark in GDcurrentPDF and adds its title to the tag of
' the matching ThumbPages2 item. It works out page numbers by assuming the source pages already
' sit at the end of GDcurrentPDF, so the pages must be appended before it is called.
' ParseBookmarks fills an AdvTree node and a text outline from the same kind of walk.
Imports System.Drawing.Imaging
Imports System.IO
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports DevComponents.DotNetBar.SuperGrid
Imports GdPicture14
Imports SolreDor.DocumentFormatProvider
Imports FolderBrowserDialog = System.Windows.Forms.FolderBrowserDialog

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


#Region " Physical Document Configuration "


    ''' <summary>
    ''' The option is stored on the current document type, not in OCRSettings. A checked box sets
    ''' Code39ExpectStartStop to True, and an unchecked box sets it to False.
    ''' </summary>
    Private Sub chk39NoStartStop_CheckedChanged_1(sender As Object, e As EventArgs) Handles _
        chk39NoStartStop.CheckedChanged
        DocTypeProps.Code39ExpectStartStop = chk39NoStartStop.Checked
    End Sub


    ''' <summary>
    ''' Like the start/stop option above, this flag lives on DocTypeProps, so it follows the
    ''' document type being configured.
    ''' </summary>
    Private Sub chkExtendedCode39_CheckedChanged(sender As Object, e As EventArgs) Handles chkExtendedCode39.CheckedChanged

        DocTypeProps.ExtendedCode39 = chkExtendedCode39.Checked
    End Sub


    ''' <summary>
    ''' The chosen path goes into both the text box and the session inbox folder. Cancel leaves both
    ''' unchanged.
    ''' </summary>
    Private Sub btnFolderBrowse_Click(sender As Object, e As EventArgs) Handles btnFolderBrowse.Click


        If FolderBrowserDialog1.ShowDialog = DialogResult.OK Then

            txtInBoxFolder.Text = FolderBrowserDialog1.SelectedPath
            IRSession.inBoxFolder = txtInBoxFolder.Text
        End If

    End Sub

#End Region

    ''' <summary>
    ''' The item's Tag does double duty: "nolaunch" in any letter case opens nothing. Any other tag
    ''' is appended to the session training URL, and the result is passed to Process.Start, which
    ''' opens it with the shell's default handler. Tag is read late-bound, so a sender without a
    ''' string Tag raises at run time.
    ''' </summary>
    Private Sub mtPanelTraining_ItemClick(sender As Object, e As EventArgs)
        If sender.tag.tolower <> "nolaunch" Then Process.Start(IRSession.TrainingURL & sender.tag)
    End Sub

    ''' <summary>
    ''' Any exception stops the remaining save steps and shows its message. Steps that already
    ''' completed are not undone, so the ini file can be saved while the privacy settings are not.
    ''' </summary>
    Private Sub btnSaveSettings_Click(sender As Object, e As EventArgs)
        Try
            SaveSettings(DefaultiniFile)
            ' The ini file is saved first, and barcode settings only when barcode mining is on.
            ' The toast is shown only after the privacy settings are saved, so a failure there
            ' shows no "Settings Saved" toast.
            If MiningProps.BarcodeMining Then
                SaveBarcodeSettings(MiningProps.DocumentType)
            End If
            dbSavePrivacySettings(gboxIDentitySettings)
            ToastNotification.Show(Me, "Settings Saved: ", My.Resources._513_light_bulb, 3000, eToastGlowColor.Blue, _
                                   eToastPosition.BottomCenter)
        Catch ex As Exception


            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the current settings under a new ini name and makes that file the active profile. The
    ''' privacy and audit settings are then saved to the database.
    ''' </summary>
    Private Sub btnSaveSettingsAs_Click(sender As Object, e As EventArgs)
        Try
            ' The dialog opens on the folder and file name of the current profile, so pressing
            ' Save without changes overwrites that profile.
            SaveFileDialog1.InitialDirectory = Path.GetDirectoryName(DefaultiniFile)
            SaveFileDialog1.FileName = Path.GetFileName(DefaultiniFile)
            SaveFileDialog1.Filter = " Profile Settings (ini)|*.ini"
            ' Cancel saves nothing.
            If SaveFileDialog1.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Sub
            If SaveFileDialog1.FileName <> "" Then
                ' DefaultiniFile is replaced before saving, so every later save without a dialog
                ' writes to the newly chosen file.
                DefaultiniFile = SaveFileDialog1.FileName
                SaveSettings(DefaultiniFile)
                lblProfileName.Text = Path.GetFileNameWithoutExtension(DefaultiniFile)
                If DefaultiniFile = "" Then DefaultiniFile = Application.StartupPath + "\Settings\default.ini"
                ' The new file records its own path under Profile/SelectedProfile.
                SaveINISetting(DefaultiniFile, "Profile", "SelectedProfile", DefaultiniFile)
            End If

            ' These database saves run whenever the dialog returns OK, even when the file name
            ' test above skipped the ini save.
            dbSavePrivacySettings(gboxIDentitySettings)
            ' CInt of a Boolean in VB gives -1 for True and 0 for False. A checked box is
            ' therefore passed as -1, not 1. The third value is the zero-based index of the
            ' selected control method, or -1 when nothing is selected.
            dbSaveGlobalAuditSettings(CInt(chkAuditInfractions.Checked), CInt(chkAuditDetails.Checked), _
                                      cmbPrivacyControlMethod.SelectedIndex)
            ToastNotification.Show(Me, "Settings Saved: ", My.Resources._513_light_bulb, 3000, eToastGlowColor.Blue, _
                       eToastPosition.BottomCenter)

        Catch ex As Exception
            MsgBox(ex.Message)

        End Try
    End Sub


#Region "OCR Event Procedures"

    Private Sub chkOCRisOthers_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRisOthers.CheckedChanged
        OCRSettings.OCRisOthers = chkOCRisOthers.Checked
    End Sub

    ''' <summary>
    ''' Fast and Accurate each write a fixed value whenever their CheckedChanged fires, whether the
    ''' button was checked or unchecked. When the selection switches, both handlers run, and OCRFast
    ''' keeps the value written by whichever ran last.
    ''' </summary>
    Private Sub rbOCRFast_CheckedChanged(sender As Object, e As EventArgs) Handles rbOCRFast.CheckedChanged
        OCRSettings.OCRFast = True
    End Sub

    Private Sub rbOCRAccurate_CheckedChanged(sender As Object, e As EventArgs) Handles rbOCRAccurate.CheckedChanged
        OCRSettings.OCRFast = False
    End Sub

    Private Sub chkOCRRemoveUnderlines_CheckedChanged(sender As Object, e As EventArgs) Handles _
        chkOCRRemoveUnderlines.CheckedChanged
        OCRSettings.OCRRemUnderlines = chkOCRRemoveUnderlines.Checked
    End Sub

    Private Sub chkOCRRemGarbage_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRRemGarbage.CheckedChanged
        OCRSettings.OCRRemGarbage = chkOCRRemGarbage.Checked
    End Sub

    Private Sub chkOCRInvert_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRInvert.CheckedChanged
        OCRSettings.OCRInvertText = chkOCRInvert.Checked
    End Sub

    ''' <summary>
    ''' The five location radios share one pattern: a button that becomes checked writes its
    ''' location name, and one that becomes unchecked clears OCRLocation. This handler and the
    ''' top-center one read Checked late-bound from sender. The others read their own field.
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
        If rbOCRTopThird.Checked = True Then
            OCRSettings.OCRLocation = "TopThird"
        Else
            OCRSettings.OCRLocation = ""
        End If
    End Sub

    ''' <summary>
    ''' The value that goes with the highest-confidence radio is "dual". A name typed differently
    ''' from the four listed here is not recognised by this handler.
    ''' </summary>
    Private Sub rbOCRUseGoogle_CheckedChanged(sender As Object, e As EventArgs) Handles _
        rbOCRHighestConfidence.CheckedChanged, rbOCRUseLanmeRix.CheckedChanged, rbOCRUseGoogle.CheckedChanged, rbOCRUseDocuFi.CheckedChanged
        ' One handler serves all four radios. If none is checked the mode falls back to
        ' "tesseract", the same mode rbOCRUseGoogle selects.
        If rbOCRUseLanmeRix.Checked = True Then
            OCRSettings.OCRMode = "lanmerix"
        ElseIf rbOCRUseDocuFi.Checked = True Then
            OCRSettings.OCRMode = "docufi"
        ElseIf rbOCRUseGoogle.Checked = True Then
            OCRSettings.OCRMode = "tesseract"
        ElseIf rbOCRHighestConfidence.Checked = True Then
            OCRSettings.OCRMode = "dual"
        Else
            OCRSettings.OCRMode = "tesseract"
        End If
    End Sub

    ''' <summary>
    ''' The remove-spaces option belongs to the document type's enhancement properties, not to
    ''' OCRSettings, so it is saved with the document type.
    ''' </summary>
    Private Sub chkOCRRemoveSpaces_CheckedChanged(sender As Object, e As EventArgs) Handles _
        chkOCRZoneRemoveSpaces.CheckedChanged


        If chkOCRZoneRemoveSpaces.Checked = True Then
            DocTypeProps.enhanceProps.zoneRemoveSpaces = True
        Else
            DocTypeProps.enhanceProps.zoneRemoveSpaces = False

        End If
    End Sub

    ''' <summary>
    ''' Despeckle is a global OCR option in OCRSettings and is set straight from the box state.
    ''' </summary>
    Private Sub chkOCRDespeckle_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRDespeckle.CheckedChanged
        If chkOCRDespeckle.Checked = True Then
            OCRSettings.OCRDespeckle = True
        Else
            OCRSettings.OCRDespeckle = False
        End If
    End Sub

    ''' <summary>
    ''' The upper, lower and numeric flags are independent booleans, so any combination, including
    ''' all three, can be set at once.
    ''' </summary>
    Private Sub chkOCRisUpper_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRisUpper.CheckedChanged
        If chkOCRisUpper.Checked = True Then
            OCRSettings.OCRisUpper = True
        Else
            OCRSettings.OCRisUpper = False
        End If
    End Sub

    Private Sub chkOCRisLower_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRisLower.CheckedChanged
        If chkOCRisLower.Checked = True Then
            OCRSettings.OCRisLower = True
        Else
            OCRSettings.OCRisLower = False
        End If
    End Sub

    Private Sub chkOCRisNumeric_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRisNumeric.CheckedChanged
        If chkOCRisNumeric.Checked = True Then
            OCRSettings.OCRisNumeric = True
        Else
            OCRSettings.OCRisNumeric = False
        End If
    End Sub

    ''' <summary>
    ''' Copied on every keystroke, so OCRSpecialChars always matches the box text without a separate
    ''' apply step.
    ''' </summary>
    Private Sub txtOCRSpecialCharacters_TextChanged(sender As Object, e As EventArgs) Handles _
        txtOCRSpecialCharacters.TextChanged
        OCRSettings.OCRSpecialChars = txtOCRSpecialCharacters.Text
    End Sub


    ''' <summary>
    ''' Reads Checked late-bound from sender, so the handler only works for controls that expose a
    ''' Checked property.
    ''' </summary>
    Private Sub chkOCRAutoRotate_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRAutoRotate.CheckedChanged

        If sender.Checked Then
            OCRSettings.OCRAutoRotate = True
        Else
            OCRSettings.OCRAutoRotate = False
        End If
    End Sub

#End Region

#Region "Confidence Thresholds"


    ''' <summary>
    ''' Both numeric inputs share this handler. Whichever one changed, its value becomes the
    ''' confidence threshold and is written into both inputs, which keeps the two views of the
    ''' threshold in step.
    ''' </summary>
    Private Sub IntCOnfidence_ValueChanged(sender As Object, e As EventArgs) Handles IntCOnfidence.ValueChanged, _
        intDTbarConfidence.ValueChanged
        DocTypeProps.Confidencethreshold = sender.Value
        IntCOnfidence.Value = sender.value
        intDTbarConfidence.Value = sender.value
    End Sub

#End Region

#Region "QLM"

    ''' <summary>
    ''' After a Yes, the stored license keys are deleted and both the user and the session lose
    ''' authorization before the login form opens. Any exception is swallowed, so a failed delete
    ''' gives no message.
    ''' </summary>
    Private Sub btnResetLicense_Click(sender As Object, e As EventArgs) Handles btnResetLicense.Click
        Try
            Dim result = MsgBox("Are you sure you want to delete the active license?", MsgBoxStyle.YesNo)

            If result = MsgBoxResult.Yes Then

                'Delete keys 
                If IsNothing(license) Then license = New QLM.LicenseValidator
                license.DeleteKeys()
                CurrentUser.Authorized = False
                IRSession.Authorized = False

                Dim frmUserLogin As New frmUserLogin
                frmUserLogin.lblStatus.Text = "License Cleared"
                frmUserLogin.ShowDialog()

                ' Access rights are recomputed only when the login form was not cancelled. On
                ' cancel, the rights set up before the reset stay as they were while Authorized
                ' remains False.
                If frmUserLogin.DialogResult <> DialogResult.Cancel Then
                    SetupUserAccessRights()
                End If

            End If

        Catch ex As Exception

        End Try


    End Sub


    ''' <summary>
    ''' Validates a license key for this machine and records the results in IRSession. For trial
    ''' keys it then tries server activation, stores the key, and returns the resulting session
    ''' authorization. CurrentUser.Authorized is set to the same value before returning.
    ''' </summary>
    Private Function RegisterOnline(inKey As String) As Boolean


        Dim strFeedback As String = ""
        Dim blnTrialLicense As Boolean
        Dim strOffLineKey As String
        Dim strAlert As String
        Dim pSKU As Integer
        Dim pActivationKey As String = ""

        ' The machine name is passed as the binding identity. Feedback text from the validator
        ' ends up in RTBStatus whichever branch runs.
        Dim LicenseValid As Boolean = license.ValidateLicense(inKey, pActivationKey, Environment.MachineName, _
                                                              blnTrialLicense, pSKU, strFeedback)
        Dim offlineActivationKey As String = ""

        ' A valid key authorizes the session at once. The feature set comes from the SKU, and
        ' perpetual is defined as the opposite of evaluation.
        If LicenseValid Then
            IRSession.Authorized = True
            IRSession.FeatureSet = pSKU
            IRSession.featureSet1 = license.FeatureSet1
            IRSession.EvaluationRemainingDays = license.EvaluationRemainingDays
            IRSession.isEvaluation = license.IsEvaluation
            IRSession.isPerpetual = Not IRSession.isEvaluation
            IRSession.ActivationKey = license.ActivationKey

            RTBStatus.Text = strFeedback

            ' Only a valid trial key is activated against the license service. A successful
            ' activation refreshes the session fields from the validator, because activation can
            ' change the evaluation state and the remaining days.
            If blnTrialLicense And IRSession.Authorized Then
                If license.ActivateLicense("http://quicklicensemanager.com/lanmerix/qlm/qlmservice.asmx", inKey, _
                                           pActivationKey, offlineActivationKey, strFeedback) Then

                    IRSession.FeatureSet = pSKU
                    IRSession.EvaluationRemainingDays = license.EvaluationRemainingDays
                    IRSession.isEvaluation = license.IsEvaluation
                    IRSession.isPerpetual = Not IRSession.isEvaluation
                    IRSession.ActivationKey = license.ActivationKey

                    'Alert user of trial status
                    If license.IsEvaluation Then
                        ' An evaluation with 0 or fewer remaining days is reported as expired. For
                        ' example, -3 days gives "expired" and 12 days gives "active". The alert
                        ' only informs the user: IRSession.Authorized is not changed here.
                        If license.EvaluationRemainingDays <= 0 Then
                            strAlert = "Your trial license has expired."
                        Else
                            strAlert = "Your trial license is active."
                        End If
                    Else
                        strAlert = "Your license is active."
                    End If

                    DesktopAlert.Show(strAlert, ChrW(&HF005).ToString(), Nothing, Color.Empty, eDesktopAlertColor.Blue, _
                                      eAlertPosition.TopRight, 7, _RunningAlertId, AddressOf AlertClicked)
                Else


                    strAlert = "Server License Activation Failed."
                    ' A failed activation shows a red alert but leaves the session authorized at
                    ' this point. The activation-key check below decides the final state.
                    DesktopAlert.Show(strAlert, ChrW(&HF005).ToString(), Nothing, Color.Empty, eDesktopAlertColor.Red, _
                                      eAlertPosition.TopRight, 7, _RunningAlertId, AddressOf AlertClicked)

                End If
            End If

            ' The key is stored in both branches. When no activation key was obtained, the session
            ' is de-authorized, so a valid key without an activation key still returns False.
            If pActivationKey <> "" Then

                license.StoreKey(inKey, pActivationKey)
            Else

                license.StoreKey(inKey, pActivationKey)
                IRSession.Authorized = False

            End If
        Else
            ' An invalid key still updates the session fields when it is a trial, and is activated
            ' and stored only if an activation key comes back. IRSession.Authorized is not set in
            ' this branch, so the function returns whatever value it already had.
            If blnTrialLicense Then
                IRSession.FeatureSet = pSKU
                IRSession.EvaluationRemainingDays = license.EvaluationRemainingDays
                IRSession.isEvaluation = license.IsEvaluation
                IRSession.ActivationKey = license.ActivationKey
                IRSession.isPerpetual = Not IRSession.isEvaluation


                license.ActivateLicense("http://quicklicensemanager.com/lanmerix/qlm/qlmservice.asmx", inKey, _
                                        pActivationKey, offlineActivationKey, strFeedback)
                If pActivationKey <> "" Then

                    license.StoreKey(inKey, pActivationKey)
                End If
            End If
        End If

        RTBStatus.Text = strFeedback
        CurrentUser.Authorized = IRSession.Authorized

        Return IRSession.Authorized

    End Function

#End Region

#Region "Get help"

    ''' <summary>
    ''' Opens the guide PDF from the application folder with the shell's default viewer. A missing
    ''' file or a missing viewer raises an exception that is swallowed, so the click then does
    ''' nothing visible.
    ''' </summary>
    Private Sub btnGettingStarted_Click(sender As Object, e As EventArgs) Handles mtGettingStarted.Click, _
        BTNGettingStarted.Click
        Try
            Process.Start(Application.StartupPath + "\SolreDor_GettingStartedGuide.pdf")
        Catch ex As Exception

        End Try
    End Sub

#End Region


#Region "Email settings"

    ''' <summary>
    ''' The port is checked first, so a non-numeric port stops the handler whichever provider is
    ''' selected.
    ''' </summary>
    Private Sub btnTestEmail_Click(sender As Object, e As EventArgs) Handles btnTestEmail.Click
        Try
            Dim sBodyContent As String = ""

            Dim Port As Integer
            If IsNumeric(txtPort.Text) Then
                Port = CInt(txtPort.Text)
            Else
                MsgBox("The email SMTP Server port is not numeric.")
                Exit Sub
            End If


            ' With the SendGrid option selected, the handler exits after the port check. With the
            ' others option, it shows a desktop alert whose text is sBodyContent.
            If radioSendGrid.Checked Then
                Exit Sub
            ElseIf radioOthers.Checked Then


                DesktopAlert.Show(sBodyContent, ChrW(&HF005).ToString(), Nothing, Color.Empty, eDesktopAlertColor.Blue, _
                                  eAlertPosition.TopRight, 7, _RunningAlertId, AddressOf AlertClicked)

            End If


        Catch ex As Exception
            MsgBox(ex.Message)

        End Try
    End Sub

    Private Sub radioSendGrid_CheckedChanged(sender As Object, e As EventArgs) Handles radioSendGrid.CheckedChanged
        ' Each assignment raises its TextChanged handler, which copies the value into IRSession.
        ' The fields are written only when the button becomes checked.
        If radioSendGrid.Checked Then
            txtEmailUser.Text = "<SENDGRID_USER>"
            txtEmailPassword.Text = "<SENDGRID_PASSWORD>"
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
        ' Runs on every keystroke. Clearing the box shows no message and keeps the
        ' previous port. IsNumeric accepts decimals, and the Integer conversion rounds half to
        ' even, so "587.5" is stored as 588.
        If IsNumeric(txtPort.Text) Then
            Dim intPort As Integer
            intPort = txtPort.Text
            IRSession.mailPort = intPort
        ElseIf txtPort.Text.Trim <> "" Then
            MsgBox("Please enter a numeric port address.")
        End If
    End Sub

    ''' <summary>
    ''' The SSL flag is copied into the session on each change, with no separate apply step.
    ''' </summary>
    Private Sub chkMailEnableSSL_CheckedChanged(sender As Object, e As EventArgs) Handles chkMailEnableSSL.CheckedChanged
        IRSession.MailEnableSSL = chkMailEnableSSL.Checked
    End Sub

    ''' <summary>
    ''' Choosing Outlook disables the SMTP group box, because server, user, password and port are
    ''' not used in that mode. Unchecking enables the box again.
    ''' </summary>
    Private Sub radioOutlook_CheckedChanged(sender As Object, e As EventArgs) Handles radioOutlook.CheckedChanged
        IRSession.mailOutlook = radioOutlook.Checked
        GroupBoxgMail.Enabled = Not radioOutlook.Checked
    End Sub

#End Region

#Region "PDF Bookmarks"

    ''' <summary>
    ''' Copies the bookmark tree of SourcePDF into DestPDF under OutRootID, using SaveBookmarkItem
    ''' for each item and passing pageOffset so the targets can be shifted. Each returned ID becomes
    ''' the parent for the next level. The nesting is written out as four explicit loops, so
    ''' bookmarks deeper than four levels are not copied.
    ''' </summary>
    Private Sub CopyBookmarks(SourcePDF As GdPicture14.GdPicturePDF, ByRef DestPDF As GdPicture14.GdPicturePDF,
                              ByVal OutRootID As Integer, ByVal pageOffset As Integer)
        Try
            Const Zero As Integer = 0

            Dim SourceBmrkID As Integer = 0
            Dim OutBmrkID As Integer = 0
            Dim SourceChildBmrkID As Integer = 0
            Dim OutChildBmrkID As Integer = 0
            Dim stat As GdPicture14.GdPictureStatus = SourcePDF.GetStat
            ' The status is read before the root lookup. A document with no bookmarks gives root
            ' ID 0, which skips the top-level loop.
            SourceBmrkID = SourcePDF.GetBookmarkRootID


            If (stat = GdPictureStatus.OK) Then
                ' The top level stops on ID 0 or any non-OK status. The child levels below stop on
                ' any ID not above 0.
                While (SourceBmrkID <> Zero) And (stat = GdPictureStatus.OK)

                    ' Copies the bookmark from SourcePDF to DestPDF.
                    OutBmrkID = SaveBookmarkItem(SourcePDF, DestPDF, SourceBmrkID, OutRootID, pageOffset)

                    ' If this bookmark in SourcePDF has children,
                    '   copy its children to DestPDF.
                    If SourcePDF.GetBookmarkChildCount(SourceBmrkID) > 0 Then

                        SourceChildBmrkID = SourcePDF.GetBookmarkFirstChildID(SourceBmrkID)
                        stat = SourcePDF.GetStat
                        While (stat = GdPictureStatus.OK) AndAlso (SourceChildBmrkID > 0)

                            OutChildBmrkID = SaveBookmarkItem(SourcePDF, DestPDF, SourceChildBmrkID, OutBmrkID,
                                                              pageOffset)

                            ' If this bookmark in SourcePDF has children,
                            '   copy its children to DestPDF.
                            If SourcePDF.GetBookmarkChildCount(SourceChildBmrkID) > 0 Then

                                ' Third level: grandchildren are attached to the output ID of
                                ' their copied parent, OutChildBmrkID, which keeps the source
                                ' hierarchy.
                                Dim SourceGrChildBmrkID As Integer = SourcePDF.GetBookmarkFirstChildID(
                                        SourceChildBmrkID)
                                stat = SourcePDF.GetStat
                                While (stat = GdPictureStatus.OK) AndAlso (SourceGrChildBmrkID > 0)

                                    Dim OutGrChildBmrkID As Integer = SaveBookmarkItem(SourcePDF, DestPDF,
                                                                                       SourceGrChildBmrkID,
                                                                                       OutChildBmrkID, pageOffset)

                                    ' If this bookmark in SourcePDF has children,
                                    '   copy its children to DestPDF.
                                    If SourcePDF.GetBookmarkChildCount(SourceGrChildBmrkID) > 0 Then

                                        ' Fourth and last copied level. Children of these
                                        ' bookmarks are not visited.
                                        Dim SourceGrGrChildBmrkID As Integer _
                                                = SourcePDF.GetBookmarkFirstChildID(SourceGrChildBmrkID)
                                        stat = SourcePDF.GetStat
                                        While (stat = GdPictureStatus.OK) AndAlso (SourceGrGrChildBmrkID > 0)

                                            Dim OutGrGrChildBmrkID As Integer = SaveBookmarkItem(SourcePDF, DestPDF,
                                                                                                 SourceGrGrChildBmrkID,
                                                                                                 OutGrChildBmrkID,
                                                                                                 pageOffset)

                                            SourceGrGrChildBmrkID = SourcePDF.GetBookmarkNextID(SourceGrGrChildBmrkID)
                                            stat = SourcePDF.GetStat
                                        End While
                                    End If

                                    SourceGrChildBmrkID = SourcePDF.GetBookmarkNextID(SourceGrChildBmrkID)
                                    stat = SourcePDF.GetStat
                                End While
                            End If

                            SourceChildBmrkID = SourcePDF.GetBookmarkNextID(SourceChildBmrkID)
                            stat = SourcePDF.GetStat
                        End While
                    End If
                    ' get the next bookmark to process in SourcePDF.
                    SourceBmrkID = SourcePDF.GetBookmarkNextID(SourceBmrkID)
                    stat = SourcePDF.GetStat
                End While
            End If

        Catch Ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Recursively recreates a source PDF's bookmarks in GDcurrentPDF and tags the matching
    ''' thumbnails with their titles. It handles bookmarkID and all of its following siblings, and
    ''' recurses into each one's children. GdPicture errors are collected and logged once per call
    ''' instead of stopping the walk.
    ''' </summary>
    Private Sub ParseBookmarkstoGDBmrk(oGdPicturePDF As GdPicturePDF, bookmarkID As Integer, ByRef RootID As Integer)
        '    - If you're implementing the main method using a process which handles recursivity
        Dim title As String = ""
        Dim strMessage As String

        Dim status As GdPictureStatus = GdPictureStatus.OK
        Dim actionID As Integer
        Dim zoom As Single, left As Single, top As Single, right As Single, bottom As Single
        Dim pageNumber As Integer = Nothing
        Dim pageoffset As Integer = 0
        Dim strError As String = ""
        ' The source pages are assumed to be the last pages of GDcurrentPDF. For example, if
        ' GDcurrentPDF has 10 pages and the source has 3, the offset is 7.
        pageoffset = GDcurrentPDF.GetPageCount - oGdPicturePDF.GetPageCount

        strMessage = "ParseBookmarkstoGDMRK:" & bookmarkID.ToString & "," & RootID.ToString


        ' A Do loop runs its body before testing, so the first bookmarkID must be a real bookmark.
        ' The loop ends when GetBookmarkNextID returns 0.
        Do


            Dim parentID As Integer = RootID
            title = oGdPicturePDF.GetBookmarkTitle(bookmarkID)
            actionID = oGdPicturePDF.GetBookmarkActionID(bookmarkID)
            strMessage = title & "," & actionID.ToString

            status = oGdPicturePDF.GetStat
            If status = GdPictureStatus.OK Then

                Dim actionType As PdfActionType = oGdPicturePDF.GetActionType(actionID)
                zoom = 0
                left = 0
                top = 0
                right = 0
                bottom = 0
                Dim type As PdfDestinationType = PdfDestinationType.Unknown
                pageNumber = -1
                status = oGdPicturePDF.GetActionPageDestination(actionID, type, pageNumber, zoom, left, top, right, _
                                                                bottom)
                If status = GdPictureStatus.OK Then

                    ' The destination page is 1-based while the thumbnail list is 0-based. With
                    ' offset 7, a source bookmark on page 2 targets page 9 of GDcurrentPDF and
                    ' thumbnail index 8.
                    Dim destPage = pageNumber + pageoffset 'this is the target page in the current doc
                    Dim SourcePage = pageNumber + pageoffset - 1 'this is the target page in the list(, one less than the target)

                    Dim sLabel As String = ThumbPages2.GetItemTag(SourcePage)

                    ' Titles accumulate in the thumbnail tag separated by "|". Several bookmarks
                    ' on one page therefore add several segments, and an existing tag is kept in
                    ' front.
                    sLabel = sLabel & "|" & title
                    ThumbPages2.SetItemTag(SourcePage, sLabel)

                    ' A new GoTo action is built in GDcurrentPDF, because the action ID from the
                    ' source document does not belong to the target document. The source view
                    ' rectangle and zoom are carried over.
                    actionID = GDcurrentPDF.NewActionGoTo(PdfDestinationType.Specific, destPage, top, left, right, _
                                                          bottom, zoom)
                    ' Each new bookmark goes under RootID, and its children reached by recursion
                    ' go under it, so the source hierarchy is kept in GDcurrentPDF.
                    Dim newBookmarkId = GDcurrentPDF.NewBookmark(RootID, title)
                    ' When the destination lookup fails, no bookmark is created and parentID stays
                    ' RootID. The children of that bookmark are then attached one level higher,
                    ' under RootID.
                    parentID = newBookmarkId

                    GDcurrentPDF.SetBookmarkAction(newBookmarkId, actionID)
                    strMessage = "  NewPageBookmarkID:" & newBookmarkId.ToString


                End If

            End If

            Dim childrenCount As Integer = oGdPicturePDF.GetBookmarkChildCount(bookmarkID)
            status = oGdPicturePDF.GetStat()
            If status <> GdPictureStatus.OK Then

                strError = strError & "  This error occurs in GetBookMarkChildCount(): status = " & status.ToString() & _
                           vbCrLf
            End If

            'Process children of the bookmark:
            If childrenCount > 0 Then
                Dim childBookmarkID As Integer = oGdPicturePDF.GetBookmarkFirstChildID(bookmarkID)
                status = oGdPicturePDF.GetStat()
                If status <> GdPictureStatus.OK Then

                    strError = strError & "  This error occurs in GetBookMarkFirstChildID(): status = " & _
                               status.ToString() & vbCrLf
                Else
                    ' The recursion handles the child and all its siblings, because the called
                    ' method loops over next IDs itself.
                    ParseBookmarkstoGDBmrk(oGdPicturePDF, childBookmarkID, parentID)
                End If
            End If

            bookmarkID = oGdPicturePDF.GetBookmarkNextID(bookmarkID)
            strMessage = "  GetNextID:" & bookmarkID.ToString
            status = oGdPicturePDF.GetStat()
            ' InvalidBookmarkId is expected when there is no next sibling and is not recorded. Any
            ' other non-OK status is added to the error text.
            Select Case status

                Case GdPictureStatus.OK
                Case GdPictureStatus.InvalidBookmarkId

                Case Else
                    strError = strError & "  This error occurs in GetBookMarkNextID(): status = " & status.ToString() & _
                               vbCrLf
            End Select

        Loop While bookmarkID <> 0
        ' Each recursive call logs only its own errors, so a tree with failures at several levels
        ' produces several debug entries.
        If strError <> "" Then WriteDebug("  ParseBookmarkstoGDBmrk:" & vbCrLf & strError, 0)

    End Sub

    ''' <summary>
    ''' Appends a node for bookmarkID and each of its siblings to myNode and adds an indented
    ''' outline line per title to message. Where the destination resolves, the title is also added
    ''' to the tag of the target page's thumbnail. Children are handled by recursion with level + 1.
    ''' </summary>
    Private Sub ParseBookmarks(oGdPicturePDF As GdPicturePDF, bookmarkID As Integer, level As Integer, ByRef myNode As Node, _
                       ByRef message As String)
        Dim title As String = ""
        Dim tabbedtitle As String = ""
        Dim status As GdPictureStatus = GdPictureStatus.OK
        Dim actionID As Integer
        Dim secondaryMyNode As Node
        Dim cloneNode As Node = myNode
        Dim zoom As Single, left As Single, top As Single, right As Single, bottom As Single
        Dim type As PdfDestinationType
        Dim pageNumber As Integer = Nothing
        Dim pageoffset As Integer = 0
        ' Process the bookmark and its siblings:
        Do
            title = oGdPicturePDF.GetBookmarkTitle(bookmarkID)
            actionID = oGdPicturePDF.GetBookmarkActionID(bookmarkID)
            tabbedtitle = ""


            status = oGdPicturePDF.GetStat
            status = oGdPicturePDF.GetStat
            If status = GdPictureStatus.OK Then
                ' The loop runs level + 1 times. At level 0, the message line gets 3 spaces and
                ' the node text gets 2; at level 2, they get 9 and 6.
                For ss As Integer = 0 To level
                    message = message & "   "
                    tabbedtitle = tabbedtitle & "  "
                Next

                message = message & title & vbCrLf
            Else

                message = message & "  Title: this error occurs - " & status.ToString() & "    Level: " & _
                          level.ToString & vbCrLf
            End If


            secondaryMyNode = New Node
            secondaryMyNode.Text = tabbedtitle & title
            ' The tag starts as the action ID and is replaced by the page number string once the
            ' destination resolves. A node's Tag is therefore either an Integer action ID or a
            ' String page number.
            secondaryMyNode.Tag = oGdPicturePDF.GetBookmarkActionID(bookmarkID)
            secondaryMyNode.ImageIndex = 28

            If status = GdPictureStatus.OK Then
                Dim actionType As PdfActionType = oGdPicturePDF.GetActionType(actionID)
                zoom = 0
                left = 0
                top = 0
                right = 0
                bottom = 0
                type = PdfDestinationType.Unknown
                pageNumber = -1
                status = oGdPicturePDF.GetActionPageDestination(actionID, type, pageNumber, zoom, left, top, right, _
                                                                bottom)
                If status = GdPictureStatus.OK Then

                    ' pageoffset stays 0 here, so the tag is the source page number, and the
                    ' thumbnail index is that number minus 1. For example, page 4 maps to index 3.
                    secondaryMyNode.Tag = (pageNumber + pageoffset).ToString

                    Dim sourcePageNum As Integer = pageNumber + pageoffset - 1 'this is the target page in the list(, one less than the target)
                    Dim sLabel As String = ThumbPages2.GetItemTag(sourcePageNum)

                    sLabel = sLabel & "|" & title
                    ThumbPages2.SetItemTag(sourcePageNum, sLabel)

                End If
            End If
            myNode.Nodes.Add(secondaryMyNode)

            ' Process children of the bookmark:
            Dim childrenCount As Integer = oGdPicturePDF.GetBookmarkChildCount(bookmarkID)
            status = oGdPicturePDF.GetStat()
            If status <> GdPictureStatus.OK Then
                message = message & "  This error occurs in GetBookMarkChildCount(): status = " & status.ToString() & _
                          vbCrLf

            End If
            If childrenCount > 0 Then
                Dim childBookmarkID As Integer = oGdPicturePDF.GetBookmarkFirstChildID(bookmarkID)
                status = oGdPicturePDF.GetStat()
                If status <> GdPictureStatus.OK Then

                    message = message & "  This error occurs in GetBookMarkFirstChildID(): status = " & status.ToString() & _
                              vbCrLf
                Else


                    ' cloneNode is the same object as myNode, so children are added to the same
                    ' Nodes list as their parent. Their nesting is shown only by the leading
                    ' spaces in their text.
                    ParseBookmarks(oGdPicturePDF, childBookmarkID, level + 1, cloneNode, message)

                End If
            End If

            ' The walk stops when the next ID is 0. A status of InvalidBookmarkId is treated as
            ' normal and is not written to message.
            bookmarkID = oGdPicturePDF.GetBookmarkNextID(bookmarkID)

            status = oGdPicturePDF.GetStat()
            Select Case status

                Case GdPictureStatus.OK
                Case GdPictureStatus.InvalidBookmarkId

                Case Else
                    message = message & "  This error occurs in GetBookMarkNextID(): status = " & status.ToString() & _
                              vbCrLf
            End Select

        Loop While bookmarkID <> 0
    End Sub

#End Region

#Region "Collapse Splitter to Menus Toolbar ONLy"

    ''' <summary>
    ''' Collapses the menu panel through CollapseMenuPanel, so the name and the panel code stay in
    ''' one place.
    ''' </summary>
    Private Sub CollapseSplitterToMenus()

        CollapseMenuPanel()
    End Sub


#End Region

#Region "Privacy Audit Panel"

    Private Sub TabPrivacyAnalysis_Click(sender As Object, e As EventArgs) Handles TabPrivacyAnalysis.Click
        Try
            ' The auditor tab is selected and the menu collapsed before the tree fills. The search
            ' text and the date input filter the infractions shown, and any failure is shown in a
            ' message box.
            tabMain.SelectedTab = tabItemAuditor

            CollapseMenuPanel()
            DisableAnimations()
            FillNodeWithPrivacyInfractions(AdvTreeAuditUsers, strPrivacyAuditConn, txtAuditSearch.Text, _
                                           DateInputAuditor.Value)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Shows the About tab and sets the home splitter before collapsing the menu, then fills the
    ''' info page through InfoClick. Any exception is swallowed.
    ''' </summary>
    Private Sub TabInfo_Click(sender As Object, e As EventArgs) Handles RibbonTabAbout.Click
        Try


            tabMain.SelectedTab = TabItemAbout
            scHome.SplitterDistance = 105
            CollapseMenuPanel()

            InfoClick()
        Catch ex As Exception

        End Try
    End Sub
End Class
