' Collects recipients, subject, body and PDF protection options, saves the current document as a
' PDF in the temp folder, and passes it to a mail client. The send button copies the dialog's
' choices into the shared PDFSettings before it calls gdSaveToPDF with the GdPicture objects given
' to the constructor, so the saved file matches the dialog at click time. The session's
' mailOutlook flag picks the route: a mailto URI started through the shell, or an Outlook mail
' item shown for the user to finish. The checkbox handlers keep the options consistent: any
' restriction forces encryption, and PDF/A clears and locks every protection option. A separate
' SMTP routine sends the same temp file directly when it is called.
Imports System.Windows.Forms
Imports System.Net.Mail
Imports System.Drawing.Printing
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports Microsoft.Office.Interop
Public Class frmEmail
    ''' <summary>
    ''' The PDF object and thumbnail control come from the caller and are passed unchanged to
    ''' gdSaveToPDF on each send.
    ''' </summary>
    Dim locGDPicturePDF As GdPicture14.GdPicturePDF
    Dim locThumbnail As GdPicture14.ThumbnailEx


    ''' <summary>
    ''' The two fields are set before InitializeComponent, so they are already in place when any
    ''' handler runs.
    ''' </summary>
    Public Sub New(ByVal inGDPicture As GdPicture14.GdPicturePDF, ByVal inthumb As GdPicture14.ThumbnailEx)
        locGDPicturePDF = inGDPicture
        locThumbnail = inthumb
        InitializeComponent()

    End Sub
    ''' <summary>
    ''' Validates the passwords, stores the settings, saves the PDF, then sends by the chosen route.
    ''' Any exception is caught at the end, which resets the cursor and shows a red alert.
    ''' </summary>
    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click
        Dim bRet As Boolean
        Try
            ' The settings are copied from the controls on every click, before the PDF is saved.
            ' Only the first box of each password pair is stored, once it matches its confirm box.
            If chkEncrypt.Checked AndAlso (txtOwner1.Text <> txtOwner2.Text OrElse (txtUser1.Visible AndAlso txtUser1.Text <> txtUser2.Text)) Then
                MsgBox("The password and its confirmation do not match.")
                Exit Sub
            End If
            PDFSettings.PDFDisallowCutCopy = chkDisableCopy.Checked
            PDFSettings.PDFDisallowPrint = chkDisablePrint.Checked
            PDFSettings.PDFDisallowModify = chkDisableModify.Checked
            PDFSettings.PDFEncrypt = chkEncrypt.Checked
            PDFSettings.PDFPassword = txtOwner1.Text
            PDFSettings.PDFUserPassword = txtUser1.Text
            PDFSettings.SearchablePDF = chkSearchablePDF.Checked

            PDFSettings.SaveToPDFA = chksaveToPDFA.Checked

            Me.Cursor = Cursors.AppStarting
            If CurrentDoc.Pagecount > 0 Then

                Dim pagestart As Integer = 0


                ' Each send overwrites this fixed name in the temp folder. sendGmail reads the
                ' same path, so a save must happen before it is called.
                Dim MAIL_SEND As String = Temp_Path() & "outemail.pdf"
                If pagestart > 0 Then
                    Dim myresp As MsgBoxResult
                    myresp = MsgBox("You have pages selected, do you want to send just the selected ones?", MsgBoxStyle.YesNoCancel)

                    If myresp = MsgBoxResult.Cancel Then
                        Exit Sub
                    ElseIf myresp = MsgBoxResult.Yes Then
                        ToastNotification.Show(Me, "Saving " & pagestart.ToString & " pages.", My.Resources._513_light_bulb, 3000, eToastGlowColor.Orange, eToastPosition.MiddleCenter)
                        gdSaveToPDF(MAIL_SEND, locGDPicturePDF, locThumbnail, False, pagestart)
                    Else
                        gdSaveToPDF(MAIL_SEND, locGDPicturePDF, locThumbnail, False, 0)
                    End If
                Else
                    gdSaveToPDF(MAIL_SEND, locGDPicturePDF, locThumbnail, False, 0)
                End If


                ' When mailOutlook is False the file goes out through a mailto link. Otherwise it
                ' goes through Outlook automation. Each route returns True or False.
                If IRSession.mailOutlook = False Then
                    DesktopAlert.Show("Starting SMTP Client", ChrW(&HF005).ToString(), eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.Blue, eAlertPosition.BottomRight, 7, _RunningAlertId, AddressOf AlertClicked)
                    ' Passes the recipient, body, subject, CC and the current user's address. The
                    ' False argument sits in the SSL slot.
                    bRet = SendsmtpMail(MAIL_SEND, False, Me.txtemailTo.Text, Me.txtEmailBOdy.Text, Me.txtemailSubject.Text, CurrentUser.EmailAddress, Me.txtEmailCC.Text)

                    If bRet = True Then
                        DesktopAlert.Show("Email Client Launched Succesfully", ChrW(&HF005).ToString(), eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.Blue, eAlertPosition.BottomRight, 7, _RunningAlertId, AddressOf AlertClicked)
                        ' The form closes only on success. After a failure the dialog stays open
                        ' with its entries intact, so the user can retry.
                        Me.Close()
                    Else
                        DesktopAlert.Show("Email Send has Failed", ChrW(&HF005).ToString(), eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.Red, eAlertPosition.BottomRight, 7, _RunningAlertId, AddressOf AlertClicked)
                    End If
                Else

                    DesktopAlert.Show("Starting Outlook Client", ChrW(&HF005).ToString(), eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.Blue, eAlertPosition.BottomRight, 7, _RunningAlertId, AddressOf AlertClicked)
                    bRet = SendOutlookMail(MAIL_SEND)

                    If bRet = True Then
                        DesktopAlert.Show("Outlook Client Launched Succesfully", ChrW(&HF005).ToString(), eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.Blue, eAlertPosition.BottomRight, 7, _RunningAlertId, AddressOf AlertClicked)
                        Me.Close()
                    Else
                        DesktopAlert.Show("Email send has Failed", ChrW(&HF005).ToString(), eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.Red, eAlertPosition.BottomRight, 7, _RunningAlertId, AddressOf AlertClicked)
                    End If
                End If

            Else
                ' With zero pages nothing is saved or sent. The cursor is reset here because Exit
                ' Sub skips the reset after the If block.
                ToastNotification.Show(Me, "There are no pages associated with this document ", My.Resources._513_light_bulb, 3000, eToastGlowColor.Orange, eToastPosition.MiddleCenter)
                Me.Cursor = Cursors.Default
                Exit Sub
            End If
            Me.Cursor = Cursors.Default
        Catch ex As Exception
            Me.Cursor = Cursors.Default
            DesktopAlert.Show("Email Send failed: " & ex.Message, ChrW(&HF005).ToString(), eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.Red, eAlertPosition.BottomRight, 7, _RunningAlertId, AddressOf AlertClicked)
        End Try

    End Sub
    ''' <summary>
    ''' Passed as the alert id to every DesktopAlert.Show call in this form.
    ''' </summary>
    Private _RunningAlertId As Long = 0
    ''' <summary>
    ''' Click callback for the desktop alerts. Its body is empty, so clicking an alert has no
    ''' effect.
    ''' </summary>
    Private Sub AlertClicked(ByVal alertId As Long)

    End Sub

    ''' <summary>
    ''' Builds a mailto URI in the form
    ''' MailTo:to?Subject=...&amp;cc=...&amp;Body=...&amp;attachment=path. Subject, CC and body are
    ''' escaped with Uri.EscapeDataString; for example, a subject of "Q1 report" becomes
    ''' "Q1%20report".
    ''' </summary>
    Private Function SendsmtpMail(ByVal SendFile As String, ByVal blnEnableSSL As Boolean, ByVal sendto As String, ByVal body As String, ByVal subject As String, ByVal strEmailFrom As String, ByVal strCC As String) As Boolean


        Try
            Me.Cursor = Cursors.AppStarting

            Dim programFileDir As String = Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles)
            Dim strAttachments As New Text.StringBuilder


            strAttachments.Append("MailTo:" & sendto)
            ' If(subject, "") turns a Nothing subject into an empty one, so the escape call never
            ' receives Nothing.
            strAttachments.Append("?Subject=" & Uri.EscapeDataString(If(subject, "")))
            ' The cc parameter is added only when CC text is present. This avoids an empty "&cc="
            ' in the URI.
            If strCC <> "" Then strAttachments.Append("&cc=" & Uri.EscapeDataString(strCC))
            ' Add the body of the email
            strAttachments.Append("&Body=" & Uri.EscapeDataString(If(body, "")) & "%0d%0a%0d%0aPDF Composer email.  Please attach the file: " & Uri.EscapeDataString(SendFile) & "%0d%0a%0d%0a")

            strAttachments.Append("&attachment=" & SendFile)

            ' The mailto URI is handed to the shell's default mail handler. True means only that
            ' the handler started.
            System.Diagnostics.Process.Start(strAttachments.ToString)
            Return True

        Catch ex As Exception

            ' The error is written to the log at level 1, and then shown as a red alert.
            WriteLog("Error Sending email through " & IREmail.SMTPServer & " for " & vbCrLf & " (" & Err.Description & ")", 1)
            DesktopAlert.Show("Email Send failed: " & ex.Message, ChrW(&HF005).ToString(), eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.Red, eAlertPosition.BottomRight, 7, _RunningAlertId, AddressOf AlertClicked)
            Return (False)

        End Try
    End Function
    ''' <summary>
    ''' Starts or attaches to Outlook, creates a mail item, fills in the recipients, attachment,
    ''' subject and body, and shows the item to the user. Any failure returns False with no message.
    ''' </summary>
    Private Function SendOutlookMail(ByVal mailFile As String) As Boolean

        Try
            Dim outlookApp As Outlook.Application

            outlookApp = New Outlook.Application()

            Dim mail As Outlook.MailItem
            mail = CType(outlookApp.CreateItem(Outlook.OlItemType.olMailItem),
                         Outlook.MailItem)

            mail.CC = txtEmailCC.Text
            mail.To = txtemailTo.Text
            Dim myAccount As Outlook.Account
            ' Each POP3 account found replaces the previous choice, so the last one in the list
            ' wins. With no POP3 account, the item keeps Outlook's default account.
            For Each myAccount In outlookApp.Session.Accounts
                If myAccount.AccountType = Microsoft.Office.Interop.Outlook.OlAccountType.olPop3 Then
                    mail.SendUsingAccount = myAccount
                End If

            Next
            mail.Attachments.Add(mailFile)
            ' An empty subject field falls back to the product name followed by " Email
            ' Attachment".
            If txtemailSubject.Text <> "" Then
                mail.Subject = txtemailSubject.Text
            Else
                mail.Subject = IRSession.ProductName & " Email Attachment"
            End If
            ' The text goes in as encoded HTML with its line breaks, at the start of the existing
            ' body (before any signature).
            Dim bodyHtml As String = System.Net.WebUtility.HtmlEncode(txtEmailBOdy.Text).Replace(vbCrLf, "<br>").Replace(vbLf, "<br>")
            Dim existingHtml As String = If(mail.HTMLBody, "")
            ' For a body such as "<html><body lang=en>sig" the search finds "<body", then the ">"
            ' that closes that tag. The text is inserted right after that ">", ahead of "sig". If
            ' there is no body tag, the text is appended to the end.
            Dim bodyStart As Integer = existingHtml.IndexOf("<body", StringComparison.OrdinalIgnoreCase)
            If bodyStart >= 0 Then bodyStart = existingHtml.IndexOf(">", bodyStart)
            If bodyStart >= 0 Then
                mail.HTMLBody = existingHtml.Insert(bodyStart + 1, bodyHtml)
            Else
                mail.HTMLBody = existingHtml & bodyHtml
            End If
            ' Passing True displays the item modally, so the call returns only after the user
            ' closes the Outlook window.
            mail.Display(True)

            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Sends the temp PDF directly through SMTP on port 587 with SSL, using the session's mail user
    ''' and password. It shows a message box on success and returns False on any exception without
    ''' telling the user.
    ''' </summary>
    Public Function sendGmail() As Boolean
        Dim bReturn As Boolean
        Try
            ' Using disposes the message and its attachment, which releases the handle on the temp
            ' PDF.
            Using mail As New MailMessage()
            Dim SmtpServer As New SmtpClient("smtp.gmail.com")
            mail.From = New MailAddress("composer.mailer@mail.example")
            mail.To.Add(txtemailTo.Text)
            mail.Subject = txtemailSubject.Text
            mail.Body = txtEmailBOdy.Text

            Dim attachment As System.Net.Mail.Attachment
            Dim AttachFile As String = Temp_Path() & "outemail.pdf"

            attachment = New System.Net.Mail.Attachment(AttachFile)
            mail.Attachments.Add(attachment)

            SmtpServer.Port = 587
            SmtpServer.Credentials = New System.Net.NetworkCredential(IRSession.MailUser, IRSession.MailPWD)
            SmtpServer.EnableSsl = True

            SmtpServer.Send(mail)
            MessageBox.Show("mail Send")
            bReturn = True
            End Using
        Catch ex As Exception
            bReturn = False
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Resizes the form when the security section is expanded or collapsed, so the section's
    ''' controls fit only while it is open.
    ''' </summary>
    Private Sub exSecurity_ExpandedChanged(ByVal sender As System.Object, ByVal e As DevComponents.DotNetBar.ExpandedChangeEventArgs) Handles exSecurity.ExpandedChanged
        If exSecurity.Expanded Then
            Me.Height = 655
        Else
            Me.Height = 380
        End If
    End Sub

    ''' <summary>
    ''' Shows or hides the owner password boxes and their labels with the encrypt option. lblOwner's
    ''' visibility is the single source that the other three controls copy.
    ''' </summary>
    Private Sub chkEncrypt_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkEncrypt.CheckedChanged
        If chkEncrypt.Checked Then
            lblOwner.Visible = True
        Else
            lblOwner.Visible = False
        End If
        txtOwner1.Visible = lblOwner.Visible
        txtOwner2.Visible = lblOwner.Visible
        lblconfirmPwd.Visible = lblOwner.Visible
    End Sub

    ''' <summary>
    ''' One handler serves all three restriction boxes. If any of them is checked, encryption is
    ''' forced on and the user password boxes appear. Setting chkEncrypt here also fires its own
    ''' handler, which shows the owner password boxes.
    ''' </summary>
    Private Sub chkDisableCopy_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDisableCopy.CheckedChanged, chkDisableModify.CheckedChanged, chkDisablePrint.CheckedChanged
        If chkDisableCopy.Checked Or chkDisablePrint.Checked Or chkDisableModify.Checked Then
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
    ''' Colors the confirm box green on a match and salmon otherwise. It only runs when a key is
    ''' released in the confirm box.
    ''' </summary>
    Private Sub txtOwner2_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtOwner2.KeyUp
        If txtOwner1.Text = txtOwner2.Text Then
            txtOwner2.BackColor = Color.LightGreen
        Else
            txtOwner2.BackColor = Color.Salmon
        End If
    End Sub

    ''' <summary>
    ''' Applies the same match coloring to the user password confirmation.
    ''' </summary>
    Private Sub txtUser2_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtUser2.KeyUp
        If txtUser1.Text = txtUser2.Text Then
            txtUser2.BackColor = Color.LightGreen
        Else
            txtUser2.BackColor = Color.Salmon

        End If
    End Sub

    ''' <summary>
    ''' Checking PDF/A clears all four protection boxes. Each change fires its own handler, which
    ''' hides the password fields. The boxes are then disabled until PDF/A is unchecked, which
    ''' re-enables them while leaving them cleared.
    ''' </summary>
    Private Sub chksaveToPDFA_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chksaveToPDFA.CheckedChanged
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
