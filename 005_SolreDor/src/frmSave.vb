' Collects PDF save options (encryption with an owner password, copy, print and modify
' restrictions with a user password, searchable text and PDF/A) and copies them into the shared
' PDFSettings only when Save passes validation. The checkbox handlers keep dependent controls
' consistent: any restriction forces encryption on, and choosing PDF/A clears and locks all
' restrictions and encryption. Confirmation boxes turn green or salmon as the user types. In
' freemium sessions the protected options are disabled on load and a toast explains why.
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls

Public Class frmSave

    Private Sub chkEncrypt_CheckedChanged(sender As Object, e As EventArgs) Handles chkEncrypt.CheckedChanged
        If chkEncrypt.Checked Then
            lblOwner.Visible = True
        Else
            lblOwner.Visible = False
        End If
        ' lblOwner.Visible is the single source that the other owner-password controls copy.
        txtOwner1.Visible = lblOwner.Visible
        txtOwner2.Visible = lblOwner.Visible
        lblConfirmPwd.Visible = lblOwner.Visible
    End Sub

    ''' <summary>
    ''' One handler serves all three restriction boxes. Checking any of them forces encryption on,
    ''' which also shows the owner fields, but clearing all three leaves encryption as it was.
    ''' </summary>
    Private Sub chkDisableCopy_CheckedChanged(sender As Object, e As EventArgs) Handles chkDisableModify.CheckedChanged, chkDisablePrint.CheckedChanged, chkDisableCopy.CheckedChanged
        If chkDisableCopy.Checked = True Or chkDisablePrint.Checked = True Or chkDisableModify.Checked = True Then
            lblUser.Visible = True
            chkEncrypt.Checked = True
        Else
            lblUser.Visible = False
        End If
        txtUser1.Visible = lblUser.Visible
        txtUser2.Visible = lblUser.Visible
        lblConfirmUserPwd.Visible = lblUser.Visible

    End Sub

    Private Sub txtOwner2_KeyUp(sender As Object, e As KeyEventArgs) Handles txtOwner2.KeyUp
        ' This is checked only when a key is released in the confirmation box, so editing the
        ' first box afterwards leaves the old colour.
        If txtOwner1.Text = txtOwner2.Text Then
            txtOwner2.BackColor = Color.LightGreen
        Else
            txtOwner2.BackColor = Color.Salmon
        End If
    End Sub

    Private Sub txtUser2_KeyUp(sender As Object, e As KeyEventArgs) Handles txtUser2.KeyUp
        If txtUser1.Text = txtUser2.Text Then
            txtUser2.BackColor = Color.LightGreen
        Else
            txtUser2.BackColor = Color.Salmon
        End If
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If chkEncrypt.Checked Then
            If txtOwner1.Text.Length = 0 Then
                MsgBox("Please enter a password")
                ' Each failed check resets DialogResult to None and exits before PDFSettings is
                ' touched.
                Me.DialogResult = DialogResult.None
                Exit Sub
            ElseIf txtOwner1.Text <> txtOwner2.Text Then
                MsgBox("The confirmation password  does not match.")
                Me.DialogResult = DialogResult.None
                Exit Sub
            End If
        End If
        ' Only a mismatch is rejected, so two empty user passwords pass.
        If (chkDisableCopy.Checked Or chkDisablePrint.Checked Or chkDisableModify.Checked) AndAlso txtUser1.Text <> txtUser2.Text Then
            MsgBox("The confirmation user password does not match.")
            Me.DialogResult = DialogResult.None
            Exit Sub
        End If
        PDFSettings.PDFDisallowCutCopy = chkDisableCopy.Checked
        PDFSettings.PDFDisallowPrint = chkDisablePrint.Checked
        PDFSettings.PDFDisallowModify = chkDisableModify.Checked
        PDFSettings.PDFEncrypt = chkEncrypt.Checked
        ' Both passwords are stored even when encryption is off.
        PDFSettings.PDFPassword = txtOwner1.Text
        PDFSettings.PDFUserPassword = txtUser1.Text
        PDFSettings.SearchablePDF = chkSearchablePDF.Checked
        PDFSettings.SaveToPDFA = chksaveToPDFA.Checked
        Me.Close()
    End Sub

    Private Sub chksaveToPDFA_CheckedChanged(sender As Object, e As EventArgs) Handles chksaveToPDFA.CheckedChanged
        ' PDF/A excludes encryption and restrictions. Unchecking it re-enables the boxes but does
        ' not restore their earlier ticks.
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

    Private Sub ButtonX1_Click(sender As Object, e As EventArgs) Handles ButtonX1.Click
        Me.Close()
    End Sub

    Private Sub popupFreemium(inString As String)
        Try
            ' Any failure while showing the toast is ignored. The message stays for 4000 ms.
            ToastNotification.ToastBackColor = Color.MediumPurple
            ToastNotification.Show(Me, inString, My.Resources._513_light_bulb, 4000, eToastGlowColor.Green, eToastPosition.TopCenter)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub frmSave_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If IRSession.isFreemium Then
            chkEncrypt.Enabled = False
            chkSearchablePDF.Enabled = False
            chkDisableCopy.Enabled = False
            chkDisablePrint.Enabled = False
            chkDisableModify.Enabled = False
            popupFreemium("Several features are only available with a licensed version of " & Application.ProductName)
        End If

    End Sub
End Class
