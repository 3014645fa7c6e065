' Edits one cloud storage definition (a name, a provider type, an I/O type and four
' general-purpose credential fields) and saves it through ModDB as either a new record or an
' update. The constructor fills the form, picks Add or Update mode from inID and calls SetCloudUI,
' which relabels and shows or hides the four text boxes to suit the provider; picking another
' provider in the combo does the same. The authenticate button reads the current text boxes and
' tries the chosen provider. Amazon S3 lists buckets through the OnBucketList event, the OAuth
' providers get an authorization string that is written into txtCloud4, and SharePoint loads the
' root folder of a library. Results appear only in lblAuthResponse, and saving does not depend on
' a successful check.
Imports System.Data.SqlClient
Imports System.IO
Imports nsoftware.CloudStorage
Imports nsoftware.async.CloudStorage
Imports System.Security.Cryptography.X509Certificates
Imports System.Net
Imports nsoftware
Imports Newtonsoft.Json.Linq
Imports RestSharp
Imports Newtonsoft.Json
Imports DevComponents.DotNetBar
Imports System.Net.Mail
Imports Microsoft.SharePoint.Client
Imports System.Security
Public Class frmCloudStorage
    ''' <summary>
    ''' Only oathField4 is ever rewritten after construction, by each OAuth branch of the
    ''' authenticate handler, which then copies it into txtCloud4 and the provider component.
    ''' </summary>
    Private oathField1 As String = ""
    Private oathField2 As String = ""
    Private oathField3 As String = ""
    Private oathField4 As String = ""
    ''' <summary>
    ''' inID is either the literal "Add" or the key of an existing record; the key is kept in
    ''' btnSave.Tag for the update call. The other arguments are ByRef but never assigned, so the
    ''' caller's variables are left unchanged.
    ''' </summary>
    Public Sub New(inID As String, ByRef inname As String, ByRef inType As String, ByRef iotype As String, ByRef inString1 As String, ByRef instring2 As String, ByRef instring3 As String, ByRef instring4 As String)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        txtCloud1.Text = inString1
        txtCloud2.Text = instring2
        txtCloud3.Text = instring3
        txtCloud4.Text = instring4
        ' These copies hold the values passed at construction; authorization reads the
        ' textboxes, so changes typed into txtCloud1/txtCloud2 after opening are used there.
        oathField1 = inString1
        oathField2 = instring2
        oathField3 = instring3
        oathField4 = instring4
        cmbCloudType.Text = inType
        txtCloudStorageName.Text = inname

        cmbCloudIOType.Text = iotype
        If inID = "Add" Then
            btnSave.Text = "Add"
        Else
            btnSave.Text = "Update"
            btnSave.Tag = inID
        End If
        ' Called directly with inType so the labels match the loaded record, whether or not
        ' setting cmbCloudType.Text above raised its change event.
        SetCloudUI(inType)
        ' The same runtime license is given to the OAuth helper and to every provider component
        ' before the authenticate handler can use any of them.
        Dim sRuntimeLicense As String
        sRuntimeLicense = "YOUR_CLOUDSTORAGE_RUNTIME_LICENSE"
        Oauth1.RuntimeLicense = sRuntimeLicense
        Onedrive1.RuntimeLicense = sRuntimeLicense
        Googledrive1.RuntimeLicense = sRuntimeLicense
        Amazons31.RuntimeLicense = sRuntimeLicense
        Dropbox1.RuntimeLicense = sRuntimeLicense
        Box1.RuntimeLicense = sRuntimeLicense

    End Sub

    ''' <summary>
    ''' The type is matched without regard to case. The bucket picker is hidden first for every
    ''' type, so only amazons3 shows it. An unknown type falls to Case Else and leaves the labels as
    ''' they were. At the end each text box takes its label's visibility, so a field shows only when
    ''' its label does.
    ''' </summary>
    Private Sub SetCloudUI(InType As String)
        cmbAWSBuckets.Visible = False
        lblawsBuckets.Visible = False
        Select Case InType.ToLower
            Case "amazons3"
                lblCloud1.Text = "Access Key"
                lblCloud1.Visible = True
                txtCloud1.Width = 350

                lblCloud2.Text = "Secret Key"
                lblCloud2.Visible = True
                lblCloud3.Text = "Bucket"
                txtCloud3.PasswordChar = ""
                txtCloud3.Width = 350
                lblCloud3.Visible = True
                lblCLoud4.Text = "Authorization"
                lblCLoud4.Visible = True
                cmbAWSBuckets.Visible = True
                lblawsBuckets.Visible = True
            ' The OAuth providers hide the third field; the fourth holds the authorization string
            ' that the authenticate handler fills in.
            Case "dropbox", "googledrive", "onedrive", "box"
                lblCloud1.Text = "Client ID"
                txtCloud1.Width = 350
                lblCloud1.Visible = True
                lblCloud2.Text = "Secret Key"
                lblCloud2.Visible = True
                lblCLoud4.Text = "Authorization"
                lblCLoud4.Visible = True
                lblCloud1.Visible = True
                lblCloud2.Visible = True
                lblCloud3.Visible = False
            Case "sharepoint"
                lblCloud1.Text = "Sharepoint URL"
                txtCloud1.Width = 450
                lblCloud1.Visible = True
                lblCloud2.Text = "UserName"
                lblCloud2.Visible = True
                lblCloud3.Text = "Sharepoint Password"
                lblCloud3.Visible = True
                txtCloud3.PasswordChar = "*"
                lblCLoud4.Text = "SharePoint Library"
                lblCLoud4.Visible = True
            ' FTP hides the fourth field, while SFTP uses it for a root directory.
            Case "ftp"
                lblCloud1.Text = "FTP Address"
                lblCloud1.Visible = True
                txtCloud1.Width = 222
                lblCloud2.Text = "FTP UserName"
                lblCloud2.Visible = True
                lblCloud3.Text = "FTP Password"
                txtCloud3.PasswordChar = "*"
                lblCloud3.Visible = True
                lblCLoud4.Visible = False
            Case "sftp"
                lblCloud1.Text = "SFTP Address"
                lblCloud1.Visible = True
                txtCloud1.Width = 222
                lblCloud2.Text = "SFTP UserName"
                lblCloud2.Visible = True
                lblCloud3.Text = "SFTP Password"
                txtCloud3.PasswordChar = "*"
                lblCloud3.Visible = True
                lblCLoud4.Text = "SFTP Root Directory"
                lblCLoud4.Visible = True
            Case Else
        End Select
        txtCloud1.Visible = lblCloud1.Visible
        txtCloud2.Visible = lblCloud2.Visible
        txtCloud3.Visible = lblCloud3.Visible
        txtCloud4.Visible = lblCLoud4.Visible
    End Sub

    Private Sub cmbCloudType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbCloudType.SelectedIndexChanged
        ' Skips an empty selection so the current layout is kept, instead of falling to Case Else
        ' and hiding the bucket picker.
        If cmbCloudType.Text = "" Then Exit Sub
        SetCloudUI(cmbCloudType.Text)

    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' Name, type and I/O type must all be non-empty, while the four credential fields may be
        ' blank. The mode comes from the button caption set in the constructor. A dialog opened
        ' with inID "Add" shows "Add" and inserts a record; any other inID shows "Update" and
        ' passes the key held in Tag.
        If Not txtCloudStorageName.Text = "" And Not cmbCloudType.Text = "" And Not cmbCloudIOType.Text = "" Then
            If btnSave.Text.ToLower = "add" Then
                ModDB.DBAddCloudStorage(txtCloudStorageName.Text, cmbCloudType.Text, cmbCloudIOType.Text, txtCloud1.Text, txtCloud2.Text,
                    txtCloud3.Text, txtCloud4.Text)
            Else
                ModDB.DBUpdateCloudStorage(btnSave.Tag, txtCloudStorageName.Text, cmbCloudType.Text, cmbCloudIOType.Text, txtCloud1.Text, txtCloud2.Text, txtCloud3.Text, txtCloud4.Text)
            End If
            ' OK tells the caller that a record was written; the cancel path below returns Cancel
            ' without saving.
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Else
            MsgBox("Please enter data into all required fields to create a new Cloud Storage object.")
        End If

    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Does nothing until a type is chosen. The bucket list is cleared on every click so repeated
    ''' attempts don't add the same names again.
    ''' </summary>
    Private Sub btnAuthenticateCloud_Click(sender As Object, e As EventArgs) Handles btnAuthenticateCloud.Click

        Dim expiryTime As DateTime
        If cmbCloudType.Text = "" Then Exit Sub
        cmbAWSBuckets.Items.Clear()
        Select Case cmbCloudType.Text.ToLower
            Case "amazons3"
                Amazons31.AccessKey = txtCloud1.Text
                Amazons31.SecretKey = txtCloud2.Text
                ' The bucket comes from txtCloud3, so a value typed after opening is used.
                Amazons31.Bucket = txtCloud3.Text
                cmbAWSBuckets.Visible = True
                lblawsBuckets.Visible = True
                cmbAWSBuckets.Items.Clear()
                Try
                    ' ListBuckets raises OnBucketList once per bucket, and the handler adds each
                    ' name to cmbAWSBuckets. Success is therefore judged by the combo holding at
                    ' least one item, so an account with no buckets is reported as failed.
                    Amazons31.ListBuckets()
                    If cmbAWSBuckets.Items.Count > 0 Then
                        lblAuthResponse.Text = "Amazon S3 Authenticated"
                        lblAuthResponse.ForeColor = Color.LightGreen
                    Else
                        lblAuthResponse.Text = "Amazon S3 Authentication Failed"
                        lblAuthResponse.ForeColor = Color.Salmon
                    End If

                Catch ex As Exception
                    lblAuthResponse.Text = "Amazon S3 Authentication Failed"
                    lblAuthResponse.ForeColor = Color.Salmon
                End Try
            Case "box"
                Oauth1.ClientId = txtCloud1.Text
                Oauth1.ClientSecret = txtCloud2.Text
                Oauth1.ServerAuthURL = "https://app.box.com/api/oauth2/authorize"
                Oauth1.ServerTokenURL = "https://api.box.com/oauth2/token"
                Try
                    ' GetAuthorization returns the authorization string. AccessTokenExp is taken
                    ' as a number of seconds and added to the local time: 3600 at 14:00 shows an
                    ' expiry of 15:00. If the call throws, oathField4 keeps its earlier value, and
                    ' the two lines after the Try still copy that value into txtCloud4 and Box1.
                    oathField4 = Oauth1.GetAuthorization()
                    expiryTime = Now()
                    expiryTime = expiryTime.AddSeconds(Oauth1.AccessTokenExp)
                    ModCCP.IRSession.BoxExpires = expiryTime
                    lblAuthResponse.Text = "Box.net OAUth Authenticated, key expires at " & expiryTime.ToShortTimeString
                    lblAuthResponse.ForeColor = Color.LightGreen
                Catch ex As Exception
                    lblAuthResponse.Text = "Box.net Authentication Failed"
                    lblAuthResponse.ForeColor = Color.Salmon
                End Try
                txtCloud4.Text = oathField4
                Box1.Authorization = oathField4

            Case "dropbox"
                Oauth1.ClientId = txtCloud1.Text
                Oauth1.ClientSecret = txtCloud2.Text
                Oauth1.ServerAuthURL = "https://www.dropbox.com/oauth2/authorize"
                Oauth1.ServerTokenURL = "https://api.dropboxapi.com/oauth2/token"
                Try
                    ' Same sequence as the Box branch with Dropbox endpoints; the expiry is
                    ' written to the same session field the Box branch uses.
                    oathField4 = Oauth1.GetAuthorization()
                    expiryTime = Now()
                    expiryTime = expiryTime.AddSeconds(Oauth1.AccessTokenExp)
                    ModCCP.IRSession.BoxExpires = expiryTime
                    lblAuthResponse.Text = "DropBox OAUth Authenticated, key expires at " & expiryTime.ToShortTimeString
                    lblAuthResponse.ForeColor = Color.LightGreen
                Catch ex As Exception
                    lblAuthResponse.Text = "DropBox Authentication Failed"
                    lblAuthResponse.ForeColor = Color.Salmon
                End Try
                txtCloud4.Text = oathField4
                Dropbox1.Authorization = oathField4

            Case "googledrive"
                Oauth1.ClientId = txtCloud1.Text
                Oauth1.ClientSecret = txtCloud2.Text
                Oauth1.ServerAuthURL = "https://accounts.google.com/o/oauth2/auth"
                Oauth1.ServerTokenURL = "https://accounts.google.com/o/oauth2/token"
                ' Oauth1 is a single shared component, so a scope assigned here stays on it for
                ' later Box or Dropbox attempts in this dialog, since those branches assign none.
                Oauth1.AuthorizationScope = "https://www.googleapis.com/auth/drive"
                Try
                    oathField4 = Oauth1.GetAuthorization()
                    expiryTime = Now()
                    expiryTime = expiryTime.AddSeconds(Oauth1.AccessTokenExp)
                    ModCCP.IRSession.googleDriveExpires = expiryTime
                    lblAuthResponse.Text = "Google Drive Authenticated, key expires at " & expiryTime.ToShortTimeString
                    lblAuthResponse.ForeColor = Color.LightGreen
                Catch ex As Exception
                    lblAuthResponse.Text = "GoogleDrive Authentication Failed"
                    lblAuthResponse.ForeColor = Color.Salmon
                End Try
                txtCloud4.Text = oathField4
                Googledrive1.Authorization = oathField4

            Case "onedrive"
                Oauth1.ClientId = txtCloud1.Text
                Oauth1.ClientSecret = txtCloud2.Text
                Oauth1.ServerAuthURL = "https://login.microsoftonline.com/common/oauth2/v2.0/authorize"
                Oauth1.ServerTokenURL = "https://login.microsoftonline.com/common/oauth2/v2.0/token"
                ' offline_access requests a refresh token along with file read/write permissions.
                Oauth1.AuthorizationScope = "offline_access files.readwrite files.readwrite.all"
                Try
                    oathField4 = Oauth1.GetAuthorization()
                    expiryTime = Now()
                    expiryTime = expiryTime.AddSeconds(Oauth1.AccessTokenExp)
                    ModCCP.IRSession.BoxExpires = expiryTime
                    lblAuthResponse.Text = "OneDrive OAUth Authenticated, key expires at " & expiryTime.ToShortTimeString
                    lblAuthResponse.ForeColor = Color.LightGreen
                Catch ex As Exception
                    lblAuthResponse.Text = "OneDrive Authentication Failed"
                    lblAuthResponse.ForeColor = Color.Salmon
                End Try
                txtCloud4.Text = oathField4
                Onedrive1.Authorization = oathField4

            Case "sharepoint"
                ' The SharePoint settings go through session fields rather than arguments.
                ' GetSPOContext reads them back, so they must be set before the call below.
                ModCCP.IRSession.SharepointURI = txtCloud1.Text
                ModCCP.IRSession.SharepointUser = txtCloud2.Text
                ModCCP.IRSession.SharepointPwd = txtCloud3.Text
                ModCCP.IRSession.SharepointFolder = txtCloud4.Text
                ListSharePointAllDocumentsfromLibrary()

            ' The FTP and SFTP types have no check here; clicking the button leaves
            ' lblAuthResponse unchanged.
            Case "ftp"
            Case "sftp"
        End Select
    End Sub

    ''' <summary>
    ''' context is Nothing only if building it threw; the credentials themselves are not tested
    ''' until ExecuteQuery runs in GetFoldersAndFiles. GetByTitle only builds a deferred query, so
    ''' an unknown library title is also caught there, not here. The context is disposed once the
    ''' check finishes.
    ''' </summary>
    Private Sub ListSharePointAllDocumentsfromLibrary()

        Dim context = GetSPOContext()
        If context Is Nothing Then
            lblAuthResponse.Text = "Sharepoint Authentication Failed"
            lblAuthResponse.ForeColor = Color.Salmon
            Exit Sub
        End If
        Dim libraryName = ModCCP.IRSession.SharepointFolder
        Dim documents = context.Web.Lists.GetByTitle(libraryName).RootFolder
        GetFoldersAndFiles(documents, context)
        context.Dispose()

    End Sub
    Private Sub GetFoldersAndFiles(ByVal mainFolder As Folder, clientContext As ClientContext)
        Try
            ' Load asks for the folder's Name, Files and Folders, and ExecuteQuery sends that
            ' request together with the pending library lookup. Any failure, whether a bad URL,
            ' bad credentials or a missing library, reaches the Catch and is shown as an
            ' authentication failure. Only the top level is read and nothing is recursed.
            clientContext.Load(
      mainFolder,
      Function(k) k.Name,
      Function(k) k.Files,
      Function(k) k.Folders)

            clientContext.ExecuteQuery()
            lblAuthResponse.Text = "SharePoint Authentication Succesfull"
            lblAuthResponse.ForeColor = Color.LightGreen
        Catch ex As Exception
            lblAuthResponse.Text = "Sharepoint Authentication Failed"
            lblAuthResponse.ForeColor = Color.Salmon
        End Try

    End Sub
    ''' <summary>
    ''' The password is copied into a SecureString one character at a time, so an empty password
    ''' gives an empty SecureString. Any exception while building the context or its credentials
    ''' returns Nothing.
    ''' </summary>
    Private Function GetSPOContext() As ClientContext
        Dim context As ClientContext
        'Create a SecureString object from the password characters  
        Try

            Dim userName As String = ModCCP.IRSession.SharepointUser
            Dim siteURL As String = ModCCP.IRSession.SharepointURI
            Dim pwd As String = ModCCP.IRSession.SharepointPwd
            Dim securePassword As New SecureString()
            For Each c As Char In pwd
                securePassword.AppendChar(c)
            Next

            'Create the context  
            context = New Microsoft.SharePoint.Client.ClientContext(siteURL)
            context.Credentials = New Microsoft.SharePoint.Client.SharePointOnlineCredentials(userName, securePassword)
        Catch ex As Exception
            'authentication Error
            Return Nothing
        End Try
        'Return the SharePoint Online context  
        Return context
    End Function

    Private Sub AlertClicked(ByVal alertId As Long)

    End Sub

    ''' <summary>
    ''' Raised by ListBuckets once for each bucket; the names gathered here decide the success test
    ''' in the authenticate handler.
    ''' </summary>
    Private Sub Amazons31_OnBucketList(sender As Object, e As nsoftware.CloudStorage.Amazons3BucketListEventArgs) Handles Amazons31.OnBucketList
        cmbAWSBuckets.Items.Add(e.BucketName)
    End Sub


End Class
