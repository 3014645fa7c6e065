' Runs the license sign-in dialog. On load, the form restores the saved email and pre-fills the
' key box, and changing that box reveals the register button. Registering validates the key
' through the shared license validator in RegisterOnline, which fills the global IRSession and
' CurrentUser state. Only after that does it record the machine as a trial or full install, and
' then it closes with OK. Cancel and the free-version path close the form directly, and each sets
' its own dialog result and session flags first.
Imports System.Net.NetworkInformation
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports System.Windows.Forms
Imports SolreDor.QLM
Imports System.Net.Http
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.IO
Imports System.Data.SqlClient

Public Class frmUserLogin

    Private lsodexohost As String = "203.0.113.10"
    Private lsodexouser As String = "dbuser1"
    Private lsodexoPass As String = "<DB_PASSWORD>"
    Private lsodexoMySQLDBDB As String = "admin_j35"
    Private inUserID As Integer
    Private strConn As String


    ''' <summary>
    ''' Copies the typed key into the Password user setting.
    ''' </summary>
    Private Sub btnRememberMe_Click(sender As Object, e As EventArgs)
        My.Settings.Password = txtPassword.Text
    End Sub
    ''' <summary>
    ''' Picks the adapter from DBType, ignoring case: "sql" or "SQL" uses SqlClient, "odbc" uses
    ''' ODBC, and anything else falls through to OLE DB. Errors never reach the caller. A message
    ''' box is shown and the dataset is returned in whatever state the failed Fill left it, which
    ''' may be empty.
    ''' </summary>
    Public Function getDataSet1(ByVal strSql As String, ByVal ConnString As String, ByVal DBType As String) As DataSet
        Dim ds1 As New DataSet
        Try

            If LCase(DBType) = "sql" Then
                Dim adapter = New SqlClient.SqlDataAdapter(strSql, ConnString)
                adapter.Fill(ds1)
                Return ds1
            ElseIf LCase(DBType) = "odbc" Then
                Dim adapter1 = New Odbc.OdbcDataAdapter(strSql, ConnString)
                adapter1.Fill(ds1)
                Return ds1
            Else
                ' Prepare the data adapter

                Dim adapter3 = New OleDb.OleDbDataAdapter(strSql, ConnString)
                'Populate the dataset
                adapter3.Fill(ds1)
                Return ds1
            End If

        Catch ex As Exception
            ' For ODBC, a hint about the driver is added, because a missing driver is one cause of
            ' a failure here.
            If LCase(DBType) = "odbc" Then
                MsgBox(Err.Description & vbCrLf & "The ODB driver could not be loaded.")
            Else
                MsgBox(Err.Description & vbCrLf)
            End If
            Return ds1
        End Try
    End Function

    ''' <summary>
    ''' Checks the input before anything is sent. An empty key is rejected. The email is rejected if
    ''' it is shorter than five characters or has no "@", so "a@b" fails while "ab@cd" passes. Each
    ''' early return resets the wait cursor that was set just before.
    ''' </summary>
    <Obsolete>
    Private Sub btnRegister_Click(sender As Object, e As EventArgs) Handles btnRegister.Click
        Try
            Dim outLIC As String = ""
            Me.Cursor = Cursors.WaitCursor
            If txtPassword.Text = "" Then
                ToastNotification.Show(Me, "Please enter your license key to activate this computer", My.Resources._513_light_bulb, 3000, eToastGlowColor.Red, eToastPosition.BottomCenter)
                Me.Cursor = Cursors.Default
                Return
            ElseIf txtEmail.Text.Length < 5 Or (txtEmail.Text.Contains("@") = False) Then
                ToastNotification.Show(Me, "Please enter a valid email address", My.Resources._513_light_bulb, 8000, eToastGlowColor.Red, eToastPosition.BottomCenter)
                Me.Cursor = Cursors.Default
                Return

            Else

                ' The email is written to the INI file here, so that the form's Load handler can
                ' restore it next time even if activation then fails.
                CurrentUser.EmailAddress = txtEmail.Text
                IRSession.ActivationKey = txtPassword.Text
                SaveINISetting(DefaultiniFile, "General", "CurrentEmail", CurrentUser.EmailAddress)

                DesktopAlert.Show("Registering License for " & CurrentUser.EmailAddress, Char.ConvertFromUtf32(&HF005), eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.DarkSlateGray, eAlertPosition.BottomRight, 7, _RunningAlertId, AddressOf AlertClicked)
                'Check Registration
                If RegisterOnline(txtPassword.Text, outLIC) = True Then
                    lblStatus.ForeColor = Color.DarkGreen
                    If IRSession.isEvaluation = True Then
                        RegisterTrialMachine(CurrentUser.EmailAddress, System.Environment.MachineName, IRSession.ActivationKey, IRSession.ProductName)
                    Else
                        RegisterMachine(CurrentUser.EmailAddress, System.Environment.MachineName, IRSession.ActivationKey, IRSession.ProductName)
                    End If

                    ' DialogResult is set before Close so that whoever opened the dialog sees
                    ' success.
                    Me.DialogResult = DialogResult.OK
                    Me.Cursor = Cursors.Default
                    Me.Close()
                Else
                    ' outLIC carries the server response text back from RegisterOnline.
                    lblStatus.Text = "Your license did not register online" & outLIC
                    lblStatus.ForeColor = Color.Red
                    Me.Cursor = Cursors.Default
                End If

            End If

        Catch ex As Exception
            ' Any exception restores the normal cursor and reports the message, leaving the form
            ' open.
            Me.Cursor = Cursors.Default
            MsgBox(ex.Message)
            Return
        End Try
    End Sub

    ''' <summary>
    ''' One validator instance is used by RegisterOnline, Register and the free-trial handler, so
    ''' any state it holds after a call is visible to the next one.
    ''' </summary>
    Dim licenseValidator As New QLM.LicenseValidator
    ''' <summary>
    ''' Passed to validation, activation and key storage. Register clears it to an empty string
    ''' before validating, while RegisterOnline uses it as it stands.
    ''' </summary>
    Private computerID As String

    ''' <summary>
    ''' Validates the key against this machine. If it is valid, the session is marked authorized,
    ''' the evaluation data is copied and the edition flags are decoded. If the validator reports
    ''' that activation is needed, activation is attempted against the service and an alert is
    ''' shown. The result is IRSession.Authorized, which this function sets only on successful
    ''' validation, so on failure it returns whatever value the session already held.
    ''' </summary>
    Private Function RegisterOnline(ByVal inKey As String, ByRef outResponse As String) As Boolean
        Dim mResponse As String = ""
        Dim needsActivation, valAuthorize As Boolean
        Dim newStatus As String
        Dim featureSet As Integer = 0
        WriteLog("  Registering Online " & inKey, 1)
        If licenseValidator.ValidateLicense(inKey, computerID, System.Environment.MachineName, needsActivation, featureSet, mResponse) Then
            WriteLog("  ValidateLicense Response= " & mResponse, 1)

            IRSession.Authorized = True
            IRSession.FeatureSet = featureSet
            IRSession.featureSet1 = licenseValidator.FeatureSet1
            IRSession.EvaluationRemainingDays = licenseValidator.EvaluationRemainingDays
            IRSession.isEvaluation = licenseValidator.IsEvaluation
            IRSession.isPerpetual = Not IRSession.isEvaluation


            ' Each flag tests one bit of FeatureSet. For example, FeatureSet 6 (4+2) sets
            ' DBIndexing and EntEdition and leaves the other flags false.
            IRSession.DBViewOnly = (IRSession.FeatureSet And 32) <> 0
            IRSession.DBIndexing = (IRSession.FeatureSet And 4) <> 0
            IRSession.EntEdition = (IRSession.FeatureSet And 2) <> 0
            IRSession.ProEdition = (IRSession.FeatureSet And 1) <> 0
            IRSession.FormManager = (IRSession.FeatureSet And 8) <> 0
            IRSession.CloudServices = (IRSession.FeatureSet And 16) <> 0
            lblStatus.Text = mResponse



            ' Authorized was just set to True, so in practice this branch depends on
            ' needsActivation alone.
            If needsActivation And IRSession.Authorized Then
                If licenseValidator.ActivateLicense("https://quicklicensemanager.com/lanmerix/qlm/qlmservice.asmx", inKey, computerID, "", mResponse) Then
                    WriteLog("  ActivateLicense Response= " & mResponse, 1)
                    ' For evaluation licenses the wording depends on the remaining days: more than
                    ' zero reads as active, and zero or less reads as expired.
                    If IRSession.isEvaluation Then
                        If licenseValidator.EvaluationRemainingDays > 0 Then
                            newStatus = "Your Subscription license is active."
                        Else
                            newStatus = "Your Subscription license has expired."
                        End If
                    Else
                        newStatus = "Your license is active."
                    End If
                    DesktopAlert.Show(newStatus, Char.ConvertFromUtf32(&HF005), eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.DarkSlateGray, eAlertPosition.BottomRight, 7, _RunningAlertId, AddressOf AlertClicked)
                Else
                    WriteLog("  ActivateLicense Failed Response= " & mResponse, 1)
                    newStatus = "Server License Activation Failed." & mResponse
                    DesktopAlert.Show(newStatus, Char.ConvertFromUtf32(&HF005), eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.Red, eAlertPosition.BottomRight, 7, _RunningAlertId, AddressOf AlertClicked)

                End If
            End If
            ' Both branches store the key with the current computerID, whether or not it is empty.
            If computerID <> "" Then
                licenseValidator.StoreKey(inKey, computerID)
            Else
                licenseValidator.StoreKey(inKey, computerID)
            End If
        Else
            ' Validation failed but the validator asked for activation. The feature set is
            ' recorded and activation is tried, but Authorized is not changed on this path.
            If needsActivation Then
                WriteLog("  ValidateLicense NeedsActivation = " & mResponse, 1)
                IRSession.FeatureSet = featureSet
                If licenseValidator.ActivateLicense("https://quicklicensemanager.com/lanmerix/qlm/qlmservice.asmx", inKey, computerID, "", mResponse) Then
                End If
                If computerID <> "" Then
                    licenseValidator.StoreKey(inKey, computerID)
                End If
            Else
                WriteLog("  ValidateLicense Failed = " & mResponse, 1)

            End If

        End If
        ' This overwrites the status shown earlier with the final response, and outResponse lets
        ' the caller append that text to its own message.
        lblStatus.Text = mResponse
        outResponse = mResponse
        ' CurrentUser mirrors the session's authorization, so other code can read either one.
        CurrentUser.Authorized = IRSession.Authorized
        Return (IRSession.Authorized)

    End Function


    ''' <summary>
    ''' Passed to every DesktopAlert.Show call in this form, and AlertClicked is the click callback
    ''' given with it, which takes no action.
    ''' </summary>
    Private _RunningAlertId As Long = 0
    Private Sub AlertClicked(alertId As Long)

    End Sub
    ''' <summary>
    ''' Validates the typed key after clearing computerID. On success it records the feature set,
    ''' the key and the authorization in the session. On failure it clears Authorized, and any
    ''' exception is caught here.
    ''' </summary>
    Private Sub Register(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim mResponse As String
        Try
            Dim needsActivation As Boolean = False
            Dim errorMSG As String = String.Empty
            computerID = ""
            Dim ActivationKey As String = ""
            Dim newStatus As String
            Dim featureSet As Integer = 0
            If licenseValidator.ValidateLicense(txtPassword.Text, computerID, System.Environment.MachineName, needsActivation, featureSet, ActivationKey) Then
                If licenseValidator.EvaluationRemainingDays > 0 Then
                    newStatus = "Your license is now registered for " & licenseValidator.EvaluationRemainingDays.ToString & " days."
                Else
                    newStatus = "Your license is now registered."
                End If
                IRSession.FeatureSet = featureSet
                IRSession.ActivationKey = txtPassword.Text
                IRSession.Authorized = True
            Else
                newStatus = "Your license failed to register."
                IRSession.Authorized = False
            End If
            lblStatus.Text = errorMSG
        Catch ex As Exception
            mResponse = "Your license failed to register. " & ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Recreates LicenseFile.lic under the application path with four lines: the activation text,
    ''' then company, dealer and dealer URL. The old file is deleted first because the writer opens
    ''' in append mode and would otherwise add to it. It returns False after showing a message if
    ''' any step throws.
    ''' </summary>
    Private Function CreateLicenseFile(ByVal LicenseFile As String, ByVal strActivation As String) As Boolean
        Dim objStreamWriter As StreamWriter
        Try
            If File.Exists(App_Path() & "LicenseFile.lic") Then
                File.Delete(App_Path() & "LicenseFile.lic")
            End If
            objStreamWriter = New StreamWriter(App_Path() & "LicenseFile.lic", True)
            Dim strStatus As String = ""
            Dim strLicense As String = ""
            lblStatus.Text = "Creating License File "
            ' Lets the status label repaint before the file is written.
            Application.DoEvents()
            'write Activation Key
            objStreamWriter.WriteLine(strActivation)
            'Write dealer info
            objStreamWriter.WriteLine(CurrentUser.Company)
            objStreamWriter.WriteLine(CurrentUser.Dealer)
            objStreamWriter.WriteLine(CurrentUser.DealerURL)
            objStreamWriter.Close()
            Return True
        Catch ex As Exception
            MsgBox("CreateLicenseFile: " & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Starts a trial after checking the email with the same rule as registration and saving it as
    ''' the UserID setting. The license service must answer AccessService first; otherwise a red
    ''' alert is shown and nothing is registered. If the service answers, the machine is registered
    ''' as a trial whether or not the built-in key validates, and the form closes only when
    ''' validation succeeds.
    ''' </summary>
    <Obsolete>
    Private Sub btnFreeTrial_Click(sender As Object, e As EventArgs)
        Dim outLIC As String
        Dim lastReport As DateTime
        Dim strStatus As String
        Dim mResponse As String
        Try
            If txtEmail.Text.Length < 5 Or (txtEmail.Text.Contains("@") = False) Then
                ToastNotification.Show(Me, "Please enter a valid email address", My.Resources._513_light_bulb, 8000, eToastGlowColor.Red, eToastPosition.BottomCenter)
                Exit Sub
            Else
                CurrentUser.EmailAddress = txtEmail.Text
                My.Settings.UserID = txtEmail.Text
                My.Settings.Save()
                'Register user
                Dim Hostname = System.Environment.MachineName
                Dim strDate = ""
                Dim strLicense As String = ""
                Me.Cursor = Cursors.WaitCursor
                If licenseValidator.AccessService("https://quicklicensemanager.com/lanmerix/qlm/qlmservice.asmx", strDate, lastReport) Then
                    Dim myDisks As New OADisks
                    Dim p1 = "", p2 As String = "", p3 As String = ""
                    Dim path As String = ""
                    Dim res As String = "", VID As String = "", volNum As String = ""
                    Dim strVolumeGuid As String = "", volname As String = "", filesys As String = ""
                    Dim volser As Long = 0
                    Dim objFile As System.IO.StreamWriter

                    ' Reads the volume name of drive C:. Any failure is swallowed, leaving volname
                    ' empty, and that empty value is then sent as the trial identifier.
                    Try
                        path = "c:\"
                        myDisks.rgbGetVolume(path, strVolumeGuid, volname)

                    Catch ex As Exception

                    End Try

                    If RegisterOnline("<LICENSE_KEY_3>", strLicense) = False Then
                        RegisterTrialMachine(CurrentUser.EmailAddress, Hostname, volname, IRSession.ProductName)

                    Else

                        RegisterTrialMachine(CurrentUser.EmailAddress, Hostname, volname, IRSession.ProductName)
                        Me.Close()

                    End If

                Else
                    'Badly failed to access server
                    strStatus = "License Activation with server Failed." & strLicense
                    DesktopAlert.Show(strStatus, Char.ConvertFromUtf32(&HF005), eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.Red, eAlertPosition.BottomRight, 7, _RunningAlertId, AddressOf AlertClicked)

                End If

                Me.Cursor = Cursors.Default
            End If

        Catch ex As Exception
            Me.Cursor = Cursors.Default
            MsgBox(ex.Message)
            Return
        End Try

    End Sub

    ''' <summary>
    ''' Returns the same constant string on every call, whatever the hardware.
    ''' </summary>
    Public Function getCPUID() As String

        Dim cpuID = "abcdefg"

        Return cpuID
    End Function

    ''' <summary>
    ''' Setting txtPassword.Text here raises TextChanged, which shows and enables the register
    ''' button before the rest of Load runs. An EvaluationRemainingDays of exactly zero shows the
    ''' expired notice. Any error during Load is ignored, so the form still opens.
    ''' </summary>
    Private Sub frmUserLogin_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Dim strEmail As String

            txtPassword.Text = "<LICENSE_KEY_2>"

            If IRSession.EvaluationRemainingDays = 0 Then
                lblexpiredText.Visible = True
                lblexpiredText.Text = "Your Trial License Has Expired, Please Renew " & vbCrLf & " your Subscription and re-Activate a valid license."
                lblexpiredText.ForeColor = Color.Red
            End If

            strEmail = GetINISetting(DefaultiniFile, "General", "CurrentEmail")
            If strEmail <> "" Then
                CurrentUser.EmailAddress = strEmail
                txtEmail.Text = strEmail
            End If

            If IRSession.ActivationKey <> "" Then
                btnRegister.Visible = True
            End If


        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Any key release in the key box makes the register button available.
    ''' </summary>
    Private Sub txtPassword_KeyUp(sender As Object, e As KeyEventArgs) Handles txtPassword.KeyUp
        btnRegister.Enabled = True
        btnRegister.Visible = True
    End Sub

    ''' <summary>
    ''' Also covers text that changes without a key press, such as a paste or the value set in Load.
    ''' </summary>
    Private Sub TxtPassword_TextChanged(sender As Object, e As EventArgs) Handles txtPassword.TextChanged
        btnRegister.Enabled = True
        btnRegister.Visible = True
    End Sub

    ''' <summary>
    ''' Returns Cancel so that the caller can tell a dismissed dialog from a successful one.
    ''' </summary>
    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()

    End Sub

    ''' <summary>
    ''' Opens the account login page in the default browser through the shell.
    ''' </summary>
    Private Sub BtnRequestLicense_Click(sender As Object, e As EventArgs)
        Dim myURL = "http://www.licensing-portal.example/Account/Login?desktop=yes"
        If myURL <> "" Then Process.Start(myURL)

    End Sub
    ''' <summary>
    ''' Unlocks the free tier without contacting the server. FeatureSet 70 sets bits 64, 4 and 2,
    ''' but the edition flags decoded in RegisterOnline are not recomputed here.
    ''' </summary>
    Private Sub btnUseFreeVersion_Click(sender As Object, e As EventArgs)

        Me.DialogResult = DialogResult.OK
        CurrentUser.Authorized = True
        CurrentUser.EmailAddress = "PrivateUser"
        IRSession.FeatureSet = 70
        IRSession.featureSet1 = 0
        IRSession.isFreemium = True
        Me.Close()

    End Sub

End Class
