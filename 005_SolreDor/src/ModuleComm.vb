' Gathers the shared helpers for a batch document processor: log writing and viewing, scanning
' watched folders for PDF and image files, string encryption, (S)FTP connection handling, REST
' upload and PDF merging. Module-level fields hold state that the calls share: one TripleDES and
' one MD5 provider used by Encrypt and Decrypt2, one SFTP or FTP client created by
' KellermanConnect and used by the directory check and disconnect, and a trace control that
' SetTraceBox must supply before WriteLog can echo lines to it. Nearly every routine reports
' through WriteLog, whose output depends on the session logging level.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports KellermanSoftware.NetSFtpLibrary

Module ModuleComm
    ''' <summary>
    ''' Only one of these two clients is created per connection, chosen by CommProps.FTPisSecure, so
    ''' callers must keep that flag unchanged between connect, directory check and disconnect.
    ''' </summary>
    Private _sftp As KellermanSoftware.NetSFtpLibrary.SFTP
    Private _ftp As KellermanSoftware.NetFtpLibrary.FTP
    Private DES As New TripleDESCryptoServiceProvider
    Private MD5 As New MD5CryptoServiceProvider
    ''' <summary>
    ''' Set after the first logging failure and never cleared, so the alert in WriteLog appears at
    ''' most once per process.
    ''' </summary>
    Private reportedProblem As Boolean
    Private tracebox As DevComponents.DotNetBar.Controls.RichTextBoxEx
    ''' <summary>
    ''' ASCII encoding turns any non-ASCII character into '?', so two keys that differ only in such
    ''' characters hash the same.
    ''' </summary>
    Public Function MD5Hash(ByVal value As String) As Byte()
        Return MD5.ComputeHash(ASCIIEncoding.ASCII.GetBytes(value))
    End Function

    ''' <summary>
    ''' The 16-byte MD5 digest of the key is used directly as a two-key TripleDES key; Key and Mode
    ''' are set again on every call because the provider is shared with Decrypt2. The ciphertext is
    ''' returned as Base64 text.
    ''' </summary>
    Public Function Encrypt(ByVal stringToEncrypt As String, ByVal key As String) As String
        DES.Key = MD5Hash(key)
        DES.Mode = CipherMode.ECB
        Dim buffer As Byte() = ASCIIEncoding.ASCII.GetBytes(stringToEncrypt)
        Return Convert.ToBase64String(DES.CreateEncryptor().TransformFinalBlock(buffer, 0, buffer.Length))
    End Function

    ''' <summary>
    ''' Reverses Encrypt with the same key derivation. Any failure (bad Base64, wrong key causing a
    ''' padding error) shows a warning box and returns an empty string, so callers cannot tell a
    ''' failure from an empty plaintext.
    ''' </summary>
    Public Function Decrypt2(ByVal encryptedString As String, ByVal key As String) As String
        Try
            DES.Key = MD5Hash(key)
            DES.Mode = CipherMode.ECB
            Dim buffer As Byte() = Convert.FromBase64String(encryptedString)
            Return ASCIIEncoding.ASCII.GetString(DES.CreateDecryptor().TransformFinalBlock(buffer, 0, buffer.Length))
        Catch ex As Exception
            MessageBox.Show("Invalid Key", "Decryption Failed", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Yes/No is shown only when both Yesbtn and Nobtn are True; otherwise okBtn selects an
    ''' OK/Cancel box.
    ''' </summary>
    Public Function ShowMessage(ByVal inString As String, ByVal Yesbtn As Boolean, ByVal Nobtn As Boolean, ByVal okBtn As Boolean) As MsgBoxResult
        Select Case True
            Case (Yesbtn = True) And (Nobtn = True)
                Return MsgBox(inString, MsgBoxStyle.YesNo)
            Case okBtn
                Return MsgBox(inString, MsgBoxStyle.OkCancel)
        End Select
    End Function

    Public Function MyDocs_Path() As String
        MyDocs_Path = My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\"
    End Function

    Public Function App_Path2() As String
        App_Path2 = AppDomain.CurrentDomain.BaseDirectory
    End Function

    Public Function Batch_Path() As String
        Batch_Path = System.IO.Path.Combine(Path.GetTempPath, "LanmeRixBatch")
    End Function


    Public Function User_Path() As String
        User_Path = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
    End Function

    ''' <summary>
    ''' The subfolder pass must finish before the top-level Dir call starts, because Dir() with no
    ''' arguments continues whichever pattern was set last, so nesting the scans would mix the two
    ''' listings.
    ''' </summary>
    Public Function OpenFolderToCollection(ByVal InFolder As String) As FileItems
        Dim fileName As String
        Dim iOrder As Integer
        Dim iCount As Integer
        Dim sRequiresOCR As Boolean
        Dim rValue As New FileItems
        Dim subfolder As String
        WriteLog("   Watching " & InFolder, 2)

        ' Only the immediate subfolders are scanned; GetDirectories is not recursive, so deeper
        ' levels are ignored.
        If IRSession.ProcessSubFolders = True Then
            For Each subfolder In IO.Directory.GetDirectories(InFolder)
                fileName = Dir(subfolder & "\*.*", vbNormal)
                ' Logs only the first name Dir returns for each subfolder, not every file.
                WriteLog("     Found " & fileName, 2)
                Do While fileName <> ""
                    ' The extension test is case-insensitive through LCase: only PDFs are flagged
                    ' as needing OCR, TIFF, JPEG and PNG are added without it, and every other
                    ' extension is skipped. For example, C:\In\A\scan.PDF is added with path
                    ' C:\In\A\scan.PDF and RequiresOCR True.
                    If LCase(System.IO.Path.GetExtension(fileName)) = ".pdf" Then
                        fileName = System.IO.Path.GetFileName(fileName)
                        sRequiresOCR = True
                        ' iOrder and iCount are never assigned in this function, so each item is
                        ' added with 0 for both.
                        rValue.Add(fileName, subfolder & "\" & fileName, iOrder, iCount, sRequiresOCR)
                    ElseIf LCase(System.IO.Path.GetExtension(fileName)) = ".tif" Or LCase(System.IO.Path.GetExtension(fileName)) = ".tiff" Then
                        fileName = System.IO.Path.GetFileName(fileName)
                        sRequiresOCR = False
                        rValue.Add(fileName, subfolder & "\" & fileName, iOrder, iCount, sRequiresOCR)
                    ElseIf LCase(System.IO.Path.GetExtension(fileName)) = ".jpg" Or LCase(System.IO.Path.GetExtension(fileName)) = ".jpeg" Then
                        fileName = System.IO.Path.GetFileName(fileName)
                        sRequiresOCR = False
                        rValue.Add(fileName, subfolder & "\" & fileName, iOrder, iCount, sRequiresOCR)
                    ElseIf LCase(System.IO.Path.GetExtension(fileName)) = ".png" Then
                        fileName = System.IO.Path.GetFileName(fileName)
                        sRequiresOCR = False
                        rValue.Add(fileName, subfolder & "\" & fileName, iOrder, iCount, sRequiresOCR)
                    End If
                    fileName = Dir()
                Loop
            Next
        End If
        ' Same classification as the subfolder loop, applied to files directly inside InFolder.
        fileName = Dir(InFolder & "\*.*", vbNormal)
        Do While fileName <> ""
            If LCase(System.IO.Path.GetExtension(fileName)) = ".pdf" Then
                fileName = System.IO.Path.GetFileName(fileName)
                sRequiresOCR = True
                rValue.Add(fileName, InFolder & "\" & fileName, iOrder, iCount, sRequiresOCR)
            ElseIf LCase(System.IO.Path.GetExtension(fileName)) = ".tif" Or LCase(System.IO.Path.GetExtension(fileName)) = ".tiff" Then
                fileName = System.IO.Path.GetFileName(fileName)
                sRequiresOCR = False
                rValue.Add(fileName, InFolder & "\" & fileName, iOrder, iCount, sRequiresOCR)
            ElseIf LCase(System.IO.Path.GetExtension(fileName)) = ".jpg" Or LCase(System.IO.Path.GetExtension(fileName)) = ".jpeg" Then
                fileName = System.IO.Path.GetFileName(fileName)
                sRequiresOCR = False
                rValue.Add(fileName, InFolder & "\" & fileName, iOrder, iCount, sRequiresOCR)
            ElseIf LCase(System.IO.Path.GetExtension(fileName)) = ".png" Then
                fileName = System.IO.Path.GetFileName(fileName)
                sRequiresOCR = False
                rValue.Add(fileName, InFolder & "\" & fileName, iOrder, iCount, sRequiresOCR)
            End If
            fileName = Dir()
        Loop
        Return rValue
    End Function

    ''' <summary>
    ''' Treats the cloud service argument as a local folder path and classifies its files like the
    ''' top-level pass of OpenFolderToCollection, without any subfolder scan.
    ''' </summary>
    Public Function OpenCloudStorageToCollection(ByVal InCloudService As String) As FileItems
        Dim fileName As String
        Dim iOrder As Integer
        Dim iCount As Integer
        Dim sRequiresOCR As Boolean
        Dim rValue As New FileItems
        WriteLog("   Watching CloudStorage" & InCloudService, 2)
        fileName = Dir(InCloudService & "\*.*", vbNormal)
        Do While fileName <> ""
            If LCase(System.IO.Path.GetExtension(fileName)) = ".pdf" Then
                fileName = System.IO.Path.GetFileName(fileName)
                sRequiresOCR = True
                rValue.Add(fileName, InCloudService & "\" & fileName, iOrder, iCount, sRequiresOCR)
            ElseIf LCase(System.IO.Path.GetExtension(fileName)) = ".tif" Or LCase(System.IO.Path.GetExtension(fileName)) = ".tiff" Then
                fileName = System.IO.Path.GetFileName(fileName)
                sRequiresOCR = False
                rValue.Add(fileName, InCloudService & "\" & fileName, iOrder, iCount, sRequiresOCR)
            ElseIf LCase(System.IO.Path.GetExtension(fileName)) = ".jpg" Or LCase(System.IO.Path.GetExtension(fileName)) = ".jpeg" Then
                fileName = System.IO.Path.GetFileName(fileName)
                sRequiresOCR = False
                rValue.Add(fileName, InCloudService & "\" & fileName, iOrder, iCount, sRequiresOCR)
            ElseIf LCase(System.IO.Path.GetExtension(fileName)) = ".png" Then
                fileName = System.IO.Path.GetFileName(fileName)
                sRequiresOCR = False
                rValue.Add(fileName, InCloudService & "\" & fileName, iOrder, iCount, sRequiresOCR)
            End If
            fileName = Dir()
        Loop
        Return rValue
    End Function
    ''' <summary>
    ''' A message is written only when logging is on and its level does not exceed the session
    ''' level; with loggingLevel 2, levels 1 and 2 are written and level 3 is dropped. Each call
    ''' appends one line to a daily file, named SvcLog_ or BatchLog_ plus the date from getSysDate.
    ''' </summary>
    Public Sub WriteLog(ByVal strText As String, Optional ByVal LogLevel As Integer = 1)
        Dim LogFolder As String
        Dim LogFile As String
        Try

            If (IRSession.loggingLevel = 0) Or (LogLevel > IRSession.loggingLevel) Then Exit Sub  ' No logging requested

            If IRSession.EnableTracing = True Then
                ' Runs before any file work, so tracing still shows the line even if the file
                ' write then fails; tracebox must have been set through SetTraceBox first.
                tracebox.Text += (strText & vbCrLf)
            End If
            LogFolder = GetLogFolder()

            If RunningAsService Then
                LogFile = "SvcLog_" & getSysDate() & ".txt"
            Else
                LogFile = "BatchLog_" & getSysDate() & ".txt"
            End If

            If Not System.IO.Directory.Exists(LogFolder) Then  ' If it does not yet exist, create it
                IO.Directory.CreateDirectory(LogFolder)
            End If

            ' The shared lock serializes appends from worker threads so that two writers never
            ' open the same file at once.
            SyncLock clsWorkerThread.ThreadLogLock
                Using objWriter As New System.IO.StreamWriter(LogFolder & "\" & LogFile, True)   'true = append text on next line of file.
                    ' HH gives a 24-hour time stamp.
                    strText = Format(Now, "HH:mm:ss") & ": " & strText
                    objWriter.WriteLine(strText)
                End Using
            End SyncLock

        Catch ex As Exception
            ' Any failure, including a missing trace control or an unwritable folder, is swallowed
            ' here and alerted only once.
            If reportedProblem = False Then
                DevComponents.DotNetBar.Controls.DesktopAlert.Show("Your license is active.", ChrW(&HF005).ToString(), DevComponents.DotNetBar.eSymbolSet.Awesome, Color.Empty,
                           CType(8, DevComponents.DotNetBar.Controls.eDesktopAlertColor), CType(2, DevComponents.DotNetBar.Controls.eAlertPosition), 7, 0, AddressOf AlertClicked)
                reportedProblem = True
            End If
        End Try
    End Sub

    Private Sub AlertClicked(ByVal alertId As Long)
    End Sub

    ''' <summary>
    ''' The fallback joins the product name and "LogFiles" with no separator, giving a folder such
    ''' as &lt;temp&gt;\&lt;ProductName&gt;LogFiles\. Both results end in a backslash, so callers
    ''' that add "\" produce a doubled separator, which Windows path handling accepts.
    ''' </summary>
    Private Function GetLogFolder() As String
        If (MiningProps.BackupFolder <> "") Then
            Return Path.Combine(MiningProps.BackupFolder, "LogFiles\")
        End If
        Return Path.Combine(Path.GetTempPath, Application.ProductName & "LogFiles\")
    End Function

    ''' <summary>
    ''' Opens today's log in the program associated with .txt files. If nothing has been logged
    ''' today the file does not exist, Process.Start throws, and the message box is shown instead.
    ''' </summary>
    Public Sub ViewLog()
        Dim LogFolder As String = ""
        Dim LogFile As String = ""
        Try
            If RunningAsService Then
                LogFolder = GetLogFolder()
                LogFile = "SvcLog_" & getSysDate() & ".txt"
            Else
                LogFolder = GetLogFolder()
                LogFile = "BatchLog_" & getSysDate() & ".txt"
            End If

            If Not System.IO.Directory.Exists(LogFolder) Then  ' If it does not yet exist, create it
                IO.Directory.CreateDirectory(LogFolder)
            End If

            System.Diagnostics.Process.Start(LogFolder & "\" & LogFile)
        Catch ex As Exception
            MsgBox("Log folder or file could not be created at:" & LogFolder & "\" & LogFile)
        End Try

    End Sub


    ''' <summary>
    ''' Builds a zero-padded year-month-day stamp, so month 3 and day 7 give "-03-07" after the
    ''' year; an empty string on failure would make the log name "SvcLog_.txt".
    ''' </summary>
    Private Function getSysDate() As String
        Try
            Dim sysDate As Date = Now
            Dim sysMonth As String
            Dim sysDay As String

            If Month(sysDate) < 10 Then
                sysMonth = "0" & Month(sysDate)
            Else
                sysMonth = Month(sysDate)
            End If

            If DateAndTime.Day(sysDate) < 10 Then
                sysDay = "0" & DateAndTime.Day(sysDate)
            Else
                sysDay = DateAndTime.Day(sysDate)
            End If

            Return (Year(sysDate) & "-" & sysMonth & "-" & sysDay)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Sums the sizes of files directly in the log folder, ignoring subfolders, and warns above 10
    ''' MB. For example, 12,582,912 bytes / 1,048,576 = 12, shown as "12 MB"; CInt rounds fractional
    ''' values. All errors are ignored.
    ''' </summary>
    Public Sub checkLogFolderSize()
        Dim sFolder As String
        Dim lSize As Long
        Dim mSize As Double
        Dim fileObj As System.IO.FileInfo
        Dim msg As String
        Try
            sFolder = GetLogFolder()

            If System.IO.Directory.Exists(sFolder) Then
                Dim FolderInfo As New System.IO.DirectoryInfo(sFolder)
                For Each fileObj In FolderInfo.GetFiles()
                    lSize = lSize + fileObj.Length
                Next
            Else
                Exit Sub
            End If
            mSize = lSize / (1024 * 1024)
            If mSize > 10 Then
                msg = CInt(mSize).ToString & " MB"
                MsgBox("The Log Folder '" & sFolder & "' has reached " & msg & " in size." & vbCrLf & "Please delete some old log files from this folder.", vbExclamation, "LanmeRix Batch Log Files")
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Disconnects whichever client the current secure flag selects; if that client was never
    ''' created, the resulting exception makes this return False.
    ''' </summary>
    Public Function KellermanDisconnect() As Boolean
        Try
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

    ''' <summary>
    ''' Each call builds a new client, replacing any previous one without disconnecting it. A port
    ''' of 0 is replaced by 22 for SFTP or 21 for FTP, and that default is written back into
    ''' CommProps.
    ''' </summary>
    Public Function KellermanConnect(ByVal isSecureFTP As Boolean) As Boolean
        Try
            If CommProps.FTPisSecure Then
                _sftp = New SFTP("YOUR_SFTP_LICENSE_USER", "YOUR_SFTP_LICENSE_KEY")
                _sftp.HostAddress = CommProps.HttpServer
                _sftp.OverwriteFiles = True
                _sftp.ReadWriteTimeout = Integer.Parse("30000")
                _sftp.SshKeyFile = CommProps.HttpPrivateKey
                _sftp.SshPassphrase = CommProps.HttpPassPhrase
                _sftp.Proxy.Type = KellermanSoftware.NetSFtpLibrary.ProxyType.None
                _sftp.Proxy.Host = CommProps.HttpServer
                _sftp.Password = CommProps.HttpServerPassword
                _sftp.UserName = CommProps.HttpServerUserName
                If CommProps.FTPPort = 0 Then CommProps.FTPPort = 22
                _sftp.Port = CommProps.FTPPort
            Else
                _ftp = New KellermanSoftware.NetFtpLibrary.FTP("YOUR_FTP_LICENSE_USER", "YOUR_FTP_LICENSE_KEY")
                _ftp.HostAddress = CommProps.HttpServer
                _ftp.OverwriteFiles = True
                _ftp.ReadWriteTimeout = Integer.Parse("30000")
                _ftp.Proxy.Type = KellermanSoftware.NetFtpLibrary.ProxyType.None
                _ftp.Proxy.Host = CommProps.HttpServer
                _ftp.Password = CommProps.HttpServerPassword
                _ftp.UserName = CommProps.HttpServerUserName
                If CommProps.FTPPort = 0 Then CommProps.FTPPort = 21
                _ftp.Port = CommProps.FTPPort
            End If
            ' Connection is attempted only after every property is set. On any exception the error
            ' is shown in an OK/Cancel box, logged, and False is returned.
            If CommProps.FTPisSecure Then
                _sftp.Connect()
                WriteLog("SFTP: Connected to " & CommProps.HttpServer, 1)
            Else
                _ftp.Connect()
                WriteLog("FTP: Connected to " & CommProps.HttpServer, 1)
            End If
            Return True
        Catch ex As Exception
            ShowMessage("SFTP Failed" & vbCrLf & Err.Description, False, False, True)
            WriteLog("KellermanCOnnect: (S)FTP connection Failed:" & Err.Description)
            Return False
        End Try
    End Function

    Public Function ftpDirectoryExists(ByVal inFolder As String) As Boolean
        ' Verifies that the target folder is available on the secure or unsecure server 
        ' We do not try to create this folder, in case it is a typo or something
        Dim target As String

        ' Requires a successful KellermanConnect first, because it queries the live client for the
        ' configured subfolder.
        If CommProps.FTPisSecure Then
            If Not _sftp.DirectoryExists(CommProps.HttpSubFolder) Then
                WriteLog("The Target SFTP folder does not exist :" & CommProps.HttpSubFolder)
                Return False
            End If
            WriteLog("SFTP: Connected to " & CommProps.HttpServer)
        Else
            target = _ftp.CurrentDirectory
            If Not _ftp.DirectoryExists(CommProps.HttpSubFolder) Then
                WriteLog("The Target FTP folder does not exist :" & CommProps.HttpSubFolder)
                Return False
            End If
            WriteLog("FTP: Connected to " & CommProps.HttpServer)
        End If
        Return True

    End Function
    ''' <summary>
    ''' Posts a multipart form to CommProps.HttpServer, which serves as the full URL: the PDF
    ''' always, plus the XML when a name is given. A missing file returns False before any request
    ''' is sent.
    ''' </summary>
    Public Function SaveToRestURL(ByVal inFilePDF As String, ByVal inFileXML As String) As Boolean
        Try
            Dim myhttpProtocol As String = CommProps.HttpServer
            Dim multiPartContent As New System.Net.Http.MultipartFormDataContent()
            If Not System.IO.File.Exists(inFilePDF) Then
                WriteLog("SavetoRestURL: Input file does not exist")
                Return False
            End If
            Dim filePDFContent = New System.Net.Http.ByteArrayContent(System.IO.File.ReadAllBytes(inFilePDF))
            filePDFContent.Headers.ContentType = New System.Net.Http.Headers.MediaTypeHeaderValue("application/pdf")
            filePDFContent.Headers.ContentDisposition = New System.Net.Http.Headers.ContentDispositionHeaderValue("attachment") With {.FileName = System.IO.Path.GetFileName(inFilePDF)}
            multiPartContent.Add(filePDFContent)

            ' An empty XML name sends only the PDF part.
            If inFileXML <> "" Then
                If Not System.IO.File.Exists(inFileXML) Then
                    WriteLog("SavetoRestURL: XML file does not exist")
                    Return False
                End If
                Dim fileXMLContent = New System.Net.Http.ByteArrayContent(System.IO.File.ReadAllBytes(inFileXML))
                fileXMLContent.Headers.ContentType = New System.Net.Http.Headers.MediaTypeHeaderValue("text/xml")
                fileXMLContent.Headers.ContentDisposition = New System.Net.Http.Headers.ContentDispositionHeaderValue("attachment") With {.FileName = System.IO.Path.GetFileName(inFileXML)}
                multiPartContent.Add(fileXMLContent)
            End If

            Using client = New System.Net.Http.HttpClient()

                ' Blocks on Result until the response arrives; any 2xx status counts as success,
                ' and network failures surface as exceptions caught below.
                Dim response = client.PostAsync(myhttpProtocol, multiPartContent).Result
                If response.IsSuccessStatusCode = True Then
                    Return True
                Else
                    WriteLog("SavetoRestURL: Rest upload response ")
                    Return False
                End If
            End Using

        Catch ex As Exception
            WriteLog("SavetoRestURL: Upload failed: " & ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Must be called before tracing is enabled, since WriteLog and ClearTracingLog both use this
    ''' stored control.
    ''' </summary>
    Public Sub SetTraceBox(ByRef InControl As DevComponents.DotNetBar.Controls.RichTextBoxEx)
        Try
            tracebox = InControl
        Catch ex As Exception

        End Try

    End Sub
    Public Sub ClearTracingLog()
        Try
            tracebox.Clear()
        Catch ex As Exception
            MsgBox("ClearTracingLog")
        End Try

    End Sub

    ''' <summary>
    ''' OutName is passed as both the first source and the destination, so the merged document
    ''' replaces OutName. A non-OK status is only logged and leaves InName in place.
    ''' </summary>
    Public Sub AppendFile(ByVal InName As String, ByVal OutName As String)
        Try
            Using pdf As New GdPicture14.GdPicturePDF
                WriteLog("AppendFile", 3)
                Dim status As GdPicture14.GdPictureStatus = pdf.Merge2Documents(OutName, InName, OutName)
                If status <> GdPicture14.GdPictureStatus.OK Then
                    WriteLog("AppendFile: Merge failed with status " & status.ToString())
                End If
            End Using
        Catch ex As Exception
            ' On an exception the input is renamed with a ".rejected" suffix so later scans no
            ' longer match its extension; if that rename also fails, the exception leaves this
            ' Sub.
            System.IO.File.Move(InName, InName + ".rejected")
            WriteLog("MoveFile: Error moving the file " & OutName & ": " & ex.Message)
            mvarExceptionCount += 1
        End Try
    End Sub
    ''' <summary>
    ''' File.Move throws if OutName already exists or InName is missing; in that case the input gets
    ''' the ".rejected" suffix and the shared exception count goes up.
    ''' </summary>
    Public Sub MoveFile(ByVal InName As String, ByVal OutName As String)
        Try
            WriteLog("MoveFile", 3)
            System.IO.File.Move(InName, OutName)
        Catch ex As Exception
            System.IO.File.Move(InName, InName + ".rejected")
            WriteLog("MoveFile: Error moving the file " & OutName & ": " & ex.Message)
            mvarExceptionCount += 1
        End Try
    End Sub
End Module
