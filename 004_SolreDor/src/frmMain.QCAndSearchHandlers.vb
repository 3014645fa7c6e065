Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' As on the main viewer, an annotation drawn on the QC viewer marks the page and document as
    ''' changed, so the QC merge button offers to make it permanent.
    ''' </summary>
    Private Sub GdViewerIndexing_AnnotationAddedByUser(ByVal AnnotationIdx As Integer) Handles GdViewerIndexing.AnnotationAddedByUser
        mvarLastAnnotation = AnnotationIdx
        DocumentChanged = True
        PageChanged = True
    End Sub

    ''' <summary>
    ''' Closing the window returns the QC document held in the Releasing state to QC, as the exit
    ''' button does after its question.
    ''' </summary>
    Private Sub frmMain_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            If TreeGXQA.Nodes(0).Nodes.Count > 0 Then dbUpdateQCStatus(TreeGXQA.Nodes(0).Nodes(0).Tag, "QC", "")
        Catch ex As Exception
            WriteLog("frmMain_Closing: " & ex.Message, 2)
        End Try
    End Sub

    ''' <summary>
    ''' Documents left in the Releasing state (opened in QC but neither released nor rejected) go
    ''' back to QC; the QC tree and the QC and Releasing tiles are refilled.
    ''' </summary>
    Private Sub btnWorkflowClearReleases_Click(sender As Object, e As EventArgs) Handles btnWorkflowClearReleases.Click
        Try
            Dim myData As DataSet = getDataSet("SELECT UniqueID FROM FileInfractions WHERE STATUS='Releasing' ", strPrivacyAuditConn, IRSession.AuditDBType)
            If myData.Tables.Count = 0 Then Exit Sub
            For Each myRow As DataRow In myData.Tables(0).Rows
                dbUpdateQCStatus(myRow("UniqueID").ToString, "QC", "")
            Next
            Dim iQC, iReleasing As Integer
            DBFillTreeWithQC(TreeGXQA, iQC, iReleasing)
            mtItemCloudQA.Text = "<br/><b><font size=""+8""> " & iQC.ToString & "</font><br/></b>"
            mtitemCloudIndexing.Text = "<br/><b><font size=""+8""> " & iReleasing.ToString & "</font><br/></b>"
        Catch ex As Exception
            WriteLog("btnWorkflowClearReleases_Click: " & ex.Message, 2)
        End Try
    End Sub

    ''' <summary>
    ''' Each search result's Tag holds its page number; selecting a result shows that page.
    ''' </summary>
    Private Sub lstSearchResults_ItemSelectionChanged(sender As Object, e As ListViewItemSelectionChangedEventArgs) Handles lstSearchResults.ItemSelectionChanged
        Try
            If e.IsSelected AndAlso Not IsNothing(e.Item.Tag) Then GdViewer1.DisplayPage(CInt(e.Item.Tag))
        Catch ex As Exception
            WriteLog("lstSearchResults_ItemSelectionChanged: " & ex.Message, 2)
        End Try
    End Sub

    Private Sub RadioButton2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton2.CheckedChanged

    End Sub

    ''' <summary>
    ''' The help tiles open the training page; errors from Process.Start are ignored.
    ''' </summary>
    Private Sub mtLoadingFiles_Click(sender As Object, e As EventArgs) Handles mtLoadingFiles.Click, mtDocSizing.Click, mtManagePages.Click,
        mtAnnotating.Click, mtPrivacy.Click, mtScanSnap.Click, mtSecurity.Click, mtPrint.Click
        Try
            Process.Start("https://www.vendor.example/help/imageramp-training")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub mtNLP_Click(sender As Object, e As EventArgs) Handles mtNLP.Click

    End Sub

    Private Sub btnRefreshProfiles_Click(sender As Object, e As EventArgs) Handles btnRefreshProfiles.Click
        reloadCurrentDBDocTypes()
    End Sub

    ''' <summary>
    ''' The factor 1.25 undoes the zoom-out exactly.
    ''' </summary>
    Private Sub btnResultsZoomIn_Click(sender As Object, e As EventArgs) Handles btnZoomSearchIn.Click
        treeGXResults.Zoom = treeGXResults.Zoom * 1.25
    End Sub

    Private Sub btnResultsZoomOut_Click(sender As Object, e As EventArgs) Handles btnZoomSearchOut.Click
        treeGXResults.Zoom = treeGXResults.Zoom / 1.25
    End Sub

    ''' <summary>
    ''' Every typed character is blanked, so a size can only be picked from the list.
    ''' </summary>
    Private Sub cmbSearchSize_KeyPress(sender As Object, e As KeyPressEventArgs) Handles cmbSearchSize.KeyPress
        e.KeyChar = String.Empty
    End Sub

End Class
