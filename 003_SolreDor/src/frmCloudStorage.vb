''' <summary>
''' Dialog for adding or editing one cloud storage entry, made of a name, a provider type, an I/O
''' type and four provider-specific values held in txtCloud1 to txtCloud4. The constructor fills the
''' controls and sets btnSave to Add or Update. SetCloudUI relabels and shows the four fields for
''' the chosen type, both at start and whenever cmbCloudType changes. The authenticate button reads
''' the current text boxes and signs in with the matching CloudStorage component or with SharePoint
''' client credentials; it reports the outcome in lblAuthResponse, and for OAuth types it writes the
''' returned authorization into txtCloud4. Saving passes the controls' text to ModDB and closes with
''' DialogResult OK.
''' </summary>
Public Class frmCloudStorage
    ''' <summary>
    ''' These keep the provider values given to the constructor. Sign-in reads the text boxes, so
    ''' edits to txtCloud1 and txtCloud2 after opening reach it.
    ''' </summary>
    Private oathField1 As String = ""
    Private oathField2 As String = ""
    Private oathField3 As String = ""
    ''' <summary>
    ''' Each OAuth sign-in attempt overwrites oathField4 with its result and then copies it back
    ''' into txtCloud4, so a failed attempt puts back whatever value the field last held.
    ''' </summary>
    Private oathField4 As String = ""
    ''' <summary>
    ''' Only inID is compared against anything; the other arguments are copied into controls and
    ''' fields, and although they are passed ByRef, none is assigned back.
    ''' </summary>
    Public Sub New(inID As String, ByRef inname As String, ByRef inType As String, ByRef iotype As String, ByRef inString1 As String, ByRef instring2 As String, ByRef instring3 As String, ByRef instring4 As String)

        InitializeComponent()
        txtCloud1.Text = inString1
        txtCloud2.Text = instring2
        txtCloud3.Text = instring3
        txtCloud4.Text = instring4
        oathField1 = inString1
        oathField2 = instring2
        oathField3 = instring3
        oathField4 = instring4
        cmbCloudType.Text = inType
        txtCloudStorageName.Text = inname
        cmbCloudIOType.Text = iotype

        ' inID is either the literal "Add" or the ID of the record to update; for updates it is
        ' kept in btnSave.Tag for cmdOK_Click to read.
        If inID = "Add" Then
            btnSave.Text = "Add"
        Else
            btnSave.Text = "Update"
            btnSave.Tag = inID
        End If
        ' This runs after the text boxes are filled, so it changes only labels, widths and
        ' visibility, never the values; an inType of Nothing makes the ToLower call inside throw.
        SetCloudUI(inType)

        ' The same key string is given to each of the six components below.
        Dim CloudStorageKey As String = "YOUR_CLOUDSTORAGE_RUNTIME_LICENSE"

        ' Set the license key
        Oauth1.RuntimeLicense = CloudStorageKey
        Onedrive1.RuntimeLicense = CloudStorageKey
        Googledrive1.RuntimeLicense = CloudStorageKey
        Amazons31.RuntimeLicense = CloudStorageKey
        Dropbox1.RuntimeLicense = CloudStorageKey
        Box1.RuntimeLicense = CloudStorageKey

    End Sub
    ''' <summary>
    ''' Labels that a case does not touch keep their previous state, and a type that matches no case
    ''' changes nothing except hiding the bucket list. For example, switching from ftp to dropbox
    ''' shows lblCLoud4 again because the dropbox case sets it, while lblCloud3 stays hidden.
    ''' </summary>
    Private Sub SetCloudUI(ByVal InType As String)
        cmbAWSBuckets.Visible = False
        lblawsBuckets.Visible = False
        ' Matching ignores case, so "AmazonS3" and "amazons3" select the same branch.
        Select Case InType.ToLower
            Case "amazons3"
                lblCloud1.Text = "Access Key"
                lblCloud1.Visible = True
                txtCloud1.Width = 350
                lblCloud2.Text = "Secret Key"
                lblCloud2.Visible = True
                lblCloud3.Text = "Bucket"
                txtCloud3.PasswordChar = Nothing
                txtCloud3.Width = 350
                lblCloud3.Visible = True
                lblCLoud4.Text = "Authorization"
                lblCLoud4.Visible = True
                cmbAWSBuckets.Visible = True
                lblawsBuckets.Visible = True
            ' These four types share OAuth sign-in, so field 4 later receives the authorization
            ' from btnAuthenticateCloud_Click, and field 3 is hidden.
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

        End Select
        ' Each text box simply follows its label's visibility, so the cases above only need to set
        ' the labels.
        txtCloud1.Visible = lblCloud1.Visible
        txtCloud2.Visible = lblCloud2.Visible
        txtCloud3.Visible = lblCloud3.Visible
        txtCloud4.Visible = lblCLoud4.Visible
    End Sub

    Private Sub cmbCloudType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbCloudType.SelectedIndexChanged
        ' An empty selection is skipped, so the layout stays as it was.
        If cmbCloudType.Text <> "" Then
            SetCloudUI(cmbCloudType.Text)
        End If
    End Sub

    ''' <summary>
    ''' Add or update is chosen from the button caption the constructor set. Only the name, type and
    ''' I/O type are required; the four provider fields may be empty.
    ''' </summary>
    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim ID As String = ""
        If txtCloudStorageName.Text <> "" And cmbCloudType.Text <> "" And cmbCloudIOType.Text <> "" Then
            If btnSave.Text.ToLower = "add" Then
                ModDB.DBAddCloudStorage(txtCloudStorageName.Text, cmbCloudType.Text, cmbCloudIOType.Text, txtCloud1.Text, txtCloud2.Text, txtCloud3.Text, txtCloud4.Text)
            Else
                ' For the Update case the constructor stored the record ID in Tag.
                ID = btnSave.Tag
                ModDB.DBUpdateCloudStorage(ID, txtCloudStorageName.Text, cmbCloudType.Text, cmbCloudIOType.Text, txtCloud1.Text, txtCloud2.Text, txtCloud3.Text, txtCloud4.Text)
            End If
            ' Setting DialogResult before Close lets the caller tell a save from a cancel.
            DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        Else
            MsgBox("Please enter data into all required fields to create a new Cloud Storage object.")
        End If
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btnAuthenticateCloud_Click(sender As Object, e As EventArgs) Handles btnAuthenticateCloud.Click
        Dim AuthDate As Date
        If cmbCloudType.Text = "" Then Exit Sub
        ' The bucket list is cleared for every type, so buckets from an earlier S3 sign-in
        ' disappear even for ftp and sftp, whose branches do nothing else.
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
                    ' ListBuckets raises OnBucketList once per bucket, and that handler fills
                    ' cmbAWSBuckets. Success is judged only by whether any bucket arrived, so
                    ' valid keys for an account with no buckets still show as failed.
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
                    ' If GetAuthorization throws, oathField4 keeps its previous value, and
                    ' txtCloud4 and Box1 receive that value after the Try.
                    oathField4 = Oauth1.GetAuthorization
                    AuthDate = Now
                    ' AccessTokenExp is treated as seconds, so signing in at 10:00 with a value of
                    ' 3600 shows an expiry of 11:00.
                    AuthDate = AuthDate.AddSeconds(Oauth1.AccessTokenExp)
                    ModCCP.IRSession.BoxExpires = AuthDate
                    lblAuthResponse.Text = "Box.net OAUth Authenticated, key expires at " & AuthDate.ToShortTimeString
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
                    oathField4 = Oauth1.GetAuthorization
                    AuthDate = Now
                    AuthDate = AuthDate.AddSeconds(Oauth1.AccessTokenExp)
                    ' The Dropbox expiry is written to the same BoxExpires session field that the
                    ' Box branch uses.
                    ModCCP.IRSession.BoxExpires = AuthDate
                    lblAuthResponse.Text = "DropBox OAUth Authenticated, key expires at " & AuthDate.ToShortTimeString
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
                ' Google Drive and OneDrive set AuthorizationScope, but Box and Dropbox do not, so
                ' they keep whatever scope an earlier sign-in on the same Oauth1 instance left in
                ' this dialog.
                Oauth1.AuthorizationScope = "https://www.googleapis.com/auth/drive"
                Try
                    oathField4 = Oauth1.GetAuthorization()
                    AuthDate = Now
                    AuthDate = AuthDate.AddSeconds(Oauth1.AccessTokenExp)
                    ' Google Drive keeps its expiry in its own session field, googleDriveExpires.
                    ModCCP.IRSession.googleDriveExpires = AuthDate
                    lblAuthResponse.Text = "Google Drive Authenticated, key expires at " & AuthDate.ToShortTimeString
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
                Oauth1.AuthorizationScope = "offline_access files.readwrite files.readwrite.all"
                Try
                    oathField4 = Oauth1.GetAuthorization
                    AuthDate = Now
                    AuthDate = AuthDate.AddSeconds(Oauth1.AccessTokenExp)
                    ' As with Dropbox, the OneDrive expiry goes into BoxExpires.
                    ModCCP.IRSession.BoxExpires = AuthDate
                    lblAuthResponse.Text = "OneDrive OAUth Authenticated, key expires at " & AuthDate.ToShortTimeString
                    lblAuthResponse.ForeColor = Color.LightGreen
                Catch ex As Exception
                    lblAuthResponse.Text = "OneDrive Authentication Failed"
                    lblAuthResponse.ForeColor = Color.Salmon
                End Try
                txtCloud4.Text = oathField4
                Onedrive1.Authorization = oathField4

            Case "sharepoint"
                ' The text boxes are copied into the session first because the SharePoint helpers
                ' below read their inputs from ModCCP.IRSession, not from the form.
                ModCCP.IRSession.SharepointURI = txtCloud1.Text
                ModCCP.IRSession.SharepointUser = txtCloud2.Text
                ModCCP.IRSession.SharepointPwd = txtCloud3.Text
                ModCCP.IRSession.SharepointFolder = txtCloud4.Text
                ListSharePointAllDocumentsfromLibrary()

            Case "ftp"

            Case "sftp"



        End Select
    End Sub
    ''' <summary>
    ''' This method stops early with the failure message when no context could be built; otherwise
    ''' the library title from field 4 selects the list whose root folder is queried.
    ''' </summary>
    Private Sub ListSharePointAllDocumentsfromLibrary()
        ' Connect to the SharePoint Online site

        Dim clientContext = GetSPOContext()
        If clientContext Is Nothing Then
            lblAuthResponse.Text = "Sharepoint Authentication Failed"
            lblAuthResponse.ForeColor = Color.Salmon
            Exit Sub
        End If
        ' Get targeted list
        Dim libraryName As String = ModCCP.IRSession.SharepointFolder
        ' GetByTitle and RootFolder only build the request, and nothing is sent until ExecuteQuery
        ' in GetFoldersAndFiles, so a wrong title or bad credentials show up there.
        Dim rootList As Microsoft.SharePoint.Client.List = clientContext.Web.Lists.GetByTitle(libraryName)

        ' Get root folder
        Dim rootFolder As Microsoft.SharePoint.Client.Folder = rootList.RootFolder

        GetFoldersAndFiles(rootFolder, clientContext)
        ' GetFoldersAndFiles catches its own exceptions, so Dispose is reached after the query has
        ' been attempted.
        clientContext.Dispose()

    End Sub
    ''' <summary>
    ''' This requests the folder's name, files and subfolders in one round trip without descending
    ''' into subfolders. The label reports success only if ExecuteQuery returns, and any exception
    ''' reports failure.
    ''' </summary>
    Private Sub GetFoldersAndFiles(mainFolder As Microsoft.SharePoint.Client.Folder, clientContext As Microsoft.SharePoint.Client.ClientContext)
        Try
            ' Load list of folders and files in the current folder
            clientContext.Load(mainFolder, Function(k) k.Name, Function(k As Microsoft.SharePoint.Client.Folder) k.Files, Function(k As Microsoft.SharePoint.Client.Folder) k.Folders)
            clientContext.ExecuteQuery()
            lblAuthResponse.Text = "SharePoint Authentication Succesfull"
            lblAuthResponse.ForeColor = Color.LightGreen
        Catch ex As Exception
            lblAuthResponse.Text = "Sharepoint Authentication Failed"
            lblAuthResponse.ForeColor = Color.Salmon

        End Try
    End Sub
    ''' <summary>
    ''' Any exception while building the context yields Nothing, which the caller treats as a failed
    ''' sign-in.
    ''' </summary>
    Private Function GetSPOContext() As Microsoft.SharePoint.Client.ClientContext
        Try
            Dim username As String = ModCCP.IRSession.SharepointUser
            Dim sharePointURL As String = ModCCP.IRSession.SharepointURI
            Dim securePassword As String = ModCCP.IRSession.SharepointPwd

            ' SharePointOnlineCredentials takes the password as a SecureString, so it is built one
            ' character at a time; an empty password gives an empty SecureString.
            Dim passWord = New System.Security.SecureString()
            For Each c As Char In securePassword
                passWord.AppendChar(c)
            Next

            Dim clientContext = New Microsoft.SharePoint.Client.ClientContext(sharePointURL)
            clientContext.Credentials = New Microsoft.SharePoint.Client.SharePointOnlineCredentials(username, passWord)
            Return clientContext
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Private Sub AlertClicked(alertId As Long)
    End Sub

    Private Sub Amazons31_OnBucketList(sender As Object, e As nsoftware.CloudStorage.Amazons3BucketListEventArgs) Handles Amazons31.OnBucketList
        ' The list is cleared before each ListBuckets call, so it holds only the names reported by
        ' the latest call.
        cmbAWSBuckets.Items.Add(e.BucketName)

    End Sub

End Class
