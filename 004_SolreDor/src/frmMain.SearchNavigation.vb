' Handles document selection and index-profile loading for the main form's search and indexing
' views. Clicks in the search, results and navigation trees produce either a file path or an HTTP
' location. The document is shown in the GdPicture indexing viewer, and node values are copied
' into the text boxes and combo boxes of PanelIndexFile. Choosing a profile in either combo box
' loads its connection and index definition into the shared IndexProps, fills cmbNavigationFields
' and strTextFields, and relabels the navigation tree's columns. Later navigation clicks depend on
' the strTextFields and IndexProps values set there. The ribbon tab handlers switch the panels
' between indexing mode and search mode.
Imports System.IO
Imports DevComponents.AdvTree
Imports GdPicture14

Partial Public Class frmMain
    Inherits Form


    ''' <summary>
    ''' Handles clicks from both the search and results trees, reading the selection from the tree
    ''' that raised the click. The node's Tag is the file path. Its DataKeyString is pipe-delimited: field 0
    ''' goes to lblSearchTitle.Tag and fields 1 onward go to the index controls. Any exception
    ''' resets the cursor and is shown.
    ''' </summary>
    Private Sub TreeGXResults_NodeClick(ByVal sender As Object, e As DevComponents.Tree.TreeGXNodeMouseEventArgs) Handles TreeGXSearch.NodeClick, treeGXResults.NodeClick
        Dim intPages As Integer
        ' wasClicked is never changed from True, so the index-field copy near the end runs on
        ' every pass that gets that far, whatever IRSession.Searching holds.
        Dim wasClicked As Boolean = True
        Try
            Dim strFile, strDatakey As String
            Dim intField As Integer = 0

            ' sender is typed Object, so SelectedNode is resolved by late binding at run time;
            ' this lets one handler serve both TreeGX controls.
            strFile = sender.SelectedNode.Tag
            strDatakey = sender.SelectedNode.DataKeyString

            If IRSession.Authorized = False Then
                popupWarning("This license is not activated, Document viewing is disabled.")
                Exit Sub
            End If

            If IndexProps.DocBasePath <> "" Then
            End If
            System.Threading.Thread.Sleep(100)
            ' A Tag that is not an existing path is treated as a name inside a fixed results
            ' folder. For example, a Tag of "a.tif" becomes that folder followed by "a.tif".
            If Not File.Exists(strFile) Then
                strFile = "c:\program Files (x86)\EldaDor8\Results\" & strFile
            End If

            ' The title and its Tag are set before the existence check, so they change even when
            ' the file is then reported as missing.
            lblSearchTitle.Text = Path.GetFileName(strFile)
            lblSearchTitle.Tag = GetDataKey(sender.selectednode.datakeystring, 0, "|")
            If File.Exists(strFile) Then
                Me.Cursor = Cursors.AppStarting
                ' The original file is shown first. For the convertible types below it is replaced
                ' by the converted PDF.
                GdViewerIndexing.DisplayFromFile(strFile)
                lblIndexingPage.Text = "Page" + vbCrLf + "1 of " + GdViewerIndexing.PageCount.ToString
                Application.DoEvents()
                CurrentDoc.FileName = strFile
                CurrentDoc.DocTitle = Path.GetFileNameWithoutExtension(strFile)
                ' The temporary PDF name comes from Temp_Path and the source's base name. For
                ' example, "C:\docs\report.docx" maps to Temp_Path() & "report.pdf", so two
                ' sources with the same base name share one temporary PDF.
                Dim strPDFFile As String = Temp_Path() & Path.GetFileNameWithoutExtension(strFile) & ".pdf"
                ' ToUpper makes the extension match case-insensitive, so ".Docx" matches. Any
                ' other extension, such as ".pdf", falls through and the file already displayed
                ' stays.
                Select Case Path.GetExtension(strFile).ToUpper
                    Case ".DOC", ".RTF", ".DOCX"
                        Me.Cursor = Cursors.WaitCursor
                        IRServices.ConvertRTFDocxtoPDF(strFile, strPDFFile)
                        strFile = strPDFFile
                    Case ".HTML", ".HTM"
                        Me.Cursor = Cursors.WaitCursor
                        IRServices.ConvertHTMLtoPDF(strFile, strPDFFile)
                        strFile = strPDFFile
                    Case ".TIFF", ".TIF", ".JPEG", ".JPG", ".PNG"
                        Me.Cursor = Cursors.WaitCursor
                        IRServices.ConvertImageToPDF(strFile, strPDFFile, IRSession.RenderDPI, intPages)
                        strFile = strPDFFile
                End Select
                ' strFile equals strPDFFile once a conversion branch has run, so only converted
                ' files are displayed a second time and have their page label refreshed.
                If strFile = strPDFFile Then
                    GdViewerIndexing.DisplayFromFile(strFile)
                    lblIndexingPage.Text = "Page" + vbCrLf + "1 of " + GdViewerIndexing.PageCount.ToString
                End If

                ' The page count is taken from the file displayed above. Display starts on page 1,
                ' so Previous is disabled.
                btnIndexPrevPage.Enabled = False
                If GdViewerIndexing.PageCount > 1 Then
                    btnIndexNextPage.Enabled = True
                Else
                    btnIndexNextPage.Enabled = False
                End If
                blnIndexingTree = True
                Me.Cursor = Cursors.Default
            Else
                popupWarning("File Not found " & strFile)
            End If
            ' Runs even when the file was not found. Each TextBox or ComboBox in
            ' PanelIndexFile.Controls, in collection order, takes the next DataKeyString field
            ' starting at 1. For example, "X|Smith|2020" puts "Smith" in the first such control
            ' and "2020" in the second.
            If IRSession.Searching Or wasClicked = True Then
                For Each ctl As Control In PanelIndexFile.Controls
                    If TypeOf ctl Is TextBox Or TypeOf ctl Is ComboBox Then
                        ctl.Text = GetDataKey(strDatakey, intField + 1, "|")
                        intField = intField + 1
                    End If
                Next
                DisplayIndexFields(False)
            End If

            ' The indexing tab is selected whether or not a file was displayed.
            tabMain.SelectedTab = TabItemIndexingUI
        Catch ex As Exception
            ' Resets the cursor, which may have been left as AppStarting or WaitCursor when the
            ' exception was raised.
            Me.Cursor = Cursors.Default
            popupWarning(ex.Message)
        End Try
    End Sub
    Private Sub btnResultsZoomIn2_Click(sender As Object, e As EventArgs) Handles btnZoomSearchIn2.Click
        ' Multiplying by 1.25 and dividing by 1.25 in the zoom-out handler are inverses, so one
        ' click in then one click out returns the zoom to its old value, for example 1.0 to 1.25
        ' and back to 1.0.
        TreeGXSearch.Zoom = TreeGXSearch.Zoom * 1.25
    End Sub

    Private Sub btnResultsZoomOut2_Click(sender As Object, e As EventArgs) Handles btnZoomSearchOut2.Click
        TreeGXSearch.Zoom = TreeGXSearch.Zoom / 1.25
    End Sub

    ''' <summary>
    ''' Switching the search profile reloads the connection and the index definition, rebuilds the
    ''' navigation columns and tree, and loads the search filters for the new profile.
    ''' </summary>
    Private Sub CMBSearchDB2_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbSearchDB2.SelectedIndexChanged
        Try
            tsDocument.Text = "Search Profile: " & cmbSearchDB2.SelectedItem.ToString
            tsDocument.Visible = True
            IndexProps.IndexProfileName = cmbSearchDB2.SelectedItem

            'Start by setting indxdbconnString
            LoadIndexProfileConnection(cmbSearchDB2.SelectedItem.ToString, IndexProps)
            'Need to see if the indexdb exists
            If Not LoadIndexSettings() Then
                ' The status strip and IndexProfileName already show the new profile when this
                ' early exit skips the rest of the UI refresh.
                popupNotification(" The database returned no index definition on: " & IndexProps.IndexProfileName)
                Exit Sub
            End If
            NodeNavigation.Text = IndexProps.IndexProfileName

            loadIndexDropDownFields(cmbNavigationFields)
            strTextFields = loadIndexTextFields()

            'Fill tree control columns
            Dim astrTextFields As String()
            ' Splitting an empty strTextFields still yields one empty element. Length is then 1,
            ' so column 1 is shown with a blank header.
            astrTextFields = strTextFields.Split("|")

            ' Columns 1 to 3 take the first three text fields in order. Each is hidden when there
            ' is no matching field, and column 0 is left untouched. The Columns.Count guards avoid
            ' indexing columns the tree does not have.
            If AdvTreeNavigation.Columns.Count > 1 Then
                If astrTextFields.Length > 0 Then
                    AdvTreeNavigation.Columns(1).Text = astrTextFields(0)
                    AdvTreeNavigation.Columns(1).Visible = True
                Else
                    AdvTreeNavigation.Columns(1).Visible = False
                End If
            End If
            If AdvTreeNavigation.Columns.Count > 2 Then
                If astrTextFields.Length > 1 Then
                    AdvTreeNavigation.Columns(2).Text = astrTextFields(1)
                    AdvTreeNavigation.Columns(2).Visible = True
                Else
                    AdvTreeNavigation.Columns(2).Visible = False
                End If
            End If
            If AdvTreeNavigation.Columns.Count > 3 Then
                If astrTextFields.Length > 2 Then
                    AdvTreeNavigation.Columns(3).Text = astrTextFields(2)
                    AdvTreeNavigation.Columns(3).Visible = True
                Else
                    AdvTreeNavigation.Columns(3).Visible = False
                End If
            End If

            Dim oColHeader As New DevComponents.AdvTree.ColumnHeader("Navigation")

            For Each field In astrTextFields
                oColHeader = New DevComponents.AdvTree.ColumnHeader(field)
                oColHeader.Text = field
            Next

            ' Joins every navigation field name with a trailing pipe. For example, items "Name"
            ' and "Year" give "Name|Year|", which is stored on the root navigation node.
            Dim dbKey As String = ""
            For intitem = 1 To cmbNavigationFields.Items.Count
                dbKey = dbKey & (cmbNavigationFields.Items(intitem - 1) & "|")
            Next

            AdvTreeNavigation.Nodes(0).DataKeyString = dbKey

            LoadUI()
            ' The tree is filled only when a navigation field is selected. A False result from the
            ' fill is reported as a missing indexing database and stops before the search filters
            ' are loaded.
            If cmbNavigationFields.SelectedIndex >= 0 Then
                If Not dbFillTreewithNavField(AdvTreeNavigation, dbKey) Then
                    popupNotification("  Warning, Indexing database does not exist")
                    Exit Sub
                End If
                TabControlNavigation.SelectedTab = TabItemNavigation
            End If

            Me.LoadSearchFilters(IndexProps.IndexProfileName)
            scIndexing2.Panel1Collapsed = True
            ' The field chooser is hidden when there is at most one navigation field, since there
            ' is nothing to choose between.
            If cmbNavigationFields.Items.Count <= 1 Then
                cmbNavigationFields.Visible = False
            Else
                cmbNavigationFields.Visible = True
            End If
        Catch EX As Exception
            popupWarning(EX.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Exceptions are discarded here; LoadSelectedIndexProfile reports its own errors through its
    ''' own catch block.
    ''' </summary>
    Private Sub CMBIndexDatabases_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbIndexDatabases.SelectedIndexChanged
        Try
            LoadSelectedIndexProfile(cmbIndexDatabases.Text)
        Catch EX As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Repeats the profile-loading steps of the search-profile handler for the indexing combo box.
    ''' It also sets lblIndexDBName. It does not fill the navigation tree or load search filters,
    ''' and it hides the filter group. An empty profile name is rejected before IndexProps is
    ''' changed.
    ''' </summary>
    Private Sub LoadSelectedIndexProfile(ByVal InIndexProfile As String)
        Try
            If InIndexProfile = "" Then
                popupNotification("No database specified to load")
                Exit Sub
            End If

            tsDocument.Text = "Search Profile: " & InIndexProfile
            tsDocument.Visible = True
            IndexProps.IndexProfileName = InIndexProfile

            'Start by setting indxdbconnString
            LoadIndexProfileConnection(IndexProps.IndexProfileName, IndexProps)
            'Need to see if the indexdb exists
            If Not LoadIndexSettings() Then
                popupNotification(" The database returned no index definition on: " & IndexProps.IndexProfileName)
                Exit Sub
            End If

            NodeNavigation.Text = IndexProps.IndexProfileName

            lblIndexDBName.Text = "Indexing:" + vbCrLf + IndexProps.IndexProfileName

            'Fill the first tab with the index fields
            loadIndexDropDownFields(cmbNavigationFields)
            strTextFields = loadIndexTextFields()

            'Fill tree control columns
            Dim astrTextFields As String()
            astrTextFields = strTextFields.Split("|")

            If AdvTreeNavigation.Columns.Count > 1 Then
                If astrTextFields.Length > 0 Then
                    AdvTreeNavigation.Columns(1).Text = astrTextFields(0)
                    AdvTreeNavigation.Columns(1).Visible = True
                Else
                    AdvTreeNavigation.Columns(1).Visible = False
                End If
            End If
            If AdvTreeNavigation.Columns.Count > 2 Then
                If astrTextFields.Length > 1 Then
                    AdvTreeNavigation.Columns(2).Text = astrTextFields(1)
                    AdvTreeNavigation.Columns(2).Visible = True
                Else
                    AdvTreeNavigation.Columns(2).Visible = False
                End If
            End If
            If AdvTreeNavigation.Columns.Count > 3 Then
                If astrTextFields.Length > 2 Then
                    AdvTreeNavigation.Columns(3).Text = astrTextFields(2)
                    AdvTreeNavigation.Columns(3).Visible = True
                Else
                    AdvTreeNavigation.Columns(3).Visible = False
                End If
            End If

            Dim oColHeader As New DevComponents.AdvTree.ColumnHeader("Navigation")

            For Each field In astrTextFields
                oColHeader = New DevComponents.AdvTree.ColumnHeader(field)
                oColHeader.Text = field
            Next

            Dim dbKey As String = ""
            For intitem = 1 To cmbNavigationFields.Items.Count
                dbKey = dbKey & (cmbNavigationFields.Items(intitem - 1) & "|")
            Next

            AdvTreeNavigation.Nodes(0).DataKeyString = dbKey

            LoadUI()

            gboxSearchFilters.Visible = False
        Catch EX As Exception
            popupWarning(EX.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Puts the form into indexing mode. The indexing buttons are shown and the search buttons
    ''' hidden, then the current split document is displayed.
    ''' </summary>
    Private Sub RibbonTabIndex_Click(sender As Object, e As EventArgs) Handles RibbonTabIndex.Click
        TabControlLeft.SelectedTab = TabItemDocuments

        tabMain.SelectedTab = TabItemIndexingUI
        chkPreserveProperties.Visible = True

        LoadIndexSettings()
        LoadUI()
        gboxSearchFilters.Visible = False
        scMain.Panel1Collapsed = False

        scIndexing2.Panel1Collapsed = False
        btnIndexDocument2.Visible = True
        btnSearchUpdate.Visible = False
        btnSearchEdit.Visible = False
        btnIndexingSearch1.Visible = False
        RibbonBarIndex.Refresh()

        ' Needs at least one child under the first node of the documents tree, otherwise it stops
        ' after asking for files.
        If TreeGXDocs.Nodes(0).Nodes.Count < 1 Then
            popupNotification("Please load some files to index!")
            Exit Sub
        End If

        ' SplitNumber is 1-based against the root's child list. For example, SplitNumber 1 selects
        ' child 0.
        CurrentDoc.FileName = TreeGXDocs.Nodes(0).Nodes(CurrentDoc.SplitNumber - 1).Tag

        ' Shows the in-memory GDcurrentPDF, not a file reloaded from CurrentDoc.FileName.
        DisplayForIndexing(GDcurrentPDF)
    End Sub
    ''' <summary>
    ''' Shows a GdPicturePDF already in memory and sets the page buttons from its page count. With a
    ''' single page the page label is left unchanged. Exceptions are ignored.
    ''' </summary>
    Private Sub DisplayForIndexing(ByVal inPDF As GdPicturePDF)
        Try
            GdViewerIndexing.DisplayFromGdPicturePDF(inPDF)
            Dim npages As Integer = inPDF.GetPageCount
            btnIndexPrevPage.Enabled = False
            If npages > 1 Then
                btnIndexNextPage.Enabled = True
                lblIndexingPage.Text = "1of" & npages.ToString
            Else
                btnIndexNextPage.Enabled = False
            End If
        Catch EX As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Puts the form into search mode. Update and Edit are shown only when IRSession.DBIndexing is
    ''' True.
    ''' </summary>
    Private Sub RibbonTabSearch_Click(sender As Object, e As EventArgs) Handles RibbonTabSearch.Click
        TabControlLeft.SelectedTab = TabItemSearch

        tabMain.SelectedTab = TabItemIndexingUI
        chkPreserveProperties.Visible = False
        scMain.Panel1Collapsed = False
        gboxSearchFilters.Visible = True

        btnIndexDocument2.Visible = False
        btnSearchUpdate.Visible = IRSession.DBIndexing
        btnSearchEdit.Visible = IRSession.DBIndexing
        btnIndexingSearch1.Visible = True
        RibbonBarIndex.Refresh()

    End Sub
    ''' <summary>
    ''' Clears, enables and whitens every index text box and combo box, so they can be filled in as
    ''' search criteria. ctl is typed Object, so Enabled is set through late binding.
    ''' </summary>
    Private Sub btnNavigationAdvSearch2_Click(sender As Object, e As EventArgs) Handles btnNavigationAdvSearch2.Click
        TabControlNavigation.SelectedTab = TabItemNavigation
        scIndexing2.Panel1Collapsed = False
        btnClearIndex.Enabled = True
        For Each ctl As Object In PanelIndexFile.Controls
            If TypeOf ctl Is TextBox Or TypeOf ctl Is ComboBox Then
                ctl.Text = ""
                ctl.enabled = True
                ctl.BackColor = Color.White
            End If
        Next
        gboxSearchFilters.Visible = True
    End Sub

    ''' <summary>
    ''' Routes a navigation click by the node Tag's prefix, and a node with no Tag is ignored. The
    ''' "root" check comes first and does nothing. A "1" node with an empty value lists documents
    ''' directly, and otherwise expands by the second navigation field. A "2" node lists documents
    ''' using its parent's text and its own. A "doc" node is displayed.
    ''' </summary>
    Private Sub AdvTreeNavigation_NodeClick(sender As Object, e As DevComponents.AdvTree.TreeNodeMouseEventArgs) Handles AdvTreeNavigation.NodeClick
        Try
            Dim selectedNode As Node = AdvTreeNavigation.SelectedNode
            Dim strDBKey As String = AdvTreeNavigation.SelectedNode.DataKeyString
            If IsNothing(selectedNode.Tag) Then
                Exit Sub
            End If
            ' DataKeyString field 0 is the index field name and field 1 is its value.
            Dim strField As String = GetDataKey(selectedNode.DataKeyString, 0, "|")
            Dim strValue As String = GetDataKey(selectedNode.DataKeyString, 1, "|")

            If selectedNode.Tag.tolower.startswith("root") Then

            ElseIf selectedNode.Tag.startswith("1") Then
                If strValue = "" Then
                    dbFillNodeWithDocs(selectedNode, strField, selectedNode.Text, strValue, "", strTextFields)
                Else
                    dbFillTreewithSecondNavField(selectedNode, strField, selectedNode.Text, strValue)
                End If
            ElseIf selectedNode.Tag.startswith("2") Then
                dbFillNodeWithDocs(selectedNode, strField, selectedNode.Parent.Text, strValue, selectedNode.Text, strTextFields)
            ElseIf selectedNode.Tag.tolower.startswith("doc") Then
                If IRSession.Authorized = False Then
                    popupWarning("This license is not activated, Document selection is disabled. ")
                    Exit Sub
                End If

                DisplaySearchFile(selectedNode)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Displays the double-clicked node's document. It then loads results by document ID when field
    ''' 1 of the Tag is numeric, and Int truncates it, so "12.7" becomes 12.
    ''' </summary>
    Private Sub AdvTreeNavigation_NodeDoubleClick(sender As Object, e As DevComponents.AdvTree.TreeNodeMouseEventArgs) Handles AdvTreeNavigation.NodeDoubleClick
        Try


            ' When no navigation field is selected, SelectedIndex is -1 and this throws. The empty
            ' catch below ends the handler without displaying anything.
            Dim strIndexField As String = cmbNavigationFields.Items(cmbNavigationFields.SelectedIndex)

            DisplaySearchFile(AdvTreeNavigation.SelectedNode)
            Dim strvalue As String
            strvalue = GetDataKey(AdvTreeNavigation.SelectedNode.tag, 1, "|")
            If IsNumeric(strvalue) Then
                DBFillResultsForDocID(CInt(Int(strvalue)))
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub DisplaySearchFile(inNode As DevComponents.AdvTree.Node)
        Dim wasClicked As Boolean = True
        Dim strDatakey As String
        Try

            Dim intField As Integer = 0

            Dim strDocID As String = ""

            ' The location and Tag come from the tree's current selection, which is the node the
            ' click handlers pass in.
            strDatakey = AdvTreeNavigation.SelectedNode.DataKeyString
            strDocID = AdvTreeNavigation.SelectedNode.Tag
            Dim blnHttp As Boolean = False
            If IndexProps.IndexDBType = "DITC" Then
                strDatakey = IndexProps.DocBasePath + "/" + strDatakey
                If Not strDatakey.StartsWith("/") Then
                    strDatakey = "/" + strDatakey
                End If
                Dim uriToSearch As Uri = Nothing

                Dim url As String = "http://" & IndexProps.indexSQLServer & strDatakey
                If Not String.IsNullOrWhiteSpace(url) And Uri.TryCreate(url, UriKind.Absolute, uriToSearch) Then
                    Dim status As GdPictureStatus = GdViewerIndexing.DisplayFromHTTP(uriToSearch.ToString, "", "")
                    If status = GdPictureStatus.OK Then
                        GdViewerIndexing.SetZoomWidthViewer()
                        blnHttp = True
                    Else
                        MessageBox.Show("HTTP Error: " & GdViewerIndexing.GetLastTransferError, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                Else
                    MessageBox.Show("You must specify a proper URI", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If

            System.Threading.Thread.Sleep(100)
            Dim inCell As Node = AdvTreeNavigation.SelectedNode
            Dim intPages As Integer = 0
            Me.Cursor = Cursors.Default
            btnIndexPrevPage.Enabled = False
            ' The HTTP branch treats a page count of 0 as 1. Its label shows "1 of ?" instead of a
            ' total.
            If blnHttp Then

                GdViewerIndexing.DisplayFirstPage()
                intPages = GdViewerIndexing.PageCount
                If intPages = 0 Then
                    intPages = 1
                End If
                lblIndexingPage.Text = "Page" + vbCrLf + "1 of ?"
                If intPages > 1 Then
                    btnIndexNextPage.Enabled = True
                Else
                    btnIndexNextPage.Enabled = True

                End If
            ElseIf File.Exists(strDatakey) Then
                Me.Cursor = Cursors.AppStarting
                GdViewerIndexing.DisplayFromFile(strDatakey)
                GdViewerIndexing.SetZoomWidthViewer()
                Me.Cursor = Cursors.Default
                lblIndexingPage.Text = "Page" + vbCrLf + "1 of " + GdViewerIndexing.PageCount.ToString
                If GdViewerIndexing.PageCount > 1 Then
                    btnIndexNextPage.Enabled = True
                Else
                    btnIndexNextPage.Enabled = False
                End If
            Else
                popupNotification("The file " & Path.GetFileName(strDatakey) & " was not found!")
                GdViewerIndexing.Clear()
                btnIndexNextPage.Enabled = False
                btnIndexPrevPage.Enabled = False
            End If


            ' A TextBox or ComboBox gets the node cell at the 1-based position of the
            ' strTextFields entry that matches its Tag, ignoring case. Cell 0 holds the node text.
            ' For example, with "Name|Year", a control tagged "year" gets Cells(2).
            If IRSession.Searching Or wasClicked = True Then
                lblSearchTitle.Tag = GetDataKey(inCell.Tag, 1, "|")
                lblSearchTitle.Text = "Document: " & inCell.Text
                For Each ctl As Control In PanelIndexFile.Controls
                    intField = 1
                    If TypeOf ctl Is TextBox Or TypeOf ctl Is ComboBox Then
                        For Each field In strTextFields.Split("|")
                            If ctl.Tag.tolower = field.tolower Then
                                ctl.Text = inCell.Cells(intField).Text
                                Exit For
                            End If
                            intField = intField + 1
                        Next
                    End If
                Next
                DisplayIndexFields(False)

            End If

            ' The Update button is hidden and disabled after each navigation display.
            tabMain.SelectedTab = TabItemIndexingUI
            btnSearchUpdate.Visible = False
            btnSearchUpdate.Enabled = False
        Catch ex As Exception
            popupWarning(ex.Message)
        End Try
    End Sub




    ''' <summary>
    ''' Sizes the left panel's contents from Panel1's width with fixed margins. With a width of 300,
    ''' the barcode group becomes 290, the barcode text 250 and each index field 265. numSearchSize
    ''' is kept 25 pixels left of the splitter.
    ''' </summary>
    Private Sub scIndexing2_SplitterMoved(sender As Object, e As SplitterEventArgs) Handles scIndexing2.SplitterMoved
        Try


            RibbonIO.Width = scIndexing2.Panel1.Width
            gboxBarcodeResults.Width = scIndexing2.Panel1.Width - 10
            txtResultsBarcodes.Width = scIndexing2.Panel1.Width - 50
            numSearchSize.Left = scIndexing2.SplitterDistance - numSearchSize.Width - 25
            For Each ctl As Control In PanelIndexFile.Controls
                If TypeOf ctl Is TextBox Or TypeOf ctl Is ComboBox Then
                    ctl.Width = scIndexing2.Panel1.Width - 35
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Toggles the left panel of the indexing split container between collapsed and shown.
    ''' </summary>
    Private Sub btnSearchShow_Click(sender As Object, e As EventArgs) Handles btnSearchShow.Click
        scIndexing2.Panel1Collapsed = Not scIndexing2.Panel1Collapsed
    End Sub
End Class
