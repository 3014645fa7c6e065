' Starts the main form and decides how much of the application the user may use. Form1_Load loads
' settings and data, builds the OCR objects and lays out the UI. It then calls CheckQLMLicense,
' which asks the QLM validator about this machine and copies its feature bits into IRSession
' flags. The load code reads those flags to pick alerts, the edition label and visible controls,
' so the license check must run before those steps. The file-based readers parse line-ordered
' license files into CurrentUser, and the resize handler lays out the folder controls from one
' panel's width.
Imports System.IO
Imports nsoftware.CloudStorage
Imports GdPicture14
Imports System.Security.Cryptography
Imports DevComponents.Tree
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports System.Drawing.Imaging
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO
Imports VB6 = Microsoft.VisualBasic.Compatibility
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Form1_Load and CheckQLMLicense lowercase this and test it for the substrings "debug" and
    ''' "batch" to switch logging and the startup layout.
    ''' </summary>
    Const strBrand As String = "IRamp"
    ''' <summary>
    ''' Created in CheckQLMLicense and kept on the form, so its feature bits and evaluation data
    ''' remain readable after startup.
    ''' </summary>
    Protected license As QLM.LicenseValidator
    ''' <summary>
    ''' The OCR engine and the document that wraps it are created once in Form1_Load, after the
    ''' project is cleared.
    ''' </summary>
    Private _gdPictureOcr As GdPictureOCR
    Private _document As Ocr.Document
    ''' <summary>
    ''' Used by Form1_Resize as the right-hand margin in pixels for the browse buttons.
    ''' </summary>
    Private Const itemCount As Integer = 30

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim inMachine As String = System.Environment.MachineName
            ' ReDim to 10 gives indexes 0 through 10, so each mining record holds 11 fields; the
            ' loop assumes MiningPropsArray already has at least 25 entries (document types 0 to
            ' 24).
            ReDim MiningProps.Fields(10)
            For intDocTypes As Integer = 0 To 24
                ReDim MiningPropsArray(intDocTypes).Fields(10)
            Next 'CREATE MINING FIELD ARRAY WITH MAX DOCUMENT TYPES
            IRSession.Authorized = False
            Me.AllowDrop = True

            WriteLog("Running as service DebugLevel " & IRSession.loggingLevel.ToString, LogLevel.Info)
            RunningAsService = True
            ' An empty INI value keeps whatever address CurrentUser already holds.
            Dim strLastLoadedEmail As String = GetINISetting(DefaultiniFile, "General", "CurrentEmail")
            If strLastLoadedEmail <> "" Then CurrentUser.EmailAddress = strLastLoadedEmail
            If SettingDatabaseFile = "" Then
                SettingDatabaseFile = App_Path() & "ImageRamp.mdb"
            End If

            RepositionZoneUI()
            ClearTempFiles()

            If strBrand.ToLower.Contains("debug") = True Then IRSession.loggingLevel = LogLevel.Debug
            CLearProject()
            ' The OCR engine must exist before the document is built, because the document takes
            ' both the shared imaging object and this engine.
            _gdPictureOcr = New GdPictureOCR()
            _document = New Ocr.Document(_gdPictureImaging, _gdPictureOcr)

            ' Places the training panel 10 pixels below the bottom edge of the notifications
            ' panel.
            exPanelTraining.Top = ExPanelNotifications.Top + 10 + ExPanelNotifications.Height

            DisplayVersion()

            CollapseSplitterToMenus()
            HideMenuPanel()
            SetBrandIdentity()
            HideMenuPanel()
            If Not Directory.Exists(ProjectFolder) Then
                Directory.CreateDirectory(ProjectFolder)
            End If

            IRSession.FileIndexing = True
            SetupViewerMenus()

            ' App and profile settings load here, before the audit settings are logged and the
            ' database-backed lists below are filled.
            LoadAppSettings(DefaultiniFile)
            LoadProfileSettings()
            WriteLog("Tracing Level=" & IRSession.loggingLevel.ToString, LogLevel.Debug)
            If IRSession.AuditDBType.ToLower.StartsWith("sql") Then
                WriteLog("MainLoad: Auditing to " & IRSession.AuditDBType & "Database=" & IRSession.AuditSQLDBName & ";User ID=" & IRSession.AuditUserName, LogLevel.Warn)
            Else
                WriteLog("MainLoad: Auditing to " & IRSession.AuditDBType & "DB: " & strAuditAccessConn, LogLevel.Warn)
            End If
            reloadCurrentDBDocTypes()
            DBLoadWorkFlowstoComboBox(cmbPrivacyWorkflow)
            DBLoadWorkFlowstoComboBox(cmbWorkflows)
            dbFillLVwithCloudStorage(lvCloudStorage, indexConnString)
            IRServices.InitTessOCR()
            GDcurrentPDF.RemoveBookmarks()
            ' Multiplies the current zoom by 0.8, so a zoom of 1.0 becomes 0.8.
            treeGXResults.Zoom = treeGXResults.Zoom * 0.8
            ' Both user flags are reset so that only the license check below can grant access;
            ' CheckQLMLicense copies its result into CurrentUser.Authorized.
            CurrentUser.Authorized = False
            CurrentUser.isRegistered = False

            Dim strMessage As String
            ' A failed check opens the login dialog. Only Cancel forces the restricted state (not
            ' authorized, not perpetual, evaluation expired, no DB indexing); any other result
            ' keeps the flags the check set.
            If CheckQLMLicense(inMachine) = False Then
                Dim myUserForm As New frmUserLogin
                myUserForm.ShowDialog()
                If myUserForm.DialogResult = System.Windows.Forms.DialogResult.Cancel Then
                    IRSession.Authorized = False
                    IRSession.isPerpetual = False
                    IRSession.EvaluationExpired = True
                    IRSession.DBIndexing = False
                    strMessage = "This is a restricted version of ImageRamp Batch with limited functionality."
                End If
            End If
            Dim strAlert As String
            Dim alert As String
            ' CheckQLMLicense sets isFreemium to False only on a valid license, so this branch
            ' depends on the value held before the check when validation fails.
            If IRSession.isFreemium Then
                strAlert = "This is a Restriced use License of ImageRamp."
                DevComponents.DotNetBar.Controls.DesktopAlert.Show(strAlert, ChrW(&HF005).ToString(), eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.Blue, eAlertPosition.BottomCenter, 10, _RunningAlertId, AddressOf AlertClicked)
            Else
                If IRSession.isEvaluation Then
                    alert = "This is a Demo license for ImageRamp Batch, Indexer and Composer. "
                    ' A negative remaining count gives the expired wording. Otherwise the count is
                    ' inserted, for example 12 gives "...will expire in 12 days."; 0 gives "expire
                    ' in 0 days".
                    If IRSession.EvaluationRemainingDays < 0 Then
                        alert = alert + " This License has expired."
                    Else
                        alert = alert & " This License will expire in " & IRSession.EvaluationRemainingDays & " days."
                    End If
                    DevComponents.DotNetBar.Controls.DesktopAlert.Show(alert, ChrW(&HF005).ToString(), eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.Blue, eAlertPosition.BottomCenter, 10, _RunningAlertId, AddressOf AlertClicked)
                End If
            End If

            SetupStartupParams()
            SetupUserAccessRights()
            ' The bit tests combine as integers and any nonzero result counts as True. FeatureSet
            ' 4 gives 0 Or 4 = 4, so privacy types load for the Pro bit (1) or the DB indexing bit
            ' (4).
            If (IRSession.FeatureSet And 1) Or (IRSession.FeatureSet And 4) Then
                dbGetPrivacyTypes(cmbWorkflows)
            End If
            InfoClick()
            If strBrand.ToLower.Contains("batch") Then
            Else
                If IRSession.isFreemium Then
                    Me.Text = "ImageRamp Batch - Restriced use Free Version"
                ElseIf (IRSession.featureSet1 And 32) Or (IRSession.featureSet1 And 16) Then
                    CollapseMenuPanel()
                Else
                    LoadWatch()
                    scHome.SplitterDistance = 25
                    RibbonControlMain.SelectedRibbonTabItem = RibbonTabProcess
                End If
            End If
            Dim strFS As String = "null"
            ' Enterprise is checked after Pro, so when both bits are set the label reads
            ' "Enterprise Edition". The suffixes below are appended to whichever text the label
            ' holds.
            If IRSession.ProEdition = True Then
                lblAboutEdition2.Text = "  Pro Edition"
            End If
            If IRSession.EntEdition = True Then
                lblAboutEdition2.Text = "Enterprise Edition"
            End If
            If IRSession.Authorized = True Then
                lblConfigurations.Show()
                cmbConfigurations.Show()
                cmbConfigurations.Items.Clear()
                ' The pattern "*.mdb*" also matches names that continue after ".mdb". Audit and
                ' privacy databases are excluded case-insensitively, so "ImageRampAudits.mdb"
                ' never appears in the configuration list.
                Dim myFiles() As String = System.IO.Directory.GetFiles(App_Path(), "*.mdb*")
                For Each myFile As String In myFiles
                    If myFile.ToLower.Contains("imagerampaudits") = False And myFile.ToLower.Contains("imagerampprivacy") = False Then cmbConfigurations.Items.Add(System.IO.Path.GetFileName(myFile))
                Next

                If IRSession.isEvaluation Then
                    lblAboutEdition2.Text &= " (Subscription)"
                End If
            Else
                lblAboutEdition2.Text &= " (Restricted Trial)"
                lblConfigurations.Hide()
                cmbConfigurations.Hide()
            End If
            If RunningAsService = True Then
                LoadWatch()
            End If
            RepositionTopMenu()
        Catch ex As Exception
            Me.Cursor = Cursors.Default
            DevComponents.DotNetBar.ToastNotification.Show(Me, "Exception warning: " & ex.Message, My.Resources._513_light_bulb, 3000, eToastGlowColor.Orange, eToastPosition.MiddleCenter)
        End Try
    End Sub
    ''' <summary>
    ''' Gives each run an empty temp folder with four worker subfolders, Thread1 to Thread4.
    ''' </summary>
    Private Sub ClearTempFiles()
        WriteLog("ClearTempFiles", LogLevel.Verbose)
        Try
            ' With no temp folder, the root and its four subfolders are created fresh.
            If Not Directory.Exists(Temp_Path()) Then
                Directory.CreateDirectory(Temp_Path())

                If Not Directory.Exists(Temp_Path() & "\Thread1") Then
                    Directory.CreateDirectory(Temp_Path() & "\Thread1")
                End If
                If Not Directory.Exists(Temp_Path() & "\Thread2") Then
                    Directory.CreateDirectory(Temp_Path() & "\Thread2")
                End If
                If Not Directory.Exists(Temp_Path() & "\Thread3") Then
                    Directory.CreateDirectory(Temp_Path() & "\Thread3")
                End If
                If Not Directory.Exists(Temp_Path() & "\Thread4") Then
                    Directory.CreateDirectory(Temp_Path() & "\Thread4")
                End If
            Else
                Try
                    ' A recursive delete that fails is only logged at Warn. The following
                    ' CreateDirectory has no effect on a folder that still exists, and the Exists
                    ' checks skip subfolders that survived.
                    Directory.Delete(Temp_Path(), True)
                Catch ex As Exception
                    WriteLog("Could Not clear the temp folder " & ex.Message, LogLevel.Warn)
                End Try
                Directory.CreateDirectory(Temp_Path())
                If Not Directory.Exists(Temp_Path() & "\Thread1") Then
                    Directory.CreateDirectory(Temp_Path() & "\Thread1")
                End If
                If Not Directory.Exists(Temp_Path() & "\Thread2") Then
                    Directory.CreateDirectory(Temp_Path() & "\Thread2")
                End If
                If Not Directory.Exists(Temp_Path() & "\Thread3") Then
                    Directory.CreateDirectory(Temp_Path() & "\Thread3")
                End If
                If Not Directory.Exists(Temp_Path() & "\Thread4") Then
                    Directory.CreateDirectory(Temp_Path() & "\Thread4")
                End If
            End If
        Catch ex As Exception
            ' Failures anywhere else, such as being unable to create the folders, are logged only
            ' at Debug level and do not stop the load.
            WriteLog("Could Not clear the temp folder " & ex.Message, LogLevel.Debug)
        End Try
    End Sub
    Private Sub frmMain_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        Try
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Widths come from the naming panel. At a panel width of 900, an unchecked cloud box gives a
    ''' 600-pixel path box, the source browse button's left edge is 870 minus its own width, and the
    ''' cloud checkboxes sit at 730.
    ''' </summary>
    Private Sub Form1_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        RepositionTopMenu()
        scMain.Top = 150
        Dim frmwidth As Integer = exPanelNaming.Width
        gboxFolder.Width = frmwidth - 20

        ' Cloud sources use a fixed 300-pixel box instead of stretching with the panel.
        If chkSourceCloud.Checked = True Then
            txtDocTypeSourceFolder.Width = 300
        Else
            txtDocTypeSourceFolder.Width = frmwidth - 300
        End If
        If chkDestCloud.Checked Then
            txtDocTypeDestFolder.Width = 300
        Else
            txtDocTypeDestFolder.Width = frmwidth - 300
        End If
        btnBrowseSourceFolder.Left = frmwidth - itemCount - btnBrowseSourceFolder.Width

        btnBrowseFolder.Left = btnBrowseSourceFolder.Left
        btnBrowseBackups.Left = btnBrowseSourceFolder.Left
        chkSourceCloud.Left = frmwidth - 170
        chkDestCloud.Left = frmwidth - 170
        ' The backup box follows the source box width, so it also shrinks to 300 when the source
        ' is cloud-based.
        txtBackupFolder.Width = txtDocTypeSourceFolder.Width
    End Sub
    ''' <summary>
    ''' Returns whether this machine is authorized and, as a side effect, fills the IRSession
    ''' license flags that Form1_Load reads afterwards.
    ''' </summary>
    Private Function CheckQLMLicense(ByVal inMachine As String) As Boolean
        Try
            Dim strComputerName As String = ""
            Dim strActkey As String = String.Empty
            If strBrand.ToLower.Contains("debug") = True Then WriteLog("CheckQLMLicense", LogLevel.Debug)
            Try
                ' If construction throws, the field keeps its previous value. If that is Nothing,
                ' the validation call below raises, and the outer handler shows the message and
                ' returns False.
                license = New QLM.LicenseValidator()
            Catch ex As Exception
                WriteLog("CheckQLMLicense: " & ex.Message, LogLevel.Debug)
            End Try
            Dim evExpired As Boolean

            ' evExpired is filled by the validator and only triggers the server-activation alert.
            ' Authorization is decided separately from license.EvaluationExpired.
            If license.ValidateLicenseAtStartup(System.Environment.MachineName, evExpired, strComputerName) Then
                'License is valid, but may be an evaluation
                IRSession.FeatureSet = license.FeatureSet
                IRSession.featureSet1 = license.FeatureSet1
                IRSession.ActivationKey = license.ActivationKey
                IRSession.isEvaluation = license.IsEvaluation
                IRSession.EvaluationRemainingDays = license.EvaluationRemainingDays
                IRSession.isPerpetual = Not IRSession.isEvaluation
                IRSession.isFreemium = False

                ' Each feature bit becomes a Boolean flag (nonzero is True). FeatureSet 5 sets
                ' ProEdition (1) and DBIndexing (4) and leaves the other four flags False.
                IRSession.DBIndexing = IRSession.FeatureSet And 4
                IRSession.FormManager = IRSession.FeatureSet And 8
                IRSession.DBViewOnly = IRSession.FeatureSet And 32
                IRSession.ProEdition = IRSession.FeatureSet And 1
                IRSession.EntEdition = IRSession.FeatureSet And 2
                IRSession.CloudServices = IRSession.FeatureSet And 16

                If evExpired Then
                    Dim strMessage = "Your license is active but requires server activation."
                    DevComponents.DotNetBar.Controls.DesktopAlert.Show(strMessage, ChrW(&HF005).ToString(), eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.Blue, eAlertPosition.BottomCenter, 7, _RunningAlertId, AddressOf AlertClicked)

                End If
                ' Formats the feature set in binary padded to at least 8 digits, so 5 is logged as
                ' "00000101". Values above 255 produce longer strings, because PadLeft never
                ' truncates.
                Dim strFS As String = Convert.ToString(license.FeatureSet, 2).PadLeft(8, "0"c)
                WriteLog("License Validated with FeatureSet: " & strFS.ToString, LogLevel.Debug)
                If license.EvaluationExpired = True Then
                    IRSession.Authorized = False
                Else
                    ' An unexpired evaluation is authorized as a subscription; a non-evaluation
                    ' license is authorized and marked perpetual.
                    If IRSession.isEvaluation = True Then
                        IRSession.Authorized = True
                        tileLicensing.Text = "Subscription License"
                    Else
                        IRSession.Authorized = True
                        IRSession.isPerpetual = True
                    End If
                End If
                ' Any positive remaining count replaces the tile text, so 45 days shows
                ' "Subscription Expires in 45 days" even after the "Subscription License" text
                ' above.
                If license.EvaluationRemainingDays > 0 Then
                    tileLicensing.Text = "Subscription Expires in " & license.EvaluationRemainingDays.ToString & " days"
                End If

            Else
                ' An invalid license still copies the validator's data for display, but the
                ' edition and feature Booleans keep their earlier values and isFreemium is not
                ' changed.
                IRSession.Authorized = False
                IRSession.FeatureSet = license.FeatureSet
                IRSession.featureSet1 = license.FeatureSet1
                IRSession.ActivationKey = license.ActivationKey
                IRSession.isEvaluation = license.IsEvaluation
                IRSession.EvaluationRemainingDays = license.EvaluationRemainingDays
                IRSession.isPerpetual = Not IRSession.isEvaluation

            End If

            ' Copies the result into CurrentUser so both authorization flags agree after every
            ' path that does not throw.
            CurrentUser.Authorized = IRSession.Authorized
            Return IRSession.Authorized
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads up to four lines into CurrentUser, stops assigning at end of file, and returns True
    ''' whenever the file exists, even if it is empty.
    ''' </summary>
    Private Function getLicenseData() As Boolean
        Try
            If File.Exists(App_Path() & "LicenseFile.lic") Then
                Dim fs As StreamReader = File.OpenText(App_Path() & "LicenseFile.lic")
                ' Lines one and two both go to Company, so with two or more lines Company holds
                ' the second line.
                If fs.Peek() <> -1 Then CurrentUser.Company = fs.ReadLine()
                If fs.Peek() <> -1 Then CurrentUser.Company = fs.ReadLine()
                If fs.Peek() <> -1 Then CurrentUser.Dealer = fs.ReadLine()
                If fs.Peek() <> -1 Then CurrentUser.DealerURL = fs.ReadLine()
                fs.Close()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            WriteLog("CreateLicenseFile: " & ex.Message, LogLevel.Debug)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Only the first line is used, as the activation key. An empty file leaves the key unchanged
    ''' and returns False; any read error is logged and returns False.
    ''' </summary>
    Private Function LoadLicenseFile(ByVal InFile As String) As Boolean
        Try
            Dim fs As StreamReader = File.OpenText(InFile)
            If fs.Peek() <> -1 Then
                IRSession.ActivationKey = fs.ReadLine
                fs.Close()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            WriteLog("CreateLicenseFile: " & ex.Message, LogLevel.Debug)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Callers get an obsolete-member warning when compiling against this function.
    ''' </summary>
    <Obsolete>
    Private Function CheckLanmeRixLMS(ByVal inMachineName As String) As Boolean
        Try
            ' Expected line order: activation key, encrypted expiry date, encrypted document
            ' limit, a "|"-separated name line, dealer, dealer URL. Missing trailing lines leave
            ' those CurrentUser fields as they were.
            Dim strLicenseFile As String = AppDomain.CurrentDomain.BaseDirectory & "IRCLicense.lic"
            Dim strActkey As String = ""
            If File.Exists(strLicenseFile) Then

                Dim sr1 As StreamReader = File.OpenText(strLicenseFile)
                Dim line As String = Nothing
                Dim strExpires As String = ""
                Dim strDocLimit As String = ""
                Dim strDealer As String = ""
                CurrentUser.Authorized = False
                If sr1.Peek() <> -1 Then
                    strActkey = sr1.ReadLine()
                    If sr1.Peek() <> -1 Then
                        strExpires = sr1.ReadLine()
                        ' The expiry date is stored only if the decrypted text parses as a date;
                        ' otherwise LicenseExpires keeps its prior value.
                        strExpires = Decrypt(strExpires, "LICENSE_KEY_PLACEHOLDER")
                        If IsDate(strExpires) Then
                            CurrentUser.LicenseExpires = DateTime.Parse(strExpires)
                        End If
                    End If
                    If sr1.Peek() <> -1 Then
                        strDocLimit = sr1.ReadLine()
                        strDocLimit = Decrypt(strDocLimit, "LICENSE_KEY_PLACEHOLDER")
                    End If
                    If sr1.Peek() <> -1 Then
                        strDealer = sr1.ReadLine()
                        ' GetDataKey is called on the fourth line with the "|" separator, and
                        ' indexes 0, 1 and 2 supply first name, last name and company.
                        CurrentUser.Company = GetDataKey(strDealer, 2, "|")
                        CurrentUser.FirstName = GetDataKey(strDealer, 0, "|")
                        CurrentUser.LastName = GetDataKey(strDealer, 1, "|")
                    End If
                    If sr1.Peek() <> -1 Then
                        strDealer = sr1.ReadLine()

                        CurrentUser.Dealer = (strDealer)

                    End If
                    If sr1.Peek() <> -1 Then
                        strDealer = sr1.ReadLine()
                        CurrentUser.DealerURL = (strDealer)
                    End If
                End If
                ' Spaces are stripped so a key written in spaced groups is validated as one token.
                strActkey = Replace(strActkey, " ", "")
                sr1.Close()
                If ValidateLicense(inMachineName, strActkey) Then
                    WriteLog("ValidateLicense- Succeeded", LogLevel.Debug)
                    CurrentUser.Authorized = True
                    Return True
                Else 'if  chk for evaluation
                    ' If the key fails and the QLM check also fails, the login dialog is shown and
                    ' control falls through to the final test, which returns
                    ' CurrentUser.Authorized as it stands after the dialog.
                    If CheckQLMLicense(inMachineName) = False Then
                        CurrentUser.Authorized = False
                        Dim myUserForm As New frmUserLogin
                        myUserForm.ShowDialog()
                    Else
                        Return True
                    End If
                End If
            Else
                'Does not contain a license file
                If CheckQLMLicense(inMachineName) = False Then
                    CurrentUser.Authorized = False
                    Return False
                Else
                    Return True
                End If
            End If

            If CurrentUser.Authorized Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            MsgBox("CheckLanmeRixLMS: " & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads the same line layout as the older license file, but grants access only by expiry date.
    ''' It has no exception handler, so read or parse errors reach the caller.
    ''' </summary>
    Private Function CheckTrialLicense(ByVal inMachineName As String) As Boolean
        Dim strLicenseFile As String = AppDomain.CurrentDomain.BaseDirectory & "TrialLicense.lic"
        Dim strActkey As String = ""
        If File.Exists(strLicenseFile) Then

            Dim sr1 As StreamReader = File.OpenText(strLicenseFile)
            Dim line As String = Nothing
            Dim strExpires As String = ""
            Dim strDocLimit As String = ""
            Dim strDealer As String = ""
            If sr1.Peek() <> -1 Then
                strActkey = sr1.ReadLine()
                If sr1.Peek() <> -1 Then
                    strExpires = sr1.ReadLine()
                    strExpires = Decrypt(strExpires, "LICENSE_KEY_PLACEHOLDER")
                    If IsDate(strExpires) Then
                        CurrentUser.LicenseExpires = DateTime.Parse(strExpires)
                    End If
                End If
                If sr1.Peek() <> -1 Then
                    strDocLimit = sr1.ReadLine()
                    strDocLimit = Decrypt(strDocLimit, "LICENSE_KEY_PLACEHOLDER")
                End If
                ' The fourth line is read only to advance to the dealer lines; its contents are
                ' not stored.
                If sr1.Peek() <> -1 Then
                    strDealer = sr1.ReadLine()
                End If
                If sr1.Peek() <> -1 Then
                    strDealer = sr1.ReadLine()

                    CurrentUser.Dealer = (strDealer)

                End If
                If sr1.Peek() <> -1 Then
                    strDealer = sr1.ReadLine()
                    CurrentUser.DealerURL = (strDealer)
                End If
            End If
            strActkey = Replace(strActkey, " ", "")

            ' The comparison is strict: an expiry of tomorrow authorizes, an expiry of today does
            ' not. A missing or unparseable date compares the previously held value.
            If CurrentUser.LicenseExpires > Date.Today Then

                CurrentUser.Authorized = True
            Else
                CurrentUser.Authorized = False
            End If

        Else
            CurrentUser.Authorized = False

        End If
        Return CurrentUser.Authorized
    End Function
    ''' <summary>
    ''' The computerID argument is not used; the login dialog opens modally either way.
    ''' </summary>
    Private Sub DisplayLicenseForm(ByVal computerID As String)
        Dim myUserForm As New frmUserLogin
        myUserForm.ShowDialog()
    End Sub
    Private Sub DisplayVersion()
        ' Each Integer version part of the running assembly is converted implicitly to a String
        ' local.
        Dim major As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major
        Dim minor As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Minor
        Dim build As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Build
        Dim revision As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Revision
    End Sub
End Class
