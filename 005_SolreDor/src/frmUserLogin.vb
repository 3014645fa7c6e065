' Runs a license activation dialog. The user enters an email and a license key. The key is
' validated, and when the validator reports a renewal it is also activated against the license web
' service. The results are copied into the shared IRSession and CurrentUser state.
' btnRegister_Click checks the input, saves the email to the INI file, calls RegisterOnline, and
' then records the machine as a trial or full install before closing with DialogResult OK. That
' order matters because RegisterOnline is what sets IRSession.isEvaluation. The load handler
' prefills the email from the same INI key that registration writes.
Imports System.Data.Odbc
Imports System.IO
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports RestSharp

Imports System.Data.SqlClient

Imports System.Data.OleDb

Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ToolBar
Imports SolreDor.QLM
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls

Public Class frmUserLogin
    Dim lsodexohost As String = "203.0.113.17"
    Dim lsodexouser As String = "dbuser5"
    Dim lsodexoPass As String = "YOUR_DB_PASSWORD"
    Dim lsodexoMySQLDBDB As String = "admin_j35"
    Dim inUserID As Integer
    Dim strConn As String
    ''' <summary>
    ''' One validator instance is shared by every registration path. Its FeatureSet1,
    ''' EvaluationRemainingDays and IsEvaluation are read after ValidateLicense, so they reflect the
    ''' most recent validation call.
    ''' </summary>
    Dim licenseValidator As New QLM.LicenseValidator
    ''' <summary>
    ''' Passed by reference to ValidateLicense, ActivateLicense and StoreKey. Only Register resets
    ''' it. The `&lt;&gt; ""` tests treat Nothing as empty under VB string comparison.
    ''' </summary>
    Dim computerID As String
    ''' <summary>
    ''' The same id is passed to every DesktopAlert.Show call in this form.
    ''' </summary>
    Private _RunningAlertId As Long = 0

    Private Sub btnRememberMe_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Code added to store password in the Settings file
        My.Settings.Password = txtPassword.Text


    End Sub
    ''' <summary>
    ''' Picks the adapter from DBType, case-insensitively: "sql" uses SqlClient, "odbc" uses Odbc,
    ''' and anything else, including an empty string, uses OleDb. On an exception it shows a message
    ''' box and still returns the DataSet, so callers see a failure only as missing rows.
    ''' </summary>
    Public Function getDataSet1(ByVal strSql As String, ByVal ConnString As String, ByVal DBType As String) As DataSet
        'Fills the passed data set with all of the related Data 
        getDataSet1 = New DataSet

        Try
            'Attempt to fill the Data Adapter
            If LCase(DBType) = "sql" Then
                Dim da As New System.Data.SqlClient.SqlDataAdapter(strSql, ConnString)
                da.Fill(getDataSet1)
                Return getDataSet1
            ElseIf LCase(DBType) = "odbc" Then
                Dim da1 As New System.Data.Odbc.OdbcDataAdapter(strSql, ConnString)
                da1.Fill(getDataSet1)
                Return getDataSet1
            Else
                Dim da As New System.Data.OleDb.OleDbDataAdapter(strSql, ConnString)
                da.Fill(getDataSet1)
                Return getDataSet1
            End If
        Catch E As Exception
            If LCase(DBType) = "odbc" Then
                ' ODBC failures get an extra line about the driver. Err.Description holds the text
                ' of the caught exception.
                MsgBox(Err.Description & vbCrLf & "The ODB driver could not be loaded.")
            Else
                MsgBox(Err.Description & vbCrLf)
            End If
            Return getDataSet1
        End Try
    End Function


    <Obsolete>
    Private Sub btnRegister_Click(sender As Object, e As System.EventArgs) Handles btnRegister.Click

        Try
            Dim LicenseResponse As String = ""

            Me.Cursor = Cursors.WaitCursor
            ' Each early exit restores the cursor itself, because no Finally block does it. The
            ' key is checked before the email.
            If txtPassword.Text = "" Then
                ToastNotification.Show(Me, "Please enter your license key to activate this computer", My.Resources._513_light_bulb, 3000, eToastGlowColor.Red, eToastPosition.BottomCenter)
                Me.Cursor = Cursors.Default
                Exit Sub
            End If
            If txtEmail.Text.Length < 5 Or txtEmail.Text.Contains("@") = False Then
                ToastNotification.Show(Me, "Please enter a valid email address", My.Resources._513_light_bulb, 8000, eToastGlowColor.Red, eToastPosition.BottomCenter)
                Me.Cursor = Cursors.Default
                Exit Sub
            End If
  
            ' These values and the INI entry are saved before contacting the server, so even a
            ' failed attempt keeps the email for the next load.
            CurrentUser.EmailAddress = txtEmail.Text
            IRSession.ActivationKey = txtPassword.Text

            SaveINISetting(DefaultiniFile, "General", "CurrentEmail", CurrentUser.EmailAddress)

            DesktopAlert.Show("Registering License for " & CurrentUser.EmailAddress, ChrW(&HF005).ToString(), eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.Blue, eAlertPosition.TopCenter, 7, _RunningAlertId, New Action(Of Long)(AddressOf AlertClicked))

            ' RegisterOnline sets IRSession.isEvaluation, which chooses between trial and full
            ' machine registration below.
            If RegisterOnline(txtPassword.Text, LicenseResponse) Then
                lblStatus.ForeColor = Color.DarkGreen

                'this is to support trial users previous to the new licensing model.
                'after the new model has been released all new users will register with CCP computers
                If IRSession.isEvaluation Then
                    RegisterTrialMachine(CurrentUser.EmailAddress, System.Environment.MachineName, IRSession.ActivationKey, IRSession.ProductName)
                Else
                    RegisterMachine(CurrentUser.EmailAddress, System.Environment.MachineName, IRSession.ActivationKey, IRSession.ProductName)
                End If
                ' OK tells the caller that activation succeeded. It is set before Close so the
                ' caller sees it.
                DialogResult = System.Windows.Forms.DialogResult.OK
                Me.Cursor = Cursors.Default
                Me.Close()
            Else
                ' The validator's message is appended directly, with no separator.
                lblStatus.Text = "Your license did not register online" & LicenseResponse
                lblStatus.ForeColor = Color.Red
                Me.Cursor = Cursors.Default
                Exit Sub
            End If

        Catch ex As Exception
            Me.Cursor = Cursors.Default
            MsgBox(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Returns IRSession.Authorized. That value is set True only when ValidateLicense succeeds. A
    ''' failed validation leaves it as it was, so an earlier success in the same session still
    ''' returns True. outResponse and lblStatus receive whichever message the last validator call
    ''' wrote to ErrorParm.
    ''' </summary>
    Private Function RegisterOnline(ByVal inKey As String, ByRef outResponse As String) As Boolean

        Dim ErrorParm As String
        ErrorParm = String.Empty
        Dim LicenseUpgradeResponse As String = ""
        Dim lsalertText As String = ""

        Dim containsRenewal As Boolean = False
        Dim licenseResults As Integer = 0

        WriteLog("  Registering Online", 1)
        If licenseValidator.ValidateLicense(inKey, computerID, System.Environment.MachineName(), containsRenewal, licenseResults, ErrorParm) Then
            WriteLog("  ValidateLicense Response= " & ErrorParm, 1)
            IRSession.Authorized = True
            IRSession.FeatureSet = licenseResults
            IRSession.featureSet1 = licenseValidator.FeatureSet1
            IRSession.EvaluationRemainingDays = licenseValidator.EvaluationRemainingDays

            IRSession.isEvaluation = licenseValidator.IsEvaluation
            ' Perpetual is simply the opposite of evaluation.
            IRSession.isPerpetual = Not IRSession.isEvaluation

            ' Each flag is one bit of FeatureSet. For example, 70 = 64 + 4 + 2 gives DBIndexing
            ' and EntEdition True. ViewOnly, ProEdition, FormManager and CloudServices are False,
            ' and bit 64 maps to no flag here.
            IRSession.DBViewOnly = (IRSession.FeatureSet And 32) <> 0
            IRSession.DBIndexing = (IRSession.FeatureSet And 4) <> 0
            IRSession.EntEdition = (IRSession.FeatureSet And 2) <> 0
            IRSession.ProEdition = (IRSession.FeatureSet And 1) <> 0
            IRSession.FormManager = (IRSession.FeatureSet And 8) <> 0
            IRSession.CloudServices = (IRSession.FeatureSet And 16) <> 0


            lblStatus.Text = ErrorParm
            ' A renewal reported by ValidateLicense triggers server activation. The alert then
            ' says expired when the remaining evaluation days are zero or fewer. Non-evaluation
            ' keys always report active.
            If containsRenewal And IRSession.Authorized Then

                If licenseValidator.ActivateLicense("https://quicklicensemanager.com/lanmerix/qlm/qlmservice.asmx", inKey, computerID, LicenseUpgradeResponse, ErrorParm) Then
                    WriteLog("  ActivateLicense Response= " & ErrorParm, 1)
                    If IRSession.isEvaluation Then
                        If licenseValidator.EvaluationRemainingDays <= 0 Then
                            lsalertText = "Your Subscription license has expired."
                        Else
                            lsalertText = "Your Subscription license is active."
                        End If
                    Else
                        lsalertText = "Your license is active."
                    End If
                    DesktopAlert.Show(lsalertText, ChrW(&HF005).ToString(), eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.Blue, eAlertPosition.TopCenter, 7, _RunningAlertId, New Action(Of Long)(AddressOf AlertClicked))

                Else
                    WriteLog("  ActivateLicense Failed Response= " & ErrorParm, 1)
                    lsalertText = "Server License Activation Failed." & ErrorParm
                    DesktopAlert.Show(lsalertText, ChrW(&HF005).ToString(), eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.Red, eAlertPosition.TopCenter, 7, _RunningAlertId, New Action(Of Long)(AddressOf AlertClicked))

                End If
            End If

            ' Both branches make the same StoreKey call, so the key is stored after every
            ' successful validation whatever computerID holds.
            If computerID <> "" Then
                licenseValidator.StoreKey(inKey, computerID)
            Else
                licenseValidator.StoreKey(inKey, computerID)

            End If
        Else

            ' After a failed validation with a renewal flag, only FeatureSet is updated. The
            ' derived edition flags and Authorized are left alone. The activation result is not
            ' checked, and the key is stored only when computerID is non-empty.
            If containsRenewal Then
                WriteLog("  ValidateLicense NeedsActivation = " & ErrorParm, 1)
                IRSession.FeatureSet = licenseResults

                licenseValidator.ActivateLicense("https://quicklicensemanager.com/lanmerix/qlm/qlmservice.asmx", inKey, computerID, LicenseUpgradeResponse, ErrorParm)
                If computerID <> "" Then licenseValidator.StoreKey(inKey, computerID)

            Else
                WriteLog("  ValidateLicense Failed = " & ErrorParm, 1)
            End If
        End If
        lblStatus.Text = ErrorParm
        outResponse = ErrorParm

        ' Mirrors the session flag so that code reading CurrentUser sees the same result.
        CurrentUser.Authorized = IRSession.Authorized
        Return IRSession.Authorized

    End Function

    Private Sub AlertClicked(alertId As Long)
    End Sub

    ''' <summary>
    ''' Validates with computerID reset to empty. On success it records the feature set, key and
    ''' Authorized in IRSession, without deriving the individual edition flags that RegisterOnline
    ''' sets.
    ''' </summary>
    Private Sub Register(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim message As String

        Try

            Dim containsRenewal As Boolean = False
            Dim ErrorParm As String = String.Empty
            computerID = ""
            Dim validateResponse As String = ""
            Dim result As Integer = 0
            If licenseValidator.ValidateLicense(txtPassword.Text, computerID, System.Environment.MachineName(), containsRenewal, result, validateResponse) Then
                If licenseValidator.EvaluationRemainingDays > 0 Then
                    message = "Your license is now registered for " & licenseValidator.EvaluationRemainingDays.ToString() & " days."
                End If

                IRSession.FeatureSet = result
                IRSession.ActivationKey = txtPassword.Text
                IRSession.Authorized = True
            Else
                IRSession.Authorized = False
            End If
            lblStatus.Text = ErrorParm
        Catch ex As Exception
            message = "Your license failed to register. " & ex.Message
        End Try

    End Sub


    ''' <summary>
    ''' Replaces LicenseFile.lic under App_Path() with four lines, in order: activation text,
    ''' company, dealer and dealer URL. On any I/O error it shows a message and returns False.
    ''' </summary>
    Private Function CreateLicenseFile(ByVal LicenseFile As String, ByVal strActivation As String) As Boolean
        Dim fileWriterLic As StreamWriter

        Try

            'Clear old file out
            If File.Exists(App_Path() & "LicenseFile.lic") Then File.Delete(App_Path() & "LicenseFile.lic")
            ' Append mode is harmless here because any old file was just deleted, so writing
            ' starts from an empty file.
            fileWriterLic = New StreamWriter(App_Path() & "LicenseFile.lic", True)
            lblStatus.Text = "Creating License File "
            ' Lets the status label repaint before the write blocks the UI thread.
            Application.DoEvents()

            fileWriterLic.WriteLine(strActivation)
            fileWriterLic.WriteLine(CurrentUser.Company)
            fileWriterLic.WriteLine(CurrentUser.Dealer)
            fileWriterLic.WriteLine(CurrentUser.DealerURL)
            fileWriterLic.Close()
            Return True
        Catch ex As Exception
            MsgBox("CreateLicenseFile: " & ex.Message)
            Return False
        End Try

    End Function

    <Obsolete>
    Private Sub btnFreeTrial_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Try
            Dim trialAccess As String = ""
            Dim expireDate As Date
            If txtEmail.Text.Length < 5 Or txtEmail.Text.Contains("@") = False Then
                ToastNotification.Show(Me, "Please enter a valid email address", My.Resources._513_light_bulb, 8000, eToastGlowColor.Red, eToastPosition.BottomCenter)
                Exit Sub
            End If

            CurrentUser.EmailAddress = txtEmail.Text
            My.Settings.UserID = txtEmail.Text
            My.Settings.Save()

            Dim Machinename As String = System.Environment.MachineName
            Dim freemiumcode As String = ""
            Cursor = Cursors.WaitCursor
            ' The trial is registered only if the license service is reachable. Otherwise a red
            ' alert is shown and the form stays open.
            If licenseValidator.AccessService("https://quicklicensemanager.com/lanmerix/qlm/qlmservice.asmx", trialAccess, expireDate) Then

                Dim ODVolume As New OADisks
                Dim volName As String
                Dim volSN As String = ""
                Dim volFS As String = ""

                ' Volume lookup errors are swallowed. volFS then stays empty and is still passed
                ' to RegisterTrialMachine.
                Try
                    volName = "c:\"
                    Dim result As Boolean = ODVolume.rgbGetVolume(volName, volSN, volFS)
                Catch ex As Exception
                End Try


                ' The trial machine is registered whether or not online registration succeeds.
                ' Only success closes the form, and it does so without setting DialogResult.
                If Not RegisterOnline("YOUR-TRIAL-LICENSE-KEY", freemiumcode) Then
                    RegisterTrialMachine(CurrentUser.EmailAddress, Machinename, volFS, IRSession.ProductName)
                Else
                    RegisterTrialMachine(CurrentUser.EmailAddress, Machinename, volFS, IRSession.ProductName)
                    Close()
                End If
            Else

                DesktopAlert.Show("License Activation with server Failed." & freemiumcode, ChrW(&HF005).ToString(), eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.Red, eAlertPosition.TopCenter, 7, _RunningAlertId, New Action(Of Long)(AddressOf AlertClicked))


            End If
            Cursor = Cursors.Default
        Catch ex As Exception
            Cursor = Cursors.Default
            MsgBox(ex.Message)
        End Try

    End Sub

    Public Function getCPUID() As String

        Return "abcdefg"

    End Function
    Private Sub frmUserLogin_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        Try

            txtPassword.Text = "YOUR-TEST-LICENSE-KEY" ' for testing
            ' Only exactly zero remaining days shows the expired notice. Negative values do not.
            If IRSession.EvaluationRemainingDays = 0 Then
                lblexpiredText.Visible = True
                lblexpiredText.Text = "Your Trial License Has Expired, Please Renew " & vbCrLf & " your Subscription and re-Activate a valid license."
                lblexpiredText.ForeColor = Color.Red
            End If
            ' Reads the key that btnRegister_Click writes, so the last email entered reappears.
            Dim lsEmail As String = GetINISetting(DefaultiniFile, "General", "CurrentEmail")
            If lsEmail <> "" Then
                CurrentUser.EmailAddress = lsEmail
                txtEmail.Text = lsEmail
            End If
            ' The Register button is shown when a key is already in the session.
            If IRSession.ActivationKey <> "" Then
                btnRegister.Visible = True
            End If

        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Enables and shows Register on any key edit, even one that leaves the box empty. The click
    ''' handler rejects an empty key.
    ''' </summary>
    Private Sub txtPassword_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles txtPassword.KeyUp

        'normally this does not happen until the user moves the mouse.
        btnRegister.Enabled = True
        btnRegister.Visible = True
    End Sub

    Private Sub TxtPassword_TextChanged(sender As Object, e As EventArgs) Handles txtPassword.TextChanged
        btnRegister.Enabled = True
        btnRegister.Visible = True
    End Sub
    ''' <summary>
    ''' Cancel lets the caller tell a dismissal apart from a successful activation.
    ''' </summary>
    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Close()

    End Sub

    ''' <summary>
    ''' Opens the portal's desktop login page with the shell's default handler.
    ''' </summary>
    Private Sub BtnRequestLicense_Click(sender As Object, e As EventArgs)

        Dim URL As String = "http://www.activation-portal.example/Account/Login?desktop=yes" 'always go to desktop login page 
        If URL <> "" Then
            Process.Start(URL)
        End If
    End Sub

    ''' <summary>
    ''' Grants access with no validator call. It sets the raw FeatureSet to 70 but not the derived
    ''' edition flags, which only RegisterOnline computes. It also marks the session as freemium
    ''' before closing with OK.
    ''' </summary>
    Private Sub btnUseFreeVersion_Click(sender As Object, e As EventArgs)
        DialogResult = System.Windows.Forms.DialogResult.OK
        CurrentUser.Authorized = True
        CurrentUser.EmailAddress = "PrivateUser"
        IRSession.FeatureSet = 70
        IRSession.featureSet1 = 0
        IRSession.isFreemium = True
        Close()
    End Sub
End Class
