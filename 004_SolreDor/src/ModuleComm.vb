' Shared helpers for a batch document program: password-style encryption, message boxes, path
' lookup, scanning a watched folder for PDF and image files, daily log files with an optional
' on-screen trace, FTP/SFTP connect and disconnect, multipart HTTP upload, and PDF merging or
' moving. Connection settings are read from CommProps, and the one connected client is kept in a
' module field, so KellermanConnect must run before ftpDirectoryExists or KellermanDisconnect.
' Logging reads IRSession and RunningAsService and writes under the user's Documents folder.
' SetTraceBox must supply the trace control before tracing is switched on.
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports KellermanSoftware.NetSFtpLibrary
Imports KellermanSoftware.NetFtpLibrary

Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports SolreDor.ModuleStartUp
Imports System.Drawing
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports GdPicture14

Module ModuleComm


    ''' <summary>
    ''' Only one of these two clients is created per connect, chosen by CommProps.FTPisSecure; the
    ''' other stays Nothing.
    ''' </summary>
    Private _sftp As SFTP
    Private _ftp As FTP
    ''' <summary>
    ''' Set after the first logging failure so the alert in WriteLog2 appears at most once per run.
    ''' </summary>
    Private reportedProblem As Boolean
    Dim tracebox As DevComponents.DotNetBar.Controls.RichTextBoxEx
    ''' <summary>
    ''' One provider shared by Encrypt and Decrypt2; each call resets its Key and Mode before use.
    ''' </summary>
    Private DES As TripleDESCryptoServiceProvider = New TripleDESCryptoServiceProvider()
    Private MD5 As MD5CryptoServiceProvider = New MD5CryptoServiceProvider()

    ''' <summary>
    ''' ASCII encoding turns non-ASCII characters into '?', so keys that differ only in those
    ''' characters hash the same; the 16-byte result is used directly as the triple DES key.
    ''' </summary>
    Public Function MD5Hash(value As String) As Byte()

        Return MD5.ComputeHash(ASCIIEncoding.ASCII.GetBytes(value))

    End Function

    ''' <summary>
    ''' Encrypts the ASCII bytes of the text with a key derived from MD5Hash(key) and returns
    ''' Base64, which Decrypt2 reverses when given the same key string.
    ''' </summary>
    Public Function Encrypt(ByVal stringToEncrypt As String, ByVal key As String) As String

        DES.Key = MD5Hash(key)
        DES.Mode = CipherMode.ECB
        Dim Buffer As Byte() = ASCIIEncoding.ASCII.GetBytes(stringToEncrypt)
        Return Convert.ToBase64String(DES.CreateEncryptor().TransformFinalBlock(Buffer, 0, Buffer.Length))
    End Function


    ''' <summary>
    ''' Any failure, whether bad Base64 or padding that does not match because the key is wrong, is
    ''' reported as "Invalid Key" and yields an empty string.
    ''' </summary>
    Public Function Decrypt2(ByVal encryptedString As String, ByVal key As String) As String
        Try
            DES.Key = MD5Hash(key)
            DES.Mode = CipherMode.ECB
            Dim Buffer As Byte() = Convert.FromBase64String(encryptedString)
            Return ASCIIEncoding.ASCII.GetString(DES.CreateDecryptor().TransformFinalBlock(Buffer, 0, Buffer.Length))
        Catch ex As Exception
            MessageBox.Show("Invalid Key", "Decryption Failed", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Shows Yes/No only when both Yes and No are requested; otherwise okBtn selects OK/Cancel. If
    ''' neither applies, no box is shown and the function's default value of 0 is returned.
    ''' </summary>
    Public Function ShowMessage(ByVal inString As String, Yesbtn As Boolean, Nobtn As Boolean, okBtn As Boolean) As MsgBoxResult
        If Yesbtn And Nobtn Then
            ShowMessage = MsgBox(inString, MsgBoxStyle.YesNo)
        ElseIf okBtn Then
            ShowMessage = MsgBox(inString, MsgBoxStyle.OkCancel)
        End If
    End Function
    Function MyDocs_Path() As String

        ' Combine with a single argument just returns the Documents path ending in a backslash, so
        ' callers can append a folder name directly.
        Return System.IO.Path.Combine(Microsoft.VisualBasic.FileIO.SpecialDirectories.MyDocuments & "\")

    End Function

    Function App_Path2() As String
        Return AppDomain.CurrentDomain.BaseDirectory()
    End Function
    Function Batch_Path() As String
        Return System.IO.Path.Combine(System.IO.Path.GetTempPath, "LanmeRixBatch")
    End Function
    Function User_Path() As String

        Return Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)

    End Function
    ''' <summary>
    ''' Collects .pdf, .tif, .tiff, .jpg, .jpeg and .png files, matching the extension
    ''' case-insensitively, from InFolder and, when ProcessSubFolders is set, from its immediate
    ''' subfolders only. PDFs are flagged pdfOnlyFile True and images False, and all other files are
    ''' skipped.
    ''' </summary>
    Function OpenFolderToCollection(InFolder As String) As FileItems
        Dim strName As String, iCount As Integer, sfileID As Integer
        Dim pdfOnlyFile As Boolean
        Dim shotItems As FileItems

        shotItems = New FileItems
        WriteLog("   Watching " & InFolder, 2)
        If IRSession.ProcessSubFolders = True Then
            ' GetDirectories is not recursive, so folders two levels down are never scanned.
            For Each strSubFolder In Directory.GetDirectories(InFolder)

                ' Dir keeps one global enumeration state, so each listing must be read to the end
                ' (Dir() returning "") before the next Dir(pattern) call starts a new one.
                strName = Dir(strSubFolder & "\*.*")
                ' Only the first name returned for each subfolder is logged here.
                WriteLog("     Found " & strName, 2)
                While strName <> ""
                    Select Case LCase(Path.GetExtension(strName))
                        Case ".pdf"
                            strName = Path.GetFileName(strName)
                            pdfOnlyFile = True
                            shotItems.Add(strName, strSubFolder & "\" & strName, iCount, sfileID, pdfOnlyFile)

                        Case ".tif", ".tiff"
                            strName = Path.GetFileName(strName)
                            pdfOnlyFile = False
                            shotItems.Add(strName, strSubFolder & "\" & strName, iCount, sfileID, pdfOnlyFile)

                        Case ".jpg", ".jpeg"
                            strName = Path.GetFileName(strName)
                            pdfOnlyFile = False
                            shotItems.Add(strName, strSubFolder & "\" & strName, iCount, sfileID, pdfOnlyFile)
                        Case ".png"
                            strName = Path.GetFileName(strName)
                            pdfOnlyFile = False
                            shotItems.Add(strName, strSubFolder & "\" & strName, iCount, sfileID, pdfOnlyFile)

                    End Select
                    strName = Dir()
                End While
            Next
        End If

        ' Top-level files are gathered after the subfolder files, so they come last in the
        ' collection.
        strName = Dir(InFolder & "\" & "*.*")

        While strName <> ""
            Select Case LCase(Path.GetExtension(strName))
                Case ".pdf"
                    strName = Path.GetFileName(strName)
                    pdfOnlyFile = True
                    shotItems.Add(strName, InFolder & "\" & strName, iCount, sfileID, pdfOnlyFile)

                Case ".tif", ".tiff"
                    strName = Path.GetFileName(strName)
                    pdfOnlyFile = False
                    shotItems.Add(strName, InFolder & "\" & strName, iCount, sfileID, pdfOnlyFile)

                Case ".jpg", ".jpeg"
                    strName = Path.GetFileName(strName)
                    pdfOnlyFile = False
                    shotItems.Add(strName, InFolder & "\" & strName, iCount, sfileID, pdfOnlyFile)
                Case ".png"
                    strName = Path.GetFileName(strName)
                    pdfOnlyFile = False
                    shotItems.Add(strName, InFolder & "\" & strName, iCount, sfileID, pdfOnlyFile)

            End Select
            strName = Dir()
        End While
        Return shotItems
    End Function

    ''' <summary>
    ''' Drops the message when logging is off (level 0) or the message is more detailed than
    ''' allowed. For example, with loggingLevel 2, a level-3 message is skipped and a level-1
    ''' message is written.
    ''' </summary>
    Sub WriteLog2(ByVal strText As String, Optional ByVal LogLevel As Integer = 1)

        Try
            If IRSession.loggingLevel = 0 Or LogLevel > IRSession.loggingLevel Then
                Exit Sub
            End If
            Dim logfolder As String, logfile As String
            ' The trace box must already have been set through SetTraceBox; otherwise this throws
            ' and falls into the catch below.
            If IRSession.EnableTracing = True Then
                tracebox.Text &= strText & Constants.vbCrLf
            End If
            ' One file per day, such as BatchLog_yyyy-03-05.txt, with a different folder and
            ' prefix when running as a service.
            If RunningAsService Then
                logfolder = MyDocs_Path() & "IRampServiceslog"
                logfile = "SvcLog_" & getSysDate() & ".txt"
            Else
                logfolder = MyDocs_Path() & "IRamplog"
                logfile = "BatchLog_" & getSysDate() & ".txt"
            End If

            If Not Directory.Exists(logfolder) Then
                Directory.CreateDirectory(logfolder)
            End If
            ' The shared lock keeps appends from worker threads from colliding on the same daily
            ' file.
            SyncLock clsWorkerThread.ThreadLogLock
                Using sw As StreamWriter = New StreamWriter(logfolder & "\" & logfile, True)
                    ' The HHmmss prefix is a 24-hour time of day; the date comes only from the
                    ' file name.
                    strText = Format(Now, "HHmmss") & ": " & strText
                    sw.WriteLine(strText)
                End Using
            End SyncLock
        Catch ex As Exception
            ' Any logging failure, including a missing trace box or an unwritable folder, shows
            ' one desktop alert and is otherwise ignored.
            If reportedProblem = False Then
                DevComponents.DotNetBar.Controls.DesktopAlert.Show("Your license is active.", ChrW(&HF005).ToString, eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.Green,
                                       eAlertPosition.BottomRight, 7, Nothing, AddressOf AlertClicked)
                reportedProblem = True
            End If

        End Try
    End Sub

    Private Sub AlertClicked(alertId As Long)


    End Sub

    ''' <summary>
    ''' Opens today's log file with its associated program, building the same folder and name as
    ''' WriteLog2. If no log has been written today, Process.Start fails and the message box is
    ''' shown.
    ''' </summary>
    Sub ViewLog()
        Dim logfolder As String = ""
        Dim logfile As String = ""

        Try

            If RunningAsService Then
                logfolder = MyDocs_Path() & "IRampServicesLog"
                logfile = "SvcLog_" & getSysDate() & ".txt"
            Else
                logfolder = MyDocs_Path() & "IRamplog"
                logfile = "BatchLog_" & getSysDate() & ".txt"
            End If
            If Not Directory.Exists(logfolder) Then
                Directory.CreateDirectory(logfolder)
            End If

            Process.Start(logfolder & "\" & logfile)
        Catch ex As Exception
            MsgBox("Log folder or file could not be created at:" & logfolder & "\" & logfile)


        End Try


    End Sub
    ''' <summary>
    ''' Pads month and day to two digits, so month 3 and day 5 give "yyyy-03-05". The result sorts
    ''' correctly as text and is used in log file names.
    ''' </summary>
    Private Function getSysDate() As String
        Try

            Dim sysdate As Date = Now

            Dim strmonth As String
            Dim strDay As String
            If DateAndTime.Month(sysdate) < 10 Then
                strmonth = "0" & DateAndTime.Month(sysdate)
            Else
                strmonth = DateAndTime.Month(sysdate)
            End If
            If DateAndTime.Day(sysdate) < 10 Then
                strDay = "0" & DateAndTime.Day(sysdate)
            Else
                strDay = DateAndTime.Day(sysdate)
            End If

            Return DateAndTime.Year(sysdate) & "-" & strmonth & "-" & strDay
        Catch

            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Sums only the files directly in the log folder and warns once their total passes 10 MB (10 ×
    ''' 1,048,576 bytes).
    ''' </summary>
    Sub checkLogFolderSize()
        Dim logfolder As String
        Try
            Dim size As Long
            logfolder = MyDocs_Path() & If(RunningAsService, "IRampServiceslog", "IRamplog")
            If Directory.Exists(logfolder) Then
                Dim myFileInfo As DirectoryInfo = New DirectoryInfo(logfolder)
                For Each File In myFileInfo.GetFiles
                    size += File.Length
                Next

                ' For example, 12,582,912 bytes gives 12.0, which is above 10, so the message
                ' reports "12 MB".
                Dim dMB As Double = size / 1048576
                If dMB > 10 Then
                    Dim sMB As String = CInt(dMB).ToString & " MB"

                    MsgBox("The Log Folder '" & logfolder & "' has reached " & sMB & " in size." & vbCrLf & "Please delete some old log files from this folder.", MsgBoxStyle.Exclamation, "LanmeRix Batch Log Files")

                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Picks the client by the same FTPisSecure flag that KellermanConnect used. If the flag
    ''' changed in between, the other client may be Nothing, the call throws and False is returned.
    ''' </summary>
    Function KellermanDisconnect() As Boolean
        Try
            If CommProps.FTPisSecure = True Then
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
    ''' Builds either an SFTP client (key file plus passphrase plus password) or a plain FTP client
    ''' from CommProps, then connects. Any exception shows a message, logs it and returns False,
    ''' leaving the field holding the unconnected client.
    ''' </summary>
    Function KellermanConnect(ByVal isSecureFTP As Boolean) As Boolean
        Try

            If CommProps.FTPisSecure = True Then
                '  SFTP / SSL File Transfer Protocol
                _sftp = New KellermanSoftware.NetSFtpLibrary.SFTP("YOUR_SFTP_LICENSE_USER", "YOUR_SFTP_LICENSE_KEY")
                _sftp.HostAddress = CommProps.HttpServer
                'The Overwrite Files property determines what happens when the destination file already exists.
                'Set to true to allow files to be overwritten and false to disallow overwriting.
                _sftp.OverwriteFiles = True

                'The Read Write Timeout property determines how long we will wait when when trying to read or write to the socket
                _sftp.ReadWriteTimeout = Int32.Parse("30000")

                'The SSHKeyFile is a string value corrosponding to path of the SSH Private Key file to be used to authenticate with the SFTP Server.
                _sftp.SshKeyFile = CommProps.HttpPrivateKey

                'The SSHPassphrase is a string value corrosponding to Passphrase needed to unlock the Private Key
                _sftp.SshPassphrase = CommProps.HttpPassPhrase

                _sftp.Proxy.Type = KellermanSoftware.NetSFtpLibrary.ProxyType.Type_None
                _sftp.Proxy.Host = CommProps.HttpServer
                _sftp.Password = CommProps.HttpServerPassword
                _sftp.UserName = CommProps.HttpServerUserName
                ' A port of 0 is replaced by the protocol default and written back to CommProps,
                ' so later code sees 22 rather than 0.
                If CommProps.FTPPort = 0 Then
                    CommProps.FTPPort = 22 ' default ftp port
                End If
                _sftp.Port = CommProps.FTPPort

            Else

                '  Ordinatry FTP which will be used if we hit an SFTP that does not need a key
                _ftp = New KellermanSoftware.NetFtpLibrary.FTP("YOUR_FTP_LICENSE_USER", "YOUR_FTP_LICENSE_KEY")
                _ftp.HostAddress = CommProps.HttpServer
                _ftp.OverwriteFiles = True
                _ftp.ReadWriteTimeout = Int32.Parse("30000")

                _ftp.Proxy.Type = KellermanSoftware.NetFtpLibrary.ProxyType.Type_None
                _ftp.Proxy.Host = CommProps.HttpServer
                _ftp.Password = CommProps.HttpServerPassword
                _ftp.UserName = CommProps.HttpServerUserName
                ' Same defaulting as the SFTP branch, but with FTP's port 21.
                If CommProps.FTPPort = 0 Then
                    CommProps.FTPPort = 21 ' default ftp port
                End If
                _ftp.Port = CommProps.FTPPort

            End If

            If CommProps.FTPisSecure = True Then
                _sftp.Connect()

                WriteLog("SFTP: Connected to " & CommProps.HttpServer)
            Else
                _ftp.Connect()

                WriteLog("FTP: Connected to " & CommProps.HttpServer)

            End If


            Return True
        Catch
            ' Err.Description carries the message of the exception caught by this bare Catch.
            ShowMessage("SFTP Failed" & vbCrLf & Err.Description, False, False, True)
            WriteLog("KellermanCOnnect: (S)FTP connection Failed:" & Err.Description)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Checks CommProps.HttpSubFolder on the already connected client and logs when it is absent;
    ''' this requires a successful KellermanConnect first.
    ''' </summary>
    Function ftpDirectoryExists(ByVal inFolder As String) As Boolean
        ' SubFolder may be "" but if params present, we make sure that it exists
        Dim settopath As String
        If CommProps.FTPisSecure = True Then
            If Not _sftp.DirectoryExists(CommProps.HttpSubFolder) Then
                WriteLog("The Target SFTP folder does not exist :" & CommProps.HttpSubFolder)
                Return False
            End If
            WriteLog("SFTP: Connected to " & CommProps.HttpServer)
        Else
            settopath = _ftp.CurrentDirectory
            If Not _ftp.DirectoryExists(CommProps.HttpSubFolder) Then
                WriteLog("The Target FTP folder does not exist :" & CommProps.HttpSubFolder)
                Return False
            End If
            WriteLog("FTP: Connected to " & CommProps.HttpServer)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Posts the PDF, and the XML when a path is given, as one multipart form to
    ''' CommProps.HttpServer. It returns True only for a success status code. A missing file, a
    ''' non-success reply and any exception each log a line and return False.
    ''' </summary>
    Function SaveToRestURL(inFilePDF As String, inFileXML As String) As Boolean
        Try
            Dim requestURL = CommProps.HttpServer
            Dim content As New MultipartFormDataContent()


            If System.IO.File.Exists(inFilePDF) = False Then
                WriteLog("SavetoRestURL: Input file does not exist")
                Return False
            End If
            Dim fil1 = New ByteArrayContent(System.IO.File.ReadAllBytes(inFilePDF))
            fil1.Headers.ContentType = New MediaTypeHeaderValue("application/pdf")
            fil1.Headers.ContentDisposition = New ContentDispositionHeaderValue("attachment") With {.FileName = Path.GetFileName(inFilePDF)}

            content.Add(fil1)

            ' An empty XML path means a PDF-only upload; a non-empty path that does not exist
            ' stops the upload before anything is sent.
            If inFileXML <> "" Then
                If System.IO.File.Exists(inFileXML) = False Then
                    WriteLog("SavetoRestURL: XML file does not exist")
                    Return False
                End If
                Dim fil2 = New ByteArrayContent(System.IO.File.ReadAllBytes(inFileXML))
                fil2.Headers.ContentType = New MediaTypeHeaderValue("text/xml")
                fil2.Headers.ContentDisposition = New ContentDispositionHeaderValue("attachment") With {.FileName = Path.GetFileName(inFileXML)}

                content.Add(fil2)
            End If

            Using client = New System.Net.Http.HttpClient()
                ' Result blocks the calling thread until the response arrives, so this function is
                ' synchronous to its callers.
                Dim response = client.PostAsync(requestURL, content).Result
                If response.IsSuccessStatusCode Then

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
    ''' Stores the control that WriteLog2 appends to when tracing is enabled.
    ''' </summary>
    Sub SetTraceBox(ByRef InControl As DevComponents.DotNetBar.Controls.RichTextBoxEx)

        Try
            tracebox = InControl
        Catch ex As Exception

        End Try

    End Sub

    Sub CLearTracingLog()
        Try
            tracebox.Clear()
        Catch ex As Exception
            MsgBox("ClearTracingLog")
        End Try

    End Sub


    ''' <summary>
    ''' Merges OutName followed by InName back into OutName, so the new pages are appended at the
    ''' end. A non-OK status is only logged and leaves InName in place.
    ''' </summary>
    Sub AppendFile(InName As String, OutName As String)
        Try
            Using myapi As GdPicture14.GdPicturePDF = New GdPicture14.GdPicturePDF
                WriteLog("AppendFile", 3)
                Dim status As GdPictureStatus = myapi.Merge2Documents(OutName, InName, OutName)
                If status <> GdPictureStatus.OK Then
                    WriteLog("AppendFile: Merge failed with status " & status.ToString())
                End If
            End Using
        Catch ex As Exception

            '' permanently upset the PDF if error occurs over and over again. This will stop the pileup of multiple PDF's

            System.IO.File.Move(InName, InName & ".rejected")
            WriteLog("MoveFile: Error moving the file " & OutName & ": " & ex.Message)
            ' Counts failures in a shared counter outside this module.
            mvarExceptionCount += 1

        End Try

    End Sub

    ''' <summary>
    ''' Same failure handling as AppendFile: on any move error the source is renamed with a
    ''' .rejected suffix, so the next folder scan no longer picks it up.
    ''' </summary>
    Sub MoveFile(InName As String, OutName As String)
        Try
            WriteLog("MoveFile", 3)
            System.IO.File.Move(InName, OutName)
        Catch ex As Exception

            '' permanently upset the PDF if error occurs over and over again. This will stop the pileup of multiple PDF's

            System.IO.File.Move(InName, InName & ".rejected")
            WriteLog("MoveFile: Error moving the file " & OutName & ": " & ex.Message)
            mvarExceptionCount += 1

        End Try

    End Sub
End Module
