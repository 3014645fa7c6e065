' Code in this part of the main form connects the indexing, audit-database and processing-settings
' controls to shared session and settings objects, and runs license validation. Page navigation
' keeps the indexing viewer's buttons, page label and selectedPage in step, and redraws barcode
' regions for the new page when barcode mining is on. The audit database options and four SQL text
' boxes feed IRSession and strPrivacyAuditConn, and that string is rebuilt from the boxes only
' while the SQL option is checked. LoadProcessingSettingsUI copies DocTypeProps, IndexProps and
' enhancement values into the controls, and several change handlers write control values back into
' DocTypeProps. CheckQLMLicense tries startup validation first, then a license file next to the
' application, then online registration, and each path that ends without an exception copies
' IRSession.Authorized into CurrentUser.Authorized.
Imports SolreDor.QLM
Imports System.Drawing.Drawing2D
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Data.OleDb
Imports System.IO


Partial Public Class frmMain


    Private Sub btnIndexPrevPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnIndexPrevPage.Click


        ' Stepping back always leaves a page after the current one, so Next is enabled first and
        ' then rechecked against the new position.
        GdViewerIndexing.DisplayPreviousPage()
        btnIndexNextPage.Enabled = True
        ' Example with 5 pages: going from page 3 to 2 leaves both buttons enabled, while going
        ' from 2 to 1 takes the Else branch and disables Previous.
        If GdViewerIndexing.CurrentPage > 1 Then
            If GdViewerIndexing.CurrentPage = GdViewerIndexing.PageCount Then
                btnIndexNextPage.Enabled = False
            Else
                btnIndexNextPage.Enabled = True
            End If
        Else
            btnIndexPrevPage.Enabled = False
        End If

        ' Page 1 disables Previous whichever branch ran above.
        If GdViewerIndexing.CurrentPage = 1 Then
            btnIndexPrevPage.Enabled = False
        End If
        lblIndexingPage.Text = "Page" & vbCrLf & GdViewerIndexing.CurrentPage.ToString & " of " & GdViewerIndexing.PageCount.ToString
        ' selectedPage is shared form state, and the barcode position and confidence collections
        ' are read with it, so they are indexed by viewer page number.
        selectedPage = GdViewerIndexing.CurrentPage
        If MiningProps.BarcodeMining Then
            displayBarcodeRegionsinViewer(GDcurrentPDF, IRServices.PageBarcodePositions(selectedPage), IRServices.PageConfidence(selectedPage), GdViewerIndexing)
        End If
    End Sub

    ''' <summary>
    ''' One handler serves all four database options and also runs when an option is unchecked, so
    ''' it reads which option is checked now rather than using sender. Cloud is tested first, then
    ''' SQL, then MySQL, and any other state is treated as Access.
    ''' </summary>
    Private Sub optDBCloud_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optDBSQL.CheckedChanged, optDBAccess.CheckedChanged, optDBCloud.CheckedChanged, optDBMySQL.CheckedChanged
        If optDBCloud.Checked Then
            IRSession.AuditDBType = "SQL"
            strPrivacyAuditConn = strAuditDocsITCloudConn
        ElseIf optDBSQL.Checked Then
            IRSession.AuditDBType = "SQL"
            ' The string is built from the session values at the moment the option changes. Later
            ' edits in the four SQL boxes rebuild it while this option stays checked. Example: server
            ' "srv", database "audit" gives "Server=srv;Database=audit;User ID=...;Password=...;".
            RefreshAuditSQLConn()
        ElseIf optDBMySQL.Checked Then
            ' The MySQL branch sets only the database type and leaves strPrivacyAuditConn at
            ' whatever value it held before.
            IRSession.AuditDBType = "mySQL"
        Else
            IRSession.AuditDBType = "Access"
            strPrivacyAuditConn = strAuditAccessConn
        End If
        ' The four SQL boxes can be edited only while the SQL option is checked.
        txtAuditSQLDBName.Enabled = optDBSQL.Checked
        txtAuditSQLServer.Enabled = optDBSQL.Checked
        txtAuditSQLLogin.Enabled = optDBSQL.Checked
        txtAuditSQLPassword.Enabled = optDBSQL.Checked
    End Sub

    ''' <summary>
    ''' Builds the string from IRSession values rather than from the text boxes, so every caller
    ''' must store the box text into IRSession before calling. When SQL is not checked it does
    ''' nothing, which keeps the Cloud or Access string chosen by the option handler.
    ''' </summary>
    Private Sub RefreshAuditSQLConn()
        If optDBSQL.Checked Then
            strPrivacyAuditConn = "Server=" & IRSession.AuditSQLServer & ";Database=" & IRSession.AuditSQLDBName & ";User ID=" & IRSession.AuditUserName & ";Password=" & IRSession.AuditUserPWD & ";"
        End If
    End Sub

    Private Sub txtSQLServer_TextChanged_1(sender As Object, e As EventArgs) Handles txtAuditSQLServer.TextChanged
        ' The value is stored before the rebuild because RefreshAuditSQLConn reads IRSession, not
        ' the box.
        IRSession.AuditSQLServer = txtAuditSQLServer.Text
        RefreshAuditSQLConn()
    End Sub

    Private Sub txtSQLDBName_TextChanged_1(sender As Object, e As EventArgs) Handles txtAuditSQLDBName.TextChanged
        IRSession.AuditSQLDBName = txtAuditSQLDBName.Text
        RefreshAuditSQLConn()
    End Sub

    ''' <summary>
    ''' The login is stored before the rebuild, in the same order as the server and database
    ''' handlers.
    ''' </summary>
    Private Sub txtSQLLogin_TextChanged(sender As Object, e As EventArgs) Handles txtAuditSQLLogin.TextChanged
        IRSession.AuditUserName = txtAuditSQLLogin.Text
        RefreshAuditSQLConn()

    End Sub

    ''' <summary>
    ''' The password goes into IRSession as typed and, while SQL is checked, straight into the
    ''' rebuilt connection string.
    ''' </summary>
    Private Sub txtSQLPassword_TextChanged(sender As Object, e As EventArgs) Handles txtAuditSQLPassword.TextChanged
        IRSession.AuditUserPWD = txtAuditSQLPassword.Text
        RefreshAuditSQLConn()

    End Sub


    Private Sub chkExportCSVofBarcodes_CheckedChanged(sender As Object, e As EventArgs) Handles chkExportCSVofBarcodes.CheckedChanged
        ' Setting Checked from code also raises this event, so the flag is written back whenever
        ' the box changes for any reason.
        DocTypeProps.ExportCSVofBarcodes = chkExportCSVofBarcodes.Checked
    End Sub

    Private Sub cmbSearchSize_KeyPress(sender As Object, e As KeyPressEventArgs) Handles cmbSearchSize.KeyPress
        ' Runs for every key press in the size box and overwrites the pressed character before the
        ' control handles it.
        e.KeyChar = String.Empty
    End Sub

    Private Sub btnSearchPrint_Click(sender As Object, e As EventArgs) Handles btnSearchPrint.Click
        ' Prints whatever document the indexing viewer currently holds.
        GdViewerIndexing.PrintDialog()
    End Sub

    ''' <summary>
    ''' Resets zone state before new zones are drawn: removes the overview viewer's regions, gives
    ''' the region of interest zero size, and empties the five simple field boxes (text, white
    ''' background and tag), the name and barcode result boxes, and mining fields 1 to 9.
    ''' </summary>
    Private Sub CLearZones()
        ' Any exception ends the reset at the step where it occurs, and the method returns
        ' quietly, leaving the later controls and fields unchanged.
        Try
            gdviewerminingOverview.RemoveAllRegions()
            CurrentDoc.ROILeft = 0
            CurrentDoc.ROITop = 0
            CurrentDoc.ROIWidth = 0
            CurrentDoc.ROIHeight = 0
            txtSimpleField1.Text = ""
            txtSimpleField1.BackColor = Color.White
            txtSimpleField2.Text = ""
            txtSimpleField2.BackColor = Color.White
            txtSimpleField3.Text = ""
            txtSimpleField3.BackColor = Color.White
            txtSimpleField4.Text = ""
            txtSimpleField4.BackColor = Color.White
            txtSimpleField5.Text = ""
            txtSimpleField5.BackColor = Color.White
            txtSimpleField1.Tag = ""
            txtSimpleField2.Tag = ""
            txtSimpleField3.Tag = ""
            txtSimpleField4.Tag = ""
            txtSimpleField5.Tag = ""
            txtDocTypeFolderName.Text = ""
            txtDocTypeFileName.Text = ""
            txtBarcodeConfidence.Text = ""
            txtBarcodeExtraction.Text = ""
            txtBarcodeType.Text = ""
            ' Fields can be Nothing before mining settings exist. Indexes 1 through 9 are used, so
            ' a non-empty array needs an element at index 9 to be cleared in full.
            If Not IsNothing(MiningProps.Fields) Then
                For i As Integer = 1 To 9
                    MiningProps.Fields(i).zoneLocation = ""
                    MiningProps.Fields(i).RegexRule = ""
                    MiningProps.Fields(i).ocrChars = ""
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Brands containing "IXRANOR" in any case keep the designer defaults. Every other brand gets
    ''' the default identity below, and the memo button is hidden for all brands.
    ''' </summary>
    Private Sub SetBrandIdentity()
        btnDocMemo.Visible = False


        If strBrand.ToUpper.Contains("IXRANOR") Then
        Else

            ' Non-matching brands get the fixed RGB 37, 100, 145 for brand colours and the
            ' components of LightSlateGray for the home panel.
            SetBrandColors(37, 100, 145)
            SetHomePanelColors(Drawing.Color.LightSlateGray.R, Drawing.Color.LightSlateGray.G, Drawing.Color.LightSlateGray.B)
            Me.Text = "ImageRamp Batch"
            TileNotifications.Tag = "Http://www.product.example"
            chkAuditDetails.Checked = False
            chkAuditInfractions.Checked = False
            ' The project folder is placed under the current user's Documents folder.
            ProjectFolder = FileIO.SpecialDirectories.MyDocuments & "\ImageRampComposer"
            IRSession.TrainingURL = "https://www.vendor.example/help/training"
            IRSession.ProductName = "ImageRamp Composer"
            ' The Integer 1 is converted to True for Visible.
            btnIdentityAnalytics.Visible = 1
        End If
    End Sub

    ''' <summary>
    ''' Pushes the current document type's settings into the controls. Setting Checked, Value or
    ''' Text raises the controls' change handlers, and some of them, such as the delimiter handler,
    ''' write the value back into DocTypeProps. Slider and integer inputs must accept the stored
    ''' values within their configured ranges.
    ''' </summary>
    Private Sub LoadProcessingSettingsUI()
        WriteLog("LoadProcessingSettingsUI", 4)
        chkSupressCSVColumns.Checked = DocTypeProps.RemoveCSVHeader
        chkSaveCSVFrequency.SelectedIndex = DocTypeProps.SaveCSVFrequency
        chkAuditInfractions.Checked = DocTypeProps.AuditInfractions
        chkAuditDetails.Checked = DocTypeProps.AuditDetails
        chkkAuditSendtoQC.Checked = DocTypeProps.AuditReleasetoQC

        txtQAFolder.Text = ModuleStartUp.QCFolder
        ' The five zone tags come from MandatoryZones with indexes 0 to 4 and separator "|", one
        ' per zone checkbox.
        chkZone1.Tag = GetDataKey(DocTypeProps.MandatoryZones, 0, "|")
        chkZone2.Tag = GetDataKey(DocTypeProps.MandatoryZones, 1, "|")
        chkZone3.Tag = GetDataKey(DocTypeProps.MandatoryZones, 2, "|")
        chkZone4.Tag = GetDataKey(DocTypeProps.MandatoryZones, 3, "|")
        chkZone5.Tag = GetDataKey(DocTypeProps.MandatoryZones, 4, "|")

        ' Only a tag equal to "1" shows the zone as mandatory: checked and light green. Any other
        ' value, including an empty entry, shows it unchecked and white.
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


        chkSavetoJPG.Checked = DocTypeProps.SavetoJPG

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

        ' The OCR tab sliders and the settings tab sliders display the same sensitivity and
        ' threshold values, so both tabs open showing the same numbers.
        sldOCRSensitivity.Value = DocTypeProps.enhanceProps.AdvSensitivity
        sldSettingsSensitivity.Value = DocTypeProps.enhanceProps.AdvSensitivity
        sldOCRThreshold.Value = DocTypeProps.enhanceProps.AdvThreshold
        sldSettingsThreshold.Value = DocTypeProps.enhanceProps.AdvThreshold
        sldSettingsDespeckleStrength.Value = DocTypeProps.enhanceProps.DespeckleStrength
        intSettingsSmoothingKernel.Value = DocTypeProps.enhanceProps.AdvSmoothKernel

        chkSettingsSimpleThresholding.Checked = DocTypeProps.enhanceProps.SimpleThresholding

        ' Append takes priority over Sequence, and Sequence over Overwrite, so exactly one option
        ' ends up checked. Example: if AppendToExisting and SequenceFileName are both True, only
        ' Append is checked.
        If DocTypeProps.AppendToExisting Then
            optAppend.Checked = True
            optOverwrite.Checked = False
            optSequence.Checked = False
        ElseIf (DocTypeProps.SequenceFileName) Then
            optSequence.Checked = True
            optOverwrite.Checked = False
            optAppend.Checked = False
        Else
            optOverwrite.Checked = True
            optAppend.Checked = False
            optSequence.Checked = False
        End If

        txtBarcodeContainString.Text = DocTypeProps.SplitOnCOntainingString
        txtBarcodeRegex.Text = DocTypeProps.RegexPattern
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

        txtSeparatorScript.Text = DocTypeProps.SeparatorSCript
        chkSettingsStampFiles.Checked = DocTypeProps.StampBarcodes
        chkSettingsStampShowText.Checked = DocTypeProps.StampShowText
        chkSettingsDisplayVertical.Checked = DocTypeProps.StampVertical
        ' The encoding name is compared in lower case, so "QRCode" selects index 2. Any name other
        ' than code39, qrcode or text selects index 0.
        If DocTypeProps.StampEncoding.ToLower = "code39" Then
            cmbSettingsStampEncoding.SelectedIndex = 1
        ElseIf DocTypeProps.StampEncoding.ToLower = "qrcode" Then
            cmbSettingsStampEncoding.SelectedIndex = 2
        ElseIf DocTypeProps.StampEncoding.ToLower = "text" Then
            cmbSettingsStampEncoding.SelectedIndex = 3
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
        chkRejectIfNoFirstPageBC.Checked = DocTypeProps.RejectOnNoFirstPageBardcode
        ' Type is treated as a set of BarcodeType bit flags. Each checkbox tests its own flag with
        ' And, and any non-zero result checks it. Example: a Type holding Code39 and QRCode checks
        ' only BC39 and bcQRCodes.
        BC39.Checked = If(DocTypeProps.Type And BarcodeType.Code39, True, False)
        BC128.Checked = If(DocTypeProps.Type And BarcodeType.Code128, True, False)
        BC25Int.Checked = If(DocTypeProps.Type And BarcodeType.Interleaved25, True, False)
        bcUPC.Checked = If(DocTypeProps.Type And BarcodeType.UPC, True, False)
        BCCodabar.Checked = If(DocTypeProps.Type And BarcodeType.Codabar, True, False)
        BCPatch.Checked = If(DocTypeProps.Type And BarcodeType.Patch, True, False)
        bcQRCodes.Checked = If(DocTypeProps.Type And BarcodeType.QRCode, True, False)
        BCPDF417.Checked = If(DocTypeProps.Type And BarcodeType.PDF417, True, False)
        BCDataMatrix.Checked = If(DocTypeProps.Type And BarcodeType.DataMatrix, True, False)
        txtBarDelimiter.Text = DocTypeProps.BarDelimiter

        ' SearchOrder 1 selects top-to-bottom and 2 selects left-to-right. Every other value,
        ' including 0, selects right-to-left.
        If DocTypeProps.SearchOrder = 1 Then
            optTB.Checked = True
        ElseIf DocTypeProps.SearchOrder = 2 Then
            optLR.Checked = True
        Else
            optRL.Checked = True
        End If


    End Sub

    Private Sub chkSplitandSave_CheckedChanged(sender As Object, e As EventArgs) Handles chkSplitandSave.CheckedChanged
        ' sender is read late-bound, and here it is always chkSplitandSave, so the value matches
        ' chkSplitandSave.Checked.
        MiningProps.SplitFiles = sender.checked
        ' Split-and-save and split-every-N are kept exclusive in one direction only: checking this
        ' box clears split-every-N, but unchecking it restores nothing.
        If chkSplitandSave.Checked Then
            chkSplitEveryN.Checked = False
        End If
    End Sub
    ''' <summary>
    ''' The attribute makes the compiler warn at every call site. The method creates a validator and
    ''' tries startup validation for this machine. If that fails, it loads licensefile.lic from the
    ''' application path and registers it online. Without that file, it registers the key held in
    ''' code.
    ''' </summary>
    <Obsolete>
    Private Function CheckQLMLicense() As Boolean
        Try
            Dim errorMessage As String = ""
            Dim errLevel As String = String.Empty
            ' Brands containing "debug" in any case also log the entry into this method.
            If strBrand.ToLower.Contains("debug") Then
                WriteLog("CheckQLMLicense", 1)
            End If
            Try
                ' If construction throws, the error is logged and license keeps its previous
                ' reference. The validation call below then uses that reference, and any exception
                ' from it reaches the outer Catch.
                license = New SolreDor.QLM.LicenseValidator()
            Catch ex As Exception
                WriteLog("frmMainLoad: " & ex.Message, 1)

            End Try

            Dim outResponse As String
            outResponse = ""
            Dim needsActivation As Boolean
            If (license.ValidateLicenseAtStartup(Environment.MachineName, needsActivation, errorMessage)) Then
                IRSession.FeatureSet = license.FeatureSet
                IRSession.featureSet1 = license.FeatureSet1
                IRSession.ActivationKey = license.ActivationKey
                IRSession.isEvaluation = license.IsEvaluation
                IRSession.EvaluationRemainingDays = license.EvaluationRemainingDays
                ' Perpetual is simply the opposite of evaluation here; the non-evaluation branch
                ' below sets it again.
                IRSession.isPerpetual = Not IRSession.isEvaluation
                IRSession.isFreemium = False
                If needsActivation Then
                    DesktopAlert.Show("Your license Is active but requires server activation.", ChrW(&HF005).ToString(), eSymbolSet.Default, Color.Empty, eDesktopAlertColor.Default, eAlertPosition.BottomRight, 7, _RunningAlertId, AddressOf AlertClicked)
                End If
                ' Logs FeatureSet as binary digits padded to at least eight places. Example: 5
                ' becomes "00000101".
                Dim s As String = Convert.ToString(license.FeatureSet, 2).PadLeft(8, "0"c)
                WriteLog("   License Validated with FeatureSet: " & s.ToString, 1)

                If (license.EvaluationExpired) Then
                    ' Trial period has expired.
                    IRSession.Authorized = False

                Else
                    ' Evaluation licenses are authorized and labelled "NFR License" on the tile,
                    ' unless the day count below replaces that text.
                    If IRSession.isEvaluation Then
                        IRSession.Authorized = True
                        tileLicensing.Text = "NFR License"

                    Else
                        IRSession.Authorized = True
                        IRSession.isPerpetual = True
                    End If

                End If
                ' Any positive remaining-day count overwrites the tile text, whatever the license
                ' type. Example: 12 gives "Expires in 12 days".
                If license.EvaluationRemainingDays > 0 Then
                    tileLicensing.Text = "Expires in " + license.EvaluationRemainingDays.ToString + " days"
                End If
            ElseIf (File.Exists(App_Path() & "licensefile.lic")) Then

                ' A successful load is followed by online registration of IRSession.ActivationKey
                ' and then registration as a trial machine. If loading fails, nothing here changes
                ' IRSession.Authorized, so its earlier value is returned.
                If LoadLicenseFile(App_Path() & "licensefile.lic") Then
                    RegisterOnline(IRSession.ActivationKey, outResponse)
                    RegisterTrialMachine(CurrentUser.EmailAddress, System.Environment.MachineName, IRSession.ActivationKey, IRSession.ProductName)
                End If

            Else
                ' After a successful registration, IsEvaluation as just stored by RegisterOnline
                ' decides whether the machine is registered as a trial or as a full install.
                If (RegisterOnline("<LICENSE-KEY>")) Then
                    ' License is valid.
                    If IRSession.isEvaluation Then
                        RegisterTrialMachine(CurrentUser.EmailAddress, System.Environment.MachineName, IRSession.ActivationKey, IRSession.ProductName)
                    Else
                        RegisterMachine(CurrentUser.EmailAddress, System.Environment.MachineName, IRSession.ActivationKey, IRSession.ProductName)
                    End If

                Else
                    ' License is not valid or has expired.
                    IRSession.Authorized = False
                    ' Even when unauthorized, the validator's feature sets, key, evaluation flag
                    ' and day count are copied, so the session reflects what the validator
                    ' reports.
                    IRSession.FeatureSet = license.FeatureSet
                    IRSession.featureSet1 = license.FeatureSet1
                    IRSession.ActivationKey = license.ActivationKey
                    IRSession.isEvaluation = license.IsEvaluation
                    IRSession.EvaluationRemainingDays = license.EvaluationRemainingDays
                    IRSession.isPerpetual = Not IRSession.isEvaluation
                End If
            End If

            ' Both ways out of the If reach this line, so the user's flag always matches the
            ' session after a completed check.
            CurrentUser.Authorized = IRSession.Authorized
            Return IRSession.Authorized
        Catch ex As Exception
            ' An exception is shown as a warning popup, and False is returned without updating
            ' CurrentUser.Authorized.
            popupWarning(ex.Message)

            Return False
        End Try
    End Function
    ''' <summary>
    ''' Validates the key for this machine name. On success it fills IRSession, activates through
    ''' the licensing web service when required, shows the outcome in a desktop alert and stores the
    ''' key. outResponse receives the transaction text from the validator or activator.
    ''' </summary>
    Private Function RegisterOnline(inKey As String, Optional ByRef outResponse As String = "") As Boolean
        Dim purchase_TransactID As String = ""
        Dim machineName As String = System.Environment.MachineName
        Dim needsActivation As Boolean
        Dim licMsg As String
        Dim FeatureSetOUT As Integer = 0
        WriteLog("  Registering Online", 1)
        If license.ValidateLicense(inKey, machineName, System.Environment.MachineName, needsActivation, FeatureSetOUT, purchase_TransactID) Then
            WriteLog("  ValidateLicense Response= " & purchase_TransactID, 1)
            IRSession.Authorized = True
            IRSession.FeatureSet = FeatureSetOUT
            IRSession.featureSet1 = license.FeatureSet1
            IRSession.EvaluationRemainingDays = license.EvaluationRemainingDays
            IRSession.isEvaluation = license.IsEvaluation
            IRSession.isPerpetual = Not IRSession.isEvaluation
            ' Authorized was set True just above, so in practice only needsActivation decides
            ' whether activation runs.
            If needsActivation And IRSession.Authorized Then
                If license.ActivateLicense("http://quicklicensemanager.com/lanmerix/qlm/qlmservice.asmx", inKey, machineName, "", purchase_TransactID) Then
                    WriteLog("  ActivateLicense Response= " & purchase_TransactID, 1)
                    If IRSession.isEvaluation Then
                        ' An evaluation license with zero or fewer days left is reported as
                        ' expired, but IRSession.Authorized stays True.
                        If license.EvaluationRemainingDays <= 0 Then
                            licMsg = "Your Subscription license has expired."
                        Else
                            licMsg = "Your Subscription license is active."
                        End If
                    Else
                        licMsg = "Your license is active."
                    End If
                    DesktopAlert.Show(licMsg, ChrW(&HF005).ToString(), eSymbolSet.Default, Color.Empty, eDesktopAlertColor.Default, eAlertPosition.BottomRight, 7, _RunningAlertId, AddressOf AlertClicked)
                Else
                    WriteLog("  ActivateLicense Failed Response= " & purchase_TransactID, 1)
                    ' The transaction text is appended straight after the message, so a failure
                    ' reason from the service appears in the red alert.
                    licMsg = "Server License Activation Failed." & purchase_TransactID
                    DesktopAlert.Show(licMsg, ChrW(&HF005).ToString(), eSymbolSet.Default, Color.Empty, eDesktopAlertColor.Red, eAlertPosition.BottomRight, 7, _RunningAlertId, AddressOf AlertClicked)
                End If

            End If
            If machineName <> "" Then
                license.StoreKey(inKey, machineName)
            Else
                license.StoreKey(inKey, machineName)
            End If
        Else
            ' License is not valid or has expired.
            If needsActivation Then
                WriteLog("  ValidateLicense NeedsActivation = " & purchase_TransactID, 1)
                IRSession.FeatureSet = FeatureSetOUT
                license.ActivateLicense("http://quicklicensemanager.com/lanmerix/qlm/qlmservice.asmx", inKey, machineName, "", purchase_TransactID)
                If machineName <> "" Then license.StoreKey(inKey, machineName)
            Else
                WriteLog("  ValidateLicense Failed = " & purchase_TransactID, 1)

            End If
        End If
        ' The transaction text goes back to the caller whether validation succeeded or not.
        outResponse = purchase_TransactID
        CurrentUser.Authorized = IRSession.Authorized
        Return IRSession.Authorized
    End Function
    ''' <summary>
    ''' One handler keeps both delimiter boxes equal. Setting the other box's Text raises its
    ''' TextChanged once; that call finds the text already matching, and TextChanged fires only on
    ''' an actual change, so the echo stops there.
    ''' </summary>
    Private Sub txtBarDelimiter_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtBarDelimiter.TextChanged, txtDTBarSeparator.TextChanged
        DocTypeProps.BarDelimiter = sender.Text
        txtBarDelimiter.Text = sender.text
        txtDTBarSeparator.Text = sender.text

    End Sub

    Private Sub numExpectCoverPageBarcodes_ValueChanged(sender As Object, e As EventArgs) Handles numExpectCoverPageBarcodes.ValueChanged
        ' Convert.ToInt32 turns the control value into the whole-number count stored in
        ' DocTypeProps.
        DocTypeProps.ExpectedBarcodeCount = Convert.ToInt32(numExpectCoverPageBarcodes.Value)
    End Sub

End Class
