Imports System.IO
Imports System.Security

''' <summary>
''' The files of a stored cloud connection: list, copy down and copy up, through the client that the
''' program uses for its type elsewhere (Amazon S3: the cloud library's Amazons3; FTP: Kellerman's FTP;
''' SharePoint: the SharePoint client). Another type reaches its files where a field names a folder this
''' computer reaches (a synced cloud folder or a network share).
''' </summary>
Public Class clsCloudFolders
    Private ReadOnly _type As String
    Private ReadOnly _root As String
    Private ReadOnly _fields As String()
    Private _s3 As nsoftware.CloudStorage.Amazons3
    Private _ftp As KellermanSoftware.NetFtpLibrary.FTP
    Private _ftpFolder As String
    Private _sp As Microsoft.SharePoint.Client.ClientContext
    Private _names As List(Of String)

    ''' <summary>inFields are the connection's four stored fields, as frmCloudStorage saves them for its type.</summary>
    Public Sub New(ByVal inType As String, ByVal inLocation As String, ParamArray inFields As String())
        _type = If(inType, "").ToLower
        _root = If(inLocation, "").Trim
        _fields = inFields
    End Sub

    ''' <summary>Connects and lists the files; False when the location can't be reached.</summary>
    Public ReadOnly Property IsReachable As Boolean
        Get
            If _names IsNot Nothing Then Return True
            Try
                _names = ListNames()
            Catch ex As Exception
                WriteLog("clsCloudFolders (" & _type & "): " & ex.Message, 1)
            End Try
            Return _names IsNot Nothing
        End Get
    End Property

    Public Function ListFiles() As List(Of String)
        If Not IsReachable Then Return New List(Of String)
        Dim names As New List(Of String)(_names)
        names.Sort()
        Return names
    End Function

    Private Function ListNames() As List(Of String)
        Dim names As New List(Of String)
        Select Case _type
            Case "amazons3"
                ' field 1 the access key, 2 the secret key, 3 the bucket
                _s3 = New nsoftware.CloudStorage.Amazons3 With {.AccessKey = _fields(0), .SecretKey = _fields(1), .Bucket = _fields(2)}
                ' keys ending in "/" are the folder markers of the released files
                AddHandler _s3.OnObjectList, Sub(s, e) If Not e.ObjectName.EndsWith("/") Then names.Add(e.ObjectName)
                _s3.ListObjects()
            Case "ftp"
                ' field 1 the address (host[:port][/folder]), 2 the user, 3 the password
                Dim address As New Uri(If(_fields(0).Contains("://"), _fields(0), "ftp://" & _fields(0)))
                _ftp = New KellermanSoftware.NetFtpLibrary.FTP("YOUR_FTP_LICENSE_USER", "YOUR_FTP_LICENSE_KEY")
                _ftp.HostAddress = address.Host
                _ftp.Port = address.Port
                _ftpFolder = address.AbsolutePath.Trim("/"c)
                _ftp.UserName = _fields(1)
                _ftp.Password = _fields(2)
                _ftp.OverwriteFiles = True
                _ftp.Proxy.Type = KellermanSoftware.NetFtpLibrary.ProxyType.None
                _ftp.Connect()
                names.AddRange(_ftp.GetFileNames(_ftpFolder))
            Case "sharepoint"
                ' field 1 the site, 2 the user, 3 the password, 4 the library's title
                Dim securePassword As New SecureString()
                For Each c As Char In _fields(2)
                    securePassword.AppendChar(c)
                Next
                _sp = New Microsoft.SharePoint.Client.ClientContext(_fields(0))
                _sp.Credentials = New Microsoft.SharePoint.Client.SharePointOnlineCredentials(_fields(1), securePassword)
                Dim library = _sp.Web.Lists.GetByTitle(_fields(3)).RootFolder
                _sp.Load(library, Function(k) k.Name, Function(k) k.Files)
                _sp.ExecuteQuery()
                For Each f In library.Files
                    names.Add(f.Name)
                Next
            Case Else
                If _root = "" OrElse Not Directory.Exists(_root) Then Return Nothing
                For Each f As String In Directory.GetFiles(_root)
                    names.Add(Path.GetFileName(f))
                Next
        End Select
        Return names
    End Function

    ''' <summary>The server-relative address of a file in the SharePoint library.</summary>
    Private Function SharePointUrl(ByVal inName As String) As String
        Return New Uri(_fields(0)).AbsolutePath.TrimEnd("/"c) & "/" & _fields(3) & "/" & inName
    End Function

    Public Function Download(ByVal inName As String, ByVal inToFolder As String) As Boolean
        Try
            ' an S3 key may name folders ("Batch7/scan.pdf"): the file goes into the folder as its last part
            Dim target As String = Path.Combine(inToFolder, Path.GetFileName(inName))
            Select Case _type
                Case "amazons3"
                    _s3.LocalFile = target
                    _s3.GetObject(inName)
                Case "ftp"
                    _ftp.DownloadFile(_ftpFolder & "/" & inName, target)
                Case "sharepoint"
                    Using info = Microsoft.SharePoint.Client.File.OpenBinaryDirect(_sp, SharePointUrl(inName)), fs As FileStream = File.Create(target)
                        info.Stream.CopyTo(fs)
                    End Using
                Case Else
                    File.Copy(Path.Combine(_root, inName), target, True)
            End Select
            Return True
        Catch ex As Exception
            WriteLog("clsCloudFolders.Download (" & _type & "): " & ex.Message, 1)
            Return False
        End Try
    End Function

    Public Function Upload(ByVal inFile As String, ByVal inName As String) As Boolean
        Try
            Select Case _type
                Case "amazons3"
                    _s3.LocalFile = inFile
                    _s3.CreateObject(inName)
                Case "ftp"
                    _ftp.UploadFile(inFile, _ftpFolder & "/" & inName)
                Case "sharepoint"
                    Using fs As FileStream = File.OpenRead(inFile)
                        Microsoft.SharePoint.Client.File.SaveBinaryDirect(_sp, SharePointUrl(inName), fs, True)
                    End Using
                Case Else
                    File.Copy(inFile, Path.Combine(_root, inName), True)
            End Select
            Return True
        Catch ex As Exception
            WriteLog("clsCloudFolders.Upload (" & _type & "): " & ex.Message, 1)
            Return False
        End Try
    End Function
End Class
