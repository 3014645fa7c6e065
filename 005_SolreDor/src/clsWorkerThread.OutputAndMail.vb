Imports System.IO
Imports System.Text
Imports GdPicture14
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Net
Imports System.Data.SqlClient
Imports ModDB
Imports nsoftware.CloudStorage
Imports System.Text.RegularExpressions
Imports System.Net.Mail
Imports SoftekBarcodeNet
Imports Microsoft.SharePoint.Client
Imports System.Security
Imports DevComponents.DotNetBar.Bar
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports System.Console
Imports System.Text.Encoding
Imports IRapiManagedLib
Imports nsoftware.InOne
Imports System.Net.NetworkInformation
Imports COMPDFKitLib
Imports ComponentPro.IO
Imports Newtonsoft.Json

Partial Public Class clsWorkerThread



#Region "Script instructions"


    ''' <summary>
    ''' Builds an output name or path from a template. Tokens are matched case-insensitively,
    ''' barcodes and fields are pipe-separated, and a missing index becomes "".
    ''' </summary>
    Public Function GetThreadOutputString(inoriginalString As String, inBarcode As String, inFields As String, inDelimiter As String, Optional AllowReturnEmptyString As Boolean = False, Optional locPageCount As String = "1") As String
        Try
            Dim WildCardReplaced As Integer
            ' A blank template returns "" even when AllowReturnEmptyString is False. The date and
            ' time fallback below never applies to it.
            If Trim(inoriginalString) = "" Then Return ""
            Dim numBarcodes As String = "0"
            Dim outStr As String = inoriginalString

            Dim d As Date = Now
            Dim datestr As String
            Dim Month1 As String
            Dim year1 As String
            Dim day1 As String
            Dim Timestr As String

            ' Zero-pads to two digits, so month 3 becomes "03" and the date part sorts as
            ' yyyy-MM-dd.
            If Month(d) < 10 Then
                Month1 = "0" & CStr(Month(d))
            Else
                Month1 = Month(d)
            End If

            year1 = CStr(Year(d))

            If DateAndTime.Day(d) < 10 Then
                day1 = "0" & CStr(DateAndTime.Day(d))
            Else
                day1 = DateAndTime.Day(d)
            End If

            datestr = CStr(Year(d)) & "-" & Month1 & "-" & day1
            outStr = Regex.Replace(outStr, "%year", year1, RegexOptions.IgnoreCase)
            outStr = Regex.Replace(outStr, "%month", Month1, RegexOptions.IgnoreCase)
            outStr = Regex.Replace(outStr, "%date", datestr, RegexOptions.IgnoreCase)

            ' The per-thread counter advances only when the template uses %seq or %split, and at
            ' most once per call. Both tokens in one template get the same number.
            If outStr.ToLower.Contains("%seq") Or outStr.ToLower.Contains("%split") Then
                outStr = Regex.Replace(outStr, "%seq", MiningProps(_ThreadId).SplitCount.ToString(), RegexOptions.IgnoreCase)
                outStr = Regex.Replace(outStr, "%split", MiningProps(_ThreadId).SplitCount.ToString(), RegexOptions.IgnoreCase)
                MiningProps(_ThreadId).SplitCount += 1
            End If


            If InStr(outStr, "%utctime", CompareMethod.Text) > 0 Then
                Timestr = Format(DateTime.UtcNow, "HHmmss")
                outStr = Replace(outStr, "%utctime", Timestr, 1, -1, CompareMethod.Text)
                WildCardReplaced = WildCardReplaced + 1
            End If

            If InStr(outStr, "%time", CompareMethod.Text) > 0 Then
                ' Gives hours, minutes, seconds and milliseconds with no separators, so
                ' 14:05:09.123 becomes "140509123".
                Timestr = Format(Now, "HHmmssfff")
                outStr = Replace(outStr, "%time", Timestr, 1, -1, CompareMethod.Text)
                WildCardReplaced = WildCardReplaced + 1
            End If

            If InStr(outStr, "%hour", CompareMethod.Text) > 0 Then
                Timestr = Format(Now, "HH")
                outStr = Replace(outStr, "%hour", Timestr, 1, -1, CompareMethod.Text)
                WildCardReplaced = WildCardReplaced + 1
            End If

            If InStr(outStr, "%minute", CompareMethod.Text) > 0 Then
                Timestr = Format(Now, "mm")
                outStr = Replace(outStr, "%minute", Timestr, 1, -1, CompareMethod.Text)
                WildCardReplaced = WildCardReplaced + 1
            End If

            If InStr(outStr, "%fields", CompareMethod.Text) > 0 Then
                Timestr = Format(Now, "HHmmssfff")
                ' %fields stands for a date-time stamp, not the field values. It does not overlap
                ' "%field1".."%field10", which are handled later.
                outStr = Replace(outStr, "%fields", datestr & "-" & Timestr, 1, -1, CompareMethod.Text)
                WildCardReplaced = WildCardReplaced + 1
            End If


            If InStr(outStr, "[time]", CompareMethod.Text) > 0 Then
                Timestr = Format(Now, "HHmmssfff")
                outStr = Replace(outStr, "[time]", Timestr, 1, -1, CompareMethod.Text)
                WildCardReplaced = WildCardReplaced + 1
            End If


            Dim Barcodes(10) As String
            Dim fields(10) As String
            Dim j As Integer

            For j = 0 To UBound(Barcodes, 1)
                Barcodes(j) = ""
            Next

            For j = 0 To UBound(fields, 1)
                fields(j) = ""
            Next

            If Trim(inBarcode) <> "" Then
                Dim tempBars() As String = Split(inBarcode, "|")
                For j = 0 To Math.Min(UBound(tempBars, 1), UBound(Barcodes))
                    Barcodes(j) = tempBars(j)
                    If j >= 15 Then Exit For
                Next
                numBarcodes = (UBound(tempBars) + 1).ToString()
            End If

            If InStr(outStr, "%last", CompareMethod.Text) > 0 Then
                ' j still holds its value from the last loop that ran. For "A|B|C" the barcode
                ' loop ends with j = 3, so Barcodes(2) = "C" is used. With no barcodes, the
                ' clearing loop leaves j = 11, so Barcodes(10), which is "", is used. Keep this
                ' before the field loop, which reuses j.
                outStr = Replace(outStr, "%last", Barcodes(j - 1), 1, -1, CompareMethod.Text)
                WildCardReplaced = WildCardReplaced + 1
            End If

            If Trim(inFields) <> "" Then
                Dim temFields() As String = Split(inFields, "|")

                For j = 0 To Math.Min(UBound(temFields, 1), UBound(fields))
                    fields(j) = temFields(j)
                    If j >= 15 Then Exit For
                Next

            End If

            outStr = Replace(outStr, "%NumBarcodes", numBarcodes, 1, -1, CompareMethod.Text)

            ' Values are inserted before the later passes run. A barcode whose text contains a
            ' token such as "%field1" is itself expanded by those passes.
            outStr = Replace(outStr, "[Barcode1]", Barcodes(0), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "[Barcode2]", Barcodes(1), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "[Barcode3]", Barcodes(2), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "[Barcode4]", Barcodes(3), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "[Barcode5]", Barcodes(4), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "[Barcode6]", Barcodes(5), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "[Barcode7]", Barcodes(6), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "[Barcode8]", Barcodes(7), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "[Barcode9]", Barcodes(8), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "[Barcode10]", Barcodes(9), 1, -1, CompareMethod.Text)

            ' "%bar10" must be replaced before "%bar1". Otherwise "%bar1" would match its first
            ' five characters and leave a stray "0" after the first barcode. The same order holds
            ' for the %Barcode, %field and %zone groups below.
            outStr = Replace(outStr, "%bar10", Barcodes(9), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%bar1", Barcodes(0), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%bar2", Barcodes(1), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%bar3", Barcodes(2), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%bar4", Barcodes(3), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%bar5", Barcodes(4), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%bar6", Barcodes(5), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%bar7", Barcodes(6), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%bar8", Barcodes(7), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%bar9", Barcodes(8), 1, -1, CompareMethod.Text)


            outStr = Replace(outStr, "%Barcode10", Barcodes(9), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%Barcode1", Barcodes(0), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%Barcode2", Barcodes(1), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%Barcode3", Barcodes(2), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%Barcode4", Barcodes(3), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%Barcode5", Barcodes(4), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%Barcode6", Barcodes(5), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%Barcode7", Barcodes(6), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%Barcode8", Barcodes(7), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%Barcode9", Barcodes(8), 1, -1, CompareMethod.Text)

            outStr = Replace(outStr, "%AllBarcodes", inBarcode, 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%AllBars", inBarcode, 1, -1, CompareMethod.Text)

            outStr = Replace(outStr, "%field10", fields(9), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%field1", fields(0), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%field2", fields(1), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%field3", fields(2), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%field4", fields(3), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%field5", fields(4), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%field6", fields(5), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%field7", fields(6), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%field8", fields(7), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%field9", fields(8), 1, -1, CompareMethod.Text)

            outStr = Replace(outStr, "%zone10", fields(9), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%zone1", fields(0), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%zone2", fields(1), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%zone3", fields(2), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%zone4", fields(3), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%zone5", fields(4), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%zone6", fields(5), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%zone7", fields(6), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%zone8", fields(7), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%zone9", fields(8), 1, -1, CompareMethod.Text)

            ' The first field value also serves as the template and profile name.
            outStr = Replace(outStr, "%template", fields(0), 1, -1, CompareMethod.Text)
            outStr = Replace(outStr, "%profile", fields(0), 1, -1, CompareMethod.Text)


            ' This runs after every substitution. A template made only of tokens that resolved to
            ' empty values still yields "yyyy-MM-dd HHmmssfff" unless the caller allows an empty
            ' result.
            If outStr = "" And Not AllowReturnEmptyString Then
                outStr = datestr & " " & Format(Now, "HHmmssfff")
            End If


            If outStr.ToLower.Contains("%qrfilename") Then
                ' Keeps only the file name of the first barcode without folder or extension, so
                ' "C:\in\scan01.pdf" gives "scan01". Characters that are invalid in a path make
                ' this throw, which returns the original template.
                Dim tmpBarFileName As String = Path.GetFileNameWithoutExtension(Barcodes(0))
                outStr = Replace(outStr, "%qrfilename", tmpBarFileName, 1, -1, CompareMethod.Text)
            End If

            Return outStr
        Catch ex As Exception
            ' On any exception the caller gets the template back with no tokens replaced.
            Return inoriginalString
        End Try
    End Function
    ''' <summary>
    ''' Opens the default mail client through a mailto URI and returns True once it launches. That
    ''' does not mean the mail was sent.
    ''' </summary>
    Private Function SendsmtpMail(SendFile As String, blnEnableSSL As Boolean, sendto As String, body As String, subject As String, strEmailFrom As String, strCC As String) As Boolean
        Try
            Dim ProgramFiles As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
            Dim parms As New StringBuilder
            parms.Append("MailTo:" & sendto)

            parms.Append("?Subject=" & Uri.EscapeDataString(If(subject, "")))
            parms.Append("&Body=" & Uri.EscapeDataString(If(body, "")) & "%0d%0a%0d%0aPDF Composer email.  Please attach the file: " & Uri.EscapeDataString(SendFile) & "%0d%0a%0d%0a")
            parms.Append("&attachment=" & SendFile)


            System.Diagnostics.Process.Start(parms.ToString)


            Return True
        Catch ex As Exception
            WriteThreadLog("Error Sending email through " & IREmail.SMTPServer & " for " & ControlChars.NewLine & " (" & Err.Description & ")", 1)
            Dim msg As String = "Email Send failed: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends one attachment over SMTP on port 587. With EnableSsl set, SmtpClient upgrades the
    ''' connection with STARTTLS. Any failure returns False without logging.
    ''' </summary>
    Public Function sendGmail(ByVal sendfile As String, ByVal txtemailTo As String, ByVal txtemailSubject As String, ByVal txtbody As String) As Boolean
        Dim message As System.Net.Mail.MailMessage = Nothing
        Dim SmtpMail As SmtpClient = Nothing
        Try


            message = New System.Net.Mail.MailMessage


            SmtpMail = New SmtpClient("smtp.gmail.com")

            message.From = New MailAddress("info@sender.example")
            message.[To].Add(txtemailTo)
            message.Subject = txtemailSubject
            message.Body = txtbody

            Dim attachbox As String = (sendfile)

            Dim attachment As System.Net.Mail.Attachment
            attachment = New System.Net.Mail.Attachment(attachbox)
            message.Attachments.Add(attachment)

            SmtpMail.Port = 587
            SmtpMail.Credentials = New System.Net.NetworkCredential(IRSession.MailUser, IRSession.MailPWD)
            SmtpMail.EnableSsl = True
            SmtpMail.Send(message)
            NotifyStatus("mail Send")
            Return True

        Catch ex As Exception

            Return False

        Finally
            If SmtpMail IsNot Nothing Then SmtpMail.Dispose()
            If message IsNot Nothing Then message.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Sends through SendGrid's SMTP relay. The API key is the password and the literal user name
    ''' "apikey".
    ''' </summary>
    Public Function SendgridMail(sendfile As String, blnEnableSSL As Boolean, sendto As String, subject As String, body As String, strEmailFrom As String, strCC As String) As Boolean
        Dim msg As MailMessage = Nothing
        Dim smtp As SmtpClient = Nothing
        Try
            Dim ProgramFiles As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)

            msg = New MailMessage()

            If CurrentUser.EmailAddress = "" Then
                strEmailFrom = "info@mailer.example"
            Else
                strEmailFrom = "info@mailer.example"
            End If

            msg.From = New MailAddress(strEmailFrom)
            ' A Nothing recipient list ends here, before any attachment file is opened.
            If sendto Is Nothing Then
                Return False
            End If
            ' Each comma-separated entry becomes its own To address. One malformed entry fails the
            ' whole send.
            Dim sendList() As String = sendto.Split(",")
            For Each sendlist1 As String In sendList
                msg.[To].Add(sendlist1)
            Next

            msg.Subject = subject
            If strCC.Length > 0 Then
                Dim ccList() As String = strCC.Split(",")
                For Each cclist1 As String In ccList
                    msg.CC.Add(cclist1)
                Next
            End If
            Dim strbody As String = ""

            strbody = "<BR>"

            strbody &= body

            msg.Body = strbody
            ' The body is sent as HTML, so line breaks in the body need markup. The leading "<BR>"
            ' adds one blank line.
            msg.IsBodyHtml = True


            Dim attachbox As String = (sendfile)
            Dim attachment As System.Net.Mail.Attachment
            attachment = New System.Net.Mail.Attachment(attachbox)
            msg.Attachments.Add(attachment)

            Dim attachDataSheet As System.Net.Mail.Attachment

            ' This data sheet must exist in the application folder. If it is missing, the
            ' constructor throws and nothing is sent.
            attachDataSheet = New System.Net.Mail.Attachment(App_Path() & "\syreviodatasheet.pdf")
            msg.Attachments.Add(attachDataSheet)


            smtp = New SmtpClient()
            smtp.UseDefaultCredentials = False


            Dim SmtpNetCred As New System.Net.NetworkCredential("apikey", IRSession.MailPWD)

            smtp.Credentials = SmtpNetCred

            smtp.Port = 587
            smtp.Host = "smtp.sendgrid.com"
            smtp.EnableSsl = True

            If Not blnEnableSSL Then smtp.EnableSsl = False

            smtp.Send(msg)
            NotifyStatus("   File sent to " & sendto)
            Return True
        Catch ex As Exception
            WriteThreadLog("Error Sending email through " & IREmail.SMTPServer & " for " & ControlChars.NewLine & " (" & Err.Description & ")", 1)
            Dim outMessage As String = "Email Send to " & sendto & " failed: " & ex.Message
            NotifyStatus("    " & outMessage)
            Return False
        Finally
            If smtp IsNot Nothing Then smtp.Dispose()
            If msg IsNot Nothing Then msg.Dispose()
        End Try
    End Function

    Friend Shared ReadOnly ThreadLogLock As New Object

    ''' <summary>
    ''' Appends to one file per day, with separate names for service and interactive runs. A level
    ''' of 0 turns logging off. Messages above the configured level are dropped. Errors are
    ''' swallowed so logging never fails the caller.
    ''' </summary>
    Public Shared Sub WriteThreadLog(strText As String, Optional LogLevel As Integer = 1)

        Try
            If IRSession.loggingLevel = False Or LogLevel > IRSession.loggingLevel Then Exit Sub
            Dim LogPath As String
            ' Without a backup folder, logs go under the user's temp folder.
            If IRSession.BackupFolder <> "" Then
                LogPath = Path.Combine(IRSession.BackupFolder, "LogFiles\")
            Else
                LogPath = Path.Combine(Path.GetTempPath(), Application.ProductName & "LogFiles\")
            End If

            Dim sFileName As String
            If RunningAsService Then
                sFileName = "SvcLog_" & getSysDate() & ".txt"
            Else
                sFileName = "BatchLog_" & getSysDate() & ".txt"
            End If

            If Directory.Exists(LogPath) = False Then
                Directory.CreateDirectory(LogPath)
            End If

            SyncLock ThreadLogLock
                Dim writer As StreamWriter = New StreamWriter(LogPath & "\" & sFileName, True)
                strText = Format(Now, "hh:mm:ss") & ": " & strText

                writer.WriteLine(strText)
                writer.Close()
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns yyyy-MM-dd for the daily log name, or "" on failure.
    ''' </summary>
    Private Shared Function getSysDate() As String
        Try
            Dim d As Date = Now
            Dim Month1 As String
            Dim Day1 As String

            If Month(d) < 10 Then
                Month1 = "0" & CStr(Month(d))
            Else
                Month1 = Month(d)
            End If

            If DateAndTime.Day(d) < 10 Then
                Day1 = "0" & CStr(DateAndTime.Day(d))
            Else
                Day1 = DateAndTime.Day(d)
            End If

            Return CStr(Year(d)) & "-" & Month1 & "-" & Day1

        Catch ex As Exception
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Sets the shared profile name and reloads the backup folder that WriteThreadLog uses for its
    ''' path.
    ''' </summary>
    Public Shared Function GetProfileName(strProfileName As String)
        ProfileName = strProfileName
        BackupFolder = LoadProfileDBSettingsWriteThredLog(ProfileName)
        Return ProfileName
    End Function


    ''' <summary>
    ''' Looks up the cloud connection named by the destination key and returns False if it is not
    ''' found. Exceptions from the storage calls are not caught here.
    ''' </summary>
    Private Function CreateCloudDirectory(InDest As String, NewFolder As String, inFile As String, inKey As String) As Boolean

        Dim AccessKey As String = ""
        Dim SecretKey As String = ""
        Dim bucketStr As String = ""
        Dim foldersStr As String = ""

        Dim TypeStr As String = ""

        Dim strRuntimelicense As String = "<CLOUDSTORAGE_RUNTIME_LICENSE>"

        Dim ckey As String = GetDataKey(InDest, 1, ":")

        If Not dbGetCloudStorageDatabyName(ckey, TypeStr, AccessKey, SecretKey, bucketStr, foldersStr) = True Then
            NotifyError("CloudConnection failed on " & ckey)
            Return False
        End If

        Select Case TypeStr.ToLower
            Case "amazons3"

                amazons31.RuntimeLicense = strRuntimelicense

                amazons31.AccessKey = AccessKey
                amazons31.SecretKey = SecretKey
                amazons31.Bucket = bucketStr
                ' S3 has no real folders. An empty object whose key ends in "/" serves as the
                ' folder marker.
                amazons31.CreateObject((NewFolder & "/"))
                amazons31.CreateObject((NewFolder & "/"))
                ' The released file goes under its key; LocalFile is emptied again for the next marker.
                amazons31.LocalFile = inFile
                amazons31.CreateObject(inKey.Replace("\", "/"))
                amazons31.LocalFile = ""


            ' SharePoint only stores the connection in the session and creates no folder here. The
            ' stored fields are reused: AccessKey holds the URI, SecretKey the user, and bucket
            ' the password.
            Case "sharepoint"

                IRSession.SharepointURI = AccessKey
                IRSession.SharepointUser = SecretKey
                IRSession.SharepointPwd = bucketStr
                IRSession.SharepointFolder = foldersStr


        End Select

        ' Unknown storage types also return True.
        Return True

    End Function

    Private Sub LoadADRTemplate(inTemplate As String)

        Try

            ' Clears any previously loaded templates on this thread's imaging instance, so the
            ' load below does not add to them. A load failure is swallowed and leaves the
            ' configuration empty.
            _gdPictureImaging(_ThreadId).ADRStartNewTemplateConfig()

            _gdPictureImaging(_ThreadId).ADRLoadTemplateConfig(inTemplate)


        Catch ex As Exception
        End Try

    End Sub

#End Region

End Class
