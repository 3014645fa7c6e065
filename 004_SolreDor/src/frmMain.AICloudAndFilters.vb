Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports SolreDor.AICloud
Imports System.Dynamic

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private Sub LoadFirstFile()
        Try
            'This loads the first file to the viewer
            Dim mvarimage As String
            Dim mvartif As String
            Dim returnfile As String
            Dim strSQL As String
            Dim DocId As Integer
            Dim strFileName As String = ""
            Dim strExt As String
            Dim objFileName As Object
            Dim objFileNameArray As Object
            Dim i As Integer
            Dim NoFiles As Integer
            Dim restartconverter As Integer
            Dim presavedfile As String
            Dim StillRunning As Boolean
            Dim runfile As String
            Dim mRenderedPage As Integer
            Dim DPI As Integer
            Dim mvarDOCID As Integer
            Dim dbtotal As Integer
            Dim Max As Integer
            Dim strPassword As String
            Dim mCredentials As String
            Dim strName As String
            Dim strComments As String
            Dim strReviewStatus As String
            Dim strRedactStatus As String
            Dim strAnnotationID As String
            Dim dbox As String
            Dim CropLocation As ImageRampLib.LOCATION_COORDINATES
            Dim strText As String
            Dim SearchRectangle As System.Drawing.Rectangle
            Dim gprescale As Single
            Dim gpxScale As Single
            Dim gpyScale As Single
            Dim ff As Graphics
            Dim wpen As Pen
            Dim DocPointF As PointF

            CurrentDoc.SourcePDF = ""
            strExt = ".pdf"
            ' Every "/" is removed from the generated output name, so none reaches the file name.
            strFileName = Replace(ModCCP.GetOutputString(System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) & "\[date]-[Time]", "", "", "", False, "1"), "/", "") 'This is the output filename without its extension.

            If strExt = ".pdf" Then
                ' The first tree document is loaded only when the PDF holds no pages and DB
                ' indexing is on, so a PDF that is already loaded is kept.
                If GDcurrentPDF.GetPageCount = 0 Then
                    If IRSession.DBIndexing = True Then
                        If TreeGXIndexing.Nodes(0).Nodes.Count > 0 Then
                            GDcurrentPDF.LoadFromFile(TreeGXIndexing.Nodes(0).Nodes(0).Tag())
                            CurrentDoc.OriginalFile = TreeGXIndexing.Nodes(0).Nodes(0).Tag()
                        End If
                    End If
                End If
                m_currentImage = GDcurrentPDF.RenderPageToGdPictureImage(IRSession.RenderDPI)
            Else
                m_currentImage = _gdPictureImaging.TiffCreateMultiPageFromFile(CurrentDoc.ActiveImage)
            End If
            ' A zero handle means nothing was rendered, so setup stops before the viewer and index
            ' fields are touched.
            If m_currentImage = 0 Then
                popupWarning("No file is loaded to process")
                Exit Sub
            End If

            Dim status = GdViewerIndexing.DisplayFromGdPictureImage(m_currentImage)
            Dim strError As String
            ' On a display failure only the close button stays visible. The log line holds the
            ' status name and the active image path.
            If status <> GdPicture14.GdPictureStatus.OK Then
                strError = status.ToString & "(" & CurrentDoc.ActiveImage & ")"
                WriteLog("   LoadFirstFile " & strError, 1)
                btnIndexDoc.Visible = False
                btnIndexClose.Visible = True
                btnOCRField.Visible = False
            Else
                GdViewerIndexing.DisplayFirstPage()
                GdViewerIndexing.ZoomMode = GdPicture14.ViewerZoomMode.ZoomModeWidthViewer
                btnIndexDoc.Visible = True
                btnIndexClose.Visible = True
                btnOCRField.Visible = True
                ' DoEvents lets the viewer paint before the slower index setup below.
                Application.DoEvents()
            End If
            lblMouse.Visible = False
            If GdViewerIndexing.CurrentPage = 0 Then
                i = MsgBox("This file could Not be displayed.  Would you Like to reject it?", MsgBoxStyle.YesNo)
                If i = MsgBoxResult.Yes Then
                    Dim args As New System.EventArgs

                End If

            End If
            ' Every path below resets the cursor to Default, including the Catch.
            Me.Cursor = Cursors.WaitCursor
            If IRSession.DBIndexing = True Then

                ' Server-based types load only when profile, server, database name and login are
                ' all non-empty. Otherwise nothing loads and no warning is shown.
                If LCase(IndexProps.IndexDBType) = "sql" Or LCase(IndexProps.IndexDBType) = "cabinet" Or LCase(IndexProps.IndexDBType) = "odbc" Then
                    If IndexProps.IndexProfileName <> "" And IndexProps.indexSQLServer <> "" And IndexProps.indexSQLDBName <> "" And IndexProps.indexSQLLoginName <> "" Then
                        If LoadIndexSettings() = True Then
                            LoadUI()
                        End If
                    End If
                ElseIf IndexProps.IndexProfileName <> "" And IndexProps.IndexDBName <> "" Then
                    indexDBName = IndexProps.IndexDBName
                    ' A name without a backslash is taken as relative to the application folder,
                    ' so "index.mdb" becomes App_Path() & "\index.mdb".
                    If InStr(indexDBName, "\") <= 0 Then
                        indexDBName = App_Path() & "\" & indexDBName
                    End If

                    If LoadIndexSettings() = True Then
                        LoadUI()
                    End If

                ElseIf IndexProps.IndexProfileName <> "" Then

                    ' This profile-only case is the only branch that warns when LoadIndexSettings
                    ' fails.
                    If LoadIndexSettings() = True Then
                        LoadUI()
                    Else
                        popupWarning("Warning, No fields are configured for file or database indexing")
                    End If
                End If
                Me.Cursor = Cursors.Default

            Else
                If CreateDataTypeDS(MiningProps) = True Then
                    If MiningProps.BarcodeMining = True Then

                        ' This is a second render of the page, separate from m_currentImage. It is
                        ' saved to a TIFF because ReadBarcodes is given a file path, and the
                        ' handle is released once the results are copied to the text boxes.
                        mvarrenderpage = GDcurrentPDF.RenderPageToGdPictureImage(IRSession.RenderDPI)

                        Dim sampleFileName As String

                        ' The sample file has a fixed name in the temp folder, so each run
                        ' replaces the previous one.
                        sampleFileName = Temp_Path() & "samplefile.tif"

                        _gdPictureImaging.SaveAsTIFF(mvarrenderpage, sampleFileName, GdPicture14.TiffCompression.TiffCompressionAUTO)
                        IRServices.ReadBarcodes(sampleFileName, 1, 1, tsProgressBar)
                        txtResultsBarConfidence.Text = IRServices.PageConfidence(1)
                        txtResultsBarcodes.Text = IRServices(1)
                        txtResultsBarTypes.Text = IRServices.PageBarcodeType(1)
                        _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)

                    End If

                    'Handle selecting the first image in the treeview
                    Dim doc = TreeGXIndexing.Nodes(0).Nodes(0)

                    ' This copies the node image onto a new bitmap and overlays the star icon to
                    ' mark the first document. The star is drawn at y = its own height as a square
                    ' of its width, so a 16x16 icon lands at (0,16) with size 16x16.
                    Dim bmp1 As Bitmap = doc.Image
                    Dim bmp As New Bitmap(bmp1.Width, bmp1.Height)
                    Dim g As Graphics = Graphics.FromImage(bmp)
                    Dim barimage As Bitmap = My.Resources._207_star
                    g.DrawImage(bmp1, 0, 0, bmp1.Width, bmp1.Height)

                    g.DrawImage(barimage, 0, barimage.Height, barimage.Width, barimage.Width)

                    g.Dispose()
                    bmp1.Dispose()
                    barimage.Dispose()

                    doc.Image = bmp

                    LoadUI()
                Else
                    WriteLog("No index profile selected " & DefaultiniFile, 1)

                    popupWarning("No index profile was configured")
                End If
            End If
            'just in case someone left the ui in wait mode
            Me.Cursor = Cursors.Default
        Catch ex As Exception
            ' Errors here are only logged, and the user sees no message.
            WriteLog("LoadFirstFile " & Err.Description, 1)
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub btnAIWorkflows_Click(sender As Object, e As EventArgs) Handles btnAIWorkflows2.Click
        Dim cloudApi As New AICloudAPI()

        LoadIRAIWorkflows()
        LoadIRAIDocumentsbyStatus("961393", "indexing")
        LoadIRAIDocuments("961393")
    End Sub

    Private Sub LoadIRAIWorkflows()

        Try


            Dim ImageRampNode As DevComponents.Tree.Node = treeGXWorkflows.Nodes(0)
            ImageRampNode.Text = "ImageRamp.AI Workflows"
            ImageRampNode.Expanded = True
            ImageRampNode.Image = My.Resources._02_doc_structure_icon_left_nav42

            lblPanelProgress.Text = "Loading ImageRampAI Workflows"
            Application.DoEvents()

            Dim workflowresponse As String = AICloud.AICloudAPI.GetIRampAIWorkflows("124563")

            Dim jsonserialized = JObject.Parse(workflowresponse)
            Dim workflowCell As New DevComponents.Tree.Cell
            Dim workflowItem = JObject.Parse(workflowresponse)
            Dim wfrow = JObject.Parse(workflowresponse)
            ' The expected shape is workflow_response.workflow, an array whose items have
            ' workflow_name and workflow_id.
            Dim workflows As JObject = wfrow("workflow_response")
            Dim strID As String
            Dim strTitle As String

            For Each x In workflows("workflow")
                strTitle = x("workflow_name").ToString
                strID = x("workflow_id").ToString
                workflowCell = New DevComponents.Tree.Cell
                workflowCell.Images.Image = My.Resources.Annotate
                Dim workflowCell1 As New DevComponents.Tree.Cell
                Dim workflownode = New DevComponents.Tree.Node

                workflownode.Style = TreeGXDocs.Styles(1)
                workflownode.Image = My.Resources._02_doc_structure_icon_left_nav42

                workflownode.Text = strTitle
                ' TreeGXWorkflows_NodeClick passes this Tag to LoadIRAIDocuments.
                workflownode.Tag = strID

                ImageRampNode.Nodes.Add(workflownode)

            Next
            treeGXWorkflows.Nodes(0).ExpandAll()

        Catch ex As Exception
            popupWarning(ex.Message)
        End Try

    End Sub
    Private Sub LoadIRAIDocumentsbyStatus(workflowid As String, strStatus As String)
        Dim strJsonResponse As String
        Dim jsonresponse As JObject
        Dim strTotalDocumentCount As String
        Dim statDocumentsresponse As String
        Dim strDocumentID As String
        Try
            lblPanelProgress.Text = "Loading ImageRampAI Workflows"
            panelProgress.Visible = False
            CPBarcodes.IsRunning = False
            Application.DoEvents()
            strJsonResponse = AICloud.AICloudAPI.GetIRampAIDocuments(workflowid, strStatus)
            jsonresponse = JObject.Parse(strJsonResponse)
            Dim documents As JObject = jsonresponse("documents_response")
            statDocumentsresponse = CStr(documents("status"))
            strTotalDocumentCount = CStr(documents("documents_matching_query"))
            ' The status is compared as the string "200". On any other value no rows are added.
            If statDocumentsresponse <> "200" Then
                popupWarning("No items found")
                Exit Sub
            End If
            strDocumentID = ""
            Dim deserializedStatus As Object = jsonresponse("document_status")
            For Each x In documents("document")
                Dim strPages As String = ""
                Dim strClassification As String = ""

                ' The strStatus parameter is overwritten by each document's own status from here
                ' on.
                strStatus = x("document_status").ToString
                strDocumentID = x("document_id").ToString
                ' Page count and classification are read only for these four statuses. Other
                ' statuses show empty strings, so those keys need not be present for them.
                If strStatus = "indexing" Or strStatus = "qa" Or strStatus = "output" Or strStatus = "reject" Then
                    strPages = x("number_of_pages").ToString
                    strClassification = x("classification_class").ToString
                End If

                Dim workflownode As New Windows.Forms.ListViewItem
                workflownode.SubItems(0).Text = strDocumentID
                workflownode.SubItems.Add(strPages)
                workflownode.SubItems.Add(strClassification)
                workflownode.SubItems.Add(strStatus)
                workflownode.Name = strDocumentID
                workflownode.Tag = strDocumentID

                ' Rows are appended to lvCloudDocuments, which is not cleared in this method.
                lvCloudDocuments.Items.Add(workflownode)
            Next
        Catch ex As Exception
            popupWarning(ex.Message)
        End Try

    End Sub

    Private Sub LoadIRAIDocuments(workflowid As String)
        Dim strJsonResponse As String
        Dim jsonresponse As JObject
        Dim strIndexingCount As String

        Try
            lblPanelProgress.Text = "Loading ImageRampAI Workflows"
            Application.DoEvents()
            strJsonResponse = AICloud.AICloudAPI.GetIRampAIDocuments(workflowid, "")
            panelProgress.Visible = False
            CPBarcodes.IsRunning = False

            jsonresponse = JObject.Parse(strJsonResponse)
            Dim documents As JObject = JObject.Parse(strJsonResponse)("documents_response")
            ' Counts are read from documents_response.documents_number. The "completed" count is
            ' shown on the Archived tile.
            strIndexingCount = CStr(documents("documents_number")("indexing"))
            Dim _strQACount As String = CStr(documents("documents_number")("qa"))
            Dim _strPreprocessingCount As String = CStr(documents("documents_number")("pre-processing"))
            Dim _strRejectCount As String = CStr(documents("documents_number")("reject"))
            Dim _strOutputCount As String = CStr(documents("documents_number")("completed"))

            ' The tile text uses DotNetBar markup, which shows the count in bold at size +8
            ' between line breaks.
            mtItemCloudQA.Text = "<br/><b><font size=""+8"">" & _strQACount & "</font><br/></b>"
            mtItemCloudRejected.Text = "<br/><b><font size=""+8"">" & _strRejectCount & "</font><br/></b>"

            mtitemCloudIndexing.Text = "<br/><b><font size=""+8"">" & strIndexingCount & "</font><br/></b>"
            mtItemCloudArchived.Text = "<br/><b><font size=""+8"">" & _strOutputCount & "</font><br/></b>"


        Catch ex As Exception
            popupWarning(ex.Message)
        End Try

    End Sub

    Private Sub LvCloudDocuments_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvCloudDocuments.SelectedIndexChanged
        Try
            ' SelectedIndexChanged also fires when the selection is cleared. SelectedItems(0) then
            ' throws, and the empty Catch swallows it.
            Dim selectedID As String = lvCloudDocuments.SelectedItems(0).Tag
            Dim selectedIndex As Integer = lvCloudDocuments.SelectedIndices(0)
            If (selectedIndex < lvCloudDocuments.Items.Count) Then
                Dim NextFileId As String = lvCloudDocuments.Items(selectedIndex + 1).Tag

            End If

        Catch ex As Exception
            'do nothing we are at the end of the list
        End Try
    End Sub

    Private Sub RibbonTabAICloud_Click(sender As Object, e As EventArgs) Handles RibbonTabAICloud.Click
        ' This collapses scMain's first panel and shows the workflow tab.
        scMain.Panel1Collapsed = True
        tabMain.SelectedTab = TabWorkflowUI
    End Sub
    ''' <summary>
    ''' Loads the documents of the selected workflow node
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub TreeGXWorkflows_NodeClick(sender As Object, e As DevComponents.Tree.TreeGXNodeMouseEventArgs) Handles treeGXWorkflows.NodeClick
        Dim strWorkflowName As String
        Try
            Me.Cursor = Cursors.WaitCursor
            ' Nodes with an empty Tag are ignored. The cursor is reset on both paths.
            If treeGXWorkflows.SelectedNode.Tag <> "" Then
                strWorkflowName = treeGXWorkflows.SelectedNode.Text
                lblWorkflowTitle.Text = "Workflow: " + strWorkflowName
                LoadIRAIDocuments(treeGXWorkflows.SelectedNode.Tag)
            End If
            Me.Cursor = Cursors.Default
        Catch ex As Exception
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub btnAICloudUpload_Click(sender As Object, e As EventArgs) Handles btnAICloudUpload.Click
        AICloudAPI.SaveFileOnServer("c:\accounts\redact.pdf")
    End Sub

    Private Sub btnSearchUpdate_Click(sender As Object, e As EventArgs) Handles btnSearchUpdate.Click
        Try
            ' Without activation nothing is saved and the fields stay as they are.
            If Not IRSession.Authorized Then
                popupWarning("This license is not activated, Updating Document Properties is disabled.")
                Exit Sub
            End If

            Dim strLabel() As String
            Dim strText() As String
            Dim iField As Integer
            ' ReDim (10) gives 11 slots, 0 to 10. PrepareIndexData fills them and sets iField.
            ReDim strLabel(10)
            ReDim strText(10)
            Dim strIDs As String = ""
            Dim strNewSearch As String = ""

            ' The Tag holds the document's database id, and empty or non-numeric means no database
            ' record. CInt then CStr normalizes it, so " 042" becomes "42".
            Dim nDocId As String = lblSearchTitle.Tag

            If IsNumeric(nDocId) Then
                Dim nDocIdint As Integer
                nDocIdint = CInt(nDocId)
                If PrepareIndexData(strLabel, strText, iField, strIDs, strNewSearch, CStr(nDocIdint)) = True Then

                    If UpdateDocProperties(strLabel, strText, iField, strIDs, CStr(nDocIdint)) = False Then
                        popupWarning(" Indexing error ")
                    Else

                        If TabControlNavigation.SelectedTab Is TabItemSearchResults Then
                            If IsNothing(TreeGXSearch.SelectedNode) = False Then
                                Dim i As Integer
                                For i = 1 To iField - 1
                                Next i

                            End If
                        Else
                            If IsNothing(AdvTreeNavigation.SelectedNode) = False Then
                                Dim i As Integer
                                ' Cell i takes strText(i) from 1 to iField - 1, so slot 0 is not
                                ' copied and the node needs at least iField - 1 cells after cell
                                ' 0.
                                For i = 1 To iField - 1
                                    AdvTreeNavigation.SelectedNode.Cells(i).Text = strText(i)

                                Next i


                            End If


                        End If
                        ' A successful save disables Update until Edit is clicked again.
                        btnSearchUpdate.Enabled = False
                    End If

                Else
                    popupWarning("Please enter all required fields")
                End If
            Else
                popupWarning("Selected Document has no db reference")
            End If
            ' Fields are locked again after every attempt that does not throw, whether it saved or
            ' not.
            DisplayIndexFields(False)
        Catch ex As Exception
            popupWarning(ex.Message)
        End Try
    End Sub

    Private Sub DisplayIndexFields(inMode As Boolean)

        Dim ctl As Object

        ' Only TextBox and ComboBox controls placed directly on PanelIndexFile are switched.
        ' Nested controls are left alone.
        For Each ctl In PanelIndexFile.Controls
            If (TypeOf ctl Is TextBox) Or (TypeOf ctl Is ComboBox) Then
                ctl.enabled = inMode
                If inMode Then
                    ctl.BackColor = Color.White
                Else
                    ctl.BackColor = Color.LightGray
                End If
            End If
        Next ctl
    End Sub

    Private Sub btnSearchEdit_Click(sender As Object, e As EventArgs) Handles btnSearchEdit.Click
        Try


            DisplayIndexFields(True)
            scIndexing2.Panel1Collapsed = False
            btnSearchUpdate.Enabled = True
            btnSearchUpdate.Visible = True
            btnSearchUpdate.Text = "Update"

        Catch ex As Exception

        End Try

    End Sub

    Private Sub CMBSearchFilters_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbSearchFilters2.SelectedIndexChanged
        Dim cmbSearchParam As DevComponents.DotNetBar.ComboBoxItem
        Dim rootnode As DevComponents.Tree.Node
        Dim strSearchKey As Object
        Dim strSearchFields As String

        Try
            cmbSearchParam = sender.SelectedItem
            If IsNothing(sender.SelectedItem) Then
                MsgBox("No Search Filter is selected")
                Exit Sub
            End If
            rootnode = TreeGXSearch.Nodes(0)
            rootnode.Nodes.Clear()

            treeGXResults.Nodes(0).Nodes.Clear()

            treeGXResults.Refresh()
            TabControlLeft.SelectedTab = TabItemSearch
            tabMain.SelectedTab = TabItemIndexingUI
            Me.Cursor = Cursors.WaitCursor
            ' The selected item's Tag is used verbatim as the WHERE condition in both queries.
            strSearchKey = cmbSearchParam.Tag
            Dim strProvider As String = ""
            Dim strsql As String = ""
            Dim slqCountQuery As String = ""
            ' Only "sql", "ditc" and "access" build queries, and for any other type the provider
            ' and SQL strings stay empty.
            If IndexProps.IndexDBType.ToLower = "sql" Then
                strProvider = "Server=" & IndexProps.indexSQLServer & ";Database=" & IndexProps.indexSQLDBName & ";User ID=" & IndexProps.indexSQLLoginName & ";Password=" & IndexProps.indexSQLPassword & ";"

                strsql = "Select  * from Documents  WHERE " & strSearchKey & " ORDER BY TITLE OFFSET 0 ROWS FETCH NEXT " & numSearchSize.Value.ToString() & " rows only;"
                ' TOP limits the rows fetched, while the count query gives the full total, so the
                ' root reads "25 Results Of 140".
                strsql = "Select TOP " & numSearchSize.Value.ToString() & " * From Documents  Where " & strSearchKey & ";"
                slqCountQuery = "Select Count(*) FROM Documents WHERE  " & strSearchKey & ";"

            ElseIf IndexProps.IndexDBType.ToLower = "ditc" Then
                strProvider = "Data Source=" & IndexProps.indexSQLServer & "; Initial Catalog=" & IndexProps.indexSQLDBName & "; User id=" & IndexProps.indexSQLLoginName & "; Password=" & IndexProps.indexSQLPassword & ";"
                strsql = "Select TOP " & numSearchSize.Value.ToString() & " * From " & IndexProps.indexTableName & "  Where " & strSearchKey & ";"
                slqCountQuery = "Select Count(*) FROM " & IndexProps.indexTableName & " WHERE  " & strSearchKey & ";"
            ElseIf IndexProps.IndexDBType.ToLower = "access" Then

                ' Access uses IndexDBName as the file path, not the SQL server settings.
                strProvider = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & IndexProps.IndexDBName & "; User Id=; Password="
                strsql = "Select TOP " & numSearchSize.Value.ToString() & "  * from Documents  WHERE " & strSearchKey & ";"
                slqCountQuery = "Select Count(*) FROM Documents WHERE  " & strSearchKey & ";"

            End If
            Dim rs As DataSet = ModDB.getDataSet(slqCountQuery, strProvider, IndexProps.IndexDBType)
            If rs.Tables.Count <= 0 Then
                Me.Cursor = Cursors.Default
                popupNotification("No files found For your search query.")
                TreeGXSearch.Nodes(0).Nodes.Clear()
                Exit Sub
            End If
            ' The first column of the first row holds the COUNT(*) total.
            Dim nCount As Integer = CInt(rs.Tables(0).Rows(0).Item(0))
            rs.Clear()
            rs = ModDB.getDataSet(strsql, strProvider, IndexProps.IndexDBType)
            If rs.Tables.Count <= 0 Then
                Me.Cursor = Cursors.Default
                Exit Sub
            End If
            Dim nRows As Integer = rs.Tables(0).Rows.Count
            rootnode.Text = nRows.ToString() & " Results Of " & nCount.ToString()
            Dim nFiles As Integer = nRows
            Dim strValue As String
            strSearchFields = GetSearchFields()
            ' GetSearchFields returns column names separated by "|", and every name must be a
            ' column of the result rows.
            Dim SearchFields() As String = strSearchFields.Split("|")
            Dim i As Integer

            Dim ndocid As String
            For i = 0 To nRows - 1

                Dim r1 As DataRow = rs.Tables(0).Rows(i)
                Dim nDocPath As String = r1("FilePath")
                ndocid = r1("ID")
                ' A non-empty DocBasePath is joined to the stored path with a backslash.
                If IndexProps.DocBasePath <> "" Then
                    nDocPath = IndexProps.DocBasePath + "\" + nDocPath
                End If

                AddFile2DocTree(nDocPath, False, TreeGXSearch)

                ' Each result node's DataKeyString becomes "id|" followed by each search field
                ' value and a "|". For example, id 17 with fields Invoice and a null gives
                ' "17|Invoice||". Node i is taken to be the one AddFile2DocTree just added for row
                ' i.
                TreeGXSearch.Nodes(0).Nodes.Item(i).DataKeyString = ndocid & "|"

                For Each doccolumn As String In SearchFields
                    If Not IsDBNull(r1(doccolumn)) Then
                        strValue = r1(doccolumn)
                    Else
                        strValue = ""
                    End If


                    TreeGXSearch.Nodes(0).Nodes.Item(i).DataKeyString = TreeGXSearch.Nodes(0).Nodes.Item(i).DataKeyString + strValue + "|"
                Next


            Next
            TreeGXSearch.Nodes(0).Expand()
            TreeGXSearch.Refresh()
            Me.Cursor = Cursors.Default

            ' After the For loop i holds nRows (with 3 rows it ends at 3), so i = 0 only when the
            ' query returned no rows.
            If i = 0 Then
                popupNotification("No files found For your search query.")
                Exit Sub

            End If
            TabControlNavigation.SelectedTab = TabItemSearchResults

        Catch ex As Exception
            Me.Cursor = Cursors.Default
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
