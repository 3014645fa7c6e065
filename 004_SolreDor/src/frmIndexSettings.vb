''' <summary>
''' Edits the field list of one index profile. It loads the profile's field rows from SQL Server or
''' OleDb/Jet, choosing the table and connection string from IndexProps, and shows them in lvfields.
''' Deletions are written back at once; the final display order and default values are written on
''' save. Adding and editing go through a frmIndexField dialog, which exchanges data in the shared
''' tempFieldName, tempFieldMode and tempFieldNameReturn values and joins the returned columns with
''' "|||". A rendered PDF page sits in GdViewerZones, where a field can own one OCR zone, kept as
''' the text "OCR:x:y:w:h" in its Default Value column, while strregions maps viewer region IDs back
''' to field names. Drawing, moving or resizing a zone rewrites that column for the selected row,
''' and cmdSave stores it along with each row's position.
''' </summary>
Public Class frmIndexSettings

    ''' <summary>
    ''' Built in Load from IndexDBType and used by every query, delete and update. LoadFieldList may
    ''' overwrite it, and later deletes and saves then use the overwritten value.
    ''' </summary>
    Dim ConnString As String
    ''' <summary>
    ''' Jet database path. It starts as SettingDatabaseFile and becomes IndexProps.IndexDBName for
    ''' the access type.
    ''' </summary>
    Dim DBName As String
    ''' <summary>
    ''' Set by the up and down buttons. While it is True, cmdSave marks the dialog OK only after
    ''' every update succeeds.
    ''' </summary>
    Dim bOrderChanged As Boolean = False
    ''' <summary>
    ''' PDF whose rendered page is shown for zone drawing. btnLoadFile_Click replaces it.
    ''' </summary>
    Dim gdPDF As GdPicture14.GdPicturePDF
    ''' <summary>
    ''' Holds the constructor's instance so that btnLoadFile_Click never disposes the object the
    ''' caller passed in.
    ''' </summary>
    Dim callerPDF As GdPicture14.GdPicturePDF
    ''' <summary>
    ''' Created whenever a page is rendered. Its inch sizes for locImage drive every inch-to-pixel
    ''' conversion in the annotation and region handlers.
    ''' </summary>
    Dim gdImaging As GdPicture14.GdPictureImaging
    ''' <summary>
    ''' GdPicture image ID of the displayed page. It is zero until a page is rendered, and
    ''' btnLoadFile_Click releases the previous ID after showing a new one.
    ''' </summary>
    Dim locImage As Integer
    ''' <summary>
    ''' Viewer-pixel position of the last mouse press, which MouseUp reads to turn a drag into a
    ''' zone.
    ''' </summary>
    Dim mousedownx As Integer
    Dim mousedowny As Integer
    ''' <summary>
    ''' Field name for each viewer region, stored at index RegionID - 1 because viewer region IDs
    ''' count from 1. It is blanked whenever all regions are removed.
    ''' </summary>
    Dim strregions(10) As String

    ''' <summary>
    ''' Both fields take the same PDF reference, and btnLoadFile_Click tests that identity before it
    ''' disposes anything.
    ''' </summary>
    Public Sub New(inProfile As String, ByRef ingdPDF As GdPicture14.GdPicturePDF)

        ' This call is required by the designer.
        InitializeComponent()
        gdPDF = ingdPDF
        callerPDF = ingdPDF
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub frmIndexSettings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            DBName = SettingDatabaseFile
            ' The Jet string on SettingDatabaseFile is the default. It stays in effect for any
            ' IndexDBType other than sql, dratetro or access.
            ConnString = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & DBName & "; User Id=; Password="
            ' ToLower makes the type test case-insensitive, so "SQL" and "sql" both pick this
            ' SqlClient-style string with SQL login credentials.
            If IndexProps.IndexDBType.ToLower = "sql" Then
                ConnString = "Server=" & IndexProps.indexSQLServer & ";Database=" & IndexProps.indexSQLDBName & ";User ID=" & IndexProps.indexSQLLoginName & ";Password=" & IndexProps.indexSQLPassword & ";"
            ElseIf IndexProps.IndexDBType.ToLower = "dratetro" Then
                ' Uses the same server fields in a different key syntax. When LoadFieldList loads
                ' this type, it swaps the catalog for a fixed name.
                ConnString = "Data Source=" & IndexProps.indexSQLServer & "; Initial Catalog=" & IndexProps.indexSQLDBName & "; User id=" & IndexProps.indexSQLLoginName & "; Password=" & IndexProps.indexSQLPassword & ";"
            ElseIf IndexProps.IndexDBType.ToLower = "access" Then
                ' The access type points at the profile's own database file instead of the
                ' settings file.
                DBName = IndexProps.IndexDBName
                ConnString = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & DBName & "; User Id=; Password="
            End If

            ' The first column is the item text, so the later columns are SubItems(1) to
            ' SubItems(8). The zone handlers and cmdSave rely on Default Value being SubItems(2).
            lvfields.Columns.Add("Field Name", 100, HorizontalAlignment.Left)
            lvfields.Columns.Add("Data Type", 60, HorizontalAlignment.Left)
            lvfields.Columns.Add("Default Value", 140, HorizontalAlignment.Left)
            lvfields.Columns.Add("Show", 42, HorizontalAlignment.Left)
            lvfields.Columns.Add("Display Name", 100, HorizontalAlignment.Left)
            lvfields.Columns.Add("Input Type", 70, HorizontalAlignment.Left)
            lvfields.Columns.Add("Allow Changes", 90, HorizontalAlignment.Left)
            lvfields.Columns.Add("Mandatory", 63, HorizontalAlignment.Left)
            lvfields.Columns.Add("Validation Rule", 150, HorizontalAlignment.Left)
            ' NEW mode seeds and inserts a FilePath row; any other mode reads the stored rows.
            If tempIndexMode = "NEW" Then
                Me.Text = "New Index Field Settings: '" & tempIndexName & "'"
                lblTitle.Text = "Index Fields for '" & tempIndexName & "'"
                NewFieldList()
            Else
                Me.Text = "Edit Index Field Settings"
                lblTitle.Text = "Index Fields for '" & tempIndexName & "'"
                LoadFieldList()
            End If

            ' With nothing selected yet, this disables edit, delete, up and down.
            enableButtons()
            ToolTip1.SetToolTip(btnIndexAdd, "Add a New Field")
            ToolTip1.SetToolTip(btnIndexEdit, "Edit the Selected Field")
            ToolTip1.SetToolTip(btnIndexDelete, "Delete the Selected Field")
            ToolTip1.SetToolTip(btnIndexUp, "Move Up Display Order")
            ToolTip1.SetToolTip(btnIndexDown, "Move Down Display Order")

            ' An image is rendered only when the supplied PDF has pages. gdImaging and locImage
            ' are set here or by loading a sample file, and the move and resize handlers depend on
            ' both.
            If gdPDF.GetPageCount > 0 Then
                ' The render ID is kept in locImage so the annotation handlers can read the
                ' image's inch size and draw on it.
                locImage = gdPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True)
                gdImaging = New GdPicture14.GdPictureImaging
                GdViewerZones.DisplayFromGdPictureImage(locImage)
                Call DisplayOCRZones()
            End If

        Catch ex As Exception
        End Try

    End Sub

    Private Sub enableButtons()
        btnIndexEdit.Enabled = lvfields.SelectedItems.Count > 0
        btnIndexDelete.Enabled = lvfields.SelectedItems.Count > 0
        btnIndexUp.Enabled = lvfields.SelectedItems.Count > 0
        btnIndexDown.Enabled = lvfields.SelectedItems.Count > 0

    End Sub

    ''' <summary>
    ''' Fills lvfields with the profile's stored fields in DisplayOrder order. The table, driver and
    ''' connection string depend on IndexUsingInternalProfiles, a profile named "internal", and
    ''' IndexDBType. Every path fills the same DataSet, so the rest of the method does not depend on
    ''' which source answered.
    ''' </summary>
    Private Sub LoadFieldList()
        Dim filePath As String
        Dim IsDebug As Boolean = False
        Dim item As ListViewItem
        ' Nine slots are allocated, and the loop fills slots 0 to 7, which become SubItems(1) to
        ' SubItems(8).
        Dim subItems() As ListViewItem.ListViewSubItem = New ListViewItem.ListViewSubItem(8) {}
        Try
            Dim ds As New DataSet
            Dim rowIdx As Integer
            Dim dRow As DataRow
            Dim WorkField As String = ""
            ' A blank profile name falls back to "Default". The result stays in the shared
            ' tempIndexName, which delete and save also filter on.
            tempIndexName = IndexProps.IndexProfileName
            If tempIndexName = "" Then tempIndexName = "Default"

            Dim dbCmd As String = "Select * from dbindex where IndexName=? order by DisplayOrder"
            ' Internal profiles are read from dbindex in either SQL Server or the profile's Access
            ' file. For a type that matches neither, no adapter runs and the DataSet has no table,
            ' so the Tables(0) access below throws into the error box.
            If IndexProps.IndexUsingInternalProfiles = True Or IndexProps.IndexProfileName.ToLower = "internal" Then

                If IndexProps.IndexDBType.ToLower = "sql" Then
                    ConnString = "Server=" & IndexProps.indexSQLServer & ";Database=" & IndexProps.indexSQLDBName & ";User ID=" & IndexProps.indexSQLLoginName & ";Password=" & IndexProps.indexSQLPassword & ";"

                    ' SqlClient needs named parameters, so this replaces the positional ? form
                    ' above.
                    dbCmd = "Select * from dbindex where IndexName=@IndexName order by DisplayOrder"
                    Dim da As New SqlClient.SqlDataAdapter(dbCmd, ConnString)
                    da.SelectCommand.Parameters.AddWithValue("@IndexName", tempIndexName)
                    da.Fill(ds)
                ElseIf IndexProps.IndexDBType.ToLower = "access" Then
                    DBName = IndexProps.IndexDBName
                    ConnString = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & DBName & "; User Id=; Password="

                    ' OleDb binds parameters by position, so the name given to AddWithValue is
                    ' ignored and the value fills the single ?.
                    Dim da As New OLEDB.OleDbDataAdapter(dbCmd, ConnString)
                    da.SelectCommand.Parameters.AddWithValue("@IndexName", tempIndexName)
                    da.Fill(ds)
                End If
            ElseIf IsDebug And IndexProps.IndexDBType.ToLower.StartsWith("sql") Then
                ConnString = "Server=" & IndexProps.indexSQLServer & ";Database=" & IndexProps.indexSQLDBName & ";User ID=" & IndexProps.indexSQLLoginName & ";Password=" & IndexProps.indexSQLPassword & ";"
                dbCmd = "Select * from dbindex where IndexName=@IndexName order by DisplayOrder"
                Dim da As New SqlClient.SqlDataAdapter(dbCmd, ConnString)
                da.SelectCommand.Parameters.AddWithValue("@IndexName", tempIndexName)
                da.Fill(ds)
            ElseIf IndexProps.IndexDBType.ToLower = "dratetro" Then
                ' This type always reads a fixed catalog and the IndexProfiles table, whatever
                ' indexSQLDBName holds. ConnString keeps this value for later deletes and saves.
                ConnString = "Data Source=" & IndexProps.indexSQLServer & "; Initial Catalog=" & "DRATETROServiceOrders" & "; User id=" & IndexProps.indexSQLLoginName & "; Password=" & IndexProps.indexSQLPassword & ";"
                dbCmd = "Select * from IndexProfiles where IndexName=@IndexName order by DisplayOrder"
                Dim da As New SqlClient.SqlDataAdapter(dbCmd, ConnString)
                da.SelectCommand.Parameters.AddWithValue("@IndexName", tempIndexName)
                da.Fill(ds)
            ElseIf IndexProps.IndexDBType.ToLower = "access" Then
                ' Uses the Access connection string already built in Load.
                Dim da As New OLEDB.OleDbDataAdapter(dbCmd, ConnString)
                da.SelectCommand.Parameters.AddWithValue("@IndexName", tempIndexName)
                da.Fill(ds)
            Else
                ' Any other type falls back to the Jet settings database from Load.
                Dim da As New OLEDB.OleDbDataAdapter(dbCmd, ConnString)
                da.SelectCommand.Parameters.AddWithValue("@IndexName", tempIndexName)
                da.Fill(ds)
            End If

            ' A result with any column count other than 15 causes RegexRule to be added to the
            ' stored table, and to the DataSet already filled here if it lacks that column.
            If ds.Tables(0).Columns.Count <> 15 Then
                mIndexFile.InsertColumn("RegexRule", ConnString, IndexProps.IndexDBType.ToLower)
                If Not ds.Tables(0).Columns.Contains("RegexRule") Then ds.Tables(0).Columns.Add("RegexRule")

            End If

            ' Rows arrive sorted by DisplayOrder, so the list order matches the stored order. With
            ' no rows, the list stays empty and tempFieldMaxOrder is not touched.
            For rowIdx = 0 To ds.Tables(0).Rows.Count - 1
                dRow = ds.Tables(0).Rows(rowIdx)
                WorkField = dRow.Item("FieldName").ToString

                item = New ListViewItem(WorkField)
                lvfields.Items.Add(item)
                ' Slot 0 becomes SubItems(1), Data Type. Slot 1 becomes SubItems(2), Default
                ' Value, which may hold an OCR zone string.
                subItems(0) = New ListViewItem.ListViewSubItem(item, dRow.Item("DataType").ToString)
                subItems(1) = New ListViewItem.ListViewSubItem(item, dRow.Item("DefaultValue").ToString)

                ' A null ShowUI counts as hidden. Hidden fields show No, with every
                ' display-related column blank.
                If Not IsDBNull(dRow.Item("ShowUI")) AndAlso CBool(dRow.Item("ShowUI")) Then
                    subItems(2) = New ListViewItem.ListViewSubItem(item, "Yes")
                    subItems(3) = New ListViewItem.ListViewSubItem(item, dRow.Item("DisplayName").ToString)
                    subItems(4) = New ListViewItem.ListViewSubItem(item, dRow.Item("InputBoxType").ToString)

                    ' A null AllowModify or Required is shown as No, the same as False.
                    If Not IsDBNull(dRow.Item("AllowModify")) Then
                        If dRow.Item("AllowModify") Then
                            subItems(5) = New ListViewItem.ListViewSubItem(item, "Yes")
                        Else
                            subItems(5) = New ListViewItem.ListViewSubItem(item, "No")
                        End If
                    Else
                        subItems(5) = New ListViewItem.ListViewSubItem(item, "No")
                    End If
                    If Not IsDBNull(dRow.Item("Required")) Then
                        If dRow.Item("Required") Then
                            subItems(6) = New ListViewItem.ListViewSubItem(item, "Yes")
                        Else
                            subItems(6) = New ListViewItem.ListViewSubItem(item, "No")
                        End If
                    Else
                        subItems(6) = New ListViewItem.ListViewSubItem(item, "No")
                    End If
                    ' RegexRule is present here because the column check above adds it when
                    ' missing.
                    subItems(7) = New ListViewItem.ListViewSubItem(item, dRow.Item("RegexRule").ToString)
                Else
                    subItems(2) = New ListViewItem.ListViewSubItem(item, "No")
                    subItems(3) = New ListViewItem.ListViewSubItem(item, "")
                    subItems(4) = New ListViewItem.ListViewSubItem(item, "")
                    subItems(5) = New ListViewItem.ListViewSubItem(item, "")
                    subItems(6) = New ListViewItem.ListViewSubItem(item, "")
                    subItems(7) = New ListViewItem.ListViewSubItem(item, "")
                End If
                item.SubItems.AddRange(subItems)
                ' Because rows are ordered by DisplayOrder, the last assignment leaves the highest
                ' order in tempFieldMaxOrder; for example, orders 0, 1 and 4 leave 4.
                tempFieldMaxOrder = CInt(dRow.Item("DisplayOrder"))
            Next
        Catch ex As Exception
            ' Err.Description carries the message of the exception caught here. The list keeps
            ' whatever rows were added before the failure.
            MsgBox("Error Loading Index Fields: " & Err.Description, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Seeds a new profile with a FilePath field whose default is %filepath. The insert always goes
    ''' through OleDb, whatever IndexDBType is, and the field is listed only once the insert succeeds.
    ''' </summary>
    Private Sub NewFieldList()
        Try
            ' The list row matches how LoadFieldList shows a hidden field: Show is No and the
            ' display columns are blank, even though the inserted row stores a display name and
            ' input type.
            Dim item As New ListViewItem("FilePath")
            Dim subItems() As ListViewItem.ListViewSubItem = New ListViewItem.ListViewSubItem(8) {}
            subItems(0) = New ListViewItem.ListViewSubItem(item, "Text")
            subItems(1) = New ListViewItem.ListViewSubItem(item, "%filepath")
            subItems(2) = New ListViewItem.ListViewSubItem(item, "No")
            subItems(3) = New ListViewItem.ListViewSubItem(item, "")
            subItems(4) = New ListViewItem.ListViewSubItem(item, "")
            subItems(5) = New ListViewItem.ListViewSubItem(item, "")
            subItems(6) = New ListViewItem.ListViewSubItem(item, "")
            subItems(7) = New ListViewItem.ListViewSubItem(item, "")
            item.SubItems.AddRange(subItems)
            Dim cmd As New OLEDB.OleDbCommand()
            Dim conn As New OLEDB.OleDbConnection()
            Dim dbcmd As String
            dbcmd = "INSERT INTO dbindex ([IndexName], [FieldName], [DataType], [DefaultValue],[ShowUI],[DisplayName],[InputBoxType]) "
            ' Only IndexName is a parameter. FieldName is stored as lowercase filepath, and the
            ' bare No is the Jet yes/no literal for ShowUI.
            dbcmd = dbcmd & " VALUES (?,'filepath','Text','%filepath',No,'FilePath','TextBox ')"
            conn.ConnectionString = ConnString
            conn.Open()
            cmd.Connection = conn
            cmd.CommandText = dbcmd
            cmd.Parameters.AddWithValue("@IndexName", tempIndexName)
            ' The inner Finally closes the connection even when the insert throws, before the
            ' outer Catch reports the error.
            Try
                cmd.ExecuteNonQuery()
            Finally
                conn.Close()
            End Try
            lvfields.Items.Add(item)

        Catch ex As Exception
            MsgBox("Error Adding Index Field: " & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the selected row one place by swapping the text of every column with its neighbour, so
    ''' the ListViewItem objects stay where they are and only their contents change places. The
    ''' caller must make sure a row is selected. The new order lives only in the list until cmdSave
    ''' writes each row's position as DisplayOrder.
    ''' </summary>
    Private Sub MoveListViewItem(ByRef lv As ListView, ByVal moveUp As Boolean)
        With lv
            ' Only the first selected row moves.
            Dim rowIndex As Integer = .SelectedItems(0).Index

            If moveUp Then
                ' If the item is at the start then don't try to move it further.
                If rowIndex = 0 Then Exit Sub

                ' Copy each sub item's text to the sub item above it.
                For subItemIndex As Integer = 0 To .Items(rowIndex).SubItems.Count - 1
                    ' Example: moving row 2 up swaps rows 1 and 2 column by column, and row 1 is
                    ' then selected.
                    Dim swapSubItemText As String = .Items(rowIndex - 1).SubItems(subItemIndex).Text

                    .Items(rowIndex - 1).SubItems(subItemIndex).Text = .Items(rowIndex).SubItems(subItemIndex).Text
                    .Items(rowIndex).SubItems(subItemIndex).Text = swapSubItemText


                Next
                ' Select the moved item.
                .Items(rowIndex - 1).Selected = True
                .Refresh()
                .Focus()

            Else
                ' If the item is at the end then don't try to move it further.
                If rowIndex = .Items.Count() - 1 Then Exit Sub

                ' Copy each sub item's text to the sub item below it.
                For subItemIndex As Integer = 0 To .Items(rowIndex).SubItems.Count - 1
                    Dim swapSubItemText As String = .Items(rowIndex + 1).SubItems(subItemIndex).Text

                    .Items(rowIndex + 1).SubItems(subItemIndex).Text = .Items(rowIndex).SubItems(subItemIndex).Text
                    .Items(rowIndex).SubItems(subItemIndex).Text = swapSubItemText
                Next
                ' Select the moved item.
                .Items(rowIndex + 1).Selected = True
                .Refresh()
                .Focus()

            End If
        End With
    End Sub
    
    Private Sub btnIndexUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnIndexUp.Click
        If lvfields.SelectedItems.Count = 0 Then Exit Sub
        MoveListViewItem(lvfields, True)
        ' The flag stays True for the rest of the form's life, even if the row is moved back.
        bOrderChanged = True
    End Sub

    Private Sub btnIndexDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnIndexDown.Click
        If lvfields.SelectedItems.Count = 0 Then Exit Sub
        MoveListViewItem(lvfields, False)
        bOrderChanged = True
    End Sub

    ''' <summary>
    ''' Opens frmIndexField in NEW mode and, on OK, appends a row built from tempFieldNameReturn,
    ''' which holds the field name and its columns joined by "|||". This handler writes nothing to
    ''' the database.
    ''' </summary>
    Private Sub btnIndexAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnIndexAdd.Click

        Dim i As Integer
        tempFieldMode = "NEW"
        tempFieldNameReturn = ""

        Dim frmA As New frmIndexField
        If frmA.ShowDialog = Windows.Forms.DialogResult.OK Then
            ' Example: "Amount|||Text|||0" splits into three parts; "Amount" becomes the item
            ' text, and parts 1 and 2 land in Data Type and Default Value.
            Dim workName() As String = Split(tempFieldNameReturn, "|||")

            Dim item As ListViewItem
            Dim subItems() As ListViewItem.ListViewSubItem = New ListViewItem.ListViewSubItem(7) {}
            item = New ListViewItem(workName(0))
            lvfields.Items.Add(item)
            ' Blank slots are created first, so a short return string still leaves those columns
            ' present.
            subItems(0) = New ListViewItem.ListViewSubItem(item, "")
            subItems(1) = New ListViewItem.ListViewSubItem(item, "")
            subItems(2) = New ListViewItem.ListViewSubItem(item, "")
            subItems(3) = New ListViewItem.ListViewSubItem(item, "")
            subItems(4) = New ListViewItem.ListViewSubItem(item, "")
            subItems(5) = New ListViewItem.ListViewSubItem(item, "")
            subItems(6) = New ListViewItem.ListViewSubItem(item, "")

            ' Part i goes to slot i - 1, which becomes SubItems(i).
            For i = 1 To UBound(workName)
                subItems(i - 1) = New ListViewItem.ListViewSubItem(item, workName(i))
            Next
            item.SubItems.AddRange(subItems)

        End If
        ' In NEW mode, tempIndexNameReturn tells the caller whether the new profile has any
        ' fields: it holds the profile name when the list is non-empty and is blank otherwise.
        If tempIndexMode = "NEW" Then
            If lvfields.Items.Count > 0 Then
                tempIndexNameReturn = tempIndexName
            Else
                tempIndexNameReturn = ""
            End If
        End If


    End Sub

    ''' <summary>
    ''' Deletes the selected field from the database at once, matching on tempIndexName and the row
    ''' text. The row leaves the list only when the delete runs without an exception.
    ''' </summary>
    Private Sub btnIndexDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnIndexDelete.Click

        If lvfields.SelectedItems.Count = 0 Then Exit Sub
        If MsgBox("Are you sure you want to delete the field '" & lvfields.SelectedItems(0).Text & "' ?", vbQuestion + vbYesNo) = vbNo Then Exit Sub

        Dim cmd As New OLEDB.OleDbCommand()
        Dim conn As New OLEDB.OleDbConnection()

        Try

            ' Internal profiles always live in dbindex. For a type other than sql or access,
            ' nothing is deleted, but the row is still removed from the list.
            If IndexProps.IndexUsingInternalProfiles Then
                If IndexProps.IndexDBType.ToLower = "sql" Then
                    Dim dbcmd As String
                    dbcmd = "Delete from dbindex Where IndexName = @IndexName and FieldName=@FieldName"
                    ' Using disposes the SqlConnection even on failure, so the Catch below only
                    ' has to close the OleDb connection.
                    Using sqlconn As New SqlClient.SqlConnection
                    Dim sqlcmd As New SqlClient.SqlCommand
                    sqlconn.ConnectionString = ConnString
                    sqlconn.Open()
                    sqlcmd.Connection = sqlconn
                    sqlcmd.CommandText = dbcmd
                    sqlcmd.Parameters.AddWithValue("@IndexName", tempIndexName)
                    sqlcmd.Parameters.AddWithValue("@FieldName", lvfields.SelectedItems(0).Text)
                    sqlcmd.ExecuteNonQuery()
                    sqlconn.Close()
                    End Using
                ElseIf IndexProps.IndexDBType.ToLower = "access" Then
                    Dim dbcmd As String
                    ' Jet accepts "Delete * from". Parameters bind by position, IndexName first
                    ' and then FieldName.
                    dbcmd = "Delete * from dbindex Where IndexName = ? and FieldName=?"
                    conn.ConnectionString = ConnString
                    conn.Open()
                    cmd.Connection = conn
                    cmd.CommandText = dbcmd
                    cmd.Parameters.AddWithValue("@IndexName", tempIndexName)
                    cmd.Parameters.AddWithValue("@FieldName", lvfields.SelectedItems(0).Text)
                    cmd.ExecuteNonQuery()
                    conn.Close()
                End If
            ElseIf IndexProps.IndexDBType.ToLower = "dratetro" Or IndexProps.IndexDBType.ToLower = "sql" Then
                Dim dbcmd As String
                ' The non-internal SQL types differ only by table: IndexProfiles for dratetro and
                ' dbindex for sql.
                Dim sqlTable As String = If(IndexProps.IndexDBType.ToLower = "dratetro", "IndexProfiles", "dbindex")
                dbcmd = "Delete from " & sqlTable & " Where IndexName = @IndexName and FieldName=@FieldName"
                Using sqlconn As New SqlClient.SqlConnection
                    Dim sqlcmd As New SqlClient.SqlCommand
                    sqlconn.ConnectionString = ConnString
                    sqlconn.Open()
                    sqlcmd.Connection = sqlconn
                    sqlcmd.CommandText = dbcmd
                    sqlcmd.Parameters.AddWithValue("@IndexName", tempIndexName)
                    sqlcmd.Parameters.AddWithValue("@FieldName", lvfields.SelectedItems(0).Text)
                    sqlcmd.ExecuteNonQuery()
                    sqlconn.Close()
                End Using
            Else
                Dim dbcmd As String
                dbcmd = "Delete * from dbindex Where IndexName = ? and FieldName=?"
                conn.ConnectionString = ConnString
                conn.Open()
                cmd.Connection = conn
                cmd.CommandText = dbcmd
                cmd.Parameters.AddWithValue("@IndexName", tempIndexName)
                cmd.Parameters.AddWithValue("@FieldName", lvfields.SelectedItems(0).Text)
                cmd.ExecuteNonQuery()
                conn.Close()
            End If

            ' The row is removed once ExecuteNonQuery returns, even if no stored row matched.
            lvfields.Items.Remove(lvfields.Items.Item(lvfields.SelectedItems(0).Index))

        Catch ex As Exception
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
            ' Err.Description is the caught exception's message.
            MsgBox("Delete Field Error:" & Err.Description, MsgBoxStyle.Exclamation)

        End Try
        ' Same bookkeeping as after an add, so deleting the last field of a new profile blanks the
        ' returned name.
        If tempIndexMode = "NEW" Then
            If lvfields.Items.Count > 0 Then
                tempIndexNameReturn = tempIndexName
            Else
                tempIndexNameReturn = ""
            End If
        End If


    End Sub

    ''' <summary>
    ''' Syncs the viewer with the selected field. Title and filepath fields get pan mode and no
    ''' zone. For other fields, the region whose stored name matches turns red and selected while
    ''' the rest turn black; if none matches, the viewer switches to area selection so the next drag
    ''' draws that field's zone.
    ''' </summary>
    Private Sub lvfields_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lvfields.SelectedIndexChanged


        Dim x As Integer
        Dim y As Integer
        Dim width As Integer
        Dim height As Integer

        Try
            enableButtons()

            Dim selected As Boolean = False
            If lvfields.SelectedItems.Count > 0 Then
                Dim fieldname As String = lvfields.SelectedItems(0).Text
                lblFieldName.Text = fieldname
                lblFieldTitle.Text = "Field Name: " + fieldname
                ' The name test is case-insensitive, so the FilePath row from NewFieldList matches
                ' here.
                If fieldname.ToLower = "title" Or fieldname.ToLower = "filepath" Then
                    Me.GdViewerZones.Cursor = Cursors.Hand
                    Me.GdViewerZones.MouseMode = GdPicture14.ViewerMouseMode.MouseModePan
                    ' Cancels any annotation add in progress before switching to pan.
                    Me.GdViewerZones.CancelLastAnnotInteractiveAdd()
                    lblFieldName.Visible = False
                Else

                    Me.GdViewerZones.Cursor = Cursors.Default

                    Me.GdViewerZones.MouseMode = GdPicture14.ViewerMouseMode.MouseModeDefault
                    Dim regIdx As Integer
                    ' strregions is zero-based while viewer region IDs start at 1, hence regIdx +
                    ' 1.
                    For regIdx = 0 To Me.GdViewerZones.RegionCount - 1
                        If strregions(regIdx) = fieldname Then
                            Me.GdViewerZones.SetRegionSelected(regIdx + 1, True)
                            Me.GdViewerZones.SetRegionColorSelection(regIdx + 1, Color.Red)
                            selected = True
                        Else
                            Me.GdViewerZones.SetRegionSelected(regIdx + 1, False)
                            Me.GdViewerZones.SetRegionColorSelection(regIdx + 1, Color.Black)
                        End If
                    Next
                    GdViewerZones.Refresh()
                    ' With no zone yet, the cross cursor and area selection let MouseDown and
                    ' MouseUp capture a new one, and the floating label shows the field name
                    ' beside the pointer.
                    If selected = False Then
                        Me.GdViewerZones.Cursor = Cursors.Cross
                        Me.GdViewerZones.MouseMode = GdPicture14.ViewerMouseMode.MouseModeAreaSelection
                        Me.lblFieldName.Visible = True
                    End If

                End If


            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Opens frmIndexField in EDIT mode for the selected row, passing the name in tempFieldName. On
    ''' OK, it copies the "|||"-joined parts back into the row's columns in the order they arrive.
    ''' </summary>
    Private Sub btnIndexEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnIndexEdit.Click
        If lvfields.SelectedItems.Count = 0 Then Exit Sub

        If lvfields.SelectedItems(0).Text.ToLower.Contains("filepath") Then
        End If


        tempFieldName = lvfields.SelectedItems(0).Text
        Dim frmA As New frmIndexField
        tempFieldMode = "EDIT"
        tempFieldNameReturn = ""
        If frmA.ShowDialog = Windows.Forms.DialogResult.OK Then
            Dim workName() As String = Split(tempFieldNameReturn, "|||")
            ' i is the last part index, and more than five parts carry the display settings too;
            ' for example, a five-part return (i = 4) blanks Input Type, Allow Changes and
            ' Mandatory.
            Dim i As Integer = UBound(workName)
            ' Part n goes to SubItems(n), with part 0 as the row text.
            lvfields.SelectedItems(0).Text = workName(0)
            lvfields.SelectedItems(0).SubItems(1).Text = workName(1)
            lvfields.SelectedItems(0).SubItems(2).Text = workName(2)
            lvfields.SelectedItems(0).SubItems(3).Text = workName(3)
            lvfields.SelectedItems(0).SubItems(4).Text = workName(4)
            If i > 4 Then
                lvfields.SelectedItems(0).SubItems(5).Text = workName(5)
                lvfields.SelectedItems(0).SubItems(6).Text = workName(6)
                lvfields.SelectedItems(0).SubItems(7).Text = workName(7)

                lvfields.SelectedItems(0).SubItems(8).Text = workName(8)
            Else
                lvfields.SelectedItems(0).SubItems(5).Text = ""
                lvfields.SelectedItems(0).SubItems(6).Text = ""
                lvfields.SelectedItems(0).SubItems(7).Text = ""

            End If

        End If
    End Sub

    ''' <summary>
    ''' For each row, writes its list position as DisplayOrder and its Default Value column, which
    ''' holds any OCR zone string, back to the profile. It issues one UPDATE per row over one open
    ''' connection and changes only those two columns. Rows are matched by tempIndexName and row
    ''' text, so a row with no stored counterpart updates nothing.
    ''' </summary>
    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click

        ' An empty list is never saved, and the dialog stays open.
        If lvfields.Items.Count = 0 Then
            MsgBox("There is no Fields to save.", MsgBoxStyle.Information)

            Exit Sub
        End If

        ' Setting DialogResult on the modal form closes it with OK once this handler returns, unless
        ' a write below fails, shows its message and resets it.
        If Not bOrderChanged Then
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
        End If
        Dim i As Integer
        Dim FieldName As String
        Dim DefaultValue As String = ""

        Dim cmd As New OLEDB.OleDbCommand()
        Dim conn As New OLEDB.OleDbConnection()

        Try
            If IndexProps.IndexUsingInternalProfiles Then
                If IndexProps.IndexDBType.ToLower = "sql" Then
                    Dim dbcmd As String

                    Using sqlconn As New SqlClient.SqlConnection
                    Dim sqlcmd As New SqlClient.SqlCommand
                    sqlconn.ConnectionString = ConnString
                    sqlconn.Open()
                    sqlcmd.Connection = sqlconn
                    ' Positions are zero-based: a list of Title, Amount, Date stores 0, 1, 2.
                    For i = 0 To lvfields.Items.Count - 1
                        FieldName = lvfields.Items(i).Text
                        ' SubItems(2) is the Default Value column, not Data Type.
                        DefaultValue = lvfields.Items(i).SubItems(2).Text
                        dbcmd = "Update dbindex set displayorder=@DisplayOrder,[DefaultValue]=@DefaultValue where indexname=@IndexName and Fieldname=@FieldName "
                        sqlcmd.CommandText = dbcmd
                        ' Parameters are cleared on each pass because the same command object is
                        ' reused for every row.
                        sqlcmd.Parameters.Clear()
                        sqlcmd.Parameters.AddWithValue("@DisplayOrder", i)
                        sqlcmd.Parameters.AddWithValue("@DefaultValue", DefaultValue)
                        sqlcmd.Parameters.AddWithValue("@IndexName", tempIndexName)
                        sqlcmd.Parameters.AddWithValue("@FieldName", FieldName)
                        sqlcmd.ExecuteNonQuery()

                    Next
                    sqlconn.Close()
                    End Using
                ElseIf IndexProps.IndexDBType.ToLower = "access" Then
                    Dim dbcmd As String
                    conn.ConnectionString = ConnString
                    conn.Open()
                    cmd.Connection = conn
                    For i = 0 To lvfields.Items.Count - 1
                        FieldName = lvfields.Items(i).Text
                        DefaultValue = lvfields.Items(i).SubItems(2).Text
                        ' The ? marks are positional, so values must be added in the order the
                        ' marks appear.
                        dbcmd = "Update dbindex set displayorder=?,[DefaultValue]=? where indexname=? and Fieldname=? "
                        cmd.CommandText = dbcmd
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@DisplayOrder", i)
                        cmd.Parameters.AddWithValue("@DefaultValue", DefaultValue)
                        cmd.Parameters.AddWithValue("@IndexName", tempIndexName)
                        cmd.Parameters.AddWithValue("@FieldName", FieldName)
                        cmd.ExecuteNonQuery()
                    Next
                    conn.Close()
                End If
            Else
                ' Outside internal profiles, only dratetro goes through SqlClient; every other
                ' type uses OleDb on ConnString.
                If IndexProps.IndexDBType.ToLower = "dratetro" Then
                    Dim dbcmd As String

                    Using sqlconn As New SqlClient.SqlConnection
                    Dim sqlcmd As New SqlClient.SqlCommand
                    sqlconn.ConnectionString = ConnString
                    sqlconn.Open()
                    sqlcmd.Connection = sqlconn
                    For i = 0 To lvfields.Items.Count - 1
                        FieldName = lvfields.Items(i).Text
                        DefaultValue = lvfields.Items(i).SubItems(2).Text
                        dbcmd = "Update indexprofiles set displayorder=@DisplayOrder,[DefaultValue]=@DefaultValue where indexname=@IndexName and Fieldname=@FieldName "
                        sqlcmd.CommandText = dbcmd
                        sqlcmd.Parameters.Clear()
                        sqlcmd.Parameters.AddWithValue("@DisplayOrder", i)
                        sqlcmd.Parameters.AddWithValue("@DefaultValue", DefaultValue)
                        sqlcmd.Parameters.AddWithValue("@IndexName", tempIndexName)
                        sqlcmd.Parameters.AddWithValue("@FieldName", FieldName)
                        sqlcmd.ExecuteNonQuery()

                    Next
                    sqlconn.Close()
                    End Using
                Else

                    Dim dbcmd As String
                    conn.ConnectionString = ConnString
                    conn.Open()
                    cmd.Connection = conn
                    For i = 0 To lvfields.Items.Count - 1
                        FieldName = lvfields.Items(i).Text
                        DefaultValue = lvfields.Items(i).SubItems(2).Text
                        dbcmd = "Update dbindex set displayorder=?,[DefaultValue]=? where indexname=? and Fieldname=? "
                        cmd.CommandText = dbcmd
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@DisplayOrder", i)
                        cmd.Parameters.AddWithValue("@DefaultValue", DefaultValue)
                        cmd.Parameters.AddWithValue("@IndexName", tempIndexName)
                        cmd.Parameters.AddWithValue("@FieldName", FieldName)
                        cmd.ExecuteNonQuery()
                    Next
                    conn.Close()


                End If
            End If


            ' Reached only when every update ran. It marks the dialog OK whether or not the order
            ' changed.
            Me.DialogResult = System.Windows.Forms.DialogResult.OK

        Catch ex As Exception
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If
            MsgBox("Update Field Error:" & Err.Description, MsgBoxStyle.Exclamation)
            Me.DialogResult = System.Windows.Forms.DialogResult.None

        End Try

    End Sub
    ''' <summary>
    ''' Closes without saving. Deletions have already run against the database and stay.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

        Me.Close()

    End Sub
    ''' <summary>
    ''' Lets the user pick a sample PDF, renders its page into the viewer, and redraws every field's
    ''' stored zone on it.
    ''' </summary>
    Private Sub btnLoadFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLoadSampleFile2.Click
        Try
            Me.GdViewerZones.Visible = True
            ' Replaces the PDF object handed to the constructor. From here on, gdPDF no longer
            ' refers to the caller's instance.
            If gdPDF IsNot callerPDF Then gdPDF.Dispose()
            gdPDF = New GdPicture14.GdPicturePDF
            OpenFileDialog1.FileName = ""
            OpenFileDialog1.Filter = " Test Documents (pdf)|*.pdf"
            OpenFileDialog1.Multiselect = False
            Dim inputfile As String
            If OpenFileDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
                inputfile = OpenFileDialog1.FileName
                gdPDF.LoadFromFile(inputfile, True)
                ' The old image ID is kept so it is released only after the viewer shows the new
                ' page.
                Dim oldImage As Integer = Me.locImage
                ' This local shadows the field, so Me.locImage is assigned explicitly on the next
                ' lines.
                Dim locImage As Integer = gdPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True)
                gdImaging = New GdPicture14.GdPictureImaging
                Me.locImage = locImage
                GdViewerZones.DisplayFromGdPictureImage(Me.locImage)
                ' Zero means no page was rendered before, so there is nothing to release.
                If oldImage <> 0 Then gdImaging.ReleaseGdPictureImage(oldImage)

            End If
            ' Runs even when the file dialog is cancelled, so regions and strregions are rebuilt
            ' from the list in either case.
            Me.GdViewerZones.RemoveAllRegions()
            Array.Clear(strregions, 0, strregions.Length)
            Call DisplayOCRZones()
        Catch ex As Exception
            MsgBox(ex.Message)


        End Try

    End Sub
    ''' <summary>
    ''' Fits the page to the viewer width and draws one region for each field whose Default Value
    ''' contains an OCR zone string. Each field name is recorded in strregions at the new region's
    ''' ID minus one.
    ''' </summary>
    Private Sub DisplayOCRZones()
        Try

            GdViewerZones.SetZoomWidthViewer()
            GdViewerZones.ScrollBars = True
            Me.GdViewerZones.Cursor = Cursors.Default

            Dim str As String
            Dim strValue(10) As String
            Dim regionX, regionY, regionWidth, regionHeight As Integer

            For fldIdx = 0 To lvfields.Items.Count - 1

                str = lvfields.Items(fldIdx).SubItems.Item(2).Text
                ' Example: "OCR:120:340:200:40" splits into OCR, 120, 340, 200 and 40, giving x
                ' 120, y 340, width 200 and height 40 below.
                strValue = str.Split(New Char() {CChar(":")})
                If str.Contains("OCR:") Then
                    If strValue.Length > 0 Then

                        ' The string parts convert to Integer implicitly. A non-numeric part
                        ' throws, the message is shown, and the remaining fields get no region.
                        regionX = strValue(1)
                        regionY = strValue(2)
                        regionWidth = strValue(3)
                        regionHeight = strValue(4)
                        Me.GdViewerZones.AddRegion(lvfields.Items(fldIdx).Text, regionX, regionY, regionWidth, regionHeight, CType(7, GdPicture14.ForegroundMixMode), Color.DarkRed)
                        ' RegionCount - 1 is the slot of the region just added, which keeps
                        ' strregions aligned with region IDs.
                        strregions(Me.GdViewerZones.RegionCount - 1) = lvfields.Items(fldIdx).Text
                    End If
                End If

            Next
        Catch ex As Exception
            MsgBox(ex.Message)


        End Try
    End Sub
    Private Sub AddSearchRegion(ByVal occurence As Integer, ByVal leftCoordinate As Single, ByVal topCoordinate As Single,
                                   ByVal regionWidth As Single, ByVal regionheight As Single, ByVal ensureVisibility As Boolean)
    End Sub

  
    ''' <summary>
    ''' Removes every region and blanks the name slots but leaves the zone strings in the list, so a
    ''' later DisplayOCRZones draws them again and cmdSave still writes them.
    ''' </summary>
    Private Sub btnClearZones2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClearZones2.Click
        Try
            Me.GdViewerZones.Cursor = Cursors.Default
            lblFieldName.Visible = True
            Me.GdViewerZones.RemoveAllRegions()
            For index = 0 To 9
                strregions(index) = ""

            Next


        Catch ex As Exception
            MsgBox(ex.Message)


        End Try

    End Sub

    ''' <summary>
    ''' Turns a rectangle annotation the user just drew into a region for the selected field, and
    ''' stores its position in that row's Default Value column as an OCR zone string.
    ''' </summary>
    Private Sub GdViewerZones_AnnotationAddedByUser(AnnotationIdx As Integer) Handles GdViewerZones.AnnotationAddedByUser
        Try
            Dim rectX, rectY, rectWidth, rectHeight As Integer
            Dim leftinches As Single
            Dim topinches As Single
            Dim rect As GdPicture14.Annotations.AnnotationRectangle

            rect = TryCast(GdViewerZones.GetAnnotationFromIdx(AnnotationIdx), GdPicture14.Annotations.AnnotationRectangle)
            ' The viewer-pixel bounds are needed only for the clipboard copy below.
            GdViewerZones.CoordDocumentInchToViewerPixel(rect.Left, rect.Top, rectX, rectY)
            GdViewerZones.CoordDocumentInchToViewerPixel(rect.Width, rect.Height, rectWidth, rectHeight)
            Dim nowLeft As Integer = GdViewerZones.GetDocumentLeft
            Dim nowTop As Integer = GdViewerZones.GetDocumentTop
            ' The region is kept in inches, the unit the annotation reports.
            Me.GdViewerZones.AddRegionInches(lvfields.SelectedItems(0).Text, rect.Left, rect.Top, rect.Width, rect.Height, CType(1, GdPicture14.ForegroundMixMode), Color.Azure)
            GdViewerZones.CopyRegionToClipboard(rectX, rectY, rectWidth, rectHeight)
            GdViewerZones.DisplayFromGdPictureImage(locImage)
            Dim item As String

            ' This zone string is in page pixels, converted from the annotation's inches as in the
            ' region handlers.
            item = "OCR:" + CInt(rect.Left / gdImaging.GetWidthInches(locImage) * GdViewerZones.PageWidth).ToString + ":" + CInt(rect.Top / gdImaging.GetHeightInches(locImage) * GdViewerZones.PageHeight).ToString + ":" + CInt(rect.Width / gdImaging.GetWidthInches(locImage) * GdViewerZones.PageWidth).ToString + ":" + CInt(rect.Height / gdImaging.GetHeightInches(locImage) * GdViewerZones.PageHeight).ToString


            ' The zone string goes to the selected row only; nothing reaches the database until
            ' cmdSave.
            If lvfields.SelectedItems.Count = 0 Then Exit Sub
            Dim index As Integer = lvfields.SelectedItems(0).Index
            If index >= 0 Then
                lvfields.Items(index).SubItems(2).Text = item
                lvfields.Refresh()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)


        End Try
    End Sub

    ''' <summary>
    ''' Keeps the field-name label level with the pointer and ending 5 pixels to its left, offset by
    ''' the viewer's top so the position is in form coordinates.
    ''' </summary>
    Private Sub GdViewerZones_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles GdViewerZones.MouseMove
        Me.lblFieldName.Top = e.Location.Y + Me.GdViewerZones.Top
        Me.lblFieldName.Left = e.Location.X - Me.lblFieldName.Width - 5
    End Sub

    ''' <summary>
    ''' Recomputes the moved annotation's page-pixel zone, draws a green outline into the rendered
    ''' image itself, redisplays it, and stores the zone string on the selected row.
    ''' </summary>
    Private Sub GdViewerZones_AnnotationMoved(AnnotationIdx As Integer) Handles GdViewerZones.AnnotationMoved
        Try
            Dim X, Y, Width, Height As Single
            Dim rectX, rectY, rectWidth, rectHeight As Integer
            Dim rect As GdPicture14.Annotations.AnnotationRectangle

            rect = TryCast(GdViewerZones.GetAnnotationFromIdx(AnnotationIdx), GdPicture14.Annotations.AnnotationRectangle)
            Dim scale As Integer = 1
            Dim x1 As Integer
            Dim y1 As Integer
            Dim w1 As Integer
            Dim h1 As Integer
            Dim oldscaleX As Double = gdImaging.GetWidthInches(locImage)
            Dim oldscaleY As Double = gdImaging.GetHeightInches(locImage)
            ' The subtracted offsets scale with the image's inch size and apply only to the drawn
            ' outline; the stored X and Y below carry no offset.
            x1 = CInt((rect.Left) / gdImaging.GetWidthInches(locImage) * GdViewerZones.PageWidth) - CInt(oldscaleX * (20 + 1))
            y1 = CInt((rect.Top) / gdImaging.GetHeightInches(locImage) * GdViewerZones.PageHeight) - CInt(oldscaleY * (2 + 1))

            ' Assigning a Double to an Integer rounds to the nearest whole number, as CInt does.
            w1 = (rect.Width) / gdImaging.GetWidthInches(locImage) * GdViewerZones.PageWidth
            h1 = (rect.Height) / gdImaging.GetHeightInches(locImage) * GdViewerZones.PageHeight
            X = CInt(rect.Left / gdImaging.GetWidthInches(locImage) * GdViewerZones.PageWidth)
            Y = CInt(rect.Top / gdImaging.GetHeightInches(locImage) * GdViewerZones.PageHeight)
            Width = w1
            Height = h1

            ' DrawRectangle changes the pixels of locImage, so the outline stays on that image for
            ' later redisplays.
            gdImaging.DrawRectangle(locImage, x1, y1, w1, h1, 5, Color.Green)
            GdViewerZones.DisplayFromGdPictureImage(locImage)
            Dim item As String
            ' X and Y are Single but hold CInt results, so their text shows whole numbers such as
            ' 450.
            item = "OCR:" + X.ToString + ":" + Y.ToString + ":" + Width.ToString + ":" + Height.ToString
            If lvfields.SelectedItems.Count = 0 Then Exit Sub
            Dim index As Integer = lvfields.SelectedItems(0).Index
            If index >= 0 Then
                lvfields.Items(index).SubItems(2).Text = item
                lvfields.Refresh()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)


        End Try
    End Sub

    Private Sub GdViewerZones_AnnotationResized(AnnotationIdx As Integer) Handles GdViewerZones.AnnotationResized
        Try
            Dim X, Y, Width, Height As Single
            Dim rect As GdPicture14.Annotations.AnnotationRectangle

            ' Uses the same inch-to-pixel conversion as AnnotationMoved, without drawing an
            ' outline.
            rect = TryCast(GdViewerZones.GetAnnotationFromIdx(AnnotationIdx), GdPicture14.Annotations.AnnotationRectangle)
            X = CInt(rect.Left / gdImaging.GetWidthInches(locImage) * GdViewerZones.PageWidth)
            Y = CInt(rect.Top / gdImaging.GetHeightInches(locImage) * GdViewerZones.PageHeight)
            Width = CInt(rect.Width / gdImaging.GetWidthInches(locImage) * GdViewerZones.PageWidth)
            Height = CInt(rect.Height / gdImaging.GetHeightInches(locImage) * GdViewerZones.PageHeight)
            Dim item As String
            ' Stores the resized annotation's inch values converted to page pixels, as in the
            ' region handlers.
            item = "OCR:" + X.ToString + ":" + Y.ToString + ":" + Width.ToString + ":" + Height.ToString
            If lvfields.SelectedItems.Count = 0 Then Exit Sub
            Dim index As Integer = lvfields.SelectedItems(0).Index
            If index >= 0 Then
                lvfields.Items(index).SubItems(2).Text = item
                lvfields.Refresh()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)


        End Try
    End Sub

    ''' <summary>
    ''' After a region is dragged, converts its inch bounds to page pixels and writes the zone
    ''' string to the selected row. RegionSelectedByUser sets that row to the one carrying the
    ''' region's name.
    ''' </summary>
    Private Sub GdViewerZones_RegionMovedByUser(RegionID As Integer) Handles GdViewerZones.RegionMovedByUser
        Try
            Dim leftInches As Single = Me.GdViewerZones.GetRegionLeft(RegionID)
            Dim topInches As Single = Me.GdViewerZones.GetRegionTop(RegionID)
            Dim widthInches As Single = Me.GdViewerZones.GetRegionWidth(RegionID)
            Dim heightInches As Single = Me.GdViewerZones.GetRegionHeight(RegionID)
            Dim x1 As Integer
            Dim y1 As Integer
            Dim w1 As Integer
            Dim h1 As Integer
            ' Example: a region 2 in from the left on an image 8 in wide shown 2400 pixels wide
            ' stores x 600.
            x1 = (leftInches) / gdImaging.GetWidthInches(locImage) * GdViewerZones.PageWidth
            y1 = (topInches) / gdImaging.GetHeightInches(locImage) * GdViewerZones.PageHeight

            w1 = (widthInches) / gdImaging.GetWidthInches(locImage) * GdViewerZones.PageWidth
            h1 = (heightInches) / gdImaging.GetHeightInches(locImage) * GdViewerZones.PageHeight
            Dim item As String
            item = "OCR:" + x1.ToString + ":" + y1.ToString + ":" + w1.ToString + ":" + h1.ToString

            If lvfields.SelectedItems.Count = 0 Then Exit Sub
            Dim index As Integer = lvfields.SelectedItems(0).Index
            If index >= 0 Then
                lvfields.Items(index).SubItems(2).Text = item
                lvfields.Refresh()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)


        End Try
    End Sub

    ''' <summary>
    ''' Same conversion as RegionMovedByUser, applied after a resize so the stored width and height
    ''' follow the new size.
    ''' </summary>
    Private Sub GdViewerZones_RegionResizedByUser(RegionID As Integer) Handles GdViewerZones.RegionResizedByUser
        Try
            Dim leftInches As Single = Me.GdViewerZones.GetRegionLeft(RegionID)
            Dim topInches As Single = Me.GdViewerZones.GetRegionTop(RegionID)
            Dim widthInches As Single = Me.GdViewerZones.GetRegionWidth(RegionID)
            Dim heightInches As Single = Me.GdViewerZones.GetRegionHeight(RegionID)
            Dim x1 As Integer
            Dim y1 As Integer
            Dim w1 As Integer
            Dim h1 As Integer
            x1 = (leftInches) / gdImaging.GetWidthInches(locImage) * GdViewerZones.PageWidth
            y1 = (topInches) / gdImaging.GetHeightInches(locImage) * GdViewerZones.PageHeight

            w1 = (widthInches) / gdImaging.GetWidthInches(locImage) * GdViewerZones.PageWidth
            h1 = (heightInches) / gdImaging.GetHeightInches(locImage) * GdViewerZones.PageHeight

            Dim item As String
            item = "OCR:" + x1.ToString + ":" + y1.ToString + ":" + w1.ToString + ":" + h1.ToString

            If lvfields.SelectedItems.Count = 0 Then Exit Sub
            Dim index As Integer = lvfields.SelectedItems(0).Index
            If index >= 0 Then
                lvfields.Items(index).SubItems(2).Text = item
                lvfields.Refresh()
            End If
        Catch ex As Exception
            MsgBox(ex.Message)


        End Try
    End Sub

    ''' <summary>
    ''' Completes a drag in area-selection mode: if the selected field has no region yet, the drag
    ''' start and extent become a new region and zone string. Once past the selection check, the
    ''' handler ends in default mode unless something throws, so each drag draws at most one zone.
    ''' </summary>
    Private Sub GdViewerZones_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles GdViewerZones.MouseUp
        Try
            Dim RegionAreadyExists As Boolean = False
            If lvfields.SelectedItems.Count = 0 Then Exit Sub

            Dim fieldname As String = lvfields.SelectedItems(0).Text
            If GdViewerZones.MouseMode = GdPicture14.ViewerMouseMode.MouseModeAreaSelection Then
                Dim regIdx As Integer
                For regIdx = 0 To Me.GdViewerZones.RegionCount - 1
                    ' A field keeps one region, so a name already in strregions blocks a second
                    ' one.
                    If strregions(regIdx) = fieldname Then
                        RegionAreadyExists = True
                        Exit For
                    End If
                Next
                Dim origX, origY, newWidth, newheight As Integer

                ' Converts the press point to document coordinates, and the size converts the
                ' drag's pixel deltas through the same call.
                GdViewerZones.CoordViewerToDocument(mousedownx, mousedowny, origX, origY)
                GdViewerZones.CoordViewerToDocument(e.X - mousedownx, e.Y - mousedowny, newWidth, newheight)

                If RegionAreadyExists = False Then
                    Me.GdViewerZones.AddRegion(fieldname, origX, origY, newWidth, newheight, CType(6, GdPicture14.ForegroundMixMode), Color.Aqua)
                    ' The name is recorded at the new region's ID minus one, as in
                    ' DisplayOCRZones.
                    strregions(Me.GdViewerZones.RegionCount - 1) = fieldname
                    Dim item As String

                    item = "OCR:" + origX.ToString + ":" + origY.ToString + ":" + newWidth.ToString + ":" + newheight.ToString


                    If lvfields.SelectedItems.Count = 0 Then Exit Sub
                    Dim index As Integer = lvfields.SelectedItems(0).Index
                    If index >= 0 Then
                        lvfields.Items(index).SubItems(2).Text = item
                        lvfields.Refresh()
                    End If
                End If
            End If
            Me.GdViewerZones.Cursor = Cursors.Default
            Me.GdViewerZones.MouseMode = GdPicture14.ViewerMouseMode.MouseModeDefault

        Catch ex As Exception
            MsgBox("MouseUp: " & ex.Message)
        End Try
    End Sub

    Private Sub GdViewerZones_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles GdViewerZones.MouseDown
        ' Any button press over the viewer overwrites the stored start point.
        mousedownx = e.X
        mousedowny = e.Y
    End Sub
    Private Sub BtnIndexingFitWidth_Click(sender As Object, e As System.EventArgs) Handles btnIndexingFitWidth.Click
        GdViewerZones.SetZoomWidthViewer()
    End Sub

    Private Sub BtnIndexZoomIn_Click(sender As Object, e As System.EventArgs) Handles btnIndexZoomIn.Click
        GdViewerZones.ZoomIN()
    End Sub

    Private Sub BtnIndexZoomOut_Click(sender As Object, e As System.EventArgs) Handles btnIndexZoomOut.Click
        GdViewerZones.ZoomOUT()
    End Sub

    Private Sub BtnIndexTurn_Click(sender As Object, e As System.EventArgs) Handles btnIndexTurn.Click
        ' This handler leaves the stored zone strings unchanged.
        GdViewerZones.RotateView(RotateFlipType.Rotate90FlipNone)
    End Sub

    Private Sub BtnIndexPan_Click(sender As Object, e As System.EventArgs) Handles btnIndexPan.Click
        ' While a field is selected, the next mouse release over the viewer resets the mode to
        ' default through MouseUp.
        GdViewerZones.MouseMode = GdPicture14.ViewerMouseMode.MouseModePan
    End Sub
    ''' <summary>
    ''' Selects the list row named like the clicked region; through SelectedIndexChanged, this
    ''' highlights that region in red. Every row with a matching name is selected, and none is if no
    ''' row matches.
    ''' </summary>
    Private Sub GdViewerZones_RegionSelectedByUser(ByVal RegionID As Integer) Handles GdViewerZones.RegionSelectedByUser

        Try

            Me.lblFieldName.Text = Me.GdViewerZones.GetRegionName(RegionID)


            ' Clearing first leaves only the matching rows selected.
            Me.lvfields.SelectedItems.Clear()
            Dim Index As Integer
            For Index = 0 To Me.lvfields.Items.Count - 1
                If Me.lvfields.Items(Index).Text = Me.lblFieldName.Text Then
                    Me.lvfields.Items(Index).Selected = True
                End If

            Next

        Catch ex As Exception
            MsgBox("RegionSelectedByUser" & ex.Message)

        End Try
    End Sub
End Class
