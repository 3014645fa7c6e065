' Runs index searches and document indexing for the main form. The search handler and
' DBFillResultsForDocID build a connection string, a count query and a TOP-N query from
' IndexProps.IndexDBType. They then add one tree node per returned row and store that row's
' search-field values in the node's DataKeyString, separated by |. PrepareSearchData turns the
' index panel's text and combo boxes into the WHERE clause the search uses. btnIndexDoc2_Click
' checks the panel, writes index data to the database or to XML/CSV depending on the session mode,
' saves the PDF and moves on.
Imports System.IO
Imports DevComponents.Tree
Imports GdPicture14
Imports System.Drawing
Imports DevComponents.DotNetBar
Imports Newtonsoft.Json.Linq

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Searches the index with the criteria typed into the index panel and lists up to
    ''' numSearchSize matching files in TreeGXSearch, heading the root node with the shown and total
    ''' counts.
    ''' </summary>
    Private Sub btnIndexingSearch1_Click(sender As Object, e As EventArgs) Handles btnIndexingSearch1.Click
        Try
            Dim cnString As String = ""
            Dim ds As DataSet
            Dim dr As DataRow
            Dim row As Integer
            Dim totRows As Integer
            Dim strSQL As String = ""
            Dim strSQLCount As String = ""
            Dim Parent As DevComponents.Tree.Node = TreeGXSearch.Nodes(0)
            Dim rowCount As Integer = 0
            Dim strFileName As String = ""
            ' An empty string means no field has a value, and the check below then stops the
            ' search after the old results have been cleared and the viewer closed.
            Dim qData As String = PrepareSearchData()

            blnIndexingTree = True
            Parent.Nodes.Clear()
            GdViewerIndexing.CloseDocument()
            scIndexing2.Panel1Collapsed = False
            If qData.Length = 0 Then
                popupNotification("No search conditions are defined, please add some search criteria.")
                Exit Sub
            End If
            Cursor = Cursors.WaitCursor

            ' The type is compared in lower case, so "SQL" and the "DITC" set by rbIndexDITC both
            ' match. The sql and access branches query the Documents table, while ditc uses
            ' IndexProps.indexTableName. Each branch pairs a count of all matches with a TOP query
            ' capped by numSearchSize.
            If IndexProps.IndexDBType.ToLower = "sql" Then
                cnString = "Server=" & IndexProps.indexSQLServer & ";Database=" & IndexProps.indexSQLDBName & ";User ID=" & IndexProps.indexSQLLoginName & ";Password=" & IndexProps.indexSQLPassword & ";"
                strSQL = "Select  * from Documents  WHERE " & qData & " ORDER BY TITLE OFFSET 0 ROWS FETCH NEXT " & Me.numSearchSize.Value.ToString & " rows only;"
                strSQL = "Select TOP " & Me.numSearchSize.Value.ToString & " * From Documents  Where " & qData & " Order By TITLE;"
                strSQLCount = "Select Count(*) FROM Documents WHERE  " & qData & ";"
            ElseIf IndexProps.IndexDBType.ToLower = "ditc" Then
                cnString = "Data Source=" & IndexProps.indexSQLServer & "; Initial Catalog=" & IndexProps.indexSQLDBName & "; User id=" & IndexProps.indexSQLLoginName & "; Password=" & IndexProps.indexSQLPassword & ";"
                strSQL = "Select TOP " & Me.numSearchSize.Value.ToString & " * From " & IndexProps.indexTableName & "  Where " & qData & " Order By TITLE;"
                strSQLCount = "Select Count(*) FROM " & IndexProps.indexTableName & " WHERE  " & qData & ";"
            ElseIf IndexProps.IndexDBType.ToLower = "access" Then
                cnString = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & IndexProps.IndexDBName & "; User Id=; Password="
                strSQL = "Select TOP " & Me.numSearchSize.Value.ToString & "  * from Documents  WHERE " & qData & " ORDER BY TITLE ;"
                strSQLCount = "Select Count(*) FROM Documents WHERE  " & qData & ";"
            End If

            ' The count runs first so the header can show every match even when the TOP query
            ' returns fewer rows. An empty DataSet ends the search with only the cursor reset.
            ds = ModDB.getDataSet(strSQLCount, cnString, IndexProps.IndexDBType)
            If ds.Tables.Count <= 0 Then
                Cursor = Cursors.Default
                Exit Sub
            End If
            rowCount = ds.Tables(0).Rows(0).Item(0)
            ds.Clear()

            ds = ModDB.getDataSet(strSQL, cnString, IndexProps.IndexDBType)
            If ds.Tables.Count <= 0 Then
                Cursor = Cursors.Default
                Exit Sub
            End If
            totRows = ds.Tables(0).Rows.Count

            ' For example, a cap of 50 with 120 matches shows "50 Results Of 120".
            Parent.Text = totRows.ToString & " Results Of " & rowCount.ToString

            Dim rowperPage As Integer = totRows
            Dim aryIndexFields() = GetSearchFields.Split("|")
            Dim itemValue As String = ""
            Dim itemId As Integer

            For row = 0 To totRows - 1
                dr = ds.Tables(0).Rows(row)
                strFileName = dr.Item("FilePath")
                itemId = dr.Item("ID")

                ' A stored FilePath is joined to DocBasePath with a backslash. With no base path
                ' it is used as it is.
                If IndexProps.DocBasePath <> "" Then
                    strFileName = IndexProps.DocBasePath & "\" & strFileName
                End If
                AddFile2DocTree(strFileName, False, Me.TreeGXSearch)

                Try
                    ' Node position is assumed to match row position. The count check keeps the
                    ' index inside the child list, so a row without a node gets no key.
                    If TreeGXSearch.Nodes(0).Nodes.Count > row Then
                        ' The key is the row ID followed by each search field's value, each ended
                        ' by |. For ID 7 with Title "Deed" and a NULL Author, the key is
                        ' "7|Deed||". A NULL becomes an empty piece so positions stay aligned.
                        TreeGXSearch.Nodes(0).Nodes(row).DataKeyString = itemId.ToString & "|"
                        For Each ControlField As String In aryIndexFields
                            If Not IsDBNull(dr.Item(ControlField)) Then
                                itemValue = dr.Item(ControlField)
                            Else
                                itemValue = ""
                            End If
                            TreeGXSearch.Nodes(0).Nodes(row).DataKeyString &= itemValue & "|"
                        Next
                    End If
                Catch ex As Exception
                    ' An error on one row is shown, and the loop moves on to the next row.
                    MsgBox(ex.Message)
                End Try

            Next
            TreeGXSearch.Nodes(0).Expand()

            TreeGXSearch.Refresh()
            Cursor = Cursors.Default
            ' After a completed For loop the counter equals totRows. With no rows the body never
            ' runs and it stays 0, so this test means nothing was found. Otherwise the results tab
            ' is shown.
            If row = 0 Then
                popupNotification("No files found For your search query.")
            Else
                Me.TabControlNavigation.SelectedTab = Me.TabItemSearchResults

            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            Cursor = Cursors.Default
        End Try

    End Sub

    ''' <summary>
    ''' Loads the index profile settings only when the fields needed by the profile's database type
    ''' are filled in, then builds the UI with LoadUI either way.
    ''' </summary>
    Private Sub LoadSearchUI()
        Try
            Cursor = Cursors.WaitCursor

            If DefaultiniFile <> "" Then
                ' sql, cabinet and odbc need a profile name, server, database and login. Other
                ' types use a database file when one is named, and a profile name alone still
                ' loads settings. Without a profile name, nothing is loaded.
                If LCase(IndexProps.IndexDBType) = "sql" Or LCase(IndexProps.IndexDBType) = "cabinet" Or LCase(IndexProps.IndexDBType) = "odbc" Then
                    If IndexProps.IndexProfileName <> "" And IndexProps.indexSQLServer <> "" And IndexProps.indexSQLDBName <> "" And IndexProps.indexSQLLoginName <> "" Then
                        LoadIndexSettings()
                    End If
                ElseIf IndexProps.IndexProfileName <> "" And IndexProps.IndexDBName <> "" Then
                    indexDBName = IndexProps.IndexDBName
                    ' A bare file name is placed in the application folder, so "index.mdb" becomes
                    ' App_Path() & "\index.mdb". A name containing a backslash is kept as given.
                    If InStr(indexDBName, "\") <= 0 Then indexDBName = App_Path() & "\" & indexDBName
                    LoadIndexSettings()
                ElseIf IndexProps.IndexProfileName <> "" Then
                    LoadIndexSettings()
                End If
            Else
                WriteLog("No index profile selected " & DefaultiniFile, 1)
            End If

            LoadUI()

        Catch ex As Exception
            Cursor = Cursors.Default
            WriteLog("Load Search UI: " & ex.ToString, 1)
            popupWarning(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only when the button becomes checked. It shows the server group in place of the Access
    ''' group, along with the table-name field.
    ''' </summary>
    Private Sub rbIndexDITC_CheckedChanged(sender As Object, e As EventArgs) Handles rbIndexDITC.CheckedChanged
        If Me.rbIndexDITC.Checked Then
            IndexProps.IndexDBType = "DITC"
            Me.gboxTargetAccess.Visible = False
            Me.gboxTargetSQL.Visible = True
            Me.gboxTargetSQL.Text = "DocsInTheCloudServer"
            Me.lblTargetSQLDBName.Text = "Database"
            Me.lblTableName.Visible = True
            Me.txtTargetTableName.Visible = True
            Me.gboxTargetSQL.Top = Me.gboxTargetAccess.Top

        End If
    End Sub

    ''' <summary>
    ''' Opens frmIndexSettings in NEW mode for the profile named after DefaultiniFile without its
    ''' extension. With no default file, nothing opens. The dialog reports a new profile through
    ''' tempIndexNameReturn, which is cleared first so a stale name is never added.
    ''' </summary>
    Private Sub btnProfileAdd_Click(sender As Object, e As EventArgs) Handles btnProfileAdd.Click
        tempIndexMode = "NEW"
        tempIndexNameReturn = ""
        tempIndexName = ""
        Dim tempProfileName As String = System.IO.Path.GetFileNameWithoutExtension(DefaultiniFile)
        If tempProfileName <> "" Then
            tempIndexName = tempProfileName
            Dim IRstgGuiFR As New frmIndexSettings(tempProfileName, GDcurrentPDF)

            IRstgGuiFR.ShowDialog()
            If tempIndexNameReturn <> "" Then
                Me.combIndexProfile.Items.Add(tempIndexNameReturn)
                Me.combIndexProfile.Refresh()
                Me.combIndexProfile.SelectedIndex = combIndexProfile.Items.Count - 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the WHERE clause from the direct TextBox and ComboBox children of PanelIndexFile.
    ''' Each control's Tag is the column name, and one contains-match per non-empty control is
    ''' joined with AND, in Controls order.
    ''' </summary>
    Private Function PrepareSearchData() As String
        Try
            Dim SearchString As String = ""
            Dim dbField As String = ""
            Dim dbValue As String = ""

            For Each oControl As Control In PanelIndexFile.Controls
                If TypeOf oControl Is TextBox Or TypeOf oControl Is ComboBox Then
                    dbValue = oControl.Text
                    ' Backslashes are removed and spaces trimmed before single quotes are doubled.
                    ' For Title "O'Neil" and a blank Author, the result is "Title LIKE '%O''Neil%'
                    ' ".
                    dbValue = Trim(Replace(dbValue, "\", ""))
                    dbValue = Replace(dbValue, "'", "''")
                    If dbValue <> "" Then
                        If SearchString.Length = 0 Then
                            SearchString = SearchString & oControl.Tag & " LIKE '%" & dbValue & "%' "
                        Else
                            SearchString = SearchString & " AND " & oControl.Tag & " LIKE '%" & dbValue & "%' "
                        End If
                    End If

                End If
            Next

            PrepareSearchData = SearchString
        Catch ex As Exception
            popupWarning(ex.Message)
            ' On error, an empty clause is returned, which the search handler treats as no
            ' criteria.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Indexes the current document after the Title and ValidData checks. It follows one of three
    ''' paths chosen by IRSession (database, QC or file output), and each path saves ThumbPages2 to
    ''' PDF under idxNameUnique.
    ''' </summary>
    Private Sub btnIndexDoc2_Click(sender As Object, e As EventArgs) Handles btnIndexDoc2.Click
        Try
            Dim ctr As Control
            Dim dbFields(10) As String
            Dim dbValues(10) As String
            Dim idxCounterInt As Integer
            Dim idxNameUnique As String = ""
            Dim idxIsPartOfDoc As String = "1"

            ' A new GUID on each click, passed to both PrepareIndexData and IndexToDB.
            Dim CaptureId As String = System.Guid.NewGuid().ToString

            ' Only the first TextBox tagged "Title" matters: a value ends the scan and an empty
            ' one stops indexing. A panel without such a box passes this step.
            For Each ctr In PanelIndexFile.Controls
                If TypeOf ctr Is TextBox Then
                    If ctr.Tag = "Title" Then
                        If ctr.Text <> "" Then
                            Exit For
                        Else
                            popupWarning("Please enter a value in the Title Field")
                            Exit Sub
                        End If
                    End If
                End If
            Next

            If Not ValidData() Then
                btnIndexDoc.Enabled = True
                Exit Sub
            End If

            If IRSession.DBIndexing Then

                ' The PDF is saved and the next file loaded only when PrepareIndexData succeeds
                ' and IndexToDB returns True, so a failed write leaves the current document in
                ' place.
                If PrepareIndexData(dbFields, dbValues, idxCounterInt, idxNameUnique, idxIsPartOfDoc, CaptureId) Then

                    If IndexToDB(dbFields, dbValues, idxCounterInt, idxNameUnique, CaptureId) Then
                        gdSaveToPDF(idxNameUnique, GDcurrentPDF, Me.ThumbPages2, False, 0)
                        popupNotification(" Indexed as " & idxNameUnique)
                        LoadNextFile(1)
                    Else
                        popupWarning(" Indexing error ")
                    End If
                Else
                    popupWarning("Please enter all required fields")
                End If

            ElseIf IRSession.QCIndexing Then
                ' Here the result of PrepareIndexData is ignored, and the values go to XML/CSV
                ' through MiningProps.
                PrepareIndexData(dbFields, dbValues, idxCounterInt, idxNameUnique, idxIsPartOfDoc, CaptureId)
                SaveXMLCSV(MiningProps, idxNameUnique, dbFields, dbValues)
                gdSaveToPDF(idxNameUnique, GDcurrentPDF, Me.ThumbPages2, False, 0)
                GDcurrentPDF.CloseDocument()
                GdViewerIndexing.CloseDocument()
                If MiningProps.MoveToBackup = True Then
                    ' The tree child index is SplitNumber - 1, so split 1 maps to the first node
                    ' under the root. That node's Tag is the file that gets moved.
                    MoveToBackup(Me.TreeGXIndexing.Nodes(0).Nodes(CurrentDoc.SplitNumber - 1).Tag, MiningProps.BackupFolder)
                    popupNotification(" Saved and backed created for " & idxNameUnique)
                Else
                    popupNotification(" Saved as " & idxNameUnique)
                End If

                ' The QA node selected in TreeGXQA is marked Completed, then the QA tree is
                ' refilled and its returned count is shown large on mtQA.
                ModDB.dbUpdateDocumentStatus(Me.TreeGXQA.SelectedNode.Tag, "Completed", "", 1)

                Dim resQa As Integer = ModDB.DBFillTreeWithQA(TreeGXQA)
                Me.mtQA.Text = "<br/><b><font size=""+8""> " & resQa.ToString & "</font><br/></b>"

                ' The fields are cleared and reset to white for the next QA document. This path
                ' does not call LoadNextFile.
                For Each ctr In PanelIndexFile.Controls
                    If TypeOf ctr Is TextBox Or TypeOf ctr Is ComboBox Then
                        ctr.Text = ""
                        ctr.BackColor = Color.White
                    End If
                Next
            Else
                PrepareIndexData(dbFields, dbValues, idxCounterInt, idxNameUnique, idxIsPartOfDoc, CaptureId)
                SaveXMLCSV(MiningProps, idxNameUnique, dbFields, dbValues)
                gdSaveToPDF(idxNameUnique, GDcurrentPDF, Me.ThumbPages2, False, 0)
                GDcurrentPDF.CloseDocument()
                GdViewerIndexing.CloseDocument()
                If MiningProps.MoveToBackup = True Then
                    MoveToBackup(Me.TreeGXIndexing.Nodes(0).Nodes(CurrentDoc.SplitNumber - 1).Tag, MiningProps.BackupFolder)
                    popupNotification(" Saved and backed created for " & idxNameUnique)
                Else
                    popupNotification(" Saved as " & idxNameUnique)

                End If

                ' myDocs is indexed by SplitNumber itself, while the tree above uses SplitNumber -
                ' 1.
                myDocs(CurrentDoc.SplitNumber).DestinationPath = idxNameUnique
                LoadNextFile(1)
            End If

        Catch ex As Exception
            WriteLog("Index Document: " & ex.ToString, 1)
            popupWarning("Indexing error: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Each step scales by 1.25, so in then out returns to the start: 1.0 becomes 1.25, and a
    ''' second step in gives 1.5625.
    ''' </summary>
    Private Sub btnZoomIndexIn_Click(sender As Object, e As EventArgs) Handles btnZoomIndexIn.Click
        TreeGXIndexing.Zoom *= 1.25
    End Sub

    Private Sub btnZoomIndexOut_Click(sender As Object, e As EventArgs) Handles btnZoomIndexOut.Click
        TreeGXIndexing.Zoom /= 1.25
    End Sub

    ''' <summary>
    ''' Fills treeGXResults with the document whose ID is intDocID, using the same count-then-TOP
    ''' pattern as the search handler with an ID match in place of panel criteria.
    ''' </summary>
    Private Sub DBFillResultsForDocID(intDocID As Integer)
        Try
            Dim cnString As String
            Dim ds As DataSet
            Dim dr As DataRow
            Dim row As Integer
            Dim totRows As Integer
            Dim strSQL As String
            Dim strSQLCount As String
            Dim Parent As DevComponents.Tree.Node = Me.treeGXResults.Nodes(0)
            Cursor = Cursors.WaitCursor
            Dim strFileName As String
            Dim qData As String = "ID =" & intDocID.ToString
            Dim rowCount As Integer = 0

            blnIndexingTree = True
            Parent.Nodes.Clear()
            If qData.Length = 0 Then
                popupNotification("No search conditions are defined, please add some search criteria.")
                Exit Sub
            End If
            ' Here the sql branch reads IndexProps.indexTableName, not Documents. SharePoint and
            ' unknown types show a message and stop before any query.
            If IndexProps.IndexDBType.ToLower = "sql" Then
                cnString = "Server=" & IndexProps.indexSQLServer & ";Database=" & IndexProps.indexSQLDBName & ";User ID=" & IndexProps.indexSQLLoginName & ";Password=" & IndexProps.indexSQLPassword & ";"
                strSQL = "Select TOP " & Me.numSearchSize.Value.ToString & " * From " & IndexProps.indexTableName & "  Where " & qData & " Order By TITLE;"
                strSQLCount = "Select Count(*) FROM " & IndexProps.indexTableName & " WHERE  " & qData & ";"
            ElseIf IndexProps.IndexDBType.ToLower = "ditc" Then
                cnString = "Data Source=" & IndexProps.indexSQLServer & "; Initial Catalog=" & IndexProps.indexSQLDBName & "; User id=" & IndexProps.indexSQLLoginName & "; Password=" & IndexProps.indexSQLPassword & ";"
                strSQL = "Select TOP " & Me.numSearchSize.Value.ToString & " * From " & IndexProps.indexTableName & "  Where " & qData & " Order By TITLE;"
                strSQLCount = "Select Count(*) FROM " & IndexProps.indexTableName & " WHERE  " & qData & ";"
            ElseIf IndexProps.IndexDBType.ToLower = "access" Then
                cnString = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & IndexProps.IndexDBName & "; User Id=; Password="
                strSQL = "Select TOP " & Me.numSearchSize.Value.ToString & "  * from Documents  WHERE " & qData & " ORDER BY TITLE ;"
                strSQLCount = "Select Count(*) FROM Documents WHERE  " & qData & ";"
            ElseIf IndexProps.IndexDBType.ToLower = "sharepoint" Then
                Cursor = Cursors.Default
                MsgBox("Sharepoint not implemeneted yet")
                Exit Sub
            Else
                Cursor = Cursors.Default
                MsgBox("unknown index DBTYPE: " & IndexProps.IndexDBType)
                Exit Sub
            End If
            ds = ModDB.getDataSet(strSQLCount, cnString, IndexProps.IndexDBType)
            If ds.Tables.Count <= 0 Then
                Cursor = Cursors.Default
                Exit Sub
            End If
            rowCount = ds.Tables(0).Rows(0).Item(0)
            ds.Clear()

            ds = ModDB.getDataSet(strSQL, cnString, IndexProps.IndexDBType)
            If ds.Tables.Count <= 0 Then
                Cursor = Cursors.Default
                Exit Sub
            End If
            totRows = ds.Tables(0).Rows.Count

            Parent.Text = totRows.ToString & " Results Of " & rowCount.ToString

            Dim rowperPage As Integer = totRows
            Dim aryIndexFields() = GetSearchFields.Split("|")
            Dim itemValue As String = ""
            Dim titleVal As String = ""
            Dim docTreeNode As DevComponents.Tree.Node

            For row = 0 To totRows - 1
                dr = ds.Tables(0).Rows(row)
                strFileName = dr.Item("FilePath")
                titleVal = ""
                If IndexProps.DocBasePath <> "" Then
                    strFileName = IndexProps.DocBasePath & "\" & strFileName
                End If
                AddFile2DocTree(strFileName, False, Me.treeGXResults)
                ' The key holds only field values, with no leading ID. With no per-row guard, a
                ' failure on any row ends the fill through the outer catch.
                Me.treeGXResults.Nodes(0).Nodes(row).DataKeyString = ""
                Me.treeGXResults.Nodes(0).Nodes(row).Text = ""
                For Each ControlField As String In aryIndexFields
                    If Not IsDBNull(dr.Item(ControlField)) Then
                        itemValue = dr.Item(ControlField)
                        ' The title match ignores case. A NULL title leaves titleVal empty.
                        If ControlField.ToLower = "title" Then titleVal = itemValue
                    Else
                        itemValue = ""
                    End If
                    Me.treeGXResults.Nodes(0).Nodes(row).DataKeyString = Me.treeGXResults.Nodes(0).Nodes(row).DataKeyString & itemValue & "|"

                Next
                ' Without a title, the node text comes from GetDataKey at position 0 with the |
                ' separator. That is the piece holding the first search field's value.
                If titleVal <> "" Then
                    Me.treeGXResults.Nodes(0).Nodes(row).Text = titleVal
                Else
                    titleVal = GetDataKey(Me.treeGXResults.Nodes(0).Nodes(row).DataKeyString, 0, "|")
                    Me.treeGXResults.Nodes(0).Nodes(row).Text = titleVal
                End If

                docTreeNode = New DevComponents.Tree.Node
                docTreeNode.Text = titleVal
                docTreeNode.Tag = strFileName
                docTreeNode.DataKeyString = itemValue

                If IsNothing(Me.AdvTreeNavigation.SelectedNode) Then
                End If

            Next
            Parent.Expand()
            Me.treeGXResults.Nodes(0).Expand()

            Me.treeGXResults.Refresh()
            Cursor = Cursors.Default
            If row = 0 Then
                popupNotification("No files found For your search query.")
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            Cursor = Cursors.Default
        End Try

    End Sub

End Class
