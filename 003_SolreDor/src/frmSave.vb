' Collects PDF save options in a dialog, checks the passwords and copies the choices into the
' shared PDFSettings before closing. Checking any copy, print or modify restriction also checks
' encryption, and checking PDF/A clears and locks both encryption and the restrictions. Each
' checkbox handler shows or hides its matching password fields. A save that fails a password check
' sets DialogResult to None and returns early, so nothing is written to PDFSettings.
Imports DevComponents.DotNetBar

Public Class frmSave

    Private Sub chkEncrypt_CheckedChanged(sender As Object, e As EventArgs) Handles chkEncrypt.CheckedChanged
        ' The owner-password fields and their confirmation label copy lblOwner's visibility, so
        ' this one flag drives the whole group.
        If chkEncrypt.Checked Then
            lblOwner.Visible = True
        Else
            lblOwner.Visible = False
        End If

        txtOwner1.Visible = lblOwner.Visible
        txtOwner2.Visible = lblOwner.Visible
        lblConfirmPwd.Visible = lblOwner.Visible
    End Sub

    Private Sub chkDisableCopy_CheckedChanged(sender As Object, e As EventArgs) _
        Handles chkDisableCopy.CheckedChanged, chkDisableModify.CheckedChanged, chkDisablePrint.CheckedChanged
        ' Setting chkEncrypt here raises its own handler, which reveals the owner-password fields.
        ' Unchecking every restriction leaves encryption checked.
        If chkDisableCopy.Checked Or chkDisablePrint.Checked Or chkDisableModify.Checked Then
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
        ' The colour changes only on keys typed in the confirmation box, so editing the first box
        ' alone leaves the old colour.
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

        ' A save is refused when encryption is on and the owner password is empty or differs
        ' from its confirmation, or when a restriction is on and the user password differs from its.
        If chkEncrypt.Checked Then
            If txtOwner1.Text.Length = 0 Then
                MsgBox("Please enter a password")
                Me.DialogResult = System.Windows.Forms.DialogResult.None
                Exit Sub
            End If
            If Not txtOwner1.Text = txtOwner2.Text Then

                MsgBox("The confirmation password  does not match.")
                Me.DialogResult = System.Windows.Forms.DialogResult.None
                Exit Sub

            End If
        End If
        ' Unlike the owner password, a user password may be empty, provided both boxes match.
        If (chkDisableCopy.Checked Or chkDisablePrint.Checked Or chkDisableModify.Checked) AndAlso txtUser1.Text <> txtUser2.Text Then
            MsgBox("The confirmation user password does not match.")
            Me.DialogResult = System.Windows.Forms.DialogResult.None
            Exit Sub
        End If

        PDFSettings.PDFDisallowCutCopy = chkDisableCopy.Checked
        PDFSettings.PDFDisallowPrint = chkDisablePrint.Checked
        PDFSettings.PDFDisallowModify = chkDisableModify.Checked

        PDFSettings.PDFEncrypt = chkEncrypt.Checked
        ' Both passwords are copied even when encryption or the restrictions are off.
        PDFSettings.PDFPassword = txtOwner1.Text
        PDFSettings.PDFUserPassword = txtUser1.Text

        PDFSettings.SearchablePDF = chkSearchablePDF.Checked
        PDFSettings.SaveToPDFA = chksaveToPDFA.Checked


        Close()
    End Sub

    Private Sub chksaveToPDFA_CheckedChanged(sender As Object, e As EventArgs) Handles chksaveToPDFA.CheckedChanged
        If chksaveToPDFA.Checked = True Then
            ' The restrictions are cleared before encryption. While any restriction is still
            ' checked, its handler would re-check encryption.
            chkDisableCopy.Checked = False
            chkDisablePrint.Checked = False
            chkDisableModify.Checked = False
            chkEncrypt.Checked = False
        End If

        ' Unchecking PDF/A re-enables these boxes but leaves them unchecked.
        chkEncrypt.Enabled = Not chksaveToPDFA.Checked
        chkDisableCopy.Enabled = Not chksaveToPDFA.Checked
        chkDisablePrint.Enabled = Not chksaveToPDFA.Checked
        chkDisableModify.Enabled = Not chksaveToPDFA.Checked

    End Sub

    Private Sub ButtonX1_Click(sender As Object, e As EventArgs) Handles ButtonX1.Click
        Close()
    End Sub

    Private Sub popupFreemium(inString As String)
        ' Any exception from the toast is caught and ignored, so the load continues without the
        ' notice.
        Try
            ToastNotification.ToastBackColor = Color.MediumPurple
            ToastNotification.Show(Me, inString,
                      My.Resources._513_light_bulb, 4000,
                      eToastGlowColor.Green, eToastPosition.TopCenter)
        Catch ex As Exception

        End Try


    End Sub

    Private Sub frmSave_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' A freemium session loses encryption, searchable output and the restrictions. PDF/A stays
        ' available.
        If IRSession.isFreemium Then
            chkEncrypt.Enabled = False
            chkSearchablePDF.Enabled = False
            chkDisableCopy.Enabled = False
            chkDisablePrint.Enabled = False
            chkDisableModify.Enabled = False
            popupFreemium("Several features are only available with a licensed version of " + Application.ProductName)
        Else

        End If

    End Sub
End Class
