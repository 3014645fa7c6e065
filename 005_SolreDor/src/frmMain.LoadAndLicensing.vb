' Runs the main form's startup in a fixed order: it sizes the mining field arrays, resets the temp
' folders, builds the OCR objects, sets up menus and settings, then checks the license and uses
' the result to decide which alerts, menus, edition labels and configuration lists appear.
' CheckQLMLicense copies the validator's feature bits and evaluation data into IRSession. The load
' reads those flags straight afterwards, and SetupUserAccessRights is called after the check, so
' the check has to come before them. The resize handler keeps the folder text boxes and browse
' buttons aligned to the naming panel's width. The remaining helpers read license text files line
' by line into CurrentUser and IRSession fields.
Imports System.IO
Imports DevComponents
Imports DevComponents.DotNetBar

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The load and license code test this value for "debug" (force logging level 1 and trace the
    ''' check) and "batch" (skip the start layout choice); with the value shown neither test
    ''' matches.
    ''' </summary>
    Private Const strBrand As String = "IRamp"
#Disable Warning BC42309 ' XML comment block is not well-formed

#Enable Warning BC42309 ' XML comment block is not well-formed

#Region "Form and Object Load"

    ''' <summary>
    ''' Everything runs inside one Try, so an exception at any step skips every later step,
    ''' including the license check and access setup, and only shows a toast.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim sMachineName As String = Environment.MachineName

            ' ReDim with an upper bound of 10 gives 11 fields, indexes 0 to 10; the loop needs
            ' MiningPropsArray to already hold at least 25 entries, indexes 0 to 24.
            ReDim MiningProps.Fields(10)
            For loopCount = 0 To 24
                ReDim MiningPropsArray(loopCount).Fields(10)
            Next
            ' Starts unauthorized so that a failure before the license check leaves the session
            ' locked down.
            IRSession.Authorized = False
            Me.AllowDrop = True 'need to drop files on the Start Screen Mode of Imageramp.
            Dim sCurrentEmail As String = GetINISetting(DefaultiniFile, "General", "CurrentEmail")
            ' A blank INI value leaves any existing email untouched instead of clearing it.
            If sCurrentEmail <> "" Then
                CurrentUser.EmailAddress = sCurrentEmail
            End If
            If SettingDatabaseFile = "" Then
                ' App_Path() is joined directly to the file name, so it must already end with a
                ' path separator.
                SettingDatabaseFile = App_Path() & "ImageRamp.mdb"
            End If

            RepositionZoneUI()
            ' Temp folders are reset before the project is cleared and before any OCR or thread
            ' work can write to them.
            ClearTempFiles()
            If strBrand.ToLower.Contains("debug") Then
                IRSession.loggingLevel = 1
            End If

            CLearProject()

            _gdPictureOcr = New GdPicture14.GdPictureOCR
            ' The OCR engine is created first because the document object is built from it and the
            ' imaging object.
            _document = New Ocr.Document(_gdPictureImaging, _gdPictureOcr)
            'Test locations of Main Windoes Components that have stacking problems
            exPanelTraining.Top = ExPanelNotifications.Top + 10 + ExPanelNotifications.Height

            DisplayVersion()

            CollapseSplitterToMenus()
            HideMenuPanel()
            SetBrandIdentity()
            HideMenuPanel()
            ' Ensures the project folder exists before settings, profiles and database loads that
            ' may write into it.
            If Not Directory.Exists(ProjectFolder) Then
                Directory.CreateDirectory(ProjectFolder)
            End If

            IRSession.FileIndexing = True 'Default Value Based on our business model for capturing Meta Data.

            SetupViewerMenus()
            ' App settings load before profile settings, and the tracing line is written after
            ' both, so it reports the level the settings chose.
            LoadAppSettings(DefaultiniFile)
            LoadProfileSettings()

            WriteLog("Tracing Level=" + IRSession.loggingLevel.ToString, 1)
            ' The audit type check ignores case: any type starting with "sql" logs the server
            ' database name and user, and anything else logs the access connection string.
            If IRSession.AuditDBType.ToLower.StartsWith("sql") Then
                WriteLog("MainLoad: Auditing to " + IRSession.AuditDBType + "Database=" + IRSession.AuditSQLDBName + ";User ID=" + IRSession.AuditUserName, 3)
            Else
                WriteLog("MainLoad: Auditing to " + IRSession.AuditDBType + "DB: " + strAuditAccessConn, 3)
            End If

            reloadCurrentDBDocTypes()
            DBLoadWorkFlowstoComboBox(cmbPrivacyWorkflow)
            DBLoadWorkFlowstoComboBox(cmbWorkflows)
            dbFillLVwithCloudStorage(lvCloudStorage, indexConnString)

            IRServices.InitTessOCR()
            GDcurrentPDF.RemoveBookmarks()
            Me.treeGXResults.Zoom = treeGXResults.Zoom * 0.8


            'Control Access to Options From Within this routine
            CurrentUser.Authorized = False
            CurrentUser.isRegistered = False
            ' A failed check shows the login dialog modally; only Cancel forces the expired,
            ' non-perpetual, no-indexing state, while any other result keeps the flags
            ' CheckQLMLicense set.
            If Not CheckQLMLicense(sMachineName) Then
                Dim fUserLogin As New frmUserLogin
                fUserLogin.ShowDialog()
                If fUserLogin.DialogResult = Windows.Forms.DialogResult.Cancel Then
                    IRSession.Authorized = False
                    IRSession.isPerpetual = False
                    IRSession.EvaluationExpired = True
                    IRSession.DBIndexing = False
                End If
            End If
            ' Freemium is tested first, so a session flagged as both freemium and evaluation only
            ' gets the restricted-use alert.
            If IRSession.isFreemium Then
                DotNetBar.Controls.DesktopAlert.Show("This is a Restriced use License of ImageRamp.",
                    ChrW(&HF005).ToString(),
                                 DevComponents.DotNetBar.eSymbolSet.Awesome, Color.Empty, DevComponents.DotNetBar.Controls.eDesktopAlertColor.Gold, DevComponents.DotNetBar.Controls.eAlertPosition.BottomRight, 10, _RunningAlertId, AddressOf AlertClicked)

            ElseIf IRSession.isEvaluation Then
                Dim Warn As String = "This is a Subscription license for ImageRamp Batch, Indexer and Composer. "
                ' A negative count reports expiry; zero still counts as active, so 0 gives "will
                ' expire in 0 days" and -1 gives "has expired".
                If IRSession.EvaluationRemainingDays < 0 Then
                    Warn &= " This License has expired."
                Else
                    Warn &= " This License will expire in " & IRSession.EvaluationRemainingDays & " days."
                End If
                DotNetBar.Controls.DesktopAlert.Show(Warn,
                                                 ChrW(&HF005).ToString(),
                    DevComponents.DotNetBar.eSymbolSet.Awesome, Color.Empty, DevComponents.DotNetBar.Controls.eDesktopAlertColor.Gold, DevComponents.DotNetBar.Controls.eAlertPosition.BottomRight, 10, _RunningAlertId, AddressOf AlertClicked)
            End If
            SetupStartupParams()
            SetupUserAccessRights()
            ' In VB And binds tighter than Or, so this is (FeatureSet And 1) Or (FeatureSet And
            ' 4): FeatureSet 5 gives 5 and loads privacy types, while FeatureSet 2 gives 0 and
            ' skips them.
            If (IRSession.FeatureSet And 1 Or IRSession.FeatureSet And 4) <> 0 Then
                dbGetPrivacyTypes(cmbWorkflows)
            End If

            InfoClick()
            ' For non-batch brands, freemium only changes the title; otherwise featureSet1 bit 16
            ' or 32 collapses the menu panel (for example 48), and any other value starts the
            ' watch and opens the Process tab.
            If Not strBrand.ToLower.Contains("batch") Then
                If IRSession.isFreemium Then
                    Me.Text = "ImageRamp Batch - Restriced use Free Version"
                ElseIf (IRSession.featureSet1 And 32 Or IRSession.featureSet1 And 16) <> 0 Then
                    CollapseMenuPanel()
                Else
                    LoadWatch()
                    scHome.SplitterDistance = 25

                    RibbonControlMain.SelectedRibbonTabItem = RibbonTabProcess
                End If
            End If

            If IRSession.ProEdition Then 'Default for OEM is Pro Edition as shipped
                lblAboutEdition2.Text = "  Pro Edition"
            End If
            ' Enterprise is checked after Pro, so a license with both bits set ends labelled
            ' Enterprise Edition.
            If IRSession.EntEdition Then
                lblAboutEdition2.Text = "Enterprise Edition"
            End If
            If IRSession.Authorized Then
                lblConfigurations.Show()
                cmbConfigurations.Show()
                cmbConfigurations.Items.Clear()
                ' The "*.mdb*" pattern lists every database-like file in the app folder, and the
                ' case-insensitive test then drops the audit and privacy databases, so only
                ' configuration databases are offered.
                Dim collection As String() = Directory.GetFiles(App_Path(), "*.mdb*")
                For Each MDBFile As String In collection
                    If Not MDBFile.ToLower.Contains("imagerampaudits") And Not MDBFile.ToLower.Contains("imagerampprivacy") Then
                        cmbConfigurations.Items.Add(IO.Path.GetFileName(MDBFile))
                    End If
                Next
                If IRSession.isEvaluation Then
                    lblAboutEdition2.Text &= " (Subscription)"
                End If
            Else
                ' Unauthorized sessions get the trial suffix and cannot switch configuration
                ' databases, since the selector is hidden.
                lblAboutEdition2.Text &= " (Restricted Trial)"
                lblConfigurations.Hide()
                cmbConfigurations.Hide()
            End If

            If RunningAsService Then
                LoadWatch()
            End If
            RepositionTopMenu()
        Catch ex As Exception
            ' Resets the cursor first so a failure in a busy step does not leave a wait cursor,
            ' then shows a 3000 ms toast.
            Me.Cursor = Cursors.Default
            ToastNotification.Show(Me, "Exception warning: " + ex.Message, My.Resources._513_light_bulb, 3000, eToastGlowColor.Blue, eToastPosition.MiddleCenter)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Leaves an empty temp folder holding the four ThreadN subfolders, either by creating it fresh
    ''' or by deleting the old tree and rebuilding it.
    ''' </summary>
    Private Sub ClearTempFiles()
        WriteLog("ClearTempFiles", 4)
        Try
            If (Not Directory.Exists(Temp_Path())) Then
                Directory.CreateDirectory(Temp_Path())
                ' These checks run inside a folder that was just created, so each subfolder is
                ' made.
                If (Not Directory.Exists(Temp_Path() & "\Thread1")) Then
                    Directory.CreateDirectory(Temp_Path() & "\Thread1")
                End If
                If (Not Directory.Exists(Temp_Path() & "\Thread2")) Then
                    Directory.CreateDirectory(Temp_Path() & "\Thread2")
                End If
                If (Not Directory.Exists(Temp_Path() & "\Thread3")) Then
                    Directory.CreateDirectory(Temp_Path() & "\Thread3")
                End If
                If (Not Directory.Exists(Temp_Path() & "\Thread4")) Then
                    Directory.CreateDirectory(Temp_Path() & "\Thread4")
                End If
            Else
                ' If the delete fails, for example on a locked file, it is logged and the folder
                ' may be left partly cleared; the Thread folders are still made below.
                Try
                    Directory.Delete(Temp_Path(), True)
                Catch ex As Exception
                    WriteLog("Could Not clear the temp folder " + ex.Message, 1)
                End Try
                ' CreateDirectory does nothing when the folder still exists, so this step and the
                ' subfolder checks also work after a failed delete.
                Directory.CreateDirectory(Temp_Path())
                If (Not Directory.Exists(Temp_Path() & "\Thread1")) Then
                    Directory.CreateDirectory(Temp_Path() & "\Thread1")
                End If
                If (Not Directory.Exists(Temp_Path() & "\Thread2")) Then
                    Directory.CreateDirectory(Temp_Path() & "\Thread2")
                End If
                If (Not Directory.Exists(Temp_Path() & "\Thread3")) Then
                    Directory.CreateDirectory(Temp_Path() & "\Thread3")
                End If
                If (Not Directory.Exists(Temp_Path() & "\Thread4")) Then
                    Directory.CreateDirectory(Temp_Path() & "\Thread4")
                End If

            End If
        Catch ex As Exception
            ' Any failure while creating folders is logged at level 1 and not rethrown, so startup
            ' goes on with whatever folders were made.
            WriteLog("Could Not clear the temp folder " + ex.Message, 1)
        End Try
    End Sub

    Private Sub frmMain_Closed(sender As Object, e As EventArgs) Handles Me.Closed
    End Sub

    ''' <summary>
    ''' Sizes are derived from the naming panel's width; with a width of 1000 the group box is 980,
    ''' uncloud text boxes are 700, and both cloud check boxes sit at 830.
    ''' </summary>
    Private Sub Form1_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        RepositionTopMenu()
        ' Pins the main split container at 150 on every resize, because the top menu and toolbar
        ' sit above it.
        scMain.Top = 150 'this is because the changes latewr in the program woth the topmenu and toolbar

        Dim nWidth As Integer = exPanelNaming.Width
        gboxFolder.Width = nWidth - 20
        If chkSourceCloud.Checked Then
            ' A checked cloud option gives a fixed 300 width, whatever the panel width.
            txtDocTypeSourceFolder.Width = 300
        Else
            txtDocTypeSourceFolder.Width = nWidth - 300
        End If
        If chkDestCloud.Checked Then
            txtDocTypeDestFolder.Width = 300
        Else
            txtDocTypeDestFolder.Width = nWidth - 300
        End If
        ' All three browse buttons share one left edge, taken from the panel width minus itemCount
        ' and the button width.
        btnBrowseSourceFolder.Left = nWidth - itemCount - btnBrowseSourceFolder.Width
        btnBrowseFolder.Left = btnBrowseSourceFolder.Left
        btnBrowseBackups.Left = btnBrowseSourceFolder.Left
        chkSourceCloud.Left = nWidth - (3 * 50) - 20
        chkDestCloud.Left = nWidth - (3 * 50) - 20
        ' Copies the source box width, so it has to follow the source width assignment above.
        txtBackupFolder.Width = txtDocTypeSourceFolder.Width

    End Sub

    ''' <summary>
    ''' Returns IRSession.Authorized after filling the session from the validator; if the validator
    ''' cannot be built, the error is only logged, and a failing use of license below falls to the
    ''' outer catch, which shows a message box and returns False.
    ''' </summary>
    Private Function CheckQLMLicense(ByVal inMachine As String) As Boolean
        Dim bLicensed As Boolean
        Dim strLicenseFile As String = ""
        Dim strSerialNumber As String = String.Empty

        Try
            If strBrand.ToLower.Contains("debug") Then
                WriteLog("CheckQLMLicense", 1)
            End If
            Try
                license = New QLM.LicenseValidator
            Catch ex As Exception
                WriteLog("CheckQLMLicense: " + ex.Message, 1)
            End Try
            Dim bActiveUntilExpiredDate As Boolean
            ' The validator checks the license for this machine and fills the active-until-expiry
            ' flag and the license file path through its arguments.
            If license.ValidateLicenseAtStartup(Environment.MachineName, bActiveUntilExpiredDate, strLicenseFile) Then
                IRSession.FeatureSet = license.FeatureSet
                IRSession.featureSet1 = license.FeatureSet1
                IRSession.ActivationKey = license.ActivationKey
                IRSession.isEvaluation = license.IsEvaluation
                IRSession.EvaluationRemainingDays = license.EvaluationRemainingDays
                IRSession.isPerpetual = Not IRSession.isEvaluation
                IRSession.isFreemium = False
                ' Each FeatureSet bit turns on one option: 1 Pro, 2 Enterprise, 4 DB indexing, 8
                ' form manager, 16 cloud, 32 view only; for example 21 (binary 10101) gives Pro,
                ' indexing and cloud.
                IRSession.DBIndexing = (IRSession.FeatureSet And 4) <> 0
                IRSession.FormManager = (IRSession.FeatureSet And 8) <> 0
                IRSession.DBViewOnly = (IRSession.FeatureSet And 32) <> 0
                IRSession.ProEdition = (IRSession.FeatureSet And 1) <> 0
                IRSession.EntEdition = (IRSession.FeatureSet And 2) <> 0
                IRSession.CloudServices = (IRSession.FeatureSet And 16) <> 0
                'changed at 9.7.100 to enable  license managemnt.
                If bActiveUntilExpiredDate Then
                    'CHANGED 8.40
                    DotNetBar.Controls.DesktopAlert.Show("Your license is active but requires server activation.",
                        ChrW(&HF005).ToString(),
                                     DevComponents.DotNetBar.eSymbolSet.Awesome, Color.Empty,
                                     DevComponents.DotNetBar.Controls.eDesktopAlertColor.Gold,
                                     DevComponents.DotNetBar.Controls.eAlertPosition.BottomRight, 7, _RunningAlertId, AddressOf AlertClicked)
                End If
                ' Base 2 conversion padded to at least eight digits, so 5 logs as 00000101, and
                ' values above 255 log with more digits.
                Dim featureSetAsHex As String = Convert.ToString(license.FeatureSet, 2).PadLeft(8, "0"c)
                WriteLog("License Validated with FeatureSet: " + featureSetAsHex.ToString, 1)
                ' An expired evaluation is never authorized; a live evaluation is authorized as a
                ' subscription; anything else is authorized and perpetual.
                If license.EvaluationExpired Then
                    IRSession.Authorized = False
                ElseIf IRSession.isEvaluation Then
                    IRSession.Authorized = True
                    tileLicensing.Text = "Subscription License"

                Else
                    IRSession.Authorized = True
                    IRSession.isPerpetual = True
                End If
                ' Runs for any license with days left, so 12 remaining days replaces the tile text
                ' with "Subscription Expires in 12 days".
                If license.EvaluationRemainingDays > 0 Then
                    tileLicensing.Text = "Subscription Expires in " & license.EvaluationRemainingDays.ToString & " days"
                End If
            Else
                ' Even on failure the license data is copied, so the load can still show the
                ' evaluation alert with its remaining days; isFreemium is not changed here.
                IRSession.Authorized = False
                IRSession.FeatureSet = license.FeatureSet
                IRSession.featureSet1 = license.FeatureSet1
                IRSession.ActivationKey = license.ActivationKey
                IRSession.isEvaluation = license.IsEvaluation
                IRSession.EvaluationRemainingDays = license.EvaluationRemainingDays
                IRSession.isPerpetual = Not IRSession.isEvaluation
            End If
            ' Keeps the user's flag equal to the session flag, so both read the same result.
            CurrentUser.Authorized = IRSession.Authorized
            Return IRSession.Authorized
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads up to four lines in order and stops at the first missing one, so a short file leaves
    ''' the later fields unchanged; it returns True whenever the file exists and reads without
    ''' error.
    ''' </summary>
    Private Function getLicenseData() As Boolean
        Try
            If File.Exists(App_Path() & "LicenseFile.lic") Then
                Dim objReader As StreamReader = File.OpenText(App_Path() & "LicenseFile.lic")
                If objReader.Peek <> -1 Then
                    CurrentUser.Company = objReader.ReadLine
                End If
                If objReader.Peek <> -1 Then
                    CurrentUser.Company = objReader.ReadLine
                End If
                If objReader.Peek <> -1 Then
                    CurrentUser.Dealer = objReader.ReadLine
                End If
                If objReader.Peek <> -1 Then
                    CurrentUser.DealerURL = objReader.ReadLine
                End If
                objReader.Close()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            WriteLog("CreateLicenseFile: " + ex.Message, 1)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Uses only the first line, as the activation key; an empty file returns False, and a missing
    ''' file throws into the catch, which logs it and returns False.
    ''' </summary>
    Private Function LoadLicenseFile(ByVal InFile As String) As Boolean

        Try
            Dim objReader As StreamReader = File.OpenText(InFile)
            If objReader.Peek <> -1 Then
                'line 1 holds the activation key.
                IRSession.ActivationKey = objReader.ReadLine
                objReader.Close()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            WriteLog("CreateLicenseFile: " + ex.Message, 1)
            Return False
        End Try

    End Function
    <Obsolete>
    Private Function CheckLanmeRixLMS(ByVal inMachineName As String) As Boolean
        Dim inLicenseFile As String

        ' The license file must sit in the app's base directory under this exact name.
        inLicenseFile = AppDomain.CurrentDomain.BaseDirectory & "IRCLicense.lic"
        Try
            Dim LicenseKey As String = ""
            If File.Exists(inLicenseFile) Then 'trial license file exists
                Dim objReader As StreamReader = File.OpenText(inLicenseFile)
                Dim licenseExpirationDate As String = ""
                Dim licenseUsers As String = ""
                CurrentUser.Authorized = False
                If objReader.Peek <> -1 Then
                    'line 1 holds the activation key.
                    LicenseKey = objReader.ReadLine
                    If objReader.Peek <> -1 Then
                        'line two holds the expiration date
                        licenseExpirationDate = objReader.ReadLine
                        ' The date is stored only if the decrypted text parses as a date;
                        ' otherwise LicenseExpires keeps its earlier value.
                        licenseExpirationDate = Decrypt(licenseExpirationDate, "LICENSE_KEY_PLACEHOLDER")
                        If IsDate(licenseExpirationDate) Then
                            CurrentUser.LicenseExpires = Date.Parse(licenseExpirationDate)
                        End If
                    End If
                    If objReader.Peek <> -1 Then
                        'line three holds the number of licensed users
                        licenseUsers = Decrypt(objReader.ReadLine, "LICENSE_KEY_PLACEHOLDER")
                    End If
                    If objReader.Peek <> -1 Then
                        Dim unlockCode As String = objReader.ReadLine
                        ' The unlock line is pipe-separated as first name, last name, company, so
                        ' "A|B|C" sets company C, first name A and last name B.
                        CurrentUser.Company = GetDataKey(unlockCode, 2, "|")
                        CurrentUser.FirstName = GetDataKey(unlockCode, 0, "|")
                        CurrentUser.LastName = GetDataKey(unlockCode, 1, "|")
                    End If
                    If objReader.Peek <> -1 Then
                        Dim unlockCode As String = objReader.ReadLine
                        CurrentUser.Dealer = unlockCode

                    End If
                    If objReader.Peek <> -1 Then
                        Dim unlockCode As String = objReader.ReadLine
                        CurrentUser.DealerURL = unlockCode
                    End If
                End If
                ' Spaces are stripped from the key so that a key typed with spaces still
                ' validates.
                LicenseKey = Replace(LicenseKey, " ", "")
                objReader.Close()
                ' The file's key is tried first, and CheckQLMLicense is only the fallback; if both
                ' fail, the login dialog is shown.
                If ValidateLicense(inMachineName, LicenseKey) Then
                    WriteLog("ValidateLicense- Succeeded", 1)
                    CurrentUser.Authorized = True
                    Return True
                Else
                    If Not CheckQLMLicense(inMachineName) Then
                        CurrentUser.Authorized = False
                        Dim fUserLogin As New frmUserLogin
                        fUserLogin.ShowDialog()
                    Else
                        Return True
                    End If
                End If
            Else 'no license file exists for the user
                If Not CheckQLMLicense(inMachineName) Then
                    CurrentUser.Authorized = False
                    Return False
                End If
                Return True
            End If
            'No Rules Pass means not authorized
            If CurrentUser.Authorized Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            MsgBox("CheckLanmeRixLMS: " + ex.Message)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Uses the same line layout as the licensing file above, but authorization depends only on the
    ''' decrypted expiry date; this method has no Try, so read or decrypt errors go to the caller.
    ''' </summary>
    Private Function CheckTrialLicense(ByVal inMachineName As String) As Boolean
        Dim inLicenseFile As String

        inLicenseFile = AppDomain.CurrentDomain.BaseDirectory & "TrialLicense.lic"
        Dim LicenseKey As String = ""
        If File.Exists(inLicenseFile) Then 'trial license file exists
            Dim objReader As StreamReader = File.OpenText(inLicenseFile)
            Dim licenseExpirationDate As String = ""
            Dim dealerCode As String = ""
            If objReader.Peek <> -1 Then
                'line 1 holds the activation key.
                LicenseKey = objReader.ReadLine
                If objReader.Peek <> -1 Then
                    'line two holds the expiration date
                    licenseExpirationDate = objReader.ReadLine
                    licenseExpirationDate = Decrypt(licenseExpirationDate, "LICENSE_KEY_PLACEHOLDER")
                    If IsDate(licenseExpirationDate) Then
                        CurrentUser.LicenseExpires = Date.Parse(licenseExpirationDate)
                    End If
                End If
                If objReader.Peek <> -1 Then
                    'line three holds the number of licensed users
                    Dim licensedUsers As String = Decrypt(objReader.ReadLine, "LICENSE_KEY_PLACEHOLDER")
                End If
                If objReader.Peek <> -1 Then
                    dealerCode = objReader.ReadLine
                End If
                If objReader.Peek <> -1 Then
                    dealerCode = objReader.ReadLine
                    CurrentUser.Dealer = dealerCode
                End If
                If objReader.Peek <> -1 Then
                    dealerCode = objReader.ReadLine
                    CurrentUser.DealerURL = dealerCode
                End If
            End If
            LicenseKey = Replace(LicenseKey, " ", "")
            objReader.Close()
            ' The comparison is strict, so a license expiring today is rejected; if no valid date
            ' was read, the earlier LicenseExpires value decides.
            If CurrentUser.LicenseExpires > Date.Today Then
                CurrentUser.Authorized = True
            Else
                CurrentUser.Authorized = False
            End If
        Else 'trial license does not exist, display license entry form
            CurrentUser.Authorized = False
        End If
        Return CurrentUser.Authorized
    End Function

    ''' <summary>
    ''' Shows the login form modally and ignores how it was closed.
    ''' </summary>
    Private Sub DisplayLicenseForm(ByVal computerID As String)
        Dim fLicenseEntry As New frmUserLogin

        fLicenseEntry.ShowDialog()
    End Sub

    Private Sub DisplayVersion()

        ' Reads the executing assembly's version numbers as strings, one part per line.
        Dim maj As String = CStr(System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Major)
        Dim min As String = CStr(System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Minor)
        Dim bld As String = CStr(System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Build)
        Dim rev As String = CStr(System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Revision)
    End Sub

End Class
