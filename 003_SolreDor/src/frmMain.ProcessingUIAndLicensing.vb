' Binds the main form's settings and viewer controls to the shared session and document-type
' objects, and checks the license at startup. Event handlers copy each control's value into
' IRSession, DocTypeProps or MiningProps as it changes. LoadProcessingSettingsUI goes the other
' way, pushing stored DocTypeProps values into the controls, and setting some of those controls
' fires the same handlers, which write the values back. The audit database options and the four
' SQL text boxes share RefreshAuditSQLConn, which rebuilds strPrivacyAuditConn only while the SQL
' option is checked. CheckQLMLicense validates the stored license and falls back to a license file
' or RegisterOnline; both leave their result in IRSession.Authorized and copy it to
' CurrentUser.Authorized.
Imports System.Data.OleDb
Imports CCP.Classes
Imports CCP.Constants
Imports CCP

Imports GdPicture14
Imports GdPicture14.WINFORM

Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports System.IO
Imports CCP.Forms
Imports System.Drawing.Imaging
Imports cTreeUtility
Imports System.ComponentModel

Imports SolreDor.DevcomponentsControls
Imports SolreDor.Microsoft.ReportingServices
Imports System.Security
Imports SolreDor.QLM
Imports System.Security.Cryptography


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Steps the indexing viewer back one page, then sets the navigation buttons, page label and
    ''' shared selectedPage from the viewer's new current page. If barcode mining is on, it redraws
    ''' that page's barcode regions.
    ''' </summary>
    Private Sub btnIndexPrevPage_Click(sender As Object, e As EventArgs) Handles btnIndexPrevPage.Click

        GdViewerIndexing.DisplayPreviousPage()

        ' Going back always leaves a page after the current one, so Next starts enabled. The
        ' checks below only disable buttons.
        btnIndexNextPage.Enabled = True
        If GdViewerIndexing.CurrentPage > 1 Then
            ' CurrentPage can equal PageCount here only when the viewer did not move, for example
            ' on a document with a single page.
            If GdViewerIndexing.CurrentPage = GdViewerIndexing.PageCount Then
                btnIndexNextPage.Enabled = False
            Else
                btnIndexNextPage.Enabled = True
            End If
        Else
            btnIndexPrevPage.Enabled = False
        End If

        If btnIndexNextPage.Enabled Then
        Else
        End If

        ' Repeats the first-page check, so Previous is disabled on page 1 whichever branch ran
        ' above.
        If GdViewerIndexing.CurrentPage = 1 Then btnIndexPrevPage.Enabled = False
        If btnIndexPrevPage.Enabled Then
        Else
        End If

        ' For page 3 of a 10-page document, the label reads "Page", a line break, then "3 of 10".
        lblIndexingPage.Text = "Page" & vbNewLine & GdViewerIndexing.CurrentPage.ToString() & " of " & GdViewerIndexing.PageCount.ToString()
        ' selectedPage is a 1-based page number. It indexes the per-page barcode position and
        ' confidence collections on the next line.
        selectedPage = GdViewerIndexing.CurrentPage

        If MiningProps.BarcodeMining Then
            displayBarcodeRegionsinViewer(GDcurrentPDF, IRServices.PageBarcodePositions(selectedPage), IRServices.PageConfidence(selectedPage), GdViewerIndexing)
        End If

    End Sub

    ''' <summary>
    ''' One handler serves all four database radio buttons. It runs both when a button is checked
    ''' and when one is unchecked, and the If chain reads the final state. Cloud and SQL both report
    ''' the "SQL" type but take different connection strings. MySQL sets only the type and leaves
    ''' strPrivacyAuditConn unchanged.
    ''' </summary>
    Private Sub optDBCloud_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optDBSQL.CheckedChanged, optDBAccess.CheckedChanged, optDBCloud.CheckedChanged, optDBMySQL.CheckedChanged
        If optDBCloud.Checked Then
            IRSession.AuditDBType = "SQL"
            strPrivacyAuditConn = strAuditDocsITCloudConn
        ElseIf optDBSQL.Checked Then
            IRSession.AuditDBType = "SQL"
            ' The string is built from the IRSession values at the moment this option is checked.
            ' Later edits in the four SQL boxes rebuild it while this option stays checked.
            RefreshAuditSQLConn()
        ElseIf optDBMySQL.Checked Then
            IRSession.AuditDBType = "mySQL"
        Else
            IRSession.AuditDBType = "Access"
            strPrivacyAuditConn = strAuditAccessConn
        End If
        ' The four SQL text boxes can be edited only while the SQL option is checked. For every
        ' other option they are disabled.
        txtAuditSQLDBName.Enabled = optDBSQL.Checked
        txtAuditSQLServer.Enabled = optDBSQL.Checked
        txtAuditSQLLogin.Enabled = optDBSQL.Checked
        txtAuditSQLPassword.Enabled = optDBSQL.Checked
    End Sub

    ''' <summary>
    ''' Builds a connection string from the four IRSession audit fields. For example, server "srv1",
    ''' database "Audit", login "u" and password "p" give "Server=srv1;Database=Audit;User
    ''' ID=u;Password=p;". It does nothing unless the SQL option is checked, so text typed while
    ''' another option is selected reaches IRSession only.
    ''' </summary>
    Private Sub RefreshAuditSQLConn()
        If optDBSQL.Checked Then
            strPrivacyAuditConn = "Server=" & IRSession.AuditSQLServer & ";Database=" & IRSession.AuditSQLDBName & ";User ID=" & IRSession.AuditUserName & ";Password=" & IRSession.AuditUserPWD & ";"
        End If
    End Sub

    ''' <summary>
    ''' Each of the four SQL text box handlers stores its text in the matching IRSession field first
    ''' and then rebuilds the string. The rebuild therefore always reads the newest value.
    ''' </summary>
    Private Sub txtSQLServer_TextChanged_1(sender As Object, e As EventArgs) Handles txtAuditSQLServer.TextChanged
        IRSession.AuditSQLServer = txtAuditSQLServer.Text
        RefreshAuditSQLConn()
    End Sub

    Private Sub txtSQLDBName_TextChanged_1(sender As Object, e As EventArgs) Handles txtAuditSQLDBName.TextChanged
        IRSession.AuditSQLDBName = txtAuditSQLDBName.Text
        RefreshAuditSQLConn()
    End Sub

    Private Sub txtSQLLogin_TextChanged(sender As Object, e As EventArgs) Handles txtAuditSQLLogin.TextChanged
        IRSession.AuditUserName = txtAuditSQLLogin.Text
        RefreshAuditSQLConn()
    End Sub
    Private Sub txtSQLPassword_TextChanged(sender As Object, e As EventArgs) Handles txtAuditSQLPassword.TextChanged
        IRSession.AuditUserPWD = txtAuditSQLPassword.Text
        RefreshAuditSQLConn()
    End Sub

    Private Sub chkExportCSVofBarcodes_CheckedChanged(sender As Object, e As EventArgs) Handles chkExportCSVofBarcodes.CheckedChanged
        ' Copies the check box state straight into the document-type settings.
        DocTypeProps.ExportCSVofBarcodes = chkExportCSVofBarcodes.Checked
    End Sub

    Private Sub cmbSearchSize_KeyPress(sender As Object, e As KeyPressEventArgs) Handles cmbSearchSize.KeyPress
        ' Replaces the character of every key press in the size combo box before the combo box
        ' handles it.
        e.KeyChar = String.Empty
    End Sub

    Private Sub btnSearchPrint_Click(sender As Object, e As EventArgs) Handles btnSearchPrint.Click
        GdViewerIndexing.PrintDialog()
    End Sub
    ''' <summary>
    ''' Resets the zone state: all regions on the overview viewer, the current document's region of
    ''' interest to a zero rectangle, the five simple field boxes (text, white background, tag), the
    ''' document-type and barcode result boxes, and mining fields 1 to 9. Index 0 of
    ''' MiningProps.Fields is not touched.
    ''' </summary>
    Private Sub CLearZones()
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


            ' The fields loop runs only when the Fields array exists. Any exception, for example
            ' from an array whose upper bound is below 9, ends the reset at that point, and the
            ' empty Catch hides it.
            If Not IsNothing(MiningProps.Fields) Then
                For I = 1 To 9
                    MiningProps.Fields(I).zoneLocation = ""
                    MiningProps.Fields(I).RegexRule = ""
                    MiningProps.Fields(I).ocrChars = ""
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Always hides the memo button. A brand containing "IXRANOR" in any letter case keeps the rest
    ''' of the form as it is. Any other brand gets the alternate colours, window title, tile link,
    ''' audit defaults, project folder under My Documents, training address and product name.
    ''' </summary>
    Private Sub SetBrandIdentity()
        btnDocMemo.Visible = False
        If strBrand.ToUpper.Contains("IXRANOR") Then
        Else
            SetBrandColors(37, 100, 145)
            SetHomePanelColors(Color.LightSlateGray.R, Color.LightSlateGray.G, Color.LightSlateGray.B)
            Me.Text = "ImageRamp Batch"
            TileNotifications.Tag = "Http://www.imageramp.com"
            ' Both audit boxes are cleared here. LoadProcessingSettingsUI sets them again from
            ' DocTypeProps, so the later call decides their state.
            chkAuditDetails.Checked = False
            chkAuditInfractions.Checked = False
            ProjectFolder = FileIO.SpecialDirectories.MyDocuments & "\ImageRampComposer"
            IRSession.TrainingURL = "https://www.lanmerix.com/help/imageramp-training"
            IRSession.ProductName = "ImageRamp Composer"
            btnIdentityAnalytics.Visible = True

        End If

    End Sub

    ''' <summary>
    ''' Copies the stored document-type, index and enhancement settings into the processing
    ''' controls. Setting Text, Checked or Value raises those controls' change events. For example,
    ''' the bar delimiter and expected cover-page barcode handlers below write the same values back
    ''' into DocTypeProps.
    ''' </summary>
    Private Sub LoadProcessingSettingsUI()
        WriteLog("LoadProcessingSettingsUI", 4)
        chkSupressCSVColumns.Checked = DocTypeProps.RemoveCSVHeader
        chkSaveCSVFrequency.SelectedIndex = DocTypeProps.SaveCSVFrequency
        chkAuditInfractions.Checked = DocTypeProps.AuditInfractions
        chkAuditDetails.Checked = DocTypeProps.AuditDetails
        chkkAuditSendtoQC.Checked = DocTypeProps.AuditReleasetoQC
        txtQAFolder.Text = QCFolder

        ' The Tag of each zone check box takes what GetDataKey returns for positions 0 to 4 of
        ' MandatoryZones, using "|" as the delimiter.
        chkZone1.Tag = GetDataKey(DocTypeProps.MandatoryZones, 0, "|")
        chkZone2.Tag = GetDataKey(DocTypeProps.MandatoryZones, 1, "|")
        chkZone3.Tag = GetDataKey(DocTypeProps.MandatoryZones, 2, "|")
        chkZone4.Tag = GetDataKey(DocTypeProps.MandatoryZones, 3, "|")
        chkZone5.Tag = GetDataKey(DocTypeProps.MandatoryZones, 4, "|")

        ' A tag of "1" checks the box and turns it light green. Any other value, including a
        ' missing one, leaves it white and unchecked.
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

        ' Several sliders and inputs are set a second time below from the same properties. The
        ' last assignment is the one that stays.
        intSettingsBlankPageRatio.Value = DocTypeProps.enhanceProps.BlankRatio
        chkSettingsRemoveBlankPages.Checked = DocTypeProps.enhanceProps.RemoveBlankPages
        sldOCRSensitivity.Value = DocTypeProps.enhanceProps.AdvSensitivity
        sldSettingsSensitivity.Value = DocTypeProps.enhanceProps.AdvSensitivity

        sldOCRThreshold.Value = DocTypeProps.enhanceProps.AdvThreshold
        sldSettingsThreshold.Value = DocTypeProps.enhanceProps.AdvThreshold
        sldSettingsDespeckleStrength.Value = DocTypeProps.enhanceProps.DespeckleStrength
        intSettingsSmoothingKernel.Value = DocTypeProps.enhanceProps.AdvSmoothKernel
        chkSettingsSimpleThresholding.Checked = DocTypeProps.enhanceProps.SimpleThresholding

        ' Only one save mode is selected. Append wins over Sequence, and Overwrite is used when
        ' neither flag is set.
        If DocTypeProps.AppendToExisting Then
            optAppend.Checked = True
            optOverwrite.Checked = False
            optSequence.Checked = False
        ElseIf DocTypeProps.SequenceFileName Then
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
        ' The encoding is matched without regard to case, so "QRCode" selects index 2. Any
        ' unrecognised name falls back to index 0.
        If DocTypeProps.StampEncoding.ToLower() = "code39" Then
            cmbSettingsStampEncoding.SelectedIndex = 1
        ElseIf DocTypeProps.StampEncoding.ToLower() = "qrcode" Then
            cmbSettingsStampEncoding.SelectedIndex = 2
        ElseIf DocTypeProps.StampEncoding.ToLower() = "text" Then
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

        ' Type is a bit mask with one bit per symbology. For example, Type = 5 (1 + 4) checks Code
        ' 39 and Code 128 and clears all the others.
        BC39.Checked = CBool(DocTypeProps.Type And 1L)
        BC128.Checked = CBool(DocTypeProps.Type And 4L)
        BC25Int.Checked = CBool(DocTypeProps.Type And 8L)
        bcUPC.Checked = CBool(DocTypeProps.Type And 2L)
        BCCodabar.Checked = CBool(DocTypeProps.Type And 32L)
        BCPatch.Checked = CBool(DocTypeProps.Type And 64L)
        bcQRCodes.Checked = CBool(DocTypeProps.Type And 512L)
        BCPDF417.Checked = CBool(DocTypeProps.Type And 128L)
        BCDataMatrix.Checked = CBool(DocTypeProps.Type And 256L)
        ' Setting this text fires txtBarDelimiter_TextChanged, which stores the value in
        ' DocTypeProps and copies it into txtDTBarSeparator.
        txtBarDelimiter.Text = DocTypeProps.BarDelimiter

        ' SearchOrder 1 selects top-to-bottom and 2 selects left-to-right. Any other value, such
        ' as 0 or 3, selects right-to-left.
        If DocTypeProps.SearchOrder = 1 Then
            optTB.Checked = True
        ElseIf DocTypeProps.SearchOrder = 2 Then
            optLR.Checked = True
        Else
            optRL.Checked = True
        End If

    End Sub

    ''' <summary>
    ''' Copies the new state into MiningProps through late binding on sender. Turning split-and-save
    ''' on clears split-every-N, so the two modes are not both checked; turning it off leaves
    ''' split-every-N alone.
    ''' </summary>
    Private Sub chkSplitandSave_CheckedChanged(sender As Object, e As EventArgs) Handles chkSplitandSave.CheckedChanged
        MiningProps.SplitFiles = sender.checked
        If chkSplitandSave.Checked Then
            chkSplitEveryN.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' Marked Obsolete, so every caller gets a compiler warning. It still runs in full when called.
    ''' </summary>
    <Obsolete>
    Private Function CheckQLMLicense() As Boolean

        ' Any exception not caught by the inner Try is shown in a warning popup, and the method
        ' returns False.
        Try
            Dim reason As String = ""
            Dim revokeCode As String = String.Empty
            Dim revokePending As Boolean
            If strBrand.ToLower().Contains("debug") Then
                WriteLog("CheckQLMLicense", 1)
            End If
            ' If the validator cannot be built, the error is only logged and the method carries on
            ' with whatever object license already holds.
            Try
                license = New QLM.LicenseValidator()
            Catch ex As Exception
                WriteLog("frmMainLoad: " & ex.Message, 1)
            End Try

            Dim response As String = ""
            ' The startup check passes the machine name and returns through ByRef whether
            ' revocation is pending and why validation failed. On success, the license values are
            ' copied into the session.
            If license.ValidateLicenseAtStartup(System.Environment.MachineName, revokePending, reason) Then
                IRSession.FeatureSet = license.FeatureSet
                IRSession.featureSet1 = license.FeatureSet1
                IRSession.ActivationKey = license.ActivationKey
                IRSession.isEvaluation = license.IsEvaluation
                IRSession.EvaluationRemainingDays = license.EvaluationRemainingDays
                IRSession.isPerpetual = Not IRSession.isEvaluation
                IRSession.isFreemium = False
                If revokePending Then
                    'RevokePending
                    Dim ToastMessage = "Your license Is active but requires server activation."

                    DesktopAlert.Show(ToastMessage, (Char.ConvertFromUtf32(61445)), eSymbolSet.Awesome, Color.Empty,
                    eDesktopAlertColor.Green, eAlertPosition.BottomRight, 7, _RunningAlertId, AddressOf AlertClicked)

                End If
                ' Logs FeatureSet as an 8-digit binary string. For example, 5 becomes "101",
                ' padded to "00000101".
                Dim io As String = Convert.ToString(license.FeatureSet, 2).PadLeft(8, "0")
                WriteLog("   License Validated with FeatureSet: " & io.ToString, 1)
                ' An expired evaluation is never authorized. A current evaluation is authorized
                ' and labelled as an NFR license, and any other license is authorized as
                ' perpetual.
                If license.EvaluationExpired Then
                    IRSession.Authorized = False
                Else
                    If IRSession.isEvaluation Then
                        IRSession.Authorized = True
                        tileLicensing.Text = "NFR License"
                    Else
                        IRSession.Authorized = True
                        IRSession.isPerpetual = True
                    End If
                End If
                ' Runs after the label above, so with 12 days left the tile shows "Expires in 12
                ' days" and not the NFR text.
                If license.EvaluationRemainingDays > 0 Then
                    tileLicensing.Text = "Expires in " & license.EvaluationRemainingDays.ToString & " days"
                End If
            Else
                ' When startup validation fails, a license file next to the program is tried
                ' first, followed by online registration and trial registration. If the file does
                ' not load, nothing here changes IRSession.Authorized, and its earlier value is
                ' returned.
                If System.IO.File.Exists(App_Path() & "licensefile.lic") Then
                    If LoadLicenseFile(App_Path() & "licensefile.lic") Then
                        RegisterOnline(IRSession.ActivationKey, response)
                        RegisterTrialMachine(CurrentUser.EmailAddress, Environment.MachineName, IRSession.ActivationKey, IRSession.ProductName)
                    End If
                ElseIf RegisterOnline("YOUR-QLM-ACTIVATION-KEY") Then
                    If IRSession.isEvaluation Then
                        RegisterTrialMachine(CurrentUser.EmailAddress, Environment.MachineName, IRSession.ActivationKey, IRSession.ProductName)
                    Else
                        RegisterMachine(CurrentUser.EmailAddress, Environment.MachineName, IRSession.ActivationKey, IRSession.ProductName)
                    End If
                Else
                    ' When every route fails, the session is marked unauthorized but still takes
                    ' the validator's feature and evaluation values, so later code can read them.
                    IRSession.Authorized = False
                    IRSession.FeatureSet = license.FeatureSet
                    IRSession.featureSet1 = license.FeatureSet1
                    IRSession.ActivationKey = license.ActivationKey
                    IRSession.isEvaluation = license.IsEvaluation
                    IRSession.EvaluationRemainingDays = license.EvaluationRemainingDays
                    IRSession.isPerpetual = Not IRSession.isEvaluation
                End If
            End If

            ' Whichever branch ran, the user's authorization mirrors the session's, and the method
            ' returns that same value.
            CurrentUser.Authorized = IRSession.Authorized
            Return (IRSession.Authorized)
        Catch ex As Exception
            popupWarning(ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Validates inKey against this machine, using the machine name as both machine code and
    ''' machine name. When needed it activates the license on the licensing web service and stores
    ''' the key. It returns, and copies to CurrentUser, the session's Authorized flag.
    ''' </summary>
    Private Function RegisterOnline(ByVal inKey As String, ByRef outResponse As String) As Boolean
        Dim license_response As String = ""
        Dim machineCode = Environment.MachineName()
        Dim NeedsActivation As Boolean = False
        Dim ToastMessage As String
        Dim lic_Features As Integer = 0
        WriteLog("  Registering Online", 1)
        ' The ByRef arguments return whether activation is still required, the licensed feature
        ' bits and the server's reply text.
        If license.ValidateLicense(inKey, machineCode, Environment.MachineName, NeedsActivation, lic_Features, license_response) Then
            WriteLog("  ValidateLicense Response= " & license_response, 1)
            IRSession.Authorized = True
            IRSession.FeatureSet = lic_Features
            IRSession.featureSet1 = license.FeatureSet1
            IRSession.EvaluationRemainingDays = license.EvaluationRemainingDays
            IRSession.isEvaluation = license.IsEvaluation
            IRSession.isPerpetual = Not IRSession.isEvaluation
            ' Activation is attempted only after a successful validation that reports it is
            ' needed. A green or red desktop alert reports the outcome.
            If NeedsActivation And IRSession.Authorized Then
                If license.ActivateLicense("http://quicklicensemanager.com/lanmerix/qlm/qlmservice.asmx", inKey, machineCode, "", license_response) Then
                    WriteLog("  ActivateLicense Response= " & license_response, 1)
                    Dim Activation As Boolean = False
                    ' For an evaluation license, the message depends on the remaining days: more
                    ' than 0 reads as active, 0 or fewer as expired.
                    If IRSession.isEvaluation Then
                        If license.EvaluationRemainingDays > 0 Then
                            ToastMessage = "Your Subscription license is active."
                        Else
                            ToastMessage = "Your Subscription license has expired."
                        End If
                    Else
                        ToastMessage = "Your license is active."
                    End If
                    DesktopAlert.Show(ToastMessage, (Char.ConvertFromUtf32(61445)), eSymbolSet.Awesome, Color.Empty,
                    eDesktopAlertColor.Green, eAlertPosition.BottomRight, 7, _RunningAlertId, AddressOf AlertClicked)
                Else
                    WriteLog("  ActivateLicense Failed Response= " & license_response, 1)
                    ToastMessage = "Server License Activation Failed." & license_response

                    DesktopAlert.Show(ToastMessage, (Char.ConvertFromUtf32(61445)), eSymbolSet.Awesome, Color.Empty,
                    eDesktopAlertColor.Red, eAlertPosition.BottomRight, 7, _RunningAlertId, AddressOf AlertClicked)

                End If
            End If
            ' The key is stored on this machine after a successful validation.
            If machineCode <> "" Then
                license.StoreKey(inKey, machineCode)
            Else
                license.StoreKey(inKey, machineCode)
            End If
        ElseIf NeedsActivation Then
            WriteLog("  ValidateLicense NeedsActivation = " & license_response, 1)
            IRSession.FeatureSet = lic_Features
            license.ActivateLicense("http://quicklicensemanager.com/lanmerix/qlm/qlmservice.asmx", inKey, machineCode, "", license_response)
            If machineCode <> "" Then
                license.StoreKey(inKey, machineCode)
            End If
        Else
            WriteLog("  ValidateLicense Failed = " & license_response, 1)
        End If
        ' license_response is passed to every server call, so when activation ran, the caller
        ' receives the activation reply and not the validation reply.
        outResponse = license_response
        CurrentUser.Authorized = IRSession.Authorized
        Return (IRSession.Authorized)
    End Function

    ''' <summary>
    ''' Both delimiter text boxes share this handler. Whichever one is edited, its text goes into
    ''' DocTypeProps.BarDelimiter and into both boxes, so they stay in step.
    ''' </summary>
    Private Sub txtBarDelimiter_TextChanged(sender As Object, e As EventArgs) Handles txtBarDelimiter.TextChanged, txtDTBarSeparator.TextChanged
        'write to doctypeprops.barDelimiter 
        DocTypeProps.BarDelimiter = sender.Text
        txtBarDelimiter.Text = sender.text
        txtDTBarSeparator.Text = sender.text
    End Sub

    Private Sub numExpectCoverPageBarcodes_ValueChanged(sender As Object, e As EventArgs) Handles numExpectCoverPageBarcodes.ValueChanged
        ' Stores the expected number of cover-page barcodes. LoadProcessingSettingsUI setting this
        ' control also triggers this handler.
        DocTypeProps.ExpectedBarcodeCount = numExpectCoverPageBarcodes.Value
    End Sub
End Class
