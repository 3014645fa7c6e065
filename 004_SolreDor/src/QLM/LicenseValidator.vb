Imports System.IO
Imports QlmLicenseLib

Namespace QLM
    ''' <summary>
    ''' The program's licence check over the QLM licence library. Every answer comes from the
    ''' library; the keys are kept in licensefile.lic beside the program (line 1 the licence key,
    ''' line 2 the computer key), which the startup check reads. The licence service address comes
    ''' from the LicenseServiceURL setting when one is given.
    ''' </summary>
    Public Class LicenseValidator
        Private ReadOnly _license As New QlmLicense

        Public Property ActivationKey As String = ""
        Public Property FeatureSet As Integer
        Public Property FeatureSet1 As Integer
        Public Property IsEvaluation As Boolean
        Public Property EvaluationExpired As Boolean
        Public Property EvaluationRemainingDays As Integer

        Private Shared Function KeyFile() As String
            Return ModCCP.App_Path() & "licensefile.lic"
        End Function

        Private Shared Function ServiceURL(ByVal inURL As String) As String
            Dim configured As String = System.Configuration.ConfigurationManager.AppSettings("LicenseServiceURL")
            If String.IsNullOrEmpty(configured) Then Return inURL
            Return configured
        End Function

        ''' <summary>Validates the stored keys for this computer.</summary>
        Public Function ValidateLicenseAtStartup(ByVal computerID As String, ByRef needsActivation As Boolean, ByRef returnMsg As String) As Boolean
            needsActivation = False
            Try
                If Not File.Exists(KeyFile()) Then
                    returnMsg = "No license key is stored."
                    Return False
                End If
                Dim lines() As String = File.ReadAllLines(KeyFile())
                If lines.Length = 0 OrElse lines(0).Trim = "" Then
                    returnMsg = "No license key is stored."
                    Return False
                End If
                Dim computerKey As String = If(lines.Length > 1, lines(1).Trim, "")
                Return ValidateLicense(lines(0).Trim, computerKey, computerID, needsActivation, 0, returnMsg)
            Catch ex As Exception
                returnMsg = ex.Message
                WriteLog("ValidateLicenseAtStartup: " & ex.Message, 1)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Validates a licence key through the library and takes over its features and evaluation
        ''' state. status receives the feature set; needsActivation is set when a valid key has no
        ''' computer key yet.
        ''' </summary>
        Public Function ValidateLicense(ByVal licenseKey As String, ByRef computerKey As String, ByVal computerID As String, ByRef needsActivation As Boolean, ByRef status As Integer, ByRef returnMsg As String) As Boolean
            needsActivation = False
            returnMsg = _license.ValidateLicenseEx(licenseKey, computerID)
            Dim valid As Boolean = _license.IsValid
            FeatureSet = _license.FeatureSet
            FeatureSet1 = _license.FeatureSet1
            IsEvaluation = _license.IsEvaluation
            EvaluationExpired = _license.EvaluationExpired
            EvaluationRemainingDays = _license.EvaluationRemainingDays
            status = FeatureSet
            If valid Then
                ActivationKey = licenseKey
                needsActivation = String.IsNullOrEmpty(computerKey)
            End If
            Return valid
        End Function

        ''' <summary>Activates a licence key for a computer with the licence service.</summary>
        Public Function ActivateLicense(ByVal webServiceURL As String, ByVal licenseKey As String, ByVal computerID As String, ByRef computerKey As String, ByRef response As String) As Boolean
            If IsNothing(computerKey) Then computerKey = ""
            Dim activated As Boolean = _license.ActivateLicense(ServiceURL(webServiceURL), licenseKey, computerID, computerKey, response)
            If activated Then ActivationKey = licenseKey
            Return activated
        End Function

        ''' <summary>Whether the licence service answers; trialAccess receives its reply.</summary>
        Public Function AccessService(ByVal webServiceURL As String, ByRef trialAccess As String, ByRef expireDate As Date) As Boolean
            Dim response As String = ""
            Dim answered As Boolean = _license.PingServer(ServiceURL(webServiceURL), response)
            trialAccess = response
            If answered And EvaluationRemainingDays > 0 Then expireDate = Date.Today.AddDays(EvaluationRemainingDays)
            Return answered
        End Function

        Public Sub StoreKey(ByVal licenseKey As String, ByVal computerKey As String)
            Try
                File.WriteAllLines(KeyFile(), New String() {licenseKey, computerKey})
            Catch ex As Exception
                WriteLog("StoreKey: " & ex.Message, 1)
            End Try
        End Sub

        Public Sub DeleteKeys()
            Try
                If File.Exists(KeyFile()) Then File.Delete(KeyFile())
            Catch ex As Exception
                WriteLog("DeleteKeys: " & ex.Message, 1)
            End Try
            ActivationKey = ""
            FeatureSet = 0
            FeatureSet1 = 0
            IsEvaluation = False
            EvaluationExpired = False
            EvaluationRemainingDays = 0
        End Sub
    End Class
End Namespace
