Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ' The handlers of the profile controls that 005's main window offers (005 frmMain.HelpTilesAndCloud), and the
    ' ones for the same controls that no part wrote.
    Dim oathfield1 As String = ""
    Dim oathfield2 As String = ""
    Dim oathfield3 As String = ""
    Dim oathfield4 As String = ""

    Private Sub txtAnchorWord_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtAnchorWord.TextChanged
        Dim alphabet As String = "abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ"
        Dim anchor As String = txtAnchorWord.Text
        For Each letter As Char In anchor
            If Not alphabet.Contains(letter) Then
                ' This removes the first rejected character. Assigning Text raises this handler
                ' again, so the shortened text is checked once more.
                txtAnchorWord.Text = anchor.Remove(anchor.IndexOf(letter), 1)
                txtAnchorWord.Select(txtAnchorWord.Text.Length, 0)
                Exit For
            End If
        Next
        ' AnchorString is stored only after the filtering, so it holds nothing but ASCII letters A
        ' to Z and a to z.
        MiningProps.AnchorString = txtAnchorWord.Text
    End Sub

    Private Sub txtQAFolder_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtQAFolder.TextChanged
        QCFolder = sender.text
    End Sub

    Private Sub chkShowAnchors_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkShowAnchors.CheckedChanged
        Dim intImageRenderDPIHorizontallyx As Integer
        Dim intImageRenderDPIVerticallyy As Integer
        Dim intAnchorOcrX As Integer
        Dim intAnchorOcrY As Integer
        Try

            MiningProps.HasAnchorString = sender.checked
            If sender.checked Then
                txtAnchorWord.Visible = True
                If MiningProps.HasAnchorString Then
                    popupNotification("OCRing for Zone Anchors")
                    ' This lets the toast paint before the OCR call blocks the UI thread.
                    Application.DoEvents()

                    Dim imageWidth = _gdPictureImaging.GetWidth(mvarrenderpage)
                    Dim imageHeight = _gdPictureImaging.GetHeight(mvarrenderpage)
                    intImageRenderDPIHorizontallyx = CInt(_gdPictureImaging.GetHorizontalResolution(mvarrenderpage))
                    intImageRenderDPIVerticallyy = CInt(_gdPictureImaging.GetVerticalResolution(mvarrenderpage))
                    Dim whitelist As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"
                    ' The anchor ROI is set before GDOcrClipboard is called, and that call reads
                    ' the anchor area.
                    IRServices.GDSetOCRROI(MiningProps.AnchorROI.X, MiningProps.AnchorROI.Y, MiningProps.AnchorROI.Width, MiningProps.AnchorROI.Height)
                    IRServices.GDOcrClipboard("", mvarrenderpage, intAnchorOcrX, intAnchorOcrY, whitelist)

                End If

                ' The returned region id is kept so that btnAnchorROI can make this same region
                ' editable.
                mvarAnchorROIRegion = IRServices.DisplayBoxes(gdviewerminingOverview, intImageRenderDPIHorizontallyx, intImageRenderDPIVerticallyy, MiningProps.AnchorString)
            Else
                ' Unchecking removes every region from the overview viewer, not only the anchor
                ' box.
                gdviewerminingOverview.RemoveAllRegions()
                txtAnchorWord.Visible = False

            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub cmbSourceCloud_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbSourceCloud.SelectedIndexChanged
        Try

            ' Both checks exit before the wait cursor is set, so there is no cursor to restore.
            If IsNothing(cmbSourceCloud.Text) = True Then Exit Sub
            If cmbSourceCloud.Text = "" Then Exit Sub
            Me.Cursor = Cursors.WaitCursor
            IRSession.strCloudName = cmbSourceCloud.Text
            ' This fills the session cloud type and the four oathfield values.
            ModDB.dbGetCloudStorageDatabyName(IRSession.strCloudName, IRSession.strCloudType, oathfield1, oathfield2, oathfield3, oathfield4)
            clsWorkerThread.CloudType = IRSession.strCloudType
            Select Case IRSession.strCloudType.ToLower
                Case "amazons3"

                Case "dropbox"
                    ' A Dropbox token already held in the session replaces field 4. When there is
                    ' none, field 4 keeps the database value.
                    If IRSession.DropBoxAuth = "" Then
                    Else
                        oathfield4 = IRSession.DropBoxAuth
                    End If

                Case "sharepoint"
                    ' For SharePoint the fields map as follows: 1 is the URI, 2 the user, 3 the
                    ' password and 4 the folder.
                    IRSession.SharepointURI = oathfield1
                    IRSession.SharepointUser = oathfield2
                    IRSession.SharepointPwd = oathfield3
                    IRSession.SharepointFolder = oathfield4

                Case "ftp", "sftp"

            End Select

            ' The source folder becomes a marker, for example "CloudService:MyDrive", instead of a
            ' path.
            txtDocTypeSourceFolder.Text = "CloudService:" & cmbSourceCloud.Text
            Me.Cursor = Cursors.Default    ' Restore the appearance of the pointer

        Catch ex As Exception
            Me.Cursor = Cursors.Default    ' Restore the appearance of the pointer

            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub chkDestCloud_CheckedChanged(sender As Object, e As EventArgs) Handles chkDestCloud.CheckedChanged
        If chkDestCloud.Checked Then
            txtDocTypeDestFolder.Width = 300
            cmbDestCloud.Visible = True
            txtDocTypeDestFolder.Enabled = False
            cmbDestCloud.Top = txtDocTypeDestFolder.Top
            ModDB.DBLoadCloudSourcestoComboBox(cmbDestCloud, "Destination")
        Else
            ' Unchecking gives the destination field the group width minus 300. Checking fixes it
            ' at 300 so the cloud combo fits beside it.
            txtDocTypeDestFolder.Width = gboxFolder.Width - 300
            cmbDestCloud.Visible = False
            txtDocTypeDestFolder.Enabled = True

        End If
    End Sub

    ''' <summary>
    ''' As chkDestCloud does for the destination: a checked box lists the source connections, and the
    ''' one chosen becomes the profile's source (cmbSourceCloud_SelectedIndexChanged).
    ''' </summary>
    Private Sub chkSourceCloud_CheckedChanged(sender As Object, e As EventArgs) Handles chkSourceCloud.CheckedChanged
        cmbSourceCloud.Visible = chkSourceCloud.Checked
        txtDocTypeSourceFolder.Enabled = Not chkSourceCloud.Checked
        If chkSourceCloud.Checked Then ModDB.DBLoadCloudSourcestoComboBox(cmbSourceCloud, "Source")
    End Sub

    Private Sub cmbDestCloud_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbDestCloud.SelectedIndexChanged
        If cmbDestCloud.Text <> "" Then txtDocTypeDestFolder.Text = "CloudService:" & cmbDestCloud.Text
    End Sub

    Private Sub chkSavetoJPG_CheckedChanged(sender As Object, e As EventArgs) Handles chkSavetoJPG.CheckedChanged
        DocTypeProps.SavetoJPG = sender.checked
    End Sub

    Private Sub chkkAuditSendtoQC_CheckedChanged(sender As Object, e As EventArgs) Handles chkkAuditSendtoQC.CheckedChanged
        DocTypeProps.AuditReleasetoQC = sender.checked
    End Sub

    Private Sub txtBarcodeRegex_TextChanged(sender As Object, e As EventArgs) Handles txtBarcodeRegex.TextChanged
        DocTypeProps.RegexPattern = sender.text
    End Sub
End Class
