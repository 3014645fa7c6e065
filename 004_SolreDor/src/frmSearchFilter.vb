' Dialog for saving a search filter: the constructor fills the name and search-string boxes and
' sets the save button's caption, and that caption later decides whether clicking inserts a new
' filter row or updates an existing one. A successful write closes the form with OK; a failed
' write leaves it open.
Imports System.Data.SqlClient
Imports System.Windows.Forms
Public Class frmSearchFilter
    Dim strInboundRegex As String

    Public Sub New(ByVal inString As String, ByVal inName As String, ByVal inMode As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        txtSearchString.Text = inString
        txtFilterName.Text = inName
        ' Any mode other than "save", compared case-insensitively at click time, makes the button
        ' perform an update.
        Me.btnSaveFilter.Text = inMode
    End Sub
    Private Sub btnCloseForm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCloseForm.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btnSaveFilter_Click(sender As Object, e As EventArgs) Handles btnSaveFilter.Click
        Try
            Dim strThisDBName As String

            ' The "sql" and "ditc" index types use the SQL database name; every other type uses
            ' the plain name.
            If LCase(IndexProps.IndexDBType) = "sql" Or LCase(IndexProps.IndexDBType) = "ditc" Then
                strThisDBName = IndexProps.indexSQLDBName
            Else
                strThisDBName = IndexProps.IndexDBName
            End If

            If btnSaveFilter.Text.ToLower = "save" Then
                If Not DBInsertSearchFilter(Me.txtFilterName.Text, Me.txtSearchString.Text, strThisDBName) Then
                    MsgBox("Problem inserting " & Me.txtSearchString.Text & " into Search Filter table.")
                Else
                    Me.DialogResult = System.Windows.Forms.DialogResult.OK
                    Me.Close()
                End If
            Else
                If Not DBUpdateSearchFilter(Me.txtFilterName.Text, Me.txtSearchString.Text, strThisDBName) Then
                    MsgBox("Problem updating " & Me.txtSearchString.Text & " into Search Filter table.")
                Else
                    Me.DialogResult = System.Windows.Forms.DialogResult.OK
                    Me.Close()
                End If
            End If
        Catch ex As Exception
            ' The error is reported and the form stays open so the user can retry or cancel.
            MsgBox("Problem saving " & Me.txtSearchString.Text & " into Search Filter table." & vbCrLf & ex.Message)
        End Try
    End Sub
End Class
