' A dialog drives the transfer as a chain of events. Load lists the connections. Choosing a
' connection builds a clsCloudFolders in _folders and lists its files. Choosing a file copies its
' name into the name box. OK checks these and then transfers. _folders is the only state shared
' between the handlers and is rebuilt on each new connection choice. The dialog closes with OK
' only after a transfer reports success.
Imports System.IO

''' <summary>
''' Picks a stored cloud connection and, in "source" mode, a file of it, which is copied into the
''' ComposerDownloads temp folder that the caller loads; in "destination" mode the given file is
''' saved to the connection under the name entered.
''' </summary>
Public Class frmLoadCloudFiles
    Private ReadOnly _mode As String
    Private ReadOnly _file As String
    Private _folders As clsCloudFolders

    Public Sub New(ByVal inMode As String, ByVal inFile As String)
        InitializeComponent()
        ' Mode is compared in lower case, so "Source" also loads; any other value is treated as
        ' save.
        _mode = inMode.ToLower
        _file = inFile
        If _mode = "source" Then
            Me.Text = "Load a File from the Cloud"
            btnOK.Text = "Load"
        Else
            Me.Text = "Save to the Cloud"
            btnOK.Text = "Save"
            ' The save name defaults to the file's own name, without its folder.
            If Not String.IsNullOrEmpty(inFile) Then txtFileName.Text = Path.GetFileName(inFile)
        End If
    End Sub

    Private Sub frmLoadCloudFiles_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            dbFillLVwithCloudStorage(lvCloudConnections, indexConnString)
        Catch ex As Exception
            WriteLog("frmLoadCloudFiles: " & ex.Message, 1)
        End Try
        ' This message also shows when filling the list threw.
        If lvCloudConnections.Items.Count = 0 Then lblStatus.Text = "No cloud connection is set up."
    End Sub

    Private Sub lvCloudConnections_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvCloudConnections.SelectedIndexChanged
        lvCloudFiles.Items.Clear()
        ' Clearing _folders first means OK cannot act on a previous connection if this one fails
        ' to load.
        _folders = Nothing
        If lvCloudConnections.SelectedItems.Count = 0 Then Exit Sub
        Dim item As ListViewItem = lvCloudConnections.SelectedItems(0)
        ' Sub-item 3 is read below, so rows with fewer than four columns are ignored.
        If item.SubItems.Count < 4 Then Exit Sub
        ' S3, FTP and SharePoint are reached through their stored fields; another type's location is
        ' the first stored field of the connection that names a reachable folder.
        Dim location As String = item.SubItems(3).Text
        Dim cloudType As String = "", f1 As String = "", f2 As String = "", f3 As String = "", f4 As String = ""
        If dbGetCloudStorageData(item.Tag, cloudType, f1, f2, f3, f4) Then
            ' The fields are checked from f4 back to f1. For example, if f1 and f3 both exist as
            ' folders, f3 is used; if none exists, sub-item 3's text remains.
            For Each f As String In New String() {f4, f3, f2, f1}
                If f <> "" AndAlso Directory.Exists(f) Then location = f : Exit For
            Next
        End If
        _folders = New clsCloudFolders(item.SubItems(2).Text, location, f1, f2, f3, f4)
        If Not _folders.IsReachable Then
            lblStatus.Text = "The location of " & item.SubItems(1).Text & " cannot be reached from this computer."
            Exit Sub
        End If
        lblStatus.Text = ""
        For Each name As String In _folders.ListFiles()
            lvCloudFiles.Items.Add(name)
        Next
    End Sub

    Private Sub lvCloudFiles_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvCloudFiles.SelectedIndexChanged
        If lvCloudFiles.SelectedItems.Count > 0 Then txtFileName.Text = lvCloudFiles.SelectedItems(0).Text
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' The name is trimmed, so a name of only spaces counts as missing.
        If _folders Is Nothing OrElse Not _folders.IsReachable OrElse txtFileName.Text.Trim = "" Then
            lblStatus.Text = "Please select a cloud connection and a file."
            Exit Sub
        End If
        Dim done As Boolean
        If _mode = "source" Then
            ' CreateDirectory does nothing when the folder already exists.
            Dim downloads As String = Path.Combine(Path.GetTempPath(), "ComposerDownloads\")
            Directory.CreateDirectory(downloads)
            done = _folders.Download(txtFileName.Text.Trim, downloads)
        Else
            done = _folders.Upload(_file, txtFileName.Text.Trim)
        End If
        If done Then
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Else
            lblStatus.Text = "The file could not be transferred."
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
End Class
