' Starts up the main form and decides what the user may do. Form1_Load clears the temporary
' download folders, loads settings from the INI file and the profile database, and wires the
' viewer and menu events. It then creates the OCR objects, checks the license, and shows an alert
' for restricted, free or trial use. CheckQLMLicense fills the shared IRSession flags from a
' LicenseValidator's FeatureSet bit masks, and CurrentUser.Authorized is copied from
' IRSession.Authorized after each check. The other license readers parse line-based .lic files
' into CurrentUser fields. LoadAppSettingsUI copies values that are already loaded into the option
' controls, so it must run after the settings loaders.
Imports System.IO
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports GdPicture14
Imports SolreDor.Ocr
Imports SolreDor.QLM


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " DotNetBar Event Procedures "

    ''' <summary>
    ''' Startup runs as one ordered sequence inside a single Try. Settings come first, then viewer
    ''' and OCR setup, then the license check and its alerts, and finally the access rights that
    ''' depend on the resulting IRSession flags. If any step throws, the steps after it are skipped
    ''' and only a toast is shown.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try

            Dim path As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "ComposerDownloads\")
            Dim path1 As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "SharePointDownloads\")

            ' Both download folders are emptied on every start. Only ComposerDownloads is created
            ' again here.
            DeleteDirectory(path)
            DeleteDirectory(path1)
            If Not System.IO.Directory.Exists(System.IO.Path.GetTempPath() & "ComposerDownloads\") Then
                System.IO.Directory.CreateDirectory(System.IO.Path.GetTempPath() & "ComposerDownloads\")
            End If
            btnDocumentsShowTree.Visible = False
            AddHandler GdViewer1.RegionSelectedByUser, AddressOf GdViewer1_RegionSelectedByUser
            AddHandler radialMenuEdit.ItemClick, AddressOf RadialMenuItemClick
            AddHandler SliderWidth.MouseUp, AddressOf SliderWidthItemClick
            AddHandler ColorPickerAnnotate.PopupClose, AddressOf ColorPickerAnnotateItemClick
            AddHandler CMenuKeepResult.Click, AddressOf RemoveResultClick
            Dim MachineName As String = System.Environment.MachineName

            ' ReDim with upper bound 10 gives MiningProps.Fields eleven slots, indexes 0 to 10,
            ' and discards any earlier contents.
            ReDim MiningProps.Fields(10)

            ' Authorization starts as False so that only the license check further down can grant
            ' it.
            IRSession.Authorized = False
            AllowDrop = True
            Dim strEmail As String
            strEmail = GetINISetting(DefaultiniFile, "General", "CurrentEmail")
            ' An empty CurrentEmail setting leaves CurrentUser.EmailAddress unchanged.
            If strEmail <> "" Then
                CurrentUser.EmailAddress = strEmail
            End If
            SettingDatabaseFile = App_Path() & "EldaDorComposer.mdb"
            ' The Jet OLE DB connection string points at the .mdb file next to the application.
            ' The cloud storage list at the end of startup uses this string.
            indexConnString = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & SettingDatabaseFile & "; User Id=; Password="
            LoadAppSettings(DefaultiniFile)
            LoadProfileSettings()
            LoadProfileDBSettings("Composer", MiningProps)

            LoadGDLicense()
            MiningProps.DocumentType = "Composer"
            ' DocumentType must be set before this call, because the processing settings are
            ' looked up by that type name.
            DocTypeProps = LoadProcessingSettings(MiningProps.DocumentType)
            LoadDocTypeUI(MiningProps)
            LoadBarcodeUI()

            ' Any brand string containing "debug", in any letter case, sets the logging level to
            ' 1.
            If strBrand.ToLower.Contains("debug") Then
                IRSession.loggingLevel = 1
            End If
            ClearProject()
            _gdPictureOcr = New GdPictureOCR()
            ' The Document wraps the shared imaging object together with the OCR engine created on
            ' the line above.
            _document = New Document(_gdPictureImaging, _gdPictureOcr)
            ' Places the training panel 10 pixels below the bottom edge of the notifications
            ' panel.
            exPanelTraining.Top = ExPanelNotifications.Top + 10 + ExPanelNotifications.Height

            myFont = FontDialog1.Font
            DisplayVersion()
            CollapseSplitterToMenus()
            HideMenuPanel()
            ColorPickerAnnotate.SelectedColor = Color.Black
            SetBrandIdentity()
            GDcurrentPDF.NewPDF()
            If Not System.IO.Directory.Exists(ProjectFolder) Then
                System.IO.Directory.CreateDirectory(ProjectFolder)
            End If

            loadScanners()

            IRSession.FileIndexing = True
            SetupViewerMenus()
            LoadAppSettingsUI()

            HideMenuPanel()
            LoadDocTypeUI(MiningProps)
            IRServices.InitTessOCR()
            GDcurrentPDF.RemoveBookmarks()
            ' Scales the current result tree zoom down to 80 percent, for example from 1.0 to 0.8.
            treeGXResults.Zoom *= 0.8
            ' Both user flags are reset before the license check. CurrentUser.Authorized is copied
            ' from IRSession after the check completes.
            CurrentUser.Authorized = False
            CurrentUser.isRegistered = False
            ' A failed license check opens the login dialog. Only Cancel switches the session to
            ' the restricted flag set below. Any other dialog result leaves the IRSession flags as
            ' the check and the dialog left them.
            If CheckQLMLicense(MachineName) = False Then
                Dim aForm As New frmUserLogin
                aForm.ShowDialog()

                If aForm.DialogResult = DialogResult.Cancel Then
                    IRSession.Authorized = False
                    IRSession.isPerpetual = False
                    IRSession.EvaluationExpired = True
                    IRSession.isPrivacy = True
                    IRSession.dbSearch = True
                    IRSession.DBIndexing = True
                    DevComponents.DotNetBar.Controls.DesktopAlert.Show(
                        "This is a restricted version of EldaDor Composer, Indexer and Explorer with limited functionality.",
                        ChrW(&HF005).ToString,
                        eSymbolSet.Awesome, Color.Empty,
                        eDesktopAlertColor.Lavender,
                        eAlertPosition.BottomLeft, 10, _RunningAlertId, AddressOf AlertClicked)

                End If
            End If
            CurrentUser.Authorized = IRSession.Authorized
            ' Freemium takes priority over evaluation, so at most one of these two alerts is
            ' shown. A successful CheckQLMLicense sets isFreemium to False.
            If IRSession.isFreemium = True Then
                DevComponents.DotNetBar.Controls.DesktopAlert.Show(
                       "This is a Restriced use free version.",
                       ChrW(&HF005).ToString,
                       eSymbolSet.Awesome, Color.Empty,
                       eDesktopAlertColor.Lavender,
                       eAlertPosition.BottomLeft, 10, _RunningAlertId, AddressOf AlertClicked)
            ElseIf IRSession.isEvaluation = True Then
                DevComponents.DotNetBar.Controls.DesktopAlert.Show(
                       "This is a trial license for EldaDor Composer, Indexer and Composer.  This trial will expire in " & CStr(IRSession.EvaluationRemainingDays) & " days, and is intended for product evaluation purposes.",
                       ChrW(&HF005).ToString,
                       eSymbolSet.Awesome, Color.Empty,
                       eDesktopAlertColor.Lavender,
                       eAlertPosition.BottomLeft, 10, _RunningAlertId, AddressOf AlertClicked)
            End If
            SetupStartupParams()
            SetupUserAccessRights()

            Call InfoClick()
            RepositionTopMenu()
            ' The cloud storage list is filled only when bit 8 of featureSet1 was set by a
            ' successful license check, or when the flag was already set by earlier code.
            If IRSession.CloudStorage Then
                dbFillLVwithCloudStorage(lvCloudStorage, indexConnString)
            End If
            WriteLog("frmMainLoad: start-up complete", 1)

        Catch ex As Exception
            ' Resets the cursor in case a startup step had changed it before throwing.
            Me.Cursor = Cursors.Default
            DevComponents.DotNetBar.ToastNotification.Show(Me, "Exception warning: " & ex.Message, My.Resources._513_light_bulb, 3000, eToastGlowColor.Green, eToastPosition.MiddleCenter)
        End Try
    End Sub

    Private Sub frmMain_Closed(sender As Object, e As EventArgs) Handles Me.Closed

    End Sub

    ''' <summary>
    ''' Lays out the folder controls from the width of exPanelNaming. For example, with a panel
    ''' width of 600, itemCount 10 and a button width of 80, the three browse buttons sit at Left
    ''' 510, and the three text boxes become 400 wide.
    ''' </summary>
    Private Sub Form1_Resize(sender As Object, e As System.EventArgs) Handles Me.Resize
        RepositionTopMenu()
        Dim panelWidth As Integer = exPanelNaming.Width()
        gboxFolder.Width = panelWidth
        btnBrowseSourceFolder.Left = panelWidth - itemCount - btnBrowseSourceFolder.Width
        btnBrowseFolder.Left = btnBrowseSourceFolder.Left
        btnBrowseBackups.Left = btnBrowseSourceFolder.Left
        txtDocTypeSourceFolder.Width = panelWidth - 200
        txtDocTypeDestFolder.Width = txtDocTypeSourceFolder.Width
        txtBackupFolder.Width = txtDocTypeSourceFolder.Width

    End Sub
#End Region

    ''' <summary>
    ''' Validates the license through a LicenseValidator and copies its results into IRSession. It
    ''' returns IRSession.Authorized and also mirrors that value into CurrentUser.Authorized. Any
    ''' exception shows a message box and returns False.
    ''' </summary>
    Private Function CheckQLMLicense(ByVal inMachine As String) As Boolean
        Try
            Dim SerialNumber As String = ""

            If strBrand.ToLower.Contains("debug") Then
                WriteLog("CheckQLMLicense", 1)
            End If


            Try
                ' If construction throws, the error is only logged and license keeps its previous
                ' value. A call on an unset validator then lands in the outer Catch.
                license = New LicenseValidator
            Catch ex As Exception
                WriteLog("frmMainLoad: " & ex.Message, 1)
            End Try
            Dim bRes As Boolean
            Dim bActivate As Boolean
            ' bActivate and SerialNumber are passed by reference, so the validator can report
            ' whether server activation is still needed.
            bRes = license.ValidateLicenseAtStartup(System.Environment.MachineName, bActivate, SerialNumber)
            If bRes = True Then
                IRSession.FeatureSet = license.FeatureSet
                IRSession.featureSet1 = license.FeatureSet1
                IRSession.ActivationKey = license.ActivationKey
                IRSession.isEvaluation = license.IsEvaluation
                IRSession.EvaluationRemainingDays = license.EvaluationRemainingDays
                IRSession.isPerpetual = Not IRSession.isEvaluation
                IRSession.isFreemium = False
                ' Each feature is one bit of a mask. For example, FeatureSet = 5 (binary 101) sets
                ' isPrivacy and DBViewOnly but not DBIndexing, and featureSet1 = 24 (binary 11000)
                ' enables CloudStorage and QCIndexing only.
                IRSession.isPrivacy = ((IRSession.FeatureSet And 1) <> 0)
                IRSession.DBIndexing = ((IRSession.FeatureSet And 2) <> 0)

                IRSession.DBViewOnly = ((IRSession.FeatureSet And 4) <> 0)
                IRSession.FormManager = ((IRSession.featureSet1 And 1) <> 0)
                IRSession.CloudServices = ((IRSession.featureSet1 And 2) <> 0)
                IRSession.ZoneOCR = ((IRSession.featureSet1 And 4) <> 0)
                IRSession.CloudStorage = ((IRSession.featureSet1 And 8) <> 0)
                IRSession.QCIndexing = ((IRSession.featureSet1 And 16) <> 0)

                If bActivate = True Then
                    DevComponents.DotNetBar.Controls.DesktopAlert.Show(
                "Your license is active but requires server activation.",
                ChrW(&HF005).ToString,
                eSymbolSet.Awesome, Color.Empty,
                eDesktopAlertColor.Lavender,
                eAlertPosition.BottomLeft, 7, _RunningAlertId, AddressOf AlertClicked)
                End If
                ' Formats the mask as at least eight binary digits for the log. For example, 5
                ' becomes "00000101".
                Dim strFeatureSet As String = Convert.ToString(license.FeatureSet, 2).PadLeft(8, "0"c)
                WriteLog("   License Validated with FeatureSet: " & strFeatureSet.ToString, 1)


                ' An expired evaluation denies access even though validation succeeded. A live
                ' evaluation is authorized and labelled "NFR License". Anything else is treated as
                ' perpetual.
                If license.EvaluationExpired = True Then
                    IRSession.Authorized = False
                ElseIf IRSession.isEvaluation = True Then
                    IRSession.Authorized = True
                    tileLicensing.Text = "NFR License"
                Else
                    IRSession.Authorized = True
                    IRSession.isPerpetual = True
                End If
                ' This overrides the label set above whenever days remain. For example, an
                ' evaluation with 12 remaining days shows "Expires in 12 days".
                If license.EvaluationRemainingDays > 0 Then
                    tileLicensing.Text = "Expires in " & license.EvaluationRemainingDays.ToString & " days"
                End If

            Else
                ' On a failed validation the key and evaluation details are still recorded, but
                ' the individual feature flags are left unchanged.
                IRSession.Authorized = False
                IRSession.FeatureSet = license.FeatureSet
                IRSession.featureSet1 = license.FeatureSet1
                IRSession.ActivationKey = license.ActivationKey
                IRSession.isEvaluation = license.IsEvaluation
                IRSession.EvaluationRemainingDays = license.EvaluationRemainingDays
                IRSession.isPerpetual = Not IRSession.isEvaluation

            End If
            CurrentUser.Authorized = IRSession.Authorized
            Return (IRSession.Authorized)
        Catch ex As Exception
            MsgBox(ex.Message)
            Return (False)
        End Try

    End Function
    ''' <summary>
    ''' Reads up to four lines from LicenseFile.lic. It returns True whenever the file exists, even
    ''' if the file is empty.
    ''' </summary>
    Private Function getLicenseData() As Boolean
        'License data is stored in the License file.
        Try
            If File.Exists(App_Path() & "LicenseFile.lic") Then

                Dim sr As StreamReader = File.OpenText(App_Path() & "LicenseFile.lic")
                If sr.Peek() <> -1 Then
                    ' Lines one and two both go to Company, so Company ends with the second line
                    ' when there is one, or the first line otherwise.
                    CurrentUser.Company = sr.ReadLine()

                End If
                If sr.Peek() <> -1 Then
                    CurrentUser.Company = sr.ReadLine()
                End If
                If sr.Peek() <> -1 Then
                    CurrentUser.Dealer = sr.ReadLine()
                End If
                If sr.Peek() <> -1 Then
                    CurrentUser.DealerURL = sr.ReadLine()
                End If
                sr.Close()
                Return True
            Else
                Return False
            End If
        Catch Ex As Exception
            WriteLog("CreateLicenseFile: " & Ex.Message, 1)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Takes the first line of InFile as the session activation key. An empty file returns False. A
    ''' missing or unreadable file is logged and also returns False.
    ''' </summary>
    Private Function LoadLicenseFile(ByVal InFile As String) As Boolean
        Try
            Dim sr As StreamReader = File.OpenText(InFile)
            If sr.Peek() <> -1 Then
                IRSession.ActivationKey = sr.ReadLine()
                sr.Close()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            WriteLog("CreateLicenseFile: " & ex.Message, 1)
            Return False
        End Try

    End Function
    <System.Obsolete()>
    Private Function CheckLanmeRixLMS(ByVal inMachineName As String) As Boolean
        Try
            ' The line layout is: machine name, encrypted expiry date, encrypted ID, a
            ' "first|last|company" line, dealer, and dealer URL. A missing line stops the reading
            ' of the fields after it that depend on it.
            Dim sFile As String = System.AppDomain.CurrentDomain.BaseDirectory & "IRCLicense.lic"
            Dim MachineName As String
            MachineName = ""
            Dim custName As String
            If File.Exists(sFile) Then
                Dim sr As StreamReader = File.OpenText(sFile)

                Dim strExpire As String
                Dim strID As String
                CurrentUser.Authorized = False
                If sr.Peek() <> -1 Then
                    MachineName = sr.ReadLine()
                    If sr.Peek() <> -1 Then
                        strExpire = sr.ReadLine()
                        strExpire = ModDB.Decrypt(strExpire, "<license-decrypt-key>")
                        ' LicenseExpires is set only when the decrypted text parses as a date.
                        ' Otherwise it keeps its previous value.
                        If IsDate(strExpire) Then
                            CurrentUser.LicenseExpires = Date.Parse(strExpire)
                        End If
                    End If
                    If sr.Peek() <> -1 Then
                        strID = ModDB.Decrypt(sr.ReadLine(), "<license-decrypt-key>")
                        If IsNumeric(strID) Then
                        End If


                    End If
                    If sr.Peek() <> -1 Then
                        custName = sr.ReadLine()
                        ' GetDataKey picks fields from the "|"-separated line by zero-based index.
                        ' For "A|B|C", the first name is A, the last name is B and the company is
                        ' C.
                        CurrentUser.Company = GetDataKey(custName, 2, "|")
                        CurrentUser.FirstName = GetDataKey(custName, 0, "|")
                        CurrentUser.LastName = GetDataKey(custName, 1, "|")
                    End If
                    If sr.Peek() <> -1 Then
                        custName = sr.ReadLine()
                        CurrentUser.Dealer = custName
                    End If
                    If sr.Peek() <> -1 Then
                        custName = sr.ReadLine()
                        CurrentUser.DealerURL = custName
                    End If
                End If
                ' Spaces are removed from the stored machine name before it is compared with the
                ' current machine name.
                MachineName = Replace(MachineName, " ", "")
                sr.Close()
                If ModDB.ValidateLicense(inMachineName, MachineName) Then
                    WriteLog("ValidateLicense- Succeeded", 1)
                    CurrentUser.Authorized = True
                    Return True
                Else
                    ' If the machine file does not match, the validator check is tried next. If
                    ' that also fails, the login dialog opens, and the result becomes whatever
                    ' CurrentUser.Authorized holds afterward.
                    If CheckQLMLicense(inMachineName) = False Then
                        CurrentUser.Authorized = False
                        Dim aForm As New frmUserLogin
                        aForm.ShowDialog()
                    Else
                        Return True
                    End If
                End If
            Else
                ' With no license file, the result is simply the validator check's result.
                If CheckQLMLicense(inMachineName) = False Then
                    CurrentUser.Authorized = False
                    Return False
                Else
                    Return True
                End If
            End If
            If CurrentUser.Authorized = True Then
                Return True
            Else
                Return False
            End If
        Catch Ex As Exception
            MsgBox("CheckLanmeRixLMS: " & Ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Uses the same line layout as IRCLicense.lic but keeps only the expiry, dealer and dealer
    ''' URL. It has no Try, so file errors propagate to the caller.
    ''' </summary>
    Private Function CheckTrialLicense(ByVal inMachineName As String) As Boolean
        Dim sFile As String = System.AppDomain.CurrentDomain.BaseDirectory & "TrialLicense.lic"
        Dim MachineName As String
        MachineName = ""
        Dim custName As String
        If File.Exists(sFile) Then
            Dim sr As StreamReader = File.OpenText(sFile)

            Dim strExpire As String
            Dim strID As String
            strExpire = ""
            strID = ""
            custName = ""
            If sr.Peek() <> -1 Then
                MachineName = sr.ReadLine()
                If sr.Peek() <> -1 Then
                    strExpire = sr.ReadLine()
                    strExpire = ModDB.Decrypt(strExpire, "<license-decrypt-key>")
                    If IsDate(strExpire) Then
                        CurrentUser.LicenseExpires = Date.Parse(strExpire)
                    End If
                End If
                If sr.Peek() <> -1 Then
                    strID = ModDB.Decrypt(sr.ReadLine(), "<license-decrypt-key>")
                    If IsNumeric(strID) Then
                    End If
                End If
                If sr.Peek() <> -1 Then
                    custName = sr.ReadLine()
                End If
                If sr.Peek() <> -1 Then
                    custName = sr.ReadLine()
                    CurrentUser.Dealer = custName
                End If
                If sr.Peek() <> -1 Then
                    custName = sr.ReadLine()
                    CurrentUser.DealerURL = custName
                End If
            End If
            MachineName = Replace(MachineName, " ", "")
            ' The comparison is strict, so an expiry date of today already counts as expired. If
            ' the expiry line is missing or not a date, the previous LicenseExpires value decides
            ' the result.
            If CurrentUser.LicenseExpires > Date.Today Then
                CurrentUser.Authorized = True
            Else
                CurrentUser.Authorized = False
            End If

        Else

            ' A missing trial file always leaves the user unauthorized.
            CurrentUser.Authorized = False

        End If
        Return CurrentUser.Authorized

    End Function
    ''' <summary>
    ''' Opens the login dialog modally and returns after the dialog closes.
    ''' </summary>
    Private Sub DisplayLicenseForm(ByVal computerID As String)
        Dim LicenseForm = New frmUserLogin()
        LicenseForm.ShowDialog()

    End Sub

    ''' <summary>
    ''' Reads the four parts of the executing assembly's version, major, minor, build and revision.
    ''' Each is converted implicitly from Integer to String.
    ''' </summary>
    Private Sub DisplayVersion()
        Dim MajorVersion As String
        Dim MinorVersion As String
        Dim BuildVersion As String
        Dim RevisionVersion As String
        MajorVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major
        MinorVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Minor
        BuildVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Build
        RevisionVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Revision

    End Sub

    ''' <summary>
    ''' Copies the loaded OCR, audit, PDF, mail, scanner and index settings into the option
    ''' controls, and trims the context menus of the three OCR and enhancement viewers. An exception
    ''' is logged at level 1 and skips every assignment after it.
    ''' </summary>
    Private Sub LoadAppSettingsUI()
        Try
            WriteLog("LoadAppSettingsUI", 4)
            ' The same nine menu items are removed from each of the three viewers, so their
            ' context menus match.
            GdViewerEnhanceBefore.RemoveItemMenu(1)
            GdViewerEnhanceBefore.RemoveItemMenu(6)
            GdViewerEnhanceBefore.RemoveItemMenu(7)
            GdViewerEnhanceBefore.RemoveItemMenu(8)
            GdViewerEnhanceBefore.RemoveItemMenu(16)
            GdViewerEnhanceBefore.RemoveItemMenu(17)
            GdViewerEnhanceBefore.RemoveItemMenu(32)
            GdViewerEnhanceBefore.RemoveItemMenu(40)
            GdViewerEnhanceBefore.RemoveItemMenu(41)

            GdViewerOCROriginal.RemoveItemMenu(1)
            GdViewerOCROriginal.RemoveItemMenu(6)
            GdViewerOCROriginal.RemoveItemMenu(7)
            GdViewerOCROriginal.RemoveItemMenu(8)
            GdViewerOCROriginal.RemoveItemMenu(16)
            GdViewerOCROriginal.RemoveItemMenu(17)
            GdViewerOCROriginal.RemoveItemMenu(32)
            GdViewerOCROriginal.RemoveItemMenu(40)
            GdViewerOCROriginal.RemoveItemMenu(41)

            GdViewerOCRImageProcessed.RemoveItemMenu(1)
            GdViewerOCRImageProcessed.RemoveItemMenu(6)
            GdViewerOCRImageProcessed.RemoveItemMenu(7)
            GdViewerOCRImageProcessed.RemoveItemMenu(8)
            GdViewerOCRImageProcessed.RemoveItemMenu(16)
            GdViewerOCRImageProcessed.RemoveItemMenu(17)
            GdViewerOCRImageProcessed.RemoveItemMenu(32)
            GdViewerOCRImageProcessed.RemoveItemMenu(40)
            GdViewerOCRImageProcessed.RemoveItemMenu(41)


            chkOCRInvert.Checked = OCRSettings.OCRInvertText
            chkOCRThickenCharacters.Checked = OCRSettings.OCRThickenCharacters
            chkOCRAdaptive.Checked = OCRSettings.OCRAdaptiveThreshold
            ' The zone thicken checkbox mirrors the same OCRThickenCharacters setting as the
            ' general thicken checkbox.
            chkOCRZoneThicken.Checked = OCRSettings.OCRThickenCharacters
            chkOCRZoneRemoveSpaces.Checked = DocTypeProps.enhanceProps.zoneRemoveSpaces

            chkOCRDespeckle.Checked = OCRSettings.OCRDespeckle
            chkOCRRemoveUnderlines.Checked = OCRSettings.OCRRemUnderlines
            chkOCRRemGarbage.Checked = OCRSettings.OCRRemGarbage
            chkOCRZoneRemoveLines.Checked = OCRSettings.OCRRemoveGridLines
            NumericDebugger.Value = IRSession.loggingLevel
            chkOCRAutoRotate.Checked = OCRSettings.OCRAutoRotate
            chkOCRisOthers.Checked = OCRSettings.OCRisOthers
            chkOCRisUpper.Checked = OCRSettings.OCRisUpper
            chkOCRisLower.Checked = OCRSettings.OCRisLower
            chkOCRisNumeric.Checked = OCRSettings.OCRisNumeric
            txtOCRSpecialCharacters.Text = OCRSettings.OCRSpecialChars

            ' Mode names are compared case-insensitively. "tesseract" and any unrecognized mode
            ' both select rbOCRUseGoogle.
            If OCRSettings.OCRMode.ToLower = "tesseract" Then
                rbOCRUseGoogle.Checked = True
            ElseIf OCRSettings.OCRMode.ToLower = "lanmerix" Then
                rbOCRUseLanmeRix.Checked = True
            ElseIf OCRSettings.OCRMode.ToLower = "dual" Then
                rbOCRHighestConfidence.Checked = True
            Else
                rbOCRUseGoogle.Checked = True
            End If

            If OCRSettings.OCRFast Then
                rbOCRFast.Checked = True
            Else
                rbOCRAccurate.Checked = True
            End If
            chkAuditInfractions.Checked = IRSession.AuditInfractions
            chkAuditDetails.Checked = IRSession.AuditDetails
            ' An audit database type other than access, sql or docsitc leaves all three option
            ' buttons as they were.
            If IRSession.AuditDBType.ToLower() = "access" Then
                optDBAccess.Checked = True
            ElseIf IRSession.AuditDBType.ToLower = "sql" Then
                optDBSQL.Checked = True
            ElseIf IRSession.AuditDBType.ToLower = "docsitc" Then
                optDBCloud.Checked = True
            End If

            cmbResolution.Text = IRSession.RenderDPI.ToString

            txtInBoxFolder.Text = IRSession.inBoxFolder
            chkPDFISMono.Checked = IRSession.PDFSaveIsMono


            ' Color takes priority over greyscale. Only the black-and-white case enables dynamic
            ' binarization, and this method never disables it.
            If IRSession.PDFColor = True Then
                radioPDFColor.Checked = True
            ElseIf IRSession.PDFGreyscale = True Then
                radioPDFGrey.Checked = True
            Else
                radioPDFBW.Checked = True
                chkPerformDynamicBinarization.Enabled = True
            End If

            txtEmailServer.Text = IRSession.mailServer
            txtEmailUser.Text = IRSession.MailUser
            txtEmailPassword.Text = IRSession.MailPWD
            txtPort.Text = IRSession.mailPort
            chkMailEnableSSL.Checked = IRSession.MailEnableSSL
            radioOutlook.Checked = IRSession.mailOutlook
            radioOthers.Checked = Not IRSession.mailOutlook
            chkMineForBarcodes.Checked = MiningProps.BarcodeMining
            txtAuditSQLServer.Text = IRSession.AuditSQLServer
            txtAuditSQLDBName.Text = IRSession.AuditSQLDBName
            txtAuditSQLLogin.Text = IRSession.AuditUserName
            txtAuditSQLPassword.Text = IRSession.AuditUserPWD
            'Scanning
            chkDuplex.Checked = ScannerProps.Duplex
            ' Without this guard an empty scanner list would throw on SelectedIndex. A TwainSource
            ' past the end is not applied.
            If cmbScanners.Items.Count > 0 AndAlso ScannerProps.TwainSource < cmbScanners.Items.Count Then
                cmbScanners.SelectedIndex = ScannerProps.TwainSource
            End If

            ' Maps the scan DPI to a list position: 200 to 0, 300 to 1, 400 to 2 and 600 to 3. Any
            ' other value, such as 250, falls back to position 0.
            If ScannerProps.ScanResolution = 200 Then
                cmbScanResolution.SelectedIndex = 0
            ElseIf ScannerProps.ScanResolution = 300 Then
                cmbScanResolution.SelectedIndex = 1
            ElseIf ScannerProps.ScanResolution = 400 Then
                cmbScanResolution.SelectedIndex = 2
            ElseIf ScannerProps.ScanResolution = 600 Then
                cmbScanResolution.SelectedIndex = 3
            Else
                cmbScanResolution.SelectedIndex = 0
            End If

            ' Mode is compared case-insensitively. Any value other than "bw" or "color" selects
            ' greyscale.
            If ScannerProps.Mode.ToLower = "bw" Then
                rButtonBW.Checked = True
            ElseIf ScannerProps.Mode.ToLower = "color" Then
                rButtonColor.Checked = True
            Else
                rButtonGreyscale.Checked = True
            End If
            'Index
            chkIndexSavetoDB.Checked = IndexProps.SavetoDB
            ' An index database type other than access, sql or ditc leaves the three index options
            ' unchanged.
            Select Case IndexProps.IndexDBType.ToLower()
                Case "access"
                    rbIndexAccess.Checked = True
                Case "sql"
                    rbIndexSQL.Checked = True
                Case "ditc"
                    rbIndexDITC.Checked = True
            End Select
            txtIndexAccessDB.Text = IndexProps.IndexDBName
            txtTargetSQLDBName.Text = IndexProps.indexSQLDBName
            txtTargetSQLServer.Text = IndexProps.indexSQLServer
            txtTargetSQLLogin.Text = IndexProps.indexSQLLoginName
            txtTargetSQLPassword.Text = IndexProps.indexSQLPassword
            txtTargetTableName.Text = IndexProps.indexTableName

        Catch ex As Exception
            WriteLog("LoadAppSettingsUI: " & ex.Message, 1)
        End Try
    End Sub
End Class
