' Collects recipients, subject, body and PDF protection options, then saves the current document
' to a temporary PDF and hands it to a mail client. On Send, btnSend_Click copies the options into
' the shared ModCCP.PDFSettings and calls gdSaveToPDF with the PDF and thumbnail objects given to
' the constructor. It then takes one of two paths, chosen by IRSession.mailOutlook: a mailto:
' launch through SendsmtpMail, or an Outlook draft through SendOutlookMail. The checkbox handlers
' keep the options consistent: a PDF/A save clears and locks the protection boxes, and any
' restriction forces encryption on. sendGmail attaches the same temporary file and sends it over
' SMTP.
Imports System.Net.Mail
Imports System.IO
Imports IRAppCode
Imports System.Runtime.InteropServices
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports GdPicture14
Imports GdPicturePDF = GdPicture14.GdPicturePDF
Imports GdPicture14.GdPictureImaging
Imports DevComponents.DotNetBar.Controls

Public Class frmEmail
    ''' <summary>
    ''' Passed by reference to every DesktopAlert.Show call on this form, so all of its alerts share
    ''' this one id variable.
    ''' </summary>
    Private _RunningAlertId As Long = 0
    ''' <summary>
    ''' Kept from the constructor and passed unchanged to each gdSaveToPDF call, together with
    ''' locThumbnail.
    ''' </summary>
    Private locGDPicturePDF As GdPicturePDF
    Private locThumbnail As ThumbnailEx

    Sub New(ByVal inGDPicture As GdPicturePDF, ByVal inthumb As ThumbnailEx)

        locGDPicturePDF = inGDPicture
        locThumbnail = inthumb

        ' This call is required by the designer.
        InitializeComponent()
    End Sub

    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click
        Try
            'save pdf to tempdir
            If chkEncrypt.Checked AndAlso (txtOwner1.Text <> txtOwner2.Text OrElse (txtUser1.Visible AndAlso txtUser1.Text <> txtUser2.Text)) Then
                MsgBox("The password and its confirmation do not match.")
                Exit Sub
            End If
            ' All options are written to the shared settings before the PDF is saved. The user
            ' password is copied even when its boxes are hidden.
            ModCCP.PDFSettings.PDFDisallowCutCopy = chkDisableCopy.Checked
            ModCCP.PDFSettings.PDFDisallowPrint = chkDisablePrint.Checked
            ModCCP.PDFSettings.PDFDisallowModify = chkDisableModify.Checked
            ModCCP.PDFSettings.PDFEncrypt = chkEncrypt.Checked
            ModCCP.PDFSettings.PDFPassword = txtOwner1.Text
            ModCCP.PDFSettings.PDFUserPassword = txtUser1.Text
            ModCCP.PDFSettings.SearchablePDF = chkSearchablePDF.Checked
            ModCCP.PDFSettings.SaveToPDFA = chksaveToPDFA.Checked
            Me.Cursor = Cursors.AppStarting
            ' With no pages, a toast is shown, the cursor is reset, and nothing is saved or sent.
            If ModCCP.CurrentDoc.Pagecount > 0 Then
                Dim NumPages As Integer = 0
                ' The same path is built on every send, and sendGmail attaches the file at this
                ' same path.
                Dim outFile As String = Temp_Path() & "outemail.pdf"

                ' The last argument of gdSaveToPDF is a page count. 0 is passed whenever the user
                ' is not sending only selected pages.
                If NumPages > 0 Then
                    Dim isOK As MsgBoxResult
                    isOK = MsgBox("You have pages selected, do you want to send just the selected ones?", vbYesNoCancel)
                    If isOK = vbCancel Then Exit Sub
                    If isOK = vbYes Then
                        DevComponents.DotNetBar.ToastNotification.Show(Me, "Saving " & NumPages.ToString & " pages.", My.Resources._513_light_bulb, 3000, CType(4, DevComponents.DotNetBar.eToastGlowColor), CType(4, DevComponents.DotNetBar.eToastPosition))
                        gdSaveToPDF(outFile, locGDPicturePDF, locThumbnail, False, NumPages)
                    Else
                        gdSaveToPDF(outFile, locGDPicturePDF, locThumbnail, False, 0)
                    End If
                Else
                    gdSaveToPDF(outFile, locGDPicturePDF, locThumbnail, False, 0)
                End If

                Dim message As String
                ' False takes the mailto: path and True takes the Outlook path.
                If IRSession.mailOutlook = False Then
                    message = "Starting SMTP Client"
                    DesktopAlert.Show(message, ChrW(&HF005).ToString, False, Nothing, CType(8, eDesktopAlertColor) _
                  , CType(2, eAlertPosition), 7, _RunningAlertId, AddressOf AlertClicked)

                    'stmp client


                    If SendsmtpMail(outFile, False, txtemailTo.Text, txtEmailBOdy.Text, txtemailSubject.Text, CurrentUser.EmailAddress, txtEmailCC.Text) = True Then


                        ' Success here only means the default mail handler started. The form
                        ' closes only on success, so after a failure the user's entries stay in
                        ' place for a retry.
                        message = "Email Client Launched Succesfully"
                        DesktopAlert.Show(message, ChrW(&HF005).ToString, False, Nothing, CType(8, eDesktopAlertColor) _
                                            , CType(2, eAlertPosition), 7, _RunningAlertId, AddressOf AlertClicked)
                        Me.Close()

                    Else
                        message = "Email Send has Failed"
                        DesktopAlert.Show(message, ChrW(&HF005).ToString, False, Nothing, CType(1, eDesktopAlertColor) _
                        , CType(2, eAlertPosition), 7, _RunningAlertId, AddressOf AlertClicked)

                    End If
                Else

                    message = "Starting Outlook Client"
                    DesktopAlert.Show(message, ChrW(&HF005).ToString, False, Nothing, CType(8, eDesktopAlertColor) _
                  , CType(2, eAlertPosition), 7, _RunningAlertId, AddressOf AlertClicked)
                    ' SendOutlookMail returns once the user closes the displayed draft, so this
                    ' alert appears after the Outlook window is gone.
                    If SendOutlookMail(outFile) = True Then
                        message = "Outlook Client Launched Succesfully"
                        DesktopAlert.Show(message, ChrW(&HF005).ToString, False, Nothing, CType(8, eDesktopAlertColor) _
                                            , CType(2, eAlertPosition), 7, _RunningAlertId, AddressOf AlertClicked)
                        Me.Close()
                    Else
                        message = "Email send has Failed"
                        DesktopAlert.Show(message, ChrW(&HF005).ToString, False, Nothing, CType(1, eDesktopAlertColor) _
                       , CType(2, eAlertPosition), 7, _RunningAlertId, AddressOf AlertClicked)

                    End If


                End If

            Else
                DevComponents.DotNetBar.ToastNotification.Show(Me, "There are no pages associated with this document ", My.Resources._513_light_bulb, 3000, CType(4, DevComponents.DotNetBar.eToastGlowColor), CType(4, DevComponents.DotNetBar.eToastPosition))
                Me.Cursor = Cursors.Default
                Exit Sub
            End If

            ' Also reached after Me.Close on either success path.
            Me.Cursor = Cursors.Default

        Catch ex As Exception
            ' Any exception from the settings, the save or the mail calls ends here, and its
            ' message is shown in an alert.
            Me.Cursor = Cursors.Default
            DesktopAlert.Show("Email Send failed: " & ex.Message, ChrW(&HF005).ToString, False, Nothing, CType(1, eDesktopAlertColor) _
            , CType(2, eAlertPosition), 7, _RunningAlertId, AddressOf AlertClicked)

        End Try

    End Sub
    ''' <summary>
    ''' Does nothing; it exists only because each DesktopAlert.Show call takes a click callback.
    ''' </summary>
    Private Sub AlertClicked(ByVal alertId As Long)

    End Sub
    ''' <summary>
    ''' Opens a mailto: URI with the shell's default handler. True
    ''' means the handler started, not that mail was sent.
    ''' </summary>
    Private Function SendsmtpMail(ByVal SendFile As String, ByVal blnEnableSSL As Boolean, ByVal sendto As String, body As String, subject As String, strEmailFrom As String, strCC As String) As Boolean
        Try

            Me.Cursor = Cursors.AppStarting
            Dim comspec As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)

            Dim myBuilder = New System.Text.StringBuilder()
            ' The recipients are appended unescaped, while the subject, cc and body go through
            ' EscapeDataString, and a Nothing subject or body becomes empty. Example: the subject
            ' "A&B" becomes "A%26B", so it cannot split the query.
            myBuilder.Append("MailTo:" & sendto)
            myBuilder.Append("?Subject=" & Uri.EscapeDataString(If(subject, "")))
            If strCC <> "" Then myBuilder.Append("&cc=" & Uri.EscapeDataString(strCC))
            ' %0d%0a is an escaped CR LF pair. The user's text is followed by two blank lines and
            ' a note that includes the escaped path of the file to attach.
            myBuilder.Append("&Body=" & Uri.EscapeDataString(If(body, "")) & "%0d%0a%0d%0aPDF Composer email.  Please attach the file: " _
                             & Uri.EscapeDataString(SendFile) & "%0d%0a%0d%0a")
            ' The path is appended here without escaping, unlike in the body note above.
            myBuilder.Append("&attachment=" & SendFile)

            ' Process.Start opens the URI through its shell association, and True is returned as
            ' soon as that call does not throw.
            Process.Start(myBuilder.ToString)
            Return True
        Catch ex As Exception
            ' The failure is logged at level 1 and shown in an alert, and btnSend_Click then shows
            ' its own failure alert as well.
            WriteLog("Error Sending email through " & IREmail.SMTPServer & " for " & vbCrLf & " (" & Err.Description & ")", 1)
            Dim Message As String = "Email Send failed: " & ex.Message
            DesktopAlert.Show(Message, ChrW(&HF005).ToString, False, Nothing, CType(1, eDesktopAlertColor) _
            , CType(2, eAlertPosition), 7, _RunningAlertId, AddressOf AlertClicked)
            Return False
        End Try


    End Function
    Private Function SendOutlookMail(ByVal mailFile As String) As Boolean
        Try
            ' Creating Outlook.Application goes through COM, so this throws if Outlook cannot be
            ' reached.
            Dim outlookApp As Outlook.Application = New Outlook.Application()
            Dim oneOutlookMailItem As Outlook.MailItem =
        CType(outlookApp.CreateItem(Outlook.OlItemType.olMailItem), Outlook.MailItem)
            ' CC and To are copied raw from the text boxes, leaving address parsing to Outlook.
            oneOutlookMailItem.CC = txtEmailCC.Text
            oneOutlookMailItem.To = txtemailTo.Text

            ' The loop does not stop, so the last POP3 account found is used. With no POP3
            ' account, SendUsingAccount is left unset.
            For Each singleAccount As Outlook.Account In outlookApp.Session.Accounts
                If singleAccount.AccountType = Outlook.OlAccountType.olPop3 Then
                    oneOutlookMailItem.SendUsingAccount = singleAccount
                End If

            Next
            ' The attachment is added by path, so the PDF saved by btnSend_Click must already
            ' exist.
            oneOutlookMailItem.Attachments.Add(mailFile)
            If txtemailSubject.Text <> "" Then
                oneOutlookMailItem.Subject = txtemailSubject.Text
            Else
                oneOutlookMailItem.Subject = IRSession.ProductName & " Email Attachment"
            End If

            ' The text is HTML-encoded, and then line breaks become <br>. CR LF is replaced first
            ' so that a pair gives one <br>. Example: "a<b" CR LF "c" becomes "a&lt;b<br>c".
            Dim bodyHtml As String = System.Net.WebUtility.HtmlEncode(txtEmailBOdy.Text).Replace(vbCrLf, "<br>").Replace(vbLf, "<br>")
            Dim existingHtml As String = If(oneOutlookMailItem.HTMLBody, "")
            ' The text is inserted just after the '>' of the opening body tag. Example: for
            ' "<html><body lang=x>", it finds "<body", then the next ">", and inserts after it.
            Dim bodyStart As Integer = existingHtml.IndexOf("<body", StringComparison.OrdinalIgnoreCase)
            If bodyStart >= 0 Then bodyStart = existingHtml.IndexOf(">", bodyStart)
            If bodyStart >= 0 Then
                oneOutlookMailItem.HTMLBody = existingHtml.Insert(bodyStart + 1, bodyHtml)
            Else
                ' When the existing HTML has no body tag, the text is appended at the end.
                oneOutlookMailItem.HTMLBody = existingHtml & bodyHtml
            End If

            ' Display(True) is modal, so this call blocks until the user closes the draft. True is
            ' returned whether or not the mail was sent.
            oneOutlookMailItem.Display(True)
            Return True
        Catch

            ' Any failure, including Outlook not being available, returns False with no message or
            ' log.
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Sends the temporary PDF directly over SMTP, from the account it signs in with to the To box.
    ''' </summary>
    Public Function sendGmail() As Boolean
        Try
            ' Disposing the MailMessage at the end of the Using block also disposes the attachment
            ' added to it.
            Using e As Net.Mail.MailMessage = New Net.Mail.MailMessage
            Dim SmtpServer As New Net.Mail.SmtpClient("smtp.gmail.com")
            e.From = New Net.Mail.MailAddress("sender@mail.example")
            ' To.Add throws on an empty or malformed address, and the Catch block turns that into
            ' False.
            e.To.Add(txtemailTo.Text)
            e.Subject = txtemailSubject.Text
            e.Body = txtEmailBOdy.Text
            Dim attachFile As String
            ' If the file is missing, the Attachment constructor throws, and the method returns
            ' False.
            attachFile = Temp_Path() & "outemail.pdf"

            Dim attachment As System.Net.Mail.Attachment
            attachment = New System.Net.Mail.Attachment(attachFile)
            e.Attachments.Add(attachment)
            SmtpServer.Port = 587

            SmtpServer.Credentials = New Net.NetworkCredential(IRSession.MailUser, IRSession.MailPWD)
            SmtpServer.EnableSsl = True
            ' Send is synchronous. Any failure returns False without telling the user, and success
            ' shows a message box.
            SmtpServer.Send(e)
            MessageBox.Show("mail Send")
            Return True
            End Using
        Catch ex As Exception
            Return False
        End Try

    End Function
    Private Sub exSecurity_ExpandedChanged(ByVal sender As Object, ByVal e As DevComponents.DotNetBar.ExpandedChangeEventArgs) Handles exSecurity.ExpandedChanged
        If exSecurity.Expanded = True Then
            ' The two heights show or hide the expanded security panel.
            Me.Height = 655

        Else
            Me.Height = 380
        End If
    End Sub
    Private Sub chkEncrypt_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkEncrypt.CheckedChanged
        If chkEncrypt.Checked = True Then
            lblOwner.Visible = True
        Else
            lblOwner.Visible = False
        End If
        txtOwner1.Visible = lblOwner.Visible
        txtOwner2.Visible = lblOwner.Visible
        lblconfirmPwd.Visible = lblOwner.Visible
    End Sub

    Private Sub chkDisableCopy_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkDisableCopy.CheckedChanged, chkDisablePrint.CheckedChanged, chkDisableModify.CheckedChanged

        ' Ticking any restriction also ticks Encrypt, which shows the owner fields through
        ' chkEncrypt_CheckedChanged. Unticking all restrictions hides the user fields but leaves
        ' encryption on.
        If chkDisableCopy.Checked = True Or chkDisablePrint.Checked = True Or chkDisableModify.Checked = True Then
            lblUser.Visible = True
            chkEncrypt.Checked = True
        Else
            lblUser.Visible = False

        End If
        txtUser1.Visible = lblUser.Visible
        txtUser2.Visible = lblUser.Visible
        lblconfirmUserPwd.Visible = lblUser.Visible
    End Sub

    ''' <summary>
    ''' Gives colour feedback only on key-ups in the confirm box, so editing the first box does not
    ''' recolour it.
    ''' </summary>
    Private Sub txtOwner2_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtOwner2.KeyUp
        If txtOwner1.Text = txtOwner2.Text Then
            txtOwner2.BackColor = Color.LightGreen
        Else
            txtOwner2.BackColor = Color.Salmon
        End If
    End Sub


    Private Sub txtUser2_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtUser2.KeyUp

        If txtUser1.Text = txtUser2.Text Then
            txtUser2.BackColor = Color.LightGreen
        Else
            txtUser2.BackColor = Color.Salmon
        End If

    End Sub

    ''' <summary>
    ''' Unticking PDF/A re-enables the boxes but does not restore their earlier ticks. Clearing them
    ''' here fires their own handlers, which hide the password fields.
    ''' </summary>
    Private Sub chksaveToPDFA_CheckedChanged(sender As Object, e As EventArgs) Handles chksaveToPDFA.CheckedChanged

        If chksaveToPDFA.Checked = True Then

            chkDisableCopy.Checked = False
            chkDisablePrint.Checked = False
            chkDisableModify.Checked = False
            chkEncrypt.Checked = False
        End If
        chkEncrypt.Enabled = Not chksaveToPDFA.Checked
        chkDisableCopy.Enabled = Not chksaveToPDFA.Checked
        chkDisablePrint.Enabled = Not chksaveToPDFA.Checked
        chkDisableModify.Enabled = Not chksaveToPDFA.Checked
    End Sub

End Class
