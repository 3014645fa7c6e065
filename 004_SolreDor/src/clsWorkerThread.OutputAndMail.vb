Imports System.IO
Imports System.Net.Mail
Imports System.Text
Imports System.Text.RegularExpressions

Partial Public Class clsWorkerThread


    '-- OCR

    ''' <summary>
    ''' Completion callback. Any status other than OK is reported as an error that names the
    ''' status.
    ''' </summary>
    Private Sub OcrPagesDone(ByVal status As GdPicture14.GdPictureStatus)
        If status = GdPicture14.GdPictureStatus.OK Then
            NotifyProgress($"OCR Done")
        Else
            NotifyError($"An error occured. Status: {status.ToString()}")
        End If
    End Sub

    Private Sub SetOcrParameters(ByVal ocrChars As String)
        ' Every setting works on this thread's engine and document slot. The page image must
        ' already be loaded into _document(_ThreadId).
        _gdPictureOcr(_ThreadId).SetImage(_document(_ThreadId).ImageId)
        _gdPictureOcr(_ThreadId).Context = GdPicture14.OCRContext.OCRContextDocument
        _gdPictureOcr(_ThreadId).EnableVigorousDespeckle = _OCRDespeckle
        _gdPictureOcr(_ThreadId).LanguageModelPenaltyNonDictWords = 0.15F
        _gdPictureOcr(_ThreadId).LanguageModelPenaltyNonFreqDictWords = 0.1F

        _gdPictureOcr(_ThreadId).ResourceFolder = ModCCP.App_Path() & "ocr"
        _gdPictureOcr(_ThreadId).LoadMainDictionary = False
        _gdPictureOcr(_ThreadId).LoadFreqWordsDictionary = False

        _gdPictureOcr(_ThreadId).EnableOrientationDetection = _autoRotate
        _gdPictureOcr(_ThreadId).EnableSkewDetection = _OCRRemGarbage
        _gdPictureOcr(_ThreadId).EnablePreprocessing = False

        ' The engine for this thread is reused, so earlier language choices are cleared before
        ' the current set is added.
        _gdPictureOcr(_ThreadId).ResetSelectedDictionaries()
        Dim slectedLanguages As GdPicture14.OCRLanguage() = GetSelectedLanguages()
        If slectedLanguages IsNot Nothing Then
            For Each language As GdPicture14.OCRLanguage In slectedLanguages
                _gdPictureOcr(_ThreadId).AddLanguage(language)
            Next
        Else
            _gdPictureOcr(_ThreadId).AddLanguage(GdPicture14.OCRLanguage.English)
        End If
        _gdPictureOcr(_ThreadId).OCRMode = GdPicture14.OCRMode.FastProcessing
        _gdPictureOcr(_ThreadId).CharacterSet = ocrChars

    End Sub



    Private Sub SetGDROI(ByVal inROI As System.Drawing.Rectangle)
        _gdPictureOcr(_ThreadId).SetROI(inROI.X, inROI.Y, inROI.Width, inROI.Height)
    End Sub
    ''' <summary>
    ''' Uses the anchor region of the mining definition, not a zone region.
    ''' </summary>
    Private Sub SetGDROIMiningDef(ByVal inMP As ModuleStartUp.MiningDef)
        _gdPictureOcr(_ThreadId).SetROI(inMP.AnchorROI.X, inMP.AnchorROI.Y, inMP.AnchorROI.Width, inMP.AnchorROI.Height)
    End Sub
    Private Sub SetGDROIFull()
        _gdPictureOcr(_ThreadId).SetROI(0, 0, 0, 0)
    End Sub

    Private Function GetSelectedLanguages() As GdPicture14.OCRLanguage()

        ' Always returns English plus NotKnown.
        Return New GdPicture14.OCRLanguage() {[Enum].Parse(GetType(GdPicture14.OCRLanguage), "English"), GdPicture14.OCRLanguage.NotKnown}

    End Function

    ''' <summary>
    ''' Builds the allowed OCR characters in a fixed order: digits, lowercase, uppercase,
    ''' punctuation, then the custom set. Duplicates are not removed, and the result is empty
    ''' when no flag is set.
    ''' </summary>
    Private Function GetCharacterSet() As String
        Dim characterSet As String = ""
        If _OCRisNumeric Then characterSet &= "0123456789"
        If _OCRisLower Then characterSet &= "abcdefghijklmnopqrstuvwxyz"
        If _OCRisUpper Then characterSet &= "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        ' The doubled quote inside the literal is one double-quote character, so this set ends
        ' with an apostrophe and a double quote.
        If _OCRisOther Then characterSet &= "!@#$%^&*()-_=+;:,.<>/?`~'"""
        If _OCRSpecialChars <> "" Then characterSet &= _OCRSpecialChars
        Return characterSet

    End Function

    Public Delegate Sub UpdateUIHandler(ThreadID As Integer, strText As String)

    ''' <summary>
    ''' This is a Structure, so assigning or passing it copies every field. Changing a copy
    ''' leaves the array element or original untouched.
    ''' </summary>
    Public Structure BatchItems
        Dim inPath As String
        Dim infilename As String
        Dim sourcefile As String
        Dim PDFFile As String
        Dim OriginalPDFFile As String
        Dim outPath As String
        Dim outFile As String
        Dim ImageFile As String
        Dim ThumbFile As String
        Dim GUIID As String
        Dim ProfileName As String
        Dim ProfileIndex As Integer
        Dim PageCount As Integer
        Dim isNewFile As Boolean
        Dim LastSteps As String
        Dim redacttasks As String
        Dim EmailTo As String
        Dim ScannerSelected As String
        Dim ScannerResolution As String
        Dim ProcessCount As Integer
        Dim Success As Boolean

    End Structure



    Public Function GetThreadFolderName(inoriginalString As String, inbarcode As String, infields As String, InPage As String, inSourceFile As String) As String


        Dim OutputString As String = ""
        Try
            OutputString = GetThreadOutputString(inoriginalString, inbarcode, infields, "|", False)
            If OutputString = "" Then
                ' A blank template yields an empty string from GetThreadOutputString, so a new
                ' GUID keeps the folder name non-empty.
                OutputString = Guid.NewGuid().ToString()
            End If
            ' The nested call has already filled %split, %seq and %page without regard to
            ' case. When a token is replaced here, the whole name is lowercased first.
            If OutputString.ToLower().Contains("%split") Then
                OutputString = OutputString.ToLower().Replace("%split", InPage.ToString())
            End If
            If OutputString.ToLower().Contains("%seq") Then
                OutputString = OutputString.ToLower().Replace("%seq", InPage.ToString())
            End If
            If OutputString.ToLower().Contains("%page") Then
                OutputString = OutputString.ToLower().Replace("%page", InPage.ToString())
            End If
            ' %filename is filled only here. For "C:\in\Scan01.pdf" it becomes "scan01",
            ' because the name is lowercased before the replace.
            If OutputString.ToLower().Contains("%filename") Then
                OutputString = OutputString.ToLower().Replace("%filename", System.IO.Path.GetFileNameWithoutExtension(inSourceFile))
            End If
            OutputString = ModCCP.ReplaceSpecialCharacters(OutputString, True)

            Return OutputString
        Catch ex As Exception
            Return ""
        End Try


    End Function

    ''' <summary>
    ''' Fills date, time, page, sequence, barcode and zone placeholders in a naming template.
    ''' Barcodes and zones come in as "|"-separated lists, and all matching ignores case.
    ''' </summary>
    Public Function GetThreadOutputString(inoriginalString As String, inBarcode As String, inFields As String, inDelimiter As String, Optional AllowReturnEmptyString As Boolean = False, Optional locPageCount As String = "1") As String


        Dim MainOCRSet As String

        Dim ZoneArray(), BarArray() As String


        Try
            If Trim(inoriginalString) = "" Then
                Return ""
            End If

            Dim Bars As String = "0"
            MainOCRSet = inoriginalString

            'begin date replaces here *************************************
            Dim FW3_HAGFT As String
            Dim NowDate As Date
            Dim locMonth As String
            Dim locYear As String
            Dim locDay As String

            NowDate = Now

            ' Month and day are padded to two digits, so month 3 and day 7 give "-03-07" in
            ' %date.
            If Month(NowDate) < 10 Then
                locMonth = "0" & Month(NowDate)
            Else
                locMonth = Month(NowDate)
            End If
            locYear = Year(NowDate)
            If Day(NowDate) < 10 Then
                locDay = "0" & Day(NowDate)
            Else
                locDay = Day(NowDate)
            End If
            FW3_HAGFT = Year(NowDate) & "-" & locMonth & "-" & locDay

            MainOCRSet = Regex.Replace(MainOCRSet, "%year", locYear, RegexOptions.IgnoreCase)
            MainOCRSet = Regex.Replace(MainOCRSet, "%month", locMonth, RegexOptions.IgnoreCase)
            MainOCRSet = Regex.Replace(MainOCRSet, "%date", FW3_HAGFT, RegexOptions.IgnoreCase)
            MainOCRSet = Regex.Replace(MainOCRSet, "%page", locPageCount, RegexOptions.IgnoreCase)
            ' %seq and %split both get the same number, and this thread's SplitCount advances
            ' by one per call that uses either token. With SplitCount 4, one name gets "4" and
            ' the next call gets "5".
            If MainOCRSet.ToLower().Contains("%seq") Or MainOCRSet.ToLower.Contains("%split") Then
                MainOCRSet = Regex.Replace(MainOCRSet, "%seq", MiningProps(_ThreadId).SplitCount.ToString(), RegexOptions.IgnoreCase)
                MainOCRSet = Regex.Replace(MainOCRSet, "%split", MiningProps(_ThreadId).SplitCount.ToString(), RegexOptions.IgnoreCase)
                MiningProps(_ThreadId).SplitCount += 1
            End If
            'begin time replaces here *************************************
            Dim FW3_HMS As String

            Dim M As Integer

            If InStr(MainOCRSet, "%utctime", CompareMethod.Text) > 0 Then
                FW3_HMS = Format(Now.ToUniversalTime(), "HHmmss")
                MainOCRSet = Replace(MainOCRSet, "%utctime", FW3_HMS, 1, -1, CompareMethod.Text)
                M = M + 1
            End If

            If InStr(MainOCRSet, "%time", CompareMethod.Text) > 0 Then
                ' HHmmssfff is a 24-hour clock with milliseconds, e.g. 14:30:05.123 gives
                ' "143005123".
                FW3_HMS = Format(Now, "HHmmssfff")
                MainOCRSet = Replace(MainOCRSet, "%time", FW3_HMS, 1, -1, CompareMethod.Text)
                M = M + 1
            End If
            If InStr(MainOCRSet, "%hour", CompareMethod.Text) > 0 Then
                FW3_HMS = Format(Now, "HH")
                MainOCRSet = Replace(MainOCRSet, "%hour", FW3_HMS, 1, -1, CompareMethod.Text)
                M = M + 1
            End If
            If InStr(MainOCRSet, "%minute", CompareMethod.Text) > 0 Then
                FW3_HMS = Format(Now, "mm")
                MainOCRSet = Replace(MainOCRSet, "%minute", FW3_HMS, 1, -1, CompareMethod.Text)
                M = M + 1
            End If
            ' %fields is a date and time stamp, not zone data. With the date from above and
            ' 14:30:05.123 it becomes the date followed by "-143005123".
            If InStr(MainOCRSet, "%fields", CompareMethod.Text) > 0 Then
                FW3_HMS = Format(Now, "HHmmssfff")
                MainOCRSet = Replace(MainOCRSet, "%fields", FW3_HAGFT & "-" & FW3_HMS, 1, -1, CompareMethod.Text)
                M = M + 1
            End If
            If InStr(MainOCRSet, "[time]", CompareMethod.Text) > 0 Then
                FW3_HMS = Format(Now, "HHmmssfff")
                MainOCRSet = Replace(MainOCRSet, "[time]", FW3_HMS, 1, -1, CompareMethod.Text)
                M = M + 1
            End If

            Dim tmpFieldNames(10) As String
            Dim tmpFieldData(10) As String


            For M = 0 To UBound(tmpFieldNames)
                tmpFieldNames(M) = ""
            Next M
            For M = 0 To UBound(tmpFieldData)
                tmpFieldData(M) = ""
            Next M

            ' Barcode values are stored by position, so [Barcode1], %bar1 and %Barcode1 all
            ' read the first "|"-separated value.
            If Trim(inBarcode) <> "" Then
                BarArray = Split(inBarcode, "|")
                For M = 0 To UBound(BarArray)
                    tmpFieldNames(M) = BarArray(M)
                    If M >= UBound(tmpFieldNames) Then Exit For
                Next M
            End If
            If Trim(inFields) <> "" Then
                ZoneArray = Split(inFields, "|")
                For M = 0 To UBound(ZoneArray)
                    tmpFieldData(M) = ZoneArray(M)
                    If M >= UBound(tmpFieldData) Then Exit For
                Next M
            End If
            If Trim(inBarcode) <> "" Then Bars = (UBound(BarArray) + 1).ToString

            MainOCRSet = Replace(MainOCRSet, "%NumBarcodes", Bars, 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "[Barcode1]", tmpFieldNames(0), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "[Barcode2]", tmpFieldNames(1), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "[Barcode3]", tmpFieldNames(2), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "[Barcode4]", tmpFieldNames(3), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "[Barcode5]", tmpFieldNames(4), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "[Barcode6]", tmpFieldNames(5), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "[Barcode7]", tmpFieldNames(6), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "[Barcode8]", tmpFieldNames(7), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "[Barcode9]", tmpFieldNames(8), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "[Barcode10]", tmpFieldNames(9), 1, -1, CompareMethod.Text)
            ' %bar10 is replaced before %bar1; otherwise %bar1 would take the prefix of
            ' "%bar10" and leave a stray "0" after the first barcode.
            MainOCRSet = Replace(MainOCRSet, "%bar10", tmpFieldNames(9), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%bar1", tmpFieldNames(0), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%bar2", tmpFieldNames(1), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%bar3", tmpFieldNames(2), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%bar4", tmpFieldNames(3), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%bar5", tmpFieldNames(4), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%bar6", tmpFieldNames(5), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%bar7", tmpFieldNames(6), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%bar8", tmpFieldNames(7), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%bar9", tmpFieldNames(8), 1, -1, CompareMethod.Text)

            MainOCRSet = Replace(MainOCRSet, "%Barcode10", tmpFieldNames(9), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%Barcode1", tmpFieldNames(0), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%Barcode2", tmpFieldNames(1), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%Barcode3", tmpFieldNames(2), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%Barcode4", tmpFieldNames(3), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%Barcode5", tmpFieldNames(4), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%Barcode6", tmpFieldNames(5), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%Barcode7", tmpFieldNames(6), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%Barcode8", tmpFieldNames(7), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%Barcode9", tmpFieldNames(8), 1, -1, CompareMethod.Text)


            MainOCRSet = Replace(MainOCRSet, "%AllBarcodes", inBarcode, 1, -1, CompareMethod.Text)

            MainOCRSet = Replace(MainOCRSet, "%AllBars", inBarcode, 1, -1, CompareMethod.Text)


            ' %field10 goes before %field1 for the same reason: "%field1" is a prefix of
            ' "%field10".
            MainOCRSet = Replace(MainOCRSet, "%field10", tmpFieldData(9), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%field1", tmpFieldData(0), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%field2", tmpFieldData(1), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%field3", tmpFieldData(2), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%field4", tmpFieldData(3), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%field5", tmpFieldData(4), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%field6", tmpFieldData(5), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%field7", tmpFieldData(6), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%field8", tmpFieldData(7), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%field9", tmpFieldData(8), 1, -1, CompareMethod.Text)

            ' %zone10 is replaced before %zone1 so the shorter token cannot consume the longer
            ' one's prefix.
            MainOCRSet = Replace(MainOCRSet, "%zone10", tmpFieldData(9), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%zone1", tmpFieldData(0), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%zone2", tmpFieldData(1), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%zone3", tmpFieldData(2), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%zone4", tmpFieldData(3), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%zone5", tmpFieldData(4), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%zone6", tmpFieldData(5), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%zone7", tmpFieldData(6), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%zone8", tmpFieldData(7), 1, -1, CompareMethod.Text)
            MainOCRSet = Replace(MainOCRSet, "%zone9", tmpFieldData(8), 1, -1, CompareMethod.Text)

            ' An empty result falls back to the date, a space and HHmmssfff, unless the caller
            ' allows an empty string.
            If MainOCRSet = "" And AllowReturnEmptyString = False Then
                MainOCRSet = FW3_HAGFT & " " & Format(Now, "HHmmssfff")
            End If

            ' This runs after the empty fallback. %qrfilename takes the first barcode as a
            ' path and keeps its name without extension, e.g. "C:\in\scan01.pdf" gives
            ' "scan01".
            If MainOCRSet.ToLower().Contains("%qrfilename") Then
                Dim filename As String
                filename = System.IO.Path.GetFileNameWithoutExtension(tmpFieldNames(0))
                MainOCRSet = Replace(MainOCRSet, "%qrfilename", filename, 1, -1, CompareMethod.Text)
            End If

            GetThreadOutputString = MainOCRSet

        Catch ex As Exception
            ' On any failure the unchanged template is returned, not a partial replacement.
            GetThreadOutputString = inoriginalString
        End Try

    End Function

    Private Function SendsmtpMail(SendFile As String, blnEnableSSL As Boolean, sendto As String, body As String, subject As String, strEmailFrom As String, strCC As String) As Boolean

        Try


            Dim programFiles As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)

            Dim sb As New StringBuilder
            sb.Append("MailTo:" & sendto)
            sb.Append("?Subject=" & Uri.EscapeDataString(If(subject, "")))
            ' %0d%0a is an encoded CR LF, so the given body is followed by a blank line, then a line
            ' and a blank line.
            sb.Append("&Body=" & Uri.EscapeDataString(If(body, "")) & "%0d%0a%0d%0aPDF Composer email.  Please attach the file: " & Uri.EscapeDataString(SendFile) & "%0d%0a%0d%0a")
            sb.Append("&attachment=" + SendFile)
            ' This opens a mailto URI with the default mail handler. True means the handler
            ' started, not that mail was sent.
            System.Diagnostics.Process.Start(sb.ToString)

            Return True
        Catch ex As Exception
            WriteThreadLog("Error Sending email through " & ModDB.IREmail.SMTPServer & " for " & vbNewLine & " (" & Err.Description & ")", 1)
            Dim StatusString As String = "Email Send failed: " & ex.Message
            Return False
        End Try

    End Function


    Public Function sendGmail(sendfile As String, txtemailTo As String, txtemailSubject As String, txtbody As String) As Boolean
        Try
            Using mail As New MailMessage()
            Using smtp As New SmtpClient("smtp.gmail.com") 'create object smtp of gmail
            mail.From = New MailAddress("info@sender.example") 'this message from
            mail.To.Add(txtemailTo) 'this msg sent to
            mail.Subject = txtemailSubject
            mail.Body = txtbody

            'define attachment
            Dim data As Attachment
            Dim s = sendfile
            ' The attachment file must exist and be readable; otherwise the exception ends the
            ' send and the function returns False.
            data = New Attachment(s)

            mail.Attachments.Add(data)

            'define port
            smtp.Port = 587
            smtp.Credentials = New Net.NetworkCredential(IRSession.MailUser, IRSession.MailPWD)
            smtp.EnableSsl = True
            smtp.Send(mail)
            NotifyStatus("mail Send")
            Return True
            End Using
            End Using
        Catch ex As Exception
            ' Failures here are not logged; the caller only sees False.
            Return False


        End Try


    End Function

    Public Function SendgridMail(sendfile As String, blnEnableSSL As Boolean, sendto As String, subject As String, body As String, strEmailFrom As String, strCC As String) As Boolean


        Try
            Dim programFiles As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)

            Using mail As New MailMessage()


            If ModCCP.CurrentUser.EmailAddress = "" Then
                strEmailFrom = "info@docs-sender.example"
            Else
                strEmailFrom = "info@docs-sender.example"
            End If
            mail.From = New MailAddress(strEmailFrom)
            ' A Nothing recipient list returns False before anything is sent.
            If sendto Is Nothing Then
                Return False
            End If
            ' Several recipients are separated by commas. Each piece is added as it stands,
            ' without trimming.
            For Each mailTo As String In sendto.Split(",")
                mail.To.Add(mailTo)
            Next

            mail.Subject = subject
            ' strCC must not be Nothing. A null value throws here, and the send is reported as
            ' failed.
            If strCC.Length > 0 Then
                For Each mailCC As String In strCC.Split(",")
                    mail.CC.Add(mailCC)
                Next
            End If

            'define attachment

            Dim str As String

            str = ""
            ' The body is sent as HTML with a leading line break, so any markup in body is
            ' rendered.
            str = "<BR>"
            str = str & body

            mail.Body = str
            mail.IsBodyHtml = True
            Dim attachent As System.Net.Mail.Attachment
            attachent = New System.Net.Mail.Attachment(sendfile)
            mail.Attachments.Add(attachent)

            ' Add a second pdf attachment
            Dim attachent2 As System.Net.Mail.Attachment
            ' This second file must exist in the application folder. If it is missing, the
            ' whole send fails and returns False.
            attachent2 = New System.Net.Mail.Attachment(ModCCP.App_Path() & "\productdatasheet.pdf")
            mail.Attachments.Add(attachent2)

            Using smtp As New SmtpClient()
            smtp.UseDefaultCredentials = False
            'access key is the smtp api key
            smtp.Credentials = New Net.NetworkCredential("apikey", IRSession.MailPWD)
            smtp.Port = 587

            smtp.Host = "smtp.sendgrid.com"
            smtp.EnableSsl = True


            If blnEnableSSL = False Then
                smtp.EnableSsl = False
            End If
            smtp.Send(mail)
            NotifyStatus("   File sent to " & sendto)

            Return True
            End Using
            End Using


        Catch ex As Exception
            ' Failures are logged at level 1 and also reported as status, so they show up
            ' whenever logging is on.
            WriteThreadLog("Error Sending email through " & ModDB.IREmail.SMTPServer & " for " & vbNewLine & " (" & Err.Description & ")", 1)

            Dim StatusString As String = "Email Send to " & sendto & " failed: " & ex.Message
            NotifyStatus("    " & StatusString)
            Return False
        End Try

    End Function


    Friend Shared ReadOnly ThreadLogLock As New Object

    Public Shared Sub WriteThreadLog(strText As String, Optional LogLevel As Integer = 1)
        Try
            ' Logging level 0 turns logging off. Otherwise a message is written only when its
            ' level is at or below the setting, e.g. setting 2 writes levels 1 and 2.
            If ModCCP.IRSession.loggingLevel = 0 Or LogLevel > ModCCP.IRSession.loggingLevel Then Exit Sub

            Dim MidPath, locFilename As String
            If ModCCP.IRSession.BackupFolder <> "" Then
                MidPath = System.IO.Path.Combine(ModCCP.IRSession.BackupFolder, "LogFiles\")
                ' One file per day. Every call appends to the file named by today's getSysDate
                ' value.
                locFilename = Application.ProductName & "_TraceLog_" & getSysDate() & ".txt"
            Else
                ' Without a backup folder, logs go to a folder under the user's temp path.
                MidPath = System.IO.Path.Combine(System.IO.Path.GetTempPath(), Application.ProductName & "LogFiles\")
                locFilename = Application.ProductName & "_TraceLog_" & getSysDate() & ".txt"
            End If

            If System.IO.Directory.Exists(MidPath) = False Then
                System.IO.Directory.CreateDirectory(MidPath)
            End If
            ' The writer appends and is closed after each line, so the file is not held open
            ' between calls.
            SyncLock ThreadLogLock
                Dim FS As New StreamWriter(MidPath & "\" & locFilename, True)
                strText = Format(Now(), "hhmmss") & ": " & strText
                FS.WriteLine(strText)
                FS.Close()
            End SyncLock

        Catch ex As Exception

        End Try


    End Sub


    ''' <summary>
    ''' Returns the date as year-MM-dd, zero-padded, e.g. month 3 and day 7 give "-03-07", or ""
    ''' on failure.
    ''' </summary>
    Private Shared Function getSysDate() As String
        Try

            Dim NowDate As Date
            Dim locMonth As String
            Dim locDay As String

            NowDate = Now

            If Month(NowDate) < 10 Then
                locMonth = "0" & Month(NowDate)
            Else
                locMonth = Month(NowDate)
            End If
            If Day(NowDate) < 10 Then
                locDay = "0" & Day(NowDate)
            Else
                locDay = Day(NowDate)
            End If
            Return Year(NowDate) & "-" & locMonth & "-" & locDay

        Catch
            Return ""
        End Try


    End Function
    ''' <summary>
    ''' Sets the shared ProfileName for every instance and loads that profile's backup folder
    ''' into ModuleStartUp.BackupFolder, then returns the name unchanged.
    ''' </summary>
    Public Shared Function GetProfileName(strProfileName As String)
        ProfileName = strProfileName

        ModuleStartUp.BackupFolder = ModDB.LoadProfileDBSettingsWriteThredLog(ProfileName)


        Return ProfileName

    End Function


End Class
