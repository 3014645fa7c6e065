Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Net.Mail
Imports nsoftware.CloudStorage
Imports GdPicture14

Partial Public Class clsWorkerThread


    Public Function GetThreadOutputString(
                    ByVal inoriginalString As String, ByVal inBarcode As String, ByVal inFields As String, ByVal inDelimiter As String,
                    Optional AllowReturnEmptyString As Boolean = False, Optional locPageCount As String = "1") As String

        Dim replacecount As Integer
        Dim NumBarcodes As String

        Try
            ' A blank or whitespace-only template always returns "", even when
            ' AllowReturnEmptyString is False.
            If Trim(inoriginalString) = "" Then
                Return ""
            End If
            NumBarcodes = "0"
            'process %year, %month, %date, %profile
            GetThreadOutputString = inoriginalString
            Dim datestring As String
            ' The date parts come from this single Now() reading. Each time token below calls
            ' Now() again.
            Dim outString = Now()

            Dim monthString As String
            ' Month and day are zero-padded to two digits, so month 3 becomes "03" and the date
            ' reads in yyyy-MM-dd form.
            If (Month(outString) < 10) Then
                monthString = "0" & Month(outString)
            Else
                monthString = Month(outString)
            End If
            Dim yearString As String = Year(outString)
            Dim dayString As String
            If Day(outString) < 10 Then
                dayString = "0" & Day(outString)
            Else
                dayString = Day(outString)
            End If
            datestring = Year(outString) & "-" & monthString & "-" & dayString
            ' Now do replacements
            'DateString: replace %year, %month %date
            GetThreadOutputString = Regex.Replace(GetThreadOutputString, "%year", yearString, RegexOptions.IgnoreCase)
            GetThreadOutputString = Regex.Replace(GetThreadOutputString, "%month", monthString, RegexOptions.IgnoreCase)
            GetThreadOutputString = Regex.Replace(GetThreadOutputString, "%date", datestring, RegexOptions.IgnoreCase)

            If GetThreadOutputString.ToLower.Contains("%seq") Or GetThreadOutputString.ToLower.Contains("%split") Then
                ' %seq and %split both get the same SplitCount value, and the counter then goes up
                ' once per call, not once per token. If SplitCount is 3, both tokens become "3"
                ' and the next call sees 4.
                GetThreadOutputString = Regex.Replace(GetThreadOutputString, "%seq", MiningProps(_ThreadId).SplitCount.ToString(), RegexOptions.IgnoreCase)
                GetThreadOutputString = Regex.Replace(GetThreadOutputString, "%split", MiningProps(_ThreadId).SplitCount.ToString(), RegexOptions.IgnoreCase)
                MiningProps(_ThreadId).SplitCount += 1
            End If
            If InStr(GetThreadOutputString, "%utctime", vbTextCompare) > 0 Then
                Dim tmString As String = Format(DateTime.UtcNow, "HHmmss")
                GetThreadOutputString = Replace(GetThreadOutputString, "%utctime", tmString,,, vbTextCompare)
                replacecount += 1
            End If
            If InStr(GetThreadOutputString, "%time", vbTextCompare) > 0 Then
                Dim tmString As String = Format(Now(), "HHmmssfff")
                GetThreadOutputString = Replace(GetThreadOutputString, "%time", tmString,,, vbTextCompare)
                replacecount += 1
            End If
            If InStr(GetThreadOutputString, "%hour", vbTextCompare) > 0 Then
                Dim tmString As String = Format(Now(), "HH")
                GetThreadOutputString = Replace(GetThreadOutputString, "%hour", tmString,,, vbTextCompare)
                replacecount += 1
            End If
            If InStr(GetThreadOutputString, "%minute", vbTextCompare) > 0 Then
                Dim tmString As String = Format(Now(), "mm")
                GetThreadOutputString = Replace(GetThreadOutputString, "%minute", tmString,,, vbTextCompare)
                replacecount += 1
            End If
            If InStr(GetThreadOutputString, "%fields", vbTextCompare) > 0 Then
                Dim tmString As String = Format(Now(), "HHmmssfff")
                ' %fields expands to a date-time stamp, yyyy-MM-dd-HHmmssfff, not to field values.
                GetThreadOutputString = Replace(GetThreadOutputString, "%fields", datestring + "-" + tmString,,, vbTextCompare)
                replacecount += 1
            End If
            If InStr(GetThreadOutputString, "[time]", vbTextCompare) > 0 Then
                Dim tmString As String = Format(Now(), "HHmmssfff")
                GetThreadOutputString = Replace(GetThreadOutputString, "[time]", tmString,,, vbTextCompare)
                replacecount += 1
            End If

            ' VB arrays declared with 10 hold 11 elements, indices 0 to 10. The tokens below read
            ' only indices 0 to 9.
            Dim barcodeArray(10) As String
            Dim fieldArray(10) As String

            'clear out any old barcode #
            Dim i = 0
            For i = 0 To UBound(barcodeArray)
                barcodeArray(i) = ""
            Next i
            For i = 0 To UBound(fieldArray)
                fieldArray(i) = ""
            Next i

            If Trim(inBarcode) <> "" Then
                Dim Splitbar() = Split(inBarcode, "|") ' Allow 10 barcodes
                For i = 0 To Math.Min(UBound(Splitbar), UBound(barcodeArray))
                    barcodeArray(i) = Splitbar(i)
                    If i >= 15 Then Exit For
                Next i
                NumBarcodes = (UBound(Splitbar) + 1).ToString
            End If
            ' replace %last with the last barcode
            If InStr(GetThreadOutputString, "%last", vbTextCompare) > 0 Then

                ' After the split loop completes, i is one past the last index, so i - 1 picks the
                ' last barcode. For example, "A|B|C" leaves i at 3 and inserts "C". With no
                ' barcode input, i is still 11 from the clearing loop, so index 10 is used, and it
                ' is always empty.
                GetThreadOutputString = Replace(GetThreadOutputString, "%last", barcodeArray(i - 1),,, vbTextCompare)
                replacecount += 1
            End If

            'Now get field variables and put into array
            If Trim(inFields) <> "" Then
                Dim Splitfield() = Split(inFields, "|")
                For i = 0 To Math.Min(UBound(Splitfield), UBound(fieldArray))
                    fieldArray(i) = Splitfield(i)
                    If i >= 15 Then Exit For
                Next i
            End If

            'replace any barcode references with barcode from array
            GetThreadOutputString = Replace(GetThreadOutputString, "%NumBarcodes", NumBarcodes,,, vbTextCompare)

            GetThreadOutputString = Replace(GetThreadOutputString, "[Barcode1]", barcodeArray(0),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "[Barcode2]", barcodeArray(1),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "[Barcode3]", barcodeArray(2),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "[Barcode4]", barcodeArray(3),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "[Barcode5]", barcodeArray(4),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "[Barcode6]", barcodeArray(5),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "[Barcode7]", barcodeArray(6),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "[Barcode8]", barcodeArray(7),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "[Barcode9]", barcodeArray(8),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "[Barcode10]", barcodeArray(9),,, vbTextCompare)

            ' %bar10 is replaced before %bar1; otherwise %bar1 would match the start of %bar10 and
            ' leave a stray "0" after the first barcode.
            GetThreadOutputString = Replace(GetThreadOutputString, "%bar10", barcodeArray(9),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%bar1", barcodeArray(0),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%bar2", barcodeArray(1),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%bar3", barcodeArray(2),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%bar4", barcodeArray(3),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%bar5", barcodeArray(4),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%bar6", barcodeArray(5),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%bar7", barcodeArray(6),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%bar8", barcodeArray(7),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%bar9", barcodeArray(8),,, vbTextCompare)

            GetThreadOutputString = Replace(GetThreadOutputString, "%Barcode10", barcodeArray(9),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%Barcode1", barcodeArray(0),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%Barcode2", barcodeArray(1),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%Barcode3", barcodeArray(2),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%Barcode4", barcodeArray(3),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%Barcode5", barcodeArray(4),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%Barcode6", barcodeArray(5),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%Barcode7", barcodeArray(6),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%Barcode8", barcodeArray(7),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%Barcode9", barcodeArray(8),,, vbTextCompare)

            ' This inserts the raw pipe-delimited barcode input unchanged, separators included.
            GetThreadOutputString = Replace(GetThreadOutputString, "%AllBarcodes", inBarcode,,, vbTextCompare) ' this is the original field passed in
            GetThreadOutputString = Replace(GetThreadOutputString, "%AllBars", inBarcode,,, vbTextCompare) ' this is the original field passed in

            'replace any field references with value from array
            GetThreadOutputString = Replace(GetThreadOutputString, "%field10", fieldArray(9),,, vbTextCompare)

            ' %field10 is replaced just above, before %field1, for the same reason; %field1 would
            ' otherwise consume the front of %field10.
            GetThreadOutputString = Replace(GetThreadOutputString, "%field1", fieldArray(0),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%field2", fieldArray(1),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%field3", fieldArray(2),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%field4", fieldArray(3),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%field5", fieldArray(4),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%field6", fieldArray(5),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%field7", fieldArray(6),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%field8", fieldArray(7),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%field9", fieldArray(8),,, vbTextCompare)

            ' %zone10 goes first so that %zone1 cannot match the start of it.
            GetThreadOutputString = Replace(GetThreadOutputString, "%zone10", fieldArray(9),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%zone1", fieldArray(0),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%zone2", fieldArray(1),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%zone3", fieldArray(2),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%zone4", fieldArray(3),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%zone5", fieldArray(4),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%zone6", fieldArray(5),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%zone7", fieldArray(6),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%zone8", fieldArray(7),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%zone9", fieldArray(8),,, vbTextCompare)

            ' %template and %profile both resolve to the first field value.
            GetThreadOutputString = Replace(GetThreadOutputString, "%template", fieldArray(0),,, vbTextCompare)
            GetThreadOutputString = Replace(GetThreadOutputString, "%profile", fieldArray(0),,, vbTextCompare)

            ' A template that reduces to nothing falls back to a date-time stamp so a file name is
            ' never empty, unless the caller opts out. A blank template already returned "" above,
            ' whatever this flag says.
            If GetThreadOutputString = "" And Not AllowReturnEmptyString Then
                GetThreadOutputString = datestring + " " + Format(Now(), "HHmmssfff")
            End If
            If GetThreadOutputString.ToLower.Contains("%qrfilename") Then
                ' The first barcode is treated as a path. A code reading "docs/invoice.pdf" yields
                ' "invoice".
                Dim qrfn As String = IO.Path.GetFileNameWithoutExtension(barcodeArray(0))
                GetThreadOutputString = Replace(GetThreadOutputString, "%qrfilename", qrfn,,, vbTextCompare)
            End If

        Catch ex As Exception
            ' On any exception the caller gets the unprocessed template back, not an empty string.
            ' SplitCount may already have been incremented by then.
            GetThreadOutputString = inoriginalString
        End Try

    End Function
    Private Function SendsmtpMail(ByVal SendFile As String, ByVal blnEnableSSL As Boolean, ByVal sendto As String, ByVal body As String, ByVal subject As String, ByVal strEmailFrom As String, ByVal strCC As String) As Boolean
        Dim Result As Boolean
        Try
            Dim strAppPath As String
            strAppPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles)
            Dim arguments As New StringBuilder
            arguments.Append("MailTo:" & sendto)
            arguments.Append("?Subject=" & Uri.EscapeDataString(If(subject, "")))
            arguments.Append("&Body=" & Uri.EscapeDataString(If(body, "")) & "%0d%0a%0d%0aPDF Composer email.  Please attach the file: " & Uri.EscapeDataString(SendFile) & "%0d%0a%0d%0a")
            arguments.Append("&attachment=" + SendFile)

            ' The mailto URI is handed to the shell's default mail handler. True means only that
            ' the process started, not that any mail was sent. %0d%0a is a URL-encoded line break.
            System.Diagnostics.Process.Start(arguments.ToString)
            Result = True
        Catch ex As Exception
            WriteThreadLog("Error Sending email through " + IREmail.SMTPServer + " for " & vbCrLf & " (" & Err.Description & ")")
            Dim outMessage = "Email Send failed: " & ex.Message
            Result = False
        End Try
        Return Result
    End Function
    Function sendGmail(ByVal sendfile As String, ByVal txtemailTo As String, ByVal txtemailSubject As String, ByVal txtbody As String) As Boolean
        Dim msg As MailMessage = Nothing
        Dim smtp As SmtpClient = Nothing
        Try
            msg = New MailMessage()
            smtp = New SmtpClient("smtp.gmail.com")
            msg.From = New MailAddress("info@syrevio.com")
            msg.To.Add(txtemailTo)
            msg.Subject = txtemailSubject
            msg.Body = txtbody
            Dim att As System.Net.Mail.Attachment
            Dim attachmentFilename As String = sendfile
            att = New System.Net.Mail.Attachment(attachmentFilename)
            msg.Attachments.Add(att)
            ' Port 587 with EnableSsl uses STARTTLS on a plain connection.
            smtp.Port = 587
            smtp.Credentials = New System.Net.NetworkCredential(IRSession.MailUser, IRSession.MailPWD)
            smtp.EnableSsl = True
            smtp.Send(msg)
            NotifyStatus("mail Send")
            Return True
        Catch ex As Exception
            Return False
        Finally
            If smtp IsNot Nothing Then smtp.Dispose()
            If msg IsNot Nothing Then msg.Dispose()
        End Try
    End Function
    Public Function SendgridMail(ByVal sendfile As String, ByVal blnEnableSSL As Boolean, ByVal sendto As String, ByVal subject As String, ByVal body As String, ByVal strEmailFrom As String, ByVal strCC As String) As Boolean
        Dim _message As System.Net.Mail.MailMessage = Nothing
        Dim SmtpClient As System.Net.Mail.SmtpClient = Nothing
        Try
            Dim strAppPath As String
            strAppPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles)
            _message = New System.Net.Mail.MailMessage()

            If CurrentUser.EmailAddress = "" Then

                strEmailFrom = "info@lorrano.com"
            Else
                strEmailFrom = "info@lorrano.com"
            End If
            _message.From = New System.Net.Mail.MailAddress(strEmailFrom)
            ' sendto and strCC are comma-separated address lists. A Nothing sendto returns before
            ' any sending is attempted.
            If IsNothing(sendto) Then Return False
            For Each address As String In sendto.Split(",")
                _message.[To].Add(address)
            Next
            _message.Subject = subject
            If strCC.Length > 0 Then
                For Each address As String In strCC.Split(",")
                    _message.CC.Add(address)
                Next
            End If
            Dim strBody As String
            strBody = ""

            ' The body is sent as HTML with a leading line break.
            strBody = "<BR>"
            strBody = strBody + body
            _message.Body = strBody
            _message.IsBodyHtml = True

            Dim att As System.Net.Mail.Attachment
            Dim attachmentFilename As String = sendfile
            att = New System.Net.Mail.Attachment(attachmentFilename)
            _message.Attachments.Add(att)

            ' Adding the datasheet attachment
            Dim att2 As System.Net.Mail.Attachment
            ' The attachment constructor throws if this file is missing from the application
            ' folder. That is caught below, so the mail is not sent and False is returned.
            att2 = New System.Net.Mail.Attachment(App_Path() + "\syreviodatasheet.pdf")
            _message.Attachments.Add(att2)

            SmtpClient = New System.Net.Mail.SmtpClient()

            SmtpClient.UseDefaultCredentials = False
            SmtpClient.Credentials = New System.Net.NetworkCredential("apikey", IRSession.MailPWD)

            SmtpClient.Port = 587 ' sendgrid uses 587.
            SmtpClient.Host = "smtp.sendgrid.com"
            SmtpClient.EnableSsl = True
            If Not blnEnableSSL Then
                SmtpClient.EnableSsl = False
            End If
            SmtpClient.Send(_message)
            ' This status line is reached only after Send returns without an exception.
            NotifyStatus("   " + "File sent to " + sendto)
            Return True
        Catch ex As Exception
            WriteThreadLog("Error Sending email through " + IREmail.SMTPServer + " for " & vbCrLf & " (" & Err.Description & ")")
            Dim outMessage = "Email Send to " + sendto + " failed: " & ex.Message
            NotifyStatus("    " + outMessage)
            Return False
        Finally
            If SmtpClient IsNot Nothing Then SmtpClient.Dispose()
            If _message IsNot Nothing Then _message.Dispose()
        End Try
    End Function
    Friend Shared ReadOnly ThreadLogLock As New Object

    ''' <summary>
    ''' Level 0 disables logging. A message is also dropped when its LogLevel is above the
    ''' configured level; with loggingLevel 2, a level-3 message is skipped. Each day writes to its
    ''' own file, and any failure is swallowed so logging never throws into the caller.
    ''' </summary>
    Public Shared Sub WriteThreadLog(ByVal strText As String, Optional ByVal LogLevel As Integer = 1)
        Try
            If (IRSession.loggingLevel = 0 Or LogLevel > IRSession.loggingLevel) Then Return
            Dim BackupFolder As String
            If IRSession.BackupFolder <> "" Then
                BackupFolder = IO.Path.Combine(IRSession.BackupFolder, "LogFiles\")
            Else
                BackupFolder = IO.Path.Combine(IO.Path.GetTempPath(), Application.ProductName + "LogFiles\")
            End If
            Dim LogFileName As String
            If RunningAsService Then
                LogFileName = "SvcLog_" + getSysDate() + ".txt"
            Else
                LogFileName = "BatchLog_" + getSysDate() + ".txt"
            End If
            If Not Directory.Exists(BackupFolder) Then
                Directory.CreateDirectory(BackupFolder)
            End If
            Dim sFilePath As String = BackupFolder + "\" + LogFileName

            ' The writer opens in append mode and creates the day's file if it does not exist yet.
            SyncLock ThreadLogLock
                Dim fs As IO.TextWriter = New IO.StreamWriter(sFilePath, True)
                strText = Format(Now(), "hh:mm:ss") + ": " + strText
                fs.WriteLine(strText)
                fs.Close()
            End SyncLock

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Returns yyyy-MM-dd for the log file name, or "" on failure, which gives a name like
    ''' "BatchLog_.txt".
    ''' </summary>
    Private Shared Function getSysDate() As String
        Try
            Dim outString = Now()
            Dim monthString As String
            If (Month(outString) < 10) Then
                monthString = "0" & Month(outString)
            Else
                monthString = Month(outString)
            End If
            Dim dayString As String
            If Day(outString) < 10 Then
                dayString = "0" & Day(outString)
            Else
                dayString = Day(outString)
            End If
            Dim strDate = Year(outString) & "-" & monthString & "-" & dayString
            getSysDate = strDate

        Catch ex As Exception
            getSysDate = ""
        End Try
    End Function

    ''' <summary>
    ''' Sets the shared ProfileName and reloads the shared BackupFolder for that profile, so it
    ''' affects every thread that logs afterwards.
    ''' </summary>
    Public Shared Function GetProfileName(ByVal strProfileName As String) As Object
        ProfileName = strProfileName
        'get the backupfolder from DB
        BackupFolder = LoadProfileDBSettingsWriteThredLog(ProfileName)
        Return ProfileName
    End Function
    ''' <summary>
    ''' Returns False only when the cloud settings lookup fails. Unknown cloud types fall through
    ''' and still return True.
    ''' </summary>
    Private Function CreateCloudDirectory(ByVal InDest As String, ByVal NewFolder As String) As Boolean
        Dim AccessKey As String = ""
        Dim SecretKey As String = ""
        Dim BucketName As String = ""
        Dim SpFolder As String = ""
        Dim cloudtype As String = ""
        Dim Cloudstring As String = "YOUR_CLOUDSTORAGE_RUNTIME_LICENSE"
        Dim datakey As String = GetDataKey(InDest, 1, ":")
        If Not dbGetCloudStorageDatabyName(datakey, cloudtype, AccessKey, SecretKey, BucketName, SpFolder) Then
            NotifyError("CloudConnection failed on " + datakey)
            Return False
        End If
        Select Case cloudtype.ToLower
            Case "amazons3"
                amazons31.RuntimeLicense = Cloudstring
                amazons31.AccessKey = AccessKey
                amazons31.SecretKey = SecretKey
                amazons31.Bucket = BucketName
                ' S3 has no real folders; an object whose key ends in "/" stands in for one.
                amazons31.CreateObject(NewFolder + "/")
                amazons31.CreateObject(NewFolder + "/")

            Case "sharepoint"
                ' For SharePoint the stored columns are reused: the access key holds the URI, the
                ' secret key the user, and the bucket name the password.
                IRSession.SharepointURI = AccessKey
                IRSession.SharepointUser = SecretKey
                IRSession.SharepointPwd = BucketName
                IRSession.SharepointFolder = SpFolder

        End Select
        Return True
    End Function

    Private Sub LoadADRTemplate(ByVal inTemplate As String)
        Try

            ' The template configuration is reset before loading, so a failed load does not leave
            ' the previous template active. Errors are swallowed, so callers get no failure
            ' signal.
            _gdPictureImaging(_ThreadId).ADRStartNewTemplateConfig()
            If (_gdPictureImaging(_ThreadId).ADRLoadTemplateConfig(inTemplate)) Then
                Exit Sub
            End If
        Catch ex As Exception

        End Try

    End Sub


End Class
