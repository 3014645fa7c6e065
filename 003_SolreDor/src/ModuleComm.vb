' Gathers the shared helpers for the batch run: ASCII string encryption, standard folder paths,
' scanning folders for PDF and image files, daily log files, (S)FTP connections, REST upload, and
' PDF merge or move of processed files. Most routines report problems through WriteLog, which
' chooses a dated log file under GetLogDir and can also echo lines to a trace box registered with
' SetTraceBox. The FTP helpers share the module-level _sftp and _ftp clients: KellermanConnect
' creates and connects one of them, and ftpDirectoryExists and KellermanDisconnect then use it.
' All three pick the client by CommProps.FTPisSecure, so that flag must not change between calls.
Imports System.Text
Imports System.Security.Cryptography
Imports System.Net.Security
Imports System.IO
Imports System.Xml
Imports DevComponents.DotNetBar.Validator
Imports System.Net.Mail
Imports KellermanSoftware.NetFtpLibrary
Imports KellermanSoftware.NetSFtpLibrary
Imports DevComponents.DotNetBar.Rendering
Imports DevComponents.DotNetBar.Layout
Imports System.Net.Http
Imports DevComponents.DotNetBar.Controls
Imports nsoftware.CloudStorage
Imports GdPicture14

Module ModuleComm

    ''' <summary>
    ''' One TripleDES provider is shared by Encrypt and Decrypt2; each call sets Key and Mode again
    ''' before use, so a result does not depend on which key an earlier call used.
    ''' </summary>
    Dim DES As TripleDESCryptoServiceProvider = New TripleDESCryptoServiceProvider
    ''' <summary>
    ''' Hashes a key string into the 16 bytes that become the TripleDES key.
    ''' </summary>
    Dim MD5 As MD5CryptoServiceProvider = New MD5CryptoServiceProvider
    ''' <summary>
    ''' Set only by KellermanConnect when CommProps.FTPisSecure is True, and stays Nothing until
    ''' then.
    ''' </summary>
    Private _sftp As SFTP
    ''' <summary>
    ''' Set only by KellermanConnect when CommProps.FTPisSecure is False.
    ''' </summary>
    Private _ftp As FTP
    ''' <summary>
    ''' Once True, later logging failures in this process stay silent, so the desktop alert appears
    ''' at most once.
    ''' </summary>
    Dim reportedProblem As Boolean
    ''' <summary>
    ''' Stays Nothing until SetTraceBox is called; WriteLog writes to it only while
    ''' IRSession.EnableTracing is on.
    ''' </summary>
    Dim tracebox As RichTextBoxEx

    Public Function MD5Hash(ByVal value As String) As Byte()
        ' The key text is read as ASCII before hashing, so the same string always gives the same
        ' 16-byte key.
        Return MD5.ComputeHash(ASCIIEncoding.ASCII.GetBytes(value))
    End Function

    Function Encrypt(ByVal stringToEncrypt As String, ByVal key As String) As String
        ' A 16-byte MD5 digest is a valid TripleDES key length.
        DES.Key = MD5Hash(key)
        DES.Mode = CipherMode.ECB
        Dim buffer As Byte() = ASCIIEncoding.ASCII.GetBytes(stringToEncrypt)
        ' TransformFinalBlock pads the plaintext, so the output length is a multiple of the 8-byte
        ' block; Base64 makes it storable as text.
        Dim encVal As Byte() = DES.CreateEncryptor().TransformFinalBlock(buffer, 0, buffer.Length)
        Return Convert.ToBase64String(encVal)
    End Function

    ''' <summary>
    ''' Reverses Encrypt when given the same key string. A bad key, bad padding or non-Base64 input
    ''' shows a warning and returns "" instead of throwing, so callers should treat "" as a failure.
    ''' </summary>
    Function Decrypt2(ByVal encryptedString As String, ByVal key As String) As String

        Try
            DES.Key = MD5Hash(key)
            DES.Mode = CipherMode.ECB
            Dim buffer As Byte() = Convert.FromBase64String(encryptedString)
            Dim encVal As Byte() = DES.CreateDecryptor().TransformFinalBlock(buffer, 0, buffer.Length)
            Dim tempVal = ASCIIEncoding.ASCII.GetString(encVal)
            Return tempVal
        Catch ex As Exception
            MessageBox.Show("Invalid Key", "Decryption Failed", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return ""
        End Try

    End Function

    Public Function ShowMessage(ByVal inString As String, ByVal Yesbtn As Boolean, ByVal Nobtn As Boolean, okBtn As Boolean) As MsgBoxResult
        Dim retval As MsgBoxResult
        ' Yes/No needs both flags. Otherwise only okBtn gives OK/Cancel. With neither, no box is
        ' shown and the default MsgBoxResult value of 0 is returned.
        If Yesbtn And Nobtn Then
            retval = MsgBox(inString, MsgBoxStyle.YesNo, )
        ElseIf okBtn Then
            retval = MsgBox(inString, MsgBoxStyle.OkCancel, )
        End If
        Return retval
    End Function

    Public Function MyDocs_Path() As String
        MyDocs_Path = FileIO.SpecialDirectories.MyDocuments
        ' Callers can join a file name directly because of the trailing backslash.
        MyDocs_Path = MyDocs_Path + "\"
    End Function

    Public Function App_Path2() As String
        Return AppDomain.CurrentDomain.BaseDirectory
    End Function

    Public Function Batch_Path() As String
        Dim bPath As String
        ' The folder is only named here, not created.
        bPath = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "LanmeRixBatch")
        Return bPath
    End Function

    Function User_Path() As String
        User_Path = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)
    End Function

    Public Function OpenFolderToCollection(ByVal InFolder As String) As FileItems
        Dim fileName As String, count As Integer, seq As Integer, pdf As Boolean
        Dim filecollection As New FileItems
        WriteLog("   Watching " & InFolder, 2)
        ' Directory.GetDirectories is not recursive, so only subfolders one level down are
        ' scanned. Their files go into the collection before the files of InFolder itself.
        If IRSession.ProcessSubFolders Then
            For Each foundDirectory As String In Directory.GetDirectories(InFolder)
                ' Calling Dir with a pattern restarts Dir's single, process-wide enumeration. Each
                ' subfolder therefore gets a new scan, and nothing inside the loop may call Dir
                ' with a pattern.
                fileName = Dir(foundDirectory & "\*.*", FileAttribute.Normal)
                ' Only the first name returned for each subfolder is logged here; it may be empty.
                WriteLog("     Found " & fileName, 2)
                Do While fileName <> ""    ' Start the loop.
                    ' Extensions are compared in lower case, so .PDF and .Tiff match. Only PDF
                    ' sets the pdf flag; TIFF, JPEG and PNG are added with pdf False, and any
                    ' other extension is skipped.
                    If LCase(Path.GetExtension(fileName)) = ".pdf" Then
                        fileName = System.IO.Path.GetFileName(fileName)
                        pdf = True
                        filecollection.Add(fileName, foundDirectory & "\" & fileName, count, seq, pdf)
                    ElseIf LCase(Path.GetExtension(fileName)) = ".tif" Or LCase(Path.GetExtension(fileName)) = ".tiff" Then
                        fileName = System.IO.Path.GetFileName(fileName)
                        pdf = False
                        filecollection.Add(fileName, foundDirectory & "\" & fileName, count, seq, pdf)
                    ElseIf LCase(Path.GetExtension(fileName)) = ".jpg" Or LCase(Path.GetExtension(fileName)) = ".jpeg" Then
                        fileName = System.IO.Path.GetFileName(fileName)
                        pdf = False
                        filecollection.Add(fileName, foundDirectory & "\" & fileName, count, seq, pdf)
                    ElseIf LCase(Path.GetExtension(fileName)) = ".png" Then
                        fileName = System.IO.Path.GetFileName(fileName)
                        pdf = False
                        filecollection.Add(fileName, foundDirectory & "\" & fileName, count, seq, pdf)
                    End If
                    fileName = Dir()    ' Get next entry.
                Loop
            Next
        End If

        ' The top-level scan runs whether or not subfolders were processed.
        fileName = Dir(InFolder & "\*.*", FileAttribute.Normal)
        Do While fileName <> ""    ' Start the loop.

            If LCase(Path.GetExtension(fileName)) = ".pdf" Then
                fileName = System.IO.Path.GetFileName(fileName)
                pdf = True
                filecollection.Add(fileName, InFolder & "\" & fileName, count, seq, pdf)

            ElseIf LCase(Path.GetExtension(fileName)) = ".tif" Or LCase(Path.GetExtension(fileName)) = ".tiff" Then
                fileName = System.IO.Path.GetFileName(fileName)
                pdf = False
                filecollection.Add(fileName, InFolder & "\" & fileName, count, seq, pdf)
            ElseIf LCase(Path.GetExtension(fileName)) = ".jpg" Or LCase(Path.GetExtension(fileName)) = ".jpeg" Then
                fileName = System.IO.Path.GetFileName(fileName)
                pdf = False
                filecollection.Add(fileName, InFolder & "\" & fileName, count, seq, pdf)
            ElseIf LCase(Path.GetExtension(fileName)) = ".png" Then
                fileName = System.IO.Path.GetFileName(fileName)
                pdf = False
                filecollection.Add(fileName, InFolder & "\" & fileName, count, seq, pdf)
            End If
            fileName = Dir()    ' Get next entry.
        Loop

        Return filecollection

    End Function

    ''' <summary>
    ''' Despite its name, this only lists the given path as a local folder through Dir, with the
    ''' same extension filter as OpenFolderToCollection and no subfolders.
    ''' </summary>
    Public Function OpenCloudStorageToCollection(ByVal InCloudService As String) As FileItems
        Dim fileName As String, count As Integer, seq As Integer, pdf As Boolean
        Dim filecollection As New FileItems
        WriteLog("   Watching CloudStorage" & InCloudService, 2)
        fileName = Dir(InCloudService & "\*.*", FileAttribute.Normal)
        Do While fileName <> ""    ' Start the loop.
            If LCase(Path.GetExtension(fileName)) = ".pdf" Then
                fileName = System.IO.Path.GetFileName(fileName)
                pdf = True
                filecollection.Add(fileName, InCloudService & "\" & fileName, count, seq, pdf)
            ElseIf LCase(Path.GetExtension(fileName)) = ".tif" Or LCase(Path.GetExtension(fileName)) = ".tiff" Then
                fileName = System.IO.Path.GetFileName(fileName)
                pdf = False
                filecollection.Add(fileName, InCloudService & "\" & fileName, count, seq, pdf)
            ElseIf LCase(Path.GetExtension(fileName)) = ".jpg" Or LCase(Path.GetExtension(fileName)) = ".jpeg" Then
                fileName = System.IO.Path.GetFileName(fileName)
                pdf = False
                filecollection.Add(fileName, InCloudService & "\" & fileName, count, seq, pdf)
            ElseIf LCase(Path.GetExtension(fileName)) = ".png" Then
                fileName = System.IO.Path.GetFileName(fileName)
                pdf = False
                filecollection.Add(fileName, InCloudService & "\" & fileName, count, seq, pdf)
            End If
            fileName = Dir()    ' Get next entry.
        Loop
        Return filecollection
    End Function

    ''' <summary>
    ''' Message levels are checked against IRSession.loggingLevel. Level 0 turns logging off;
    ''' otherwise a message is written only if its level is not above the setting. For example, with
    ''' a setting of 2, "Watching" (level 2) is written and AppendFile's level-3 line is not.
    ''' </summary>
    Public Sub WriteLog(ByVal strText As String, Optional LogLevel As Integer = 1)
        Try
            If IRSession.loggingLevel = 0 Then
                ' Do Nothing
            ElseIf LogLevel > IRSession.loggingLevel Then
                ' Do Nothing
            Else
                If IRSession.EnableTracing Then
                    ' If SetTraceBox has not been called, this line throws. The catch below then
                    ' swallows the error and nothing reaches the file for this message.
                    tracebox.Text &= strText & vbCrLf
                End If
                Dim LogDir As String = GetLogDir()

                Dim LogFile As String
                If RunningAsService Then
                    ' One file per day: getSysDate gives the yyyy-mm-dd part. The prefix separates
                    ' service runs from batch runs, and ViewLog builds the same name to open it.
                    LogFile = "SvcLog_" & getSysDate() & ".txt"
                Else
                    LogFile = "BatchLog_" & getSysDate() & ".txt"
                End If
                If IO.Directory.Exists(LogDir) = False Then
                    IO.Directory.CreateDirectory(LogDir)
                End If
                Dim LogPath As String = LogDir & "\" & LogFile
                ' Worker threads share this lock so that their appends to the same daily file do
                ' not interleave or collide on the file handle.
                SyncLock clsWorkerThread.ThreadLogLock
                    ' True opens the file for appending and creates it on first use each day.
                    Using writer As TextWriter = New StreamWriter(LogPath, True)
                        ' Times use HH (24-hour), so entries sort correctly within a day.
                        strText = Format(Now, "HH:mm:ss") & ": " & strText
                        writer.WriteLine(strText)
                    End Using
                End SyncLock
            End If
        Catch ex As Exception
            'ignore this - just another failure to log
            If Not reportedProblem Then
                Dim localizedText As String = "Your license is active."

                ' Any logging failure ends here. Only the first one raises a bottom-right desktop
                ' alert, with AlertClicked as its do-nothing click handler.
                DesktopAlert.Show(localizedText, ChrW(&HF005).ToString(), DevComponents.DotNetBar.eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.Lime, eAlertPosition.BottomRight, 7, 0, AddressOf AlertClicked)
                reportedProblem = True
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Click handler for the logging alert; it intentionally does nothing.
    ''' </summary>
    Private Sub AlertClicked(alertId As Long)

    End Sub

    Private Function GetLogDir() As String
        ' An empty BackupFolder falls back to the temp folder. The product name is joined directly
        ' to "LogFiles\" there, with no separator.
        If MiningProps.BackupFolder <> "" Then
            Return System.IO.Path.Combine(MiningProps.BackupFolder, "LogFiles\")
        End If
        Return System.IO.Path.Combine(System.IO.Path.GetTempPath, Application.ProductName & "LogFiles\")
    End Function

    Public Sub ViewLog()

        Dim LogDir As String = ""
        Dim LogFile As String = ""
        ' The log path must be built exactly as in WriteLog so that today's file is the one
        ' opened.
        Try
            If RunningAsService Then
                LogDir = GetLogDir()
                LogFile = "SvcLog_" & getSysDate() & ".txt"
            Else
                LogDir = GetLogDir()
                LogFile = "BatchLog_" & getSysDate() & ".txt"
            End If

            If IO.Directory.Exists(LogDir) = False Then
                IO.Directory.CreateDirectory(LogDir)
            End If
            Dim LogPath As String = LogDir & "\" & LogFile
            ' Opens the file with its shell-associated program. If nothing has been logged today
            ' the file does not exist, and the catch shows the path.
            Process.Start(LogPath)
        Catch ex As Exception
            MsgBox("Log folder or file could not be created at:" & LogDir & "\" & LogFile)
        End Try

    End Sub

    Private Function getSysDate() As String

        Dim mos As String, strDate As String, dys As String
        Try
            Dim SysDate As DateTime
            SysDate = Now
            ' Month and day are zero-padded to two digits: month 3 becomes "03" and month 11 stays
            ' "11". File names therefore sort by date.
            If Month(SysDate) < 10 Then
                mos = "0" & Month(SysDate)
            Else
                mos = Month(SysDate)
            End If

            If Day(SysDate) < 10 Then
                dys = "0" & Day(SysDate)
            Else
                dys = Day(SysDate)
            End If

            strDate = Year(SysDate) & "-" & mos & "-" & dys
            getSysDate = strDate

        Catch ex As Exception
            getSysDate = ""
        End Try

    End Function

    Public Sub checkLogFolderSize()

        ' bytes starts at 0 and totals only the files directly in the log folder, not subfolders.
        Dim logFolder As String, bytes As Long
        Try
            logFolder = GetLogDir()
            If Directory.Exists(logFolder) Then
                Dim dirInfo As New System.IO.DirectoryInfo(logFolder)
                Dim fileInfo As System.IO.FileInfo() = dirInfo.GetFiles()
                Dim file As System.IO.FileInfo
                For Each file In fileInfo
                    bytes = bytes + file.Length
                Next file
                ' Divides by 1,048,576. For example, 12,582,912 bytes is 12.0 MB, which is over
                ' the 10 MB limit and is reported as "12 MB". CInt rounds the displayed value.
                Dim megabytes As Double = bytes / (1024 * 1024)
                If megabytes > 10 Then
                    Dim meg As String = CInt(megabytes).ToString & " MB"
                    MsgBox("The Log Folder '" & logFolder & "' has reached " & meg & " in size." & vbCrLf & "Please delete some old log files from this folder.", MsgBoxStyle.Exclamation, "LanmeRix Batch Log Files")
                End If
            End If
        Catch ex As Exception
            'ignore this
        End Try

    End Sub

    Public Function KellermanDisconnect() As Boolean
        Try
            ' The flag is read at call time and must still match the mode used by
            ' KellermanConnect. Any exception from the library is turned into a False result.
            If CommProps.FTPisSecure Then
                _sftp.Disconnect()
                WriteLog("SFTP:" & Format(Now, "hhmmss") & "Disconnected")
            Else
                _ftp.Disconnect()
                WriteLog("FTP:" & Format(Now, "hhmmss") & "Disconnected")
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Function KellermanConnect(ByVal isSecureFTP As Boolean) As Boolean
        Try
            ' The protocol is chosen by CommProps.FTPisSecure. Each call builds a new client and
            ' replaces the previous reference.
            If CommProps.FTPisSecure Then
                _sftp = New SFTP("YOUR_SFTP_LICENSE_USER", "YOUR_SFTP_LICENSE_KEY")
                _sftp.HostAddress = CommProps.HttpServer
                _sftp.OverwriteFiles = True
                ' Read/write timeout of 30000, in the library's units.
                _sftp.ReadWriteTimeout = Integer.Parse("30000")
                ' SFTP can authenticate with a key file and passphrase as well as the user name
                ' and password set below.
                _sftp.SshKeyFile = CommProps.HttpPrivateKey
                _sftp.SshPassphrase = CommProps.HttpPassPhrase
                _sftp.Proxy.Type = KellermanSoftware.NetSFtpLibrary.ProxyType.None
                _sftp.Proxy.Host = CommProps.HttpServer
                _sftp.Password = CommProps.HttpServerPassword
                _sftp.UserName = CommProps.HttpServerUserName
                ' A port of 0 means "use the default": 22 for SFTP here, 21 for FTP below. The
                ' default is written back to CommProps, so later readers see the real port.
                If CommProps.FTPPort = 0 Then
                    CommProps.FTPPort = 22
                End If
                _sftp.Port = CommProps.FTPPort
            Else
                _ftp = New FTP("YOUR_FTP_LICENSE_USER", "YOUR_FTP_LICENSE_KEY")
                _ftp.HostAddress = CommProps.HttpServer
                _ftp.OverwriteFiles = True
                _ftp.ReadWriteTimeout = Integer.Parse("30000")
                _ftp.Proxy.Type = KellermanSoftware.NetFtpLibrary.ProxyType.None
                _ftp.Proxy.Host = CommProps.HttpServer
                _ftp.Password = CommProps.HttpServerPassword
                _ftp.UserName = CommProps.HttpServerUserName
                If CommProps.FTPPort = 0 Then
                    CommProps.FTPPort = 21
                End If
                _ftp.Port = CommProps.FTPPort
            End If
            ' Connecting is a separate step after all settings are applied, so a failure lands in
            ' the catch with the client already assigned.
            If CommProps.FTPisSecure Then
                _sftp.Connect()
                WriteLog("SFTP: " & "Connected to " & CommProps.HttpServer)
            Else
                _ftp.Connect()
                WriteLog("FTP: " & "Connected to " & CommProps.HttpServer)
            End If
            Return True

        Catch ex As Exception
            ' Passing Nothing for both Yes and No buttons with okBtn True shows an OK/Cancel box.
            ModuleComm.ShowMessage("SFTP Failed" & vbCrLf & Err.Description & vbExclamation, Nothing, Nothing, True)
            WriteLog("KellermanCOnnect: (S)FTP connection Failed:" & Err.Description)
            Return False
        End Try

    End Function

    Public Function ftpDirectoryExists(ByVal inFolder As String) As Boolean

        ' Only CommProps.HttpSubFolder is checked, using the client opened by KellermanConnect.
        ' There is no Try here, so connection errors reach the caller.
        If CommProps.FTPisSecure Then
            If _sftp.DirectoryExists(CommProps.HttpSubFolder) = False Then
                WriteLog("The Target SFTP folder does not exist :" & CommProps.HttpSubFolder)
                Return False
            Else
                WriteLog("SFTP: " & "Connected to " & CommProps.HttpServer)
            End If
        Else
            Dim cdir As String = _ftp.CurrentDirectory
            If _ftp.DirectoryExists(CommProps.HttpSubFolder) = False Then
                WriteLog("The Target FTP folder does not exist :" & CommProps.HttpSubFolder)
                Return False
            Else
                WriteLog("FTP: " & "Connected to " & CommProps.HttpServer)
            End If
        End If
        Return True
    End Function

    Public Function SaveToRestURL(ByVal inFilePDF As String, inFileXML As String) As Boolean
        Try
            Dim lpath As String = CommProps.HttpServer
            Dim mcontent As New MultipartFormDataContent()

            ' The PDF part is required: a missing file ends the upload before any request is sent.
            If File.Exists(inFilePDF) = False Then
                WriteLog("SavetoRestURL: Input file does not exist")
                Return False
            Else
                Dim fileContent As New ByteArrayContent(File.ReadAllBytes(inFilePDF))

                fileContent.Headers.ContentType = New System.Net.Http.Headers.MediaTypeHeaderValue("application/pdf")
                fileContent.Headers.ContentDisposition = New System.Net.Http.Headers.ContentDispositionHeaderValue("attachment") With {.FileName = Path.GetFileName(inFilePDF)}
                mcontent.Add(fileContent)
            End If

            ' The XML part is optional. An empty name skips it, but a named file that does not
            ' exist fails the whole upload.
            If inFileXML <> "" Then
                If File.Exists(inFileXML) = False Then
                    WriteLog("SavetoRestURL: XML file does not exist")
                    Return False
                Else
                    Dim xmlContent As New ByteArrayContent(File.ReadAllBytes(inFileXML))
                    xmlContent.Headers.ContentType = New System.Net.Http.Headers.MediaTypeHeaderValue("text/xml")
                    xmlContent.Headers.ContentDisposition = New System.Net.Http.Headers.ContentDispositionHeaderValue("attachment") With {.FileName = Path.GetFileName(inFileXML)}
                    mcontent.Add(xmlContent)
                End If
            End If

            Using httpClient As New System.Net.Http.HttpClient()
                ' .Result blocks until the POST finishes. The multipart body holds one or two
                ' attachment parts, each identified only by its file name.
                Dim response As HttpResponseMessage = httpClient.PostAsync(lpath, mcontent).Result

                ' Any non-2xx status counts as failure. Only the fact of failure is logged, not
                ' the status code.
                If response.IsSuccessStatusCode = False Then
                    WriteLog("SavetoRestURL: Rest upload response ")
                    Return False
                End If
            End Using

            Return True
        Catch ex As Exception
            WriteLog("SavetoRestURL: Upload failed: " & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Must run before tracing is enabled, because WriteLog and CLearTracingLog use the stored
    ''' control.
    ''' </summary>
    Public Sub SetTraceBox(ByRef InControl As RichTextBoxEx)
        Try
            tracebox = InControl
        Catch ex As Exception
            'Ignore this 
        End Try
    End Sub

    Public Sub CLearTracingLog()
        Try
            ' Throws, and shows the message below, if no trace box has been set.
            tracebox.Clear()
        Catch ex As Exception
            MsgBox("ClearTracingLog")
        End Try
    End Sub

    Public Sub AppendFile(ByVal InName As String, ByVal OutName As String)
        Try
            Dim _gdPicturePDF As GdPicture14.GdPicturePDF = New GdPicture14.GdPicturePDF()
            WriteLog("AppendFile", 3)

            ' Merges OutName then InName into OutName, so InName's pages end up appended after the
            ' existing ones. The library reports failure through the returned status rather than
            ' an exception.
            Dim status As GdPictureStatus = _gdPicturePDF.Merge2Documents(OutName, InName, OutName)
            _gdPicturePDF.Dispose()
            If status <> GdPictureStatus.OK Then
                'failure is signed by return code, not exception
                WriteLog("AppendFile: Merge failed with status " & status.ToString())
            End If
        Catch ex As Exception
            ' Only an exception, not a bad status, renames the input with a .rejected suffix. This
            ' keeps it out of the extension filters used by the folder scans and adds to the
            ' shared exception count.
            File.Move(InName, InName & ".rejected")
            WriteLog("MoveFile: Error moving the file " & OutName & ": " & ex.Message)
            mvarExceptionCount = mvarExceptionCount + 1
        End Try

    End Sub

    Public Sub MoveFile(ByVal InName As String, ByVal OutName As String)
        Try
            WriteLog("MoveFile", 3)
            ' File.Move throws if OutName already exists or the source is locked. The catch then
            ' renames the source to InName.rejected so it is not picked up again; if that rename
            ' also fails, the exception leaves this method.
            File.Move(InName, OutName)
        Catch ex As Exception
            File.Move(InName, InName & ".rejected")
            WriteLog("MoveFile: Error moving the file " & OutName & ": " & ex.Message)
            mvarExceptionCount = mvarExceptionCount + 1
        End Try
    End Sub

End Module
