' Sets the window's branding, copies the current document type's barcode, cleanup, splitting and
' stamping settings into the form's controls, and checks the product licence at startup.
' LoadBarcodeUI only reads DocTypeProps, MiningProps and IndexProps. The change handlers at the
' end write single values back into DocTypeProps or MiningProps as the user edits them.
' CheckQLMLicense first tries the licence stored on this machine, then a licence file, then online
' registration through RegisterOnline. Every path fills IRSession with feature and evaluation
' state and copies IRSession.Authorized into CurrentUser.Authorized. RegisterOnline calls the
' license object without creating it, so it relies on that field already holding a validator, such
' as the one CheckQLMLicense builds.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports GdPicture14
Imports SolreDor.QLM
Imports Newtonsoft.Json
Imports RestSharp
Imports SautinSoft

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Brand marker read by SetBrandIdentity and CheckQLMLicense; with this value the upper-cased
    ''' text never contains "IXRANOR" and the lower-cased text never contains "debug", so the
    ''' branding block always runs and the debug log line never does.
    ''' </summary>
    Private Const strBrand As String = "IRamp"

    ''' <summary>
    ''' The memo button is hidden before the brand test, so it stays hidden for every brand;
    ''' everything else here is set only for brands whose name lacks the IXRANOR marker.
    ''' </summary>
    Private Sub SetBrandIdentity()
        Me.btnDocMemo.Visible = False

        ' Upper-casing the constant makes the match case-insensitive against the upper-case
        ' literal.
        If Not strBrand.ToUpper.Contains("IXRANOR") Then
            SetBrandColors(37, 100, 145)

            ' The named colour is split into its red, green and blue bytes to fit the same
            ' three-value form used by SetBrandColors above.
            SetHomePanelColors(Color.LightSlateGray.R, Color.LightSlateGray.G, Color.LightSlateGray.B)

            Me.Text = "ImageRamp Composer"
            ' The link is kept in the tile's Tag, the same field MetroTilePanelSponsors_ItemClick
            ' passes to Process.Start for the items it handles.
            Me.TileNotifications.Tag = "Http://www.vendor.example"

            Me.chkAuditDetails.Checked = False
            Me.chkAuditInfractions.Checked = False
            ' The folder is joined with a literal backslash, so the path ends without a trailing
            ' separator.
            ModuleStartUp.ProjectFolder = FileIO.SpecialDirectories.MyDocuments & "\ImageRampComposer"
            IRSession.TrainingURL = "https://www.vendor.example/help/training"
            IRSession.ProductName = "ImageRamp Composer"
            Me.btnPrivacyApproveAll.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Copies stored settings into the controls without validating them; setting Checked, Value,
    ''' SelectedIndex or Text here can raise the controls' change events, so handlers such as
    ''' txtBarDelimiter_TextChanged may write the same values straight back into DocTypeProps.
    ''' </summary>
    Private Sub LoadBarcodeUI()
        WriteLog("LoadBarcodeUI", 4)

        txtDocTypeDestFolder.Text = MiningProps.DestinationFolder
        chkSupressCSVColumns.Checked = DocTypeProps.RemoveCSVHeader
        chkSaveCSVFrequency.SelectedIndex = DocTypeProps.SaveCSVFrequency
        chkAuditInfractions.Checked = DocTypeProps.AuditInfractions

        ' Each zone box is tagged with one entry of the pipe-separated MandatoryZones value,
        ' fetched by zero-based position, so positions 0 to 4 belong to zones 1 to 5.
        chkZone1.Tag = GetDataKey(DocTypeProps.MandatoryZones, 0, "|")
        chkZone2.Tag = GetDataKey(DocTypeProps.MandatoryZones, 1, "|")
        chkZone3.Tag = GetDataKey(DocTypeProps.MandatoryZones, 2, "|")
        chkZone4.Tag = GetDataKey(DocTypeProps.MandatoryZones, 3, "|")
        chkZone5.Tag = GetDataKey(DocTypeProps.MandatoryZones, 4, "|")

        ' A zone counts as mandatory only when its tag is exactly "1": it is then checked and
        ' shown light green. Any other value, including an empty one, leaves it unchecked and
        ' white.
        If chkZone1.Tag = "1" Then
            chkZone1.ForeColor = Color.LightGreen
            chkZone1.Checked = True
        Else
            chkZone1.ForeColor = Color.White
            chkZone1.Checked = False
        End If

        If chkZone2.Tag = "1" Then
            chkZone2.ForeColor = Color.LightGreen
            chkZone2.Checked = True
        Else
            chkZone2.ForeColor = Color.White
            chkZone2.Checked = False
        End If
        If chkZone3.Tag = "1" Then
            chkZone3.ForeColor = Color.LightGreen
            chkZone3.Checked = True
        Else
            chkZone3.ForeColor = Color.White
            chkZone3.Checked = False
        End If
        If chkZone4.Tag = "1" Then
            chkZone4.ForeColor = Color.LightGreen
            chkZone4.Checked = True
        Else
            chkZone4.ForeColor = Color.White
            chkZone4.Checked = False
        End If
        If chkZone5.Tag = "1" Then
            chkZone5.ForeColor = Color.LightGreen
            chkZone5.Checked = True
        Else
            chkZone5.ForeColor = Color.White
            chkZone5.Checked = False
        End If

        chkPreserveProperties.Checked = IndexProps.PreserveIndexValues

        chkPerformAdaptiveCleanup.Checked = DocTypeProps.enhanceProps.PerformAdaptiveBinarization
        chkPerformDynamicBinarization.Checked = DocTypeProps.enhanceProps.PerformAdaptiveBinarization
        chkSettingsAutoRotate.Checked = DocTypeProps.enhanceProps.AutoRotate
        chkSettingsDespeckle.Checked = DocTypeProps.enhanceProps.RemoveSpeckles
        chkSettingsDeskew.Checked = DocTypeProps.enhanceProps.StraightenPage
        chkSettingsAutoCrop.Checked = DocTypeProps.enhanceProps.AutoCrop
        sldSettingsDespeckleStrength.Value = DocTypeProps.enhanceProps.DespeckleStrength
        sldSettingsSensitivity.Value = DocTypeProps.enhanceProps.AdvSensitivity
        sldSettingsThreshold.Value = DocTypeProps.enhanceProps.AdvThreshold
        intSettingsSmoothingKernel.Value = DocTypeProps.enhanceProps.AdvSmoothKernel

        chkOCRZoneSmooth.Checked = DocTypeProps.enhanceProps.ZoneSmoothEdges
        chkOCRZoneThicken.Checked = DocTypeProps.enhanceProps.ZoneThickenCharacters
        chkOCRZoneRemoveLines.Checked = DocTypeProps.enhanceProps.ZoneRemoveLines
        chkOCRZoneDespeckle.Checked = DocTypeProps.enhanceProps.ZoneRemoveSpeckles
        chkOCRZoneRemoveSpaces.Checked = DocTypeProps.enhanceProps.zoneRemoveSpaces

        intSettingsBlankPageRatio.Value = DocTypeProps.enhanceProps.BlankRatio
        chkSettingsRemoveBlankPages.Checked = DocTypeProps.enhanceProps.RemoveBlankPages

        ' The OCR tab sliders take the same sensitivity and threshold values as the settings tab,
        ' so both views open with matching values.
        sldOCRSensitivity.Value = DocTypeProps.enhanceProps.AdvSensitivity
        sldSettingsSensitivity.Value = DocTypeProps.enhanceProps.AdvSensitivity
        sldOCRThreshold.Value = DocTypeProps.enhanceProps.AdvThreshold
        sldSettingsThreshold.Value = DocTypeProps.enhanceProps.AdvThreshold
        sldSettingsDespeckleStrength.Value = DocTypeProps.enhanceProps.DespeckleStrength
        intSettingsSmoothingKernel.Value = DocTypeProps.enhanceProps.AdvSmoothKernel
        chkSettingsSimpleThresholding.Checked = DocTypeProps.enhanceProps.SimpleThresholding

        txtBarcodeContainString.Text = DocTypeProps.SplitOnContainingString
        txtBookmarkLayout.Text = DocTypeProps.bookmarkLayout

        chkRemoveSeparationSheet.Checked = DocTypeProps.RemoveSepPage
        chkSplitOnCommon.Checked = DocTypeProps.SplitOnCommon
        chkSettingsSplitOnBookmarks.Checked = DocTypeProps.BookmarkSplits
        chkSplitEveryN.Checked = DocTypeProps.SplitEveryN

        intSplitPageCounter.Value = DocTypeProps.SplitCount
        chkSplitContain.Checked = DocTypeProps.SplitIfContains
        BarcodeMinLength.Value = DocTypeProps.MinLength
        BarcodeMaxLength.Value = DocTypeProps.MaxLength
        IntCOnfidence.Value = DocTypeProps.Confidencethreshold

        txtSeparatorScript.Text = DocTypeProps.SeparatorScript
        chkSettingsStampFiles.Checked = DocTypeProps.StampBarcodes
        chkSettingsStampShowText.Checked = DocTypeProps.StampShowText
        chkSettingsDisplayVertical.Checked = DocTypeProps.StampVertical
        ' The encoding name is matched case-insensitively: "Code39" selects index 1, "QRCode"
        ' index 2, and any other name index 0. The combo's items must therefore keep that order.
        If DocTypeProps.StampEncoding.ToLower = "code39" Then
            cmbSettingsStampEncoding.SelectedIndex = 1
        ElseIf DocTypeProps.StampEncoding.ToLower = "qrcode" Then
            cmbSettingsStampEncoding.SelectedIndex = 2
        Else
            cmbSettingsStampEncoding.SelectedIndex = 0
        End If
        intInputSettingsStampXPosition.Value = DocTypeProps.StampXpos
        intInputSettingsStampYPosition.Value = DocTypeProps.StampYpos

        chkExpect2Pages.Checked = DocTypeProps.TwoPagesExpected
        chkBarcodeIsNumeric.Checked = DocTypeProps.ISNumeric
        cmbSKewTolerance.Value = DocTypeProps.SkewTolerance
        numReduceNoise.Value = DocTypeProps.NoiseReduction
        chkMedianFilter.Checked = DocTypeProps.MedianFilter
        chkUseOversampling.Checked = DocTypeProps.UseOverSampling
        BarcodeMinLength.Value = DocTypeProps.MinLength
        BarcodeMaxLength.Value = DocTypeProps.MaxLength
        chkExtendedCode39.Checked = DocTypeProps.ExtendedCode39
        chk39NoStartStop.Checked = DocTypeProps.Code39ExpectStartStop

        numExpectCoverPageBarcodes.Value = DocTypeProps.ExpectedBarcodeCount
        chkDuplicateCoverPage.Checked = DocTypeProps.CoverPage

        ' DocTypeProps.Type is a bit mask, and each barcode box is checked when its bit is set, so
        ' several types can be on at once. For example, a mask with only the Code39 and QRCode
        ' bits checks BC39 and bcQRCodes and clears every other box here.
        BC39.Checked = (DocTypeProps.Type And Classes.Enums.BarcodeType.Code39) <> 0L
        BC128.Checked = (DocTypeProps.Type And Classes.Enums.BarcodeType.Code128) <> 0L
        BC25Int.Checked = (DocTypeProps.Type And 8L) <> 0L
        bcUPC.Checked = (DocTypeProps.Type And Classes.Enums.BarcodeType.UPC) <> 0L
        BCCodabar.Checked = (DocTypeProps.Type And Classes.Enums.BarcodeType.CODABAR) <> 0L
        BCPatch.Checked = (DocTypeProps.Type And Classes.Enums.BarcodeType.PatchCode) <> 0L
        bcQRCodes.Checked = (DocTypeProps.Type And Classes.Enums.BarcodeType.QRCode) <> 0L
        BCPDF417.Checked = (DocTypeProps.Type And Classes.Enums.BarcodeType.PDF417) <> 0L
        BCDataMatrix.Checked = (DocTypeProps.Type And Classes.Enums.BarcodeType.DataMatrix) <> 0L

        txtBarDelimiter.Text = DocTypeProps.BarDelimiter
        chkkAuditSendtoQC.Checked = DocTypeProps.AuditReleasetoQC
        ' The QA folder comes from ModuleStartUp rather than from the document type, so it does
        ' not change when the type's settings are reloaded.
        txtQAFolder.Text = ModuleStartUp.QCFolder
        chkSavetoJPG.Checked = DocTypeProps.SavetoJPG
        txtBarcodeRegex.Text = DocTypeProps.RegexPattern

    End Sub

    ''' <summary>
    ''' Records the split choice in MiningProps; turning it on clears split-every-N, while turning
    ''' it off leaves that box as it is.
    ''' </summary>
    Private Sub chkSplitandSave_CheckedChanged(sender As Object, e As EventArgs) Handles chkSplitandSave.CheckedChanged
        MiningProps.SplitFiles = sender.checked
        If chkSplitandSave.Checked Then chkSplitEveryN.Checked = False
    End Sub


    ''' <summary>
    ''' Returns whether the session is authorized, trying in order the licence stored for this
    ''' machine, a licence file beside the program, then online registration with a trial key. Any
    ''' exception raised inside is shown as a warning and the function returns False.
    ''' </summary>
    <Obsolete>
    Private Function CheckQLMLicense() As Boolean
        Try
            Dim ProductVersionCode As String = ""
            Dim strStatus As String = String.Empty
            Dim needsActivation As Boolean

            If strBrand.ToLower.Contains("debug") Then
                WriteLog("CheckQLMLicense", 1)
            End If
            ' If construction throws, the error is only logged and the field keeps its previous
            ' value; a failure when that value is used is caught by the outer handler, which
            ' returns False.
            Try
                license = New LicenseValidator()
            Catch loadex As Exception
                WriteLog("frmMainLoad: " & loadex.Message, 1)
            End Try

            Dim SerialNumber As String = ""
            ' needsActivation and strStatus are filled by reference from the stored licence for
            ' this machine name.
            If license.ValidateLicenseAtStartup(System.Environment.MachineName, needsActivation, strStatus) Then
                'license was validated we can now see what feature are enabled.
                IRSession.FeatureSet = license.FeatureSet
                IRSession.featureSet1 = license.FeatureSet1
                IRSession.ActivationKey = license.ActivationKey
                IRSession.isEvaluation = license.IsEvaluation
                IRSession.EvaluationRemainingDays = license.EvaluationRemainingDays
                IRSession.isPerpetual = Not IRSession.isEvaluation
                IRSession.isFreemium = False

                If needsActivation Then
                    ' A valid stored licence that still needs server activation only raises an
                    ' alert; the authorization decided below does not depend on it.
                    DevComponents.DotNetBar.Controls.DesktopAlert.Show("Your license Is active but requires server activation.", ChrW(&HF005).ToString(), DevComponents.DotNetBar.eSymbolSet.Awesome, Color.Empty, CType(8, DevComponents.DotNetBar.Controls.eDesktopAlertColor), CType(2, DevComponents.DotNetBar.Controls.eAlertPosition), 7, _RunningAlertId, AddressOf AlertClicked)
                End If

                ' The feature bits are logged as binary padded to eight digits, so a FeatureSet of
                ' 5 is logged as "00000101".
                Dim myString As String = Convert.ToString(license.FeatureSet, 2).PadLeft(8, "0"c)
                WriteLog("   License Validated with FeatureSet: " & myString.ToString, 1)

                ' An expired evaluation blocks access, a running evaluation is allowed and
                ' labelled as NFR, and anything else is treated as a perpetual licence.
                If license.EvaluationExpired Then
                    IRSession.Authorized = False
                ElseIf IRSession.isEvaluation Then
                    IRSession.Authorized = True
                    Me.tileLicensing.Text = "NFR License"
                Else
                    IRSession.Authorized = True
                    IRSession.isPerpetual = True
                End If

                'show how many days are left on the trial
                If license.EvaluationRemainingDays > 0 Then
                    ' Replaces any label set above whenever days remain; for example, 12 remaining
                    ' days shows "Expires in 12 days".
                    Me.tileLicensing.Text = "Expires in " & license.EvaluationRemainingDays.ToString & " days"
                End If
            Else
                ' App_Path() is joined to the file name with no separator added, so the result
                ' depends on App_Path ending with one.
                If File.Exists(App_Path() & "licensefile.lic") Then
                    'look for licensefile.lic
                    If LoadLicenseFile(App_Path() & "licensefile.lic") Then
                        ' RegisterOnline's result is not used here; the trial machine record is
                        ' written whenever the file loads, using IRSession.ActivationKey as it
                        ' stands after LoadLicenseFile. SerialNumber receives the validator's
                        ' response text.
                        RegisterOnline(IRSession.ActivationKey, SerialNumber)
                        ModDB.RegisterTrialMachine(CurrentUser.EmailAddress, Environment.MachineName, IRSession.ActivationKey, IRSession.ProductName)
                    End If
                ElseIf RegisterOnline("YOUR-TRIAL-ACTIVATION-KEY") Then
                    'set 30 day trial here
                    If IRSession.isEvaluation Then
                        ' Evaluation keys are recorded as trial machines and all other keys as
                        ' full machine registrations.
                        ModDB.RegisterTrialMachine(CurrentUser.EmailAddress, Environment.MachineName, IRSession.ActivationKey, IRSession.ProductName)
                    Else
                        ModDB.RegisterMachine(CurrentUser.EmailAddress, Environment.MachineName, IRSession.ActivationKey, IRSession.ProductName)
                    End If
                Else
                    'license was not validated
                    IRSession.Authorized = False
                    ' Even on failure, the validator's feature and evaluation fields are copied,
                    ' so the session shows what the validator reported while Authorized stays
                    ' False.
                    IRSession.FeatureSet = license.FeatureSet
                    IRSession.featureSet1 = license.FeatureSet1
                    IRSession.ActivationKey = license.ActivationKey
                    IRSession.isEvaluation = license.IsEvaluation
                    IRSession.EvaluationRemainingDays = license.EvaluationRemainingDays
                    IRSession.isPerpetual = Not IRSession.isEvaluation
                End If
            End If

            ' Both the licence-file path and the online path end here, so CurrentUser mirrors
            ' whatever IRSession holds at this point.
            CurrentUser.Authorized = IRSession.Authorized
            Return IRSession.Authorized
        Catch ex As Exception
            popupWarning("CheckQLMLicense" & ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Validates a key for this machine and, on success, loads features and evaluation state into
    ''' IRSession, activating against the licence service when the validator asks for it. The key is
    ''' stored after any successful validation, and after an activation attempt when validation
    ''' failed but activation was needed. A failed validation never sets IRSession.Authorized, so
    ''' the return value is whatever the session held before the call.
    ''' </summary>
    Private Function RegisterOnline(ByVal inKey As String, Optional ByRef outResponse As String = "") As Boolean
        Dim out1 As String = ""
        Dim MachineName As String = System.Environment.MachineName
        Dim NeedsActivation As Boolean
        Dim status As Integer = 0

        WriteLog("  Registering Online", 1)
        ' status comes back by reference and is used as the session's feature set; out1 carries
        ' the validator's message.
        If license.ValidateLicense(inKey, MachineName, System.Environment.MachineName, NeedsActivation, status, out1) Then
            WriteLog("  ValidateLicense Response= " & out1, 1)

            IRSession.Authorized = True
            IRSession.FeatureSet = status
            IRSession.featureSet1 = license.FeatureSet1
            IRSession.EvaluationRemainingDays = license.EvaluationRemainingDays
            IRSession.isEvaluation = license.IsEvaluation
            IRSession.isPerpetual = Not IRSession.isEvaluation

            ' Authorized was just set to True, so in practice only NeedsActivation decides whether
            ' activation is attempted.
            If NeedsActivation And IRSession.Authorized = True Then
                Dim alertText As String
                If license.ActivateLicense("http://quicklicensemanager.com/vendor/qlm/qlmservice.asmx", inKey, MachineName, "", out1) Then
                    WriteLog("  ActivateLicense Response= " & out1, 1)
                    If IRSession.isEvaluation Then
                        ' An evaluation with zero or fewer days left is reported as expired only
                        ' in the alert text; the Authorized value set above is left as it is.
                        If license.EvaluationRemainingDays <= 0 Then
                            alertText = "Your trial license has expired."
                        Else
                            alertText = "Your trial license is active."
                        End If
                    Else
                        alertText = "Your license is active."
                    End If
                    DevComponents.DotNetBar.Controls.DesktopAlert.Show(alertText, ChrW(&HF005).ToString(), DevComponents.DotNetBar.eSymbolSet.Awesome, Color.Empty, CType(8, DevComponents.DotNetBar.Controls.eDesktopAlertColor), CType(2, DevComponents.DotNetBar.Controls.eAlertPosition), 7, _RunningAlertId, AddressOf AlertClicked)

                Else
                    WriteLog("  ActivateLicense Failed Response= " & out1, 1)
                    alertText = "Server License Activation Failed." & out1
                    ' The failure alert passes colour value 1 instead of 8, so it looks different
                    ' from the success alert, and it appends the service's response text.
                    DevComponents.DotNetBar.Controls.DesktopAlert.Show(alertText, ChrW(&HF005).ToString(), DevComponents.DotNetBar.eSymbolSet.Awesome, Color.Empty, CType(1, DevComponents.DotNetBar.Controls.eDesktopAlertColor), CType(2, DevComponents.DotNetBar.Controls.eAlertPosition), 7, _RunningAlertId, AddressOf AlertClicked)
                End If
            End If
            If MachineName <> "" Then
                license.StoreKey(inKey, MachineName)
            Else
                license.StoreKey(inKey, MachineName)
            End If
        Else
            If NeedsActivation Then
                WriteLog("  ValidateLicense NeedsActivation = " & out1, 1)
                'license was not validated let try to activate it.
                IRSession.FeatureSet = status
                ' The activation outcome does not change IRSession.Authorized on this path; only
                ' the feature set from status is recorded, and the key is stored when a machine
                ' name exists.
                license.ActivateLicense("http://quicklicensemanager.com/vendor/qlm/qlmservice.asmx", inKey, MachineName, "", out1)
                If MachineName <> "" Then
                    license.StoreKey(inKey, MachineName)
                End If
            Else
                WriteLog("  ValidateLicense Failed = " & out1, 1)
            End If
        End If
        ' out1 may have been overwritten by the activation call, so the caller receives the most
        ' recent response text.
        outResponse = out1
        ' Keeps CurrentUser in step with the session, as CheckQLMLicense does.
        CurrentUser.Authorized = IRSession.Authorized
        Return IRSession.Authorized

    End Function

    ''' <summary>
    ''' Both delimiter boxes share this handler: the sender's text becomes DocTypeProps.BarDelimiter
    ''' and is copied into both boxes, so they always show the same delimiter.
    ''' </summary>
    Private Sub txtBarDelimiter_TextChanged(sender As Object, e As EventArgs) Handles txtBarDelimiter.TextChanged, txtDTBarSeparator.TextChanged
        DocTypeProps.BarDelimiter = sender.Text()
        txtBarDelimiter.Text = sender.text
        txtDTBarSeparator.Text = sender.text
    End Sub

    Private Sub numExpectCoverPageBarcodes_ValueChanged(sender As Object, e As EventArgs) Handles numExpectCoverPageBarcodes.ValueChanged
        ' The control's Decimal value is converted with Convert.ToInt32, which rounds halves to
        ' even, so 2.5 would become 2.
        DocTypeProps.ExpectedBarcodeCount = Convert.ToInt32(numExpectCoverPageBarcodes.Value)
    End Sub

    ''' <summary>
    ''' Starts a process from the clicked item's Tag unless the tag is missing or equals "nolaunch"
    ''' in any letter case. Any exception, including one from Process.Start, is caught and ignored,
    ''' so a failed launch has no visible effect.
    ''' </summary>
    Private Sub MetroTilePanelSponsors_ItemClick(sender As Object, e As EventArgs)
        Try
            If Not IsNothing(sender.tag) AndAlso sender.tag.tolower <> "nolaunch" Then
                'Support tile
                Process.Start(sender.tag)
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class
