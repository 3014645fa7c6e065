' Gives frmMain four jobs: loading the document profile list, editing the regex rules of mining
' zones 1 to 5, opening result and QA files in the indexing viewer, and running the Monitor and
' Quality tabs. Profile rows come from ModuleStartUp.ProfileDataSet and fill both the doc type
' tree and the bookmark combo. Zone edits pass through frmRegexEditor, which hands its results
' back in ModuleStartUp's outbound fields; these are then copied into MiningProps and the
' database. The QA handlers read stored results and load the profile for that document type into
' MiningProps before the viewer, index panel and barcode regions are redrawn.
Imports System.IO
Imports System.Threading
Imports GdPicture14
Imports DevComponents.Tree
Imports SolreDor.EldaDorLib

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


#Region "Document Types Tree"

    ''' <summary>
    ''' Rebuilds the doc type nodes under the first root and the bookmark combo from the first
    ''' profile table. Each row with a DocClassName adds one node and one combo item, so both lists
    ''' hold the same types in the same order. Errors are reported, and can leave both lists
    ''' cleared or partly filled.
    ''' </summary>
    Private Sub reloadCurrentDBDocTypes()
        Try
            Dim intCount As Integer = 0
            Dim tnDBDocs As DevComponents.AdvTree.Node = AdvTreeDocTypes.Nodes(0)
            tnDBDocs.Nodes.Clear()
            cmbBookmarkTypes.Items.Clear() ' store the types in the combo

            Dim cellID As New DevComponents.Tree.Cell()
            Dim cellNode As New DevComponents.Tree.Cell()

            ' The profile settings are loaded at most twice here: once when the data set is
            ' missing, and again when it exists but holds no tables.
            If IsNothing(ModuleStartUp.ProfileDataSet) Then
                ModDB.LoadProfileSettings()
            End If

            If ModuleStartUp.ProfileDataSet.Tables.Count = 0 Then
                ModDB.LoadProfileSettings()
            End If
            ' If loading still gives no table, Tables(0) throws, and the Catch shows the message
            ' while both lists stay cleared.
            intCount = ModuleStartUp.ProfileDataSet.Tables(0).Rows.Count
            If intCount > 0 Then
                Dim dr As DataRow
                For i As Integer = 0 To intCount - 1
                    dr = ModuleStartUp.ProfileDataSet.Tables(0).Rows(i)
                    Dim ID As Integer = dr("ID")
                    ' Rows without a DocClassName are skipped completely, so they add neither a
                    ' tree node nor a combo item.
                    If True = Not IsDBNull(dr("DocClassName")) Then
                        Dim strDocType As String = dr("DocClassName")
                        Dim intProfileID As Integer = dr("ID")
                        Dim blnBarcodeMining As Boolean = dr("MineBarcodes")
                        Dim blnTextMining As Boolean = dr("MineText")
                        Dim blnSearchable As Boolean = dr("SearchablePDF")
                        Dim strSampleFile As String
                        If False = IsDBNull(dr("SampleFile")) Then
                            strSampleFile = dr("SampleFile")
                        End If


                        Dim blnRedaction As Boolean = False
                        ' A row counts as a redaction profile only when WorkflowName is non-null
                        ' and non-empty.
                        If False = IsDBNull(dr("WorkflowName")) Then
                            Dim strWorkflowName As String = dr("WorkflowName")
                            If strWorkflowName.Length > 0 Then
                                blnRedaction = True
                            End If

                        End If
                        ' added to populate the trees
                        Dim doctypeNode As New DevComponents.AdvTree.Node
                        ' The tree shows the class name without its extension, while the combo
                        ' gets the full DocClassName string.
                        doctypeNode.Text = IO.Path.GetFileNameWithoutExtension(strDocType)
                        doctypeNode.Tag = ""
                        doctypeNode.Image = My.Resources.PDF48
                        ' Later flags override earlier ones, so the last true flag picks the icon.
                        ' A row that is both searchable and barcode mining shows the barcode icon,
                        ' and any row with a workflow shows the redaction icon.
                        If blnSearchable Then doctypeNode.Image = My.Resources._42SearchablePDF
                        If blnBarcodeMining Then doctypeNode.Image = My.Resources._42barcode3
                        If blnTextMining Then doctypeNode.Image = My.Resources._42OCRMining2
                        If blnRedaction Then doctypeNode.Image = My.Resources._42Redaction

                        doctypeNode.Style = AdvTreeDocTypes.Styles(0)
                        doctypeNode.Style.BackColor = Color.Transparent
                        doctypeNode.Style.BackColor2 = Color.Transparent
                        doctypeNode.Style.TextColor = Color.White
                        doctypeNode.CheckBoxVisible = False
                        ' Every profile node carries the same DataKeyString, which marks it as a
                        ' doc type node rather than a specific row.
                        doctypeNode.DataKeyString = "DocType|0"

                        tnDBDocs.Nodes.Add(doctypeNode)
                        cmbBookmarkTypes.Items.Add(strDocType)
                    End If
                Next
            Else
                ' Reached only when the first table exists but has zero rows.
                MessageBox.Show("No template available!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            AdvTreeDocTypes.Refresh()
            AdvTreeDocTypes.Nodes(0).ExpandAll()

        Catch ex As Exception
            popupWarning(ex.Message)
        End Try
    End Sub


#End Region

#Region "Indexing"

#Region "Regex"


    ''' <summary>
    ''' Opens the regex editor for zone 1, seeded with its current rule, OCR characters and name. On
    ''' OK, the label, the in-memory field and the database row all take the values the editor left
    ''' in ModuleStartUp's outbound fields. Here the gate checks only the Pro and Enterprise flags.
    ''' </summary>
    Private Sub btnEditZone1Regex_Click(sender As Object, e As EventArgs) Handles btnEditZone1Regex.Click
        Dim EnterpriseEdition As Boolean
        Dim FeatureSet As Integer = ModCCP.IRSession.FeatureSet
        ' The And gives a nonzero integer whenever either of the two low bits is set, and VB turns
        ' that into True. For example, FeatureSet 4 gives 0, which is False, while 6 gives 2,
        ' which is True.
        EnterpriseEdition = FeatureSet And &H3
        If Not (ModCCP.IRSession.ProEdition Or ModCCP.IRSession.EntEdition) Then
            popupFreemium("This feature is only available with Pro or Enterprise versions of " & Application.ProductName)
            Exit Sub
        End If

        Dim frmne As New frmRegexEditor(MiningProps.Fields(1).RegexRule, MiningProps.Fields(1).ocrChars, MiningProps.Fields(1).Name)
        ' Set before ShowDialog, so the zone number already holds while the editor is open.
        mvarselectedzone = 1
        ' When the dialog is cancelled, the label, MiningProps and the database all stay
        ' unchanged; the editor is disposed in both cases.
        If frmne.ShowDialog = DialogResult.OK Then
            lblZone1Regex.Text = ModuleStartUp.strOutboundRegex
            lblZone1Regex.Visible = True

            MiningProps.Fields(1).ocrChars = ModuleStartUp.strOutboundOCRChars
            MiningProps.Fields(1).RegexRule = ModuleStartUp.strOutboundRegex
            ' The database gets the outbound field name, but MiningProps.Fields(1).Name is not
            ' updated in memory.
            DBUpdateZoneSettings(MiningProps.DocumentType, 1, ModuleStartUp.strOutboundOCRChars, ModuleStartUp.strOutboundFieldName, ModuleStartUp.strOutboundRegex)
        End If

        frmne.Dispose()
    End Sub
    ''' <summary>
    ''' Zone 2 follows the same flow as zone 1, but its gate is different: it blocks freemium
    ''' sessions and any FeatureSet whose two low bits are both clear, whatever the Pro or
    ''' Enterprise flags say.
    ''' </summary>
    Private Sub btnEditZone2Regex_Click(sender As Object, e As EventArgs) Handles btnEditZone2Regex.Click
        Dim EnterpriseEdition As Boolean
        Dim FeatureSet As Integer = ModCCP.IRSession.FeatureSet
        EnterpriseEdition = FeatureSet And &H3
        If IRSession.isFreemium Or Not EnterpriseEdition Then
            popupFreemium("This feature is only available with licensed versions of " & Application.ProductName)
            Exit Sub
        End If

        Dim frmne As New frmRegexEditor(MiningProps.Fields(2).RegexRule, MiningProps.Fields(2).ocrChars, MiningProps.Fields(2).Name)
        mvarselectedzone = 2
        If frmne.ShowDialog = DialogResult.OK Then

            lblZone2Regex.Text = ModuleStartUp.strOutboundRegex
            lblZone2Regex.Visible = True
            MiningProps.Fields(2).ocrChars = ModuleStartUp.strOutboundOCRChars
            MiningProps.Fields(2).RegexRule = ModuleStartUp.strOutboundRegex
            DBUpdateZoneSettings(MiningProps.DocumentType, 2, ModuleStartUp.strOutboundOCRChars, ModuleStartUp.strOutboundFieldName, ModuleStartUp.strOutboundRegex)
        End If

        frmne.Dispose()
    End Sub
    ''' <summary>
    ''' Same gate and flow as zone 2, applied to Fields(3) and lblZone3Regex.
    ''' </summary>
    Private Sub btnEditZone3Regex_Click(sender As Object, e As EventArgs) Handles btnEditZone3Regex.Click
        Dim EnterpriseEdition As Boolean
        Dim FeatureSet As Integer = ModCCP.IRSession.FeatureSet
        EnterpriseEdition = FeatureSet And &H3
        If IRSession.isFreemium Or Not EnterpriseEdition Then
            popupFreemium("This feature is only available with licensed versions of " & Application.ProductName)
            Exit Sub
        End If

        Dim frmne As New frmRegexEditor(MiningProps.Fields(3).RegexRule, MiningProps.Fields(3).ocrChars, MiningProps.Fields(3).Name)
        mvarselectedzone = 3
        If frmne.ShowDialog = DialogResult.OK Then

            lblZone3Regex.Text = ModuleStartUp.strOutboundRegex
            lblZone3Regex.Visible = True
            MiningProps.Fields(3).ocrChars = ModuleStartUp.strOutboundOCRChars
            MiningProps.Fields(3).RegexRule = ModuleStartUp.strOutboundRegex
            DBUpdateZoneSettings(MiningProps.DocumentType, 3, ModuleStartUp.strOutboundOCRChars, ModuleStartUp.strOutboundFieldName, ModuleStartUp.strOutboundRegex)
        End If

        frmne.Dispose()
    End Sub
    ''' <summary>
    ''' Same gate and flow as zone 2, applied to Fields(4) and lblZone4Regex.
    ''' </summary>
    Private Sub btnEditZone4Regex_Click(sender As Object, e As EventArgs) Handles btnEditZone4Regex.Click
        Dim EnterpriseEdition As Boolean
        Dim FeatureSet As Integer = ModCCP.IRSession.FeatureSet

        EnterpriseEdition = FeatureSet And &H3
        If IRSession.isFreemium Or Not EnterpriseEdition Then
            popupFreemium("This feature is only available with licensed versions of " & Application.ProductName)
            Exit Sub
        End If
        Dim frmne As New frmRegexEditor(MiningProps.Fields(4).RegexRule, MiningProps.Fields(4).ocrChars, MiningProps.Fields(4).Name)
        mvarselectedzone = 4
        If frmne.ShowDialog = DialogResult.OK Then

            lblZone4Regex.Text = ModuleStartUp.strOutboundRegex
            lblZone4Regex.Visible = True
            MiningProps.Fields(4).ocrChars = ModuleStartUp.strOutboundOCRChars
            MiningProps.Fields(4).RegexRule = ModuleStartUp.strOutboundRegex
            DBUpdateZoneSettings(MiningProps.DocumentType, 4, ModuleStartUp.strOutboundOCRChars, ModuleStartUp.strOutboundFieldName, ModuleStartUp.strOutboundRegex)
        End If

        frmne.Dispose()
    End Sub
    ''' <summary>
    ''' Same gate and flow as zone 2, applied to Fields(5) and lblZone5Regex.
    ''' </summary>
    Private Sub btnEditZone5Regex_Click(sender As Object, e As EventArgs) Handles btnEditZone5Regex.Click
        Dim EnterpriseEdition As Boolean
        Dim FeatureSet As Integer = ModCCP.IRSession.FeatureSet
        EnterpriseEdition = FeatureSet And &H3
        If IRSession.isFreemium Or Not EnterpriseEdition Then
            popupFreemium("This feature is only available with licensed versions of " & Application.ProductName)
            Exit Sub
        End If
        Dim frmne As New frmRegexEditor(MiningProps.Fields(5).RegexRule, MiningProps.Fields(5).ocrChars, MiningProps.Fields(5).Name)
        mvarselectedzone = 5
        If frmne.ShowDialog = DialogResult.OK Then

            lblZone5Regex.Text = ModuleStartUp.strOutboundRegex
            lblZone5Regex.Visible = True
            MiningProps.Fields(5).ocrChars = ModuleStartUp.strOutboundOCRChars
            MiningProps.Fields(5).RegexRule = ModuleStartUp.strOutboundRegex
            DBUpdateZoneSettings(MiningProps.DocumentType, 5, ModuleStartUp.strOutboundOCRChars, ModuleStartUp.strOutboundFieldName, ModuleStartUp.strOutboundRegex)
        End If

        frmne.Dispose()
    End Sub
    ''' <summary>
    ''' Only the in-memory profile changes here; nothing is written to the database in this handler.
    ''' </summary>
    Private Sub chkSaveXMLDoctype_CheckedChanged(sender As Object, e As EventArgs) Handles chkSaveXMLDocType.CheckedChanged
        MiningProps.SaveXML = chkSaveXMLDocType.Checked

    End Sub
    Private Sub chkSaveCSVDoctype_CheckedChanged(sender As Object, e As EventArgs) Handles chkSaveCSVDocType.CheckedChanged
        MiningProps.SaveCSV = chkSaveCSVDocType.Checked
    End Sub

#End Region

#Region "Treegx"


    ''' <summary>
    ''' Opens the file named in the clicked result node's Tag in the indexing viewer. Word, RTF,
    ''' HTML and image files are converted to a PDF in the temp folder and shown from there. When
    ''' feature search is on and no indexing is in progress, the index fields are filled from the
    ''' node's data key.
    ''' </summary>
    Private Sub TreeGXResults_NodeClick(sender As Object, e As TreeGXNodeMouseEventArgs) Handles treeGXResults.NodeClick
        Dim intActivePage As Integer
        Try

            Dim value As String
            Dim strDataKey As String

            Dim intCount As Integer = 0
            value = treeGXResults.SelectedNode.Tag

            strDataKey = treeGXResults.SelectedNode.DataKeyString()

            Thread.Sleep(100)
            ' check if the file is still in the time
            If Not File.Exists(value) Then
                ' A Tag that is not an existing path is treated as a name under the fixed Results
                ' folder. For example, "inv.pdf" becomes that folder's "inv.pdf".
                value = "c:\program Files (x86)\EldaDor8\Results\" & value
            End If
            If File.Exists(value) Then
                Me.Cursor = Cursors.AppStarting

                ' The viewer shows the source file itself; a converted PDF replaces it below.
                GdViewerIndexing.DisplayFromFile(value)
                lblIndexingPage.Text = "Page" & vbCrLf & "1" & " of " & GdViewerIndexing.PageCount.ToString
                Application.DoEvents()
                CurrentDoc.FileName = value
                CurrentDoc.DocTitle = Path.GetFileNameWithoutExtension(value)
                ' The converted copy keeps the base name in the temp folder. For example,
                ' "C:\in\scan.tif" becomes Temp_Path() & "scan.pdf", so two sources with the same
                ' base name write to the same target.
                Dim strnewFilename As String = Temp_Path() & Path.GetFileNameWithoutExtension(value) & ".pdf"
                ' Only these extensions are converted. PDFs and any other type stay displayed from
                ' the original path.
                Select Case Path.GetExtension(value).ToUpper
                    Case ".DOCX", ".DOC", ".RTF"
                        Me.Cursor = Cursors.WaitCursor
                        IRServices.ConvertRTFDocxtoPDF(value, strnewFilename)
                        value = strnewFilename
                    Case ".HTML", ".HTM"
                        Me.Cursor = Cursors.WaitCursor
                        IRServices.COnvertHTMLtoPDF(value, strnewFilename)
                        value = strnewFilename
                    Case ".TIF", ".TIFF", ".JPG", ".JPEG", ".PNG"
                        Me.Cursor = Cursors.WaitCursor
                        IRServices.ConvertImageToPDF(value, strnewFilename, IRSession.RenderDPI, intActivePage)
                        value = strnewFilename
                    Case Else

                End Select
                ' The viewer is reloaded only when a conversion replaced value, so the page count
                ' then matches the converted PDF.
                If value = strnewFilename Then
                    GdViewerIndexing.DisplayFromFile(value)
                    lblIndexingPage.Text = "Page" & vbCrLf & "1" & " of " & GdViewerIndexing.PageCount.ToString
                End If
                ' Display starts on page 1, so Previous is disabled and Next follows the page count.
                btnIndexPrevPage.Enabled = False
                btnIndexNextPage.Enabled = GdViewerIndexing.PageCount > 1

                blnIndexingTree = True
                Me.Cursor = Cursors.Default
            Else
                popupWarning("File Not found " & value)

            End If
            ' Each "|"-separated part of the data key goes, in order, to the next TextBox or
            ' ComboBox in the panel's control order. For example, "A|B|C" puts A in the first, B
            ' in the second and C in the third. Extra controls get whatever GetDataKey returns
            ' past the end.
            If chkFeatSearch.Checked = True And CurrentDoc.isIndexing = False Then
                For Each cont As Control In PanelIndexFile.Controls
                    If TypeOf cont Is TextBox Or TypeOf cont Is ComboBox Then
                        cont.Text = GetDataKey(strDataKey, intCount, "|")
                        intCount = intCount + 1
                    End If
                Next
            End If

            ' The indexing tab is selected even when the file was not found.
            tabMain.SelectedTab = TabItemIndexingUI

        Catch ex As Exception
            Me.Cursor = Cursors.Default
            popupWarning(ex.Message)
        End Try


    End Sub

#End Region
#Region "Veiwer"


    Private Sub btnResultsZoomIn_Click(sender As Object, e As EventArgs) Handles btnZoomSearchIn.Click
        ' Each step multiplies by 1.25 and zoom out divides by the same factor, so 1.0 becomes
        ' 1.25, then 1.5625, and two zoom outs return to 1.0.
        treeGXResults.Zoom = treeGXResults.Zoom * 1.25
    End Sub
    Private Sub btnResultsZoomOut_Click(sender As Object, e As EventArgs) Handles btnZoomSearchOut.Click
        treeGXResults.Zoom = treeGXResults.Zoom / 1.25
    End Sub

#End Region
#End Region
#Region "Monitor tab"
    Private Sub TabIWatching_Click(sender As Object, e As EventArgs) Handles TabItemWatching.Click
        ' Moves the main split container up and hides the menu panel before the embedded watch
        ' form is created or shown again.
        Me.scMain.Top = 25
        HideMenuPanel()
        LoadWatch()
    End Sub
    ''' <summary>
    ''' The first call creates the embedded frmWatchFolder, adds it to the watch panel and hooks its
    ''' FileSenttoQA event; later calls show that form again.
    ''' </summary>
    Private Sub LoadWatch()
        Try
            DisableAnimations()
            ' only 3 profiles in lite edition.....
            ' if over 3 profiles in lite edition
            If Not (ModCCP.IRSession.ProEdition Or ModCCP.IRSession.EntEdition) Then
                ' Without Pro or Enterprise, more than three profile nodes only produces a
                ' notification; nothing in this method limits the list.
                If 3 < AdvTreeDocTypes.Nodes(0).Nodes.Count Then
                    popupNotification("This License only supports processing 3 document profiles.  Only 3 will be processed.")
                End If
            End If
            Dim intcount = 0
            ' When a watch form is already embedded, this returns early, so the status counts
            ' below are read only on first creation.
            If TabControlPanelWatch.Controls.OfType(Of frmWatchFolder).Any Then
                tabMain.SelectedTab = Me.TabItemWatch
                CollapseMenuPanel()
                Exit Sub
            End If
            Dim chWatch As New frmWatchFolder()
            ' Each tile shows the database count of documents in one status, in large bold markup.
            intcount = dbGetDocStatusCount("QC")
            chWatch.mtQA.Text = "<b><font size=""+8""> " & intcount.ToString & "</font><br/></b>"
            intcount = dbGetDocStatusCount("Completed")
            chWatch.mtProcessed.Text = "<b><font size=""+8""> " & intcount.ToString & "</font><br/></b>"
            intcount = dbGetDocStatusCount("Rejected")
            chWatch.mtRejects.Text = "<b><font size=""+8""> " & intcount.ToString & "</font><br/></b>"
            intcount = dbGetDocStatusCount("Pending")
            chWatch.mtPendingTasks.Text = "<b><font size=""+8""> " & intcount.ToString & "</font><br/></b>"
            tabMain.SelectedTab = Me.TabItemWatch
            DisableAnimations()
            chWatch.ShowInTaskbar = False
            chWatch.FormBorderStyle = FormBorderStyle.None
            chWatch.ControlBox = False
            ' A form with TopLevel False can be added to the tab panel's Controls like any child
            ' control and fill it.
            chWatch.TopLevel = False
            chWatch.Text = ""
            chWatch.Visible = True
            chWatch.Left = 0
            chWatch.Dock = DockStyle.Fill
            chWatch.Top = 0

            Me.TabControlPanelWatch.Controls.Add(chWatch)
            tabMain.SelectedTab = Me.TabItemWatch
            CollapseMenuPanel()
            ' The handler is attached only when the form is created, so FileSenttoQA is subscribed
            ' once per embedded form.
            AddHandler chWatch.FileSenttoQA, AddressOf FileSenttoQA
        Catch ex As Exception
            popupWarning(ex.Message)
        End Try
    End Sub

#End Region
#Region "Quality Tab"
    ''' <summary>
    ''' This updates only the in-memory profile; the QA handlers below pass this threshold to the
    ''' result queries.
    ''' </summary>
    Private Sub intExtractionConfidence_ValueChanged(sender As Object, e As EventArgs) Handles intExtractionConfidence.ValueChanged
        MiningProps.QAConfidence = intExtractionConfidence.Value
    End Sub
    Private Sub cmbWorkflows_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbWorkflows.SelectedIndexChanged
        MiningProps.WorkflowName = cmbWorkflows.Text
    End Sub
    ''' <summary>
    ''' Opens the QA queue in the indexing tab. It fills the QA tree from the database, shows the
    ''' count on the QA tile, hides the skip and index buttons, and switches the session into QC
    ''' mode by clearing the DB and file indexing flags.
    ''' </summary>
    Private Sub TabItemQA_Click(sender As Object, e As EventArgs) Handles mtQA.Click, RibbonTabQuality.Click
        If Not (ModCCP.IRSession.ProEdition Or ModCCP.IRSession.EntEdition) Then
            popupFreemium("QA Processing is only available with Pro or Enterprise versions of " & Application.ProductName)
            Exit Sub
        End If
        ' Any exception after the edition gate is caught and ignored, with no message and no reset
        ' of the flags already changed.
        scHome.SplitterDistance = 105
        Try
            Dim intCount As Integer = dbFillTreeWithQA(treeGXQA)
            mtQA.Text = "<br/><b><font size=""+8""> " & intCount.ToString & "</font><br/></b>"

            tabMain.SelectedTab = Me.TabItemIndexingUI
            btnSkipFile.Visible = False
            btnIndexDoc.Visible = False
            ExpandMenuPanel()

            IRSession.DBIndexing = False
            IRSession.FileIndexing = False
            IRSession.QCIndexing = True
            btnRemove2.Enabled = True
            mtQA.Text = "<br/><b><font size=""+8""> " & intCount.ToString & "</font><br/></b>"
            mtQA.Refresh()
            scIndexing2.Panel1Collapsed = False

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Runs when the embedded watch form raises FileSenttoQA. It reloads the QA tree and refreshes
    ''' the tile count, ignoring errors; the GUID argument is not read.
    ''' </summary>
    Private Sub FileSenttoQA(InGUID As String)
        Try
            Dim intcount = 0
            intcount = dbFillTreeWithQA(treeGXQA)
            mtQA.Text = "<br/><b><font size=""+8""> " & intcount.ToString & "</font><br/></b>"
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Loads one QA item. Stored results are fetched, the item's doc type profile goes into
    ''' MiningProps, the UI is rebuilt in QC mode, and the source file is shown. When the profile
    ''' mines text or barcodes, the extracted values and barcode regions are drawn over the first
    ''' page.
    ''' </summary>
    Private Sub TreeGXQA_NodeClick(sender As Object, e As TreeGXNodeMouseEventArgs) Handles TreeGXQA.NodeClick
        Try
            Dim strSourcePDFnew As String = ""
            Dim filename As String
            Dim ErrString As String = ""
            Dim Path As String = ""
            Dim Barcodes As String = ""
            Dim strZones As String = ""
            Dim qadoctype As String = ""
            Dim strBarcodeType As String = ""
            Dim strBarcodeConfidence As String = ""
            filename = ""
            ' With no Tag, an empty file name is passed to the lookup.
            If Not IsNothing(treeGXQA.SelectedNode.Tag) Then filename = treeGXQA.SelectedNode.Tag
            ' All the string arguments are filled by the lookup, including the source file, doc
            ' type, results path, barcode data, zones and error text.
            dbGetQAFileResults(filename, strSourcePDFnew, qadoctype, Path, Barcodes, strBarcodeType, strBarcodeConfidence, strZones, ErrString, MiningProps.QAConfidence)
            ' The profile is loaded before CreateDataTypeDS and LoadUI so that both build from the
            ' QA item's doc type, not the one selected earlier.
            ModDB.LoadProfileDBSettings(qadoctype, MiningProps)
            CreateDataTypeDS(MiningProps)
            CurrentDoc.isIndexing = False
            ActiveFile.SplitNumber = 1
            LoadUI()
            btnReject2.Enabled = True
            btnRelease2.Enabled = True
            loadQCUI(Path, Barcodes, strBarcodeType, strBarcodeConfidence, ErrString)
            ' The previous document is closed in both the viewer and the PDF object before the new
            ' one loads.
            GdViewerIndexing.CloseDocument()
            GdViewerIndexing.Clear()
            GDcurrentPDF.CloseDocument()
            GDcurrentPDF.CloseDocument()
            Dim FileExtension As String = IO.Path.GetExtension(strSourcePDFnew)
            If FileExtension.ToLower = ".rejected" Then
                ' A file marked rejected is copied to the temp folder under its name without
                ' ".rejected", and that copy is used. For example, "D:\q\a.pdf.rejected" becomes
                ' Temp_Path() & "a.pdf". An existing copy is reused and not overwritten.
                Dim OriginalFileName As String = Replace(strSourcePDFnew, ".rejected", "")
                OriginalFileName = Temp_Path() & IO.Path.GetFileName(OriginalFileName)
                If Not IO.File.Exists(OriginalFileName) Then
                    IO.File.Copy(strSourcePDFnew, OriginalFileName)
                End If
                strSourcePDFnew = OriginalFileName
            End If
            ActiveFile.OriginalFile = strSourcePDFnew
            If IO.File.Exists(strSourcePDFnew) Then
                ' PDFs load through GDcurrentPDF so pages can be rendered later; other types are
                ' shown directly and kept as the active image.
                If IO.Path.GetExtension(strSourcePDFnew).ToLower = ".pdf" Then
                    GDcurrentPDF.LoadFromFile(strSourcePDFnew, False)
                    ActiveFile.SourcePDF = strSourcePDFnew
                    GdViewerIndexing.DisplayFromGdPicturePDF(GDcurrentPDF)
                Else
                    GdViewerIndexing.DisplayFromFile(strSourcePDFnew)
                    ActiveFile.ActiveImage = strSourcePDFnew
                End If
                GdViewerIndexing.DisplayFirstPage()
            Else
                popupNotification("The QA File " & strSourcePDFnew & " does not exist")
            End If

            If GDcurrentPDF.GetStat = GdPictureStatus.OK Then
                Dim w As Double = GDcurrentPDF.GetPageWidth
                Dim h As Double = GDcurrentPDF.GetPageHeight

            End If
            ' The status comes from GDcurrentPDF's last call, which is a close or load depending
            ' on the branch above.
            If Not GDcurrentPDF.GetStat() = GdPictureStatus.OK Then ' success is 0 all errors are greater than 0
                ErrString = ErrString & vbCrLf & "The file in QC could Not be loaded."
            End If

            tabMain.SelectedTab = TabItemIndexingUI

            If MiningProps.TextMining = True Then
                GroupIndexFile.Visible = True
                ' Extracted values at or above the QA confidence are shown in the index panel from
                ' the stored results path.
                dbDisplayQAResults(Path, Barcodes, MiningProps.QAConfidence, PanelIndexFile)
            End If
            DocTypeProps = LoadProcessingSettings(qadoctype)
            If MiningProps.BarcodeMining Then
                ' Barcodes are re-read from a fresh render of the current PDF page at RenderDPI (an
                ' image file is loaded directly), saved as a temp TIFF that is deleted once read.
                ' The GdPicture image is released once the file is written.
                Dim tempTiffPath As String = Temp_Path() & "\" & Guid.NewGuid.ToString & ".tif"
                Dim img As Integer
                If IO.Path.GetExtension(strSourcePDFnew).ToLower = ".pdf" Then
                    img = Me.GDcurrentPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True)
                Else
                    img = _gdPictureImaging.CreateGdPictureImageFromFile(strSourcePDFnew)
                End If
                _gdPictureImaging.TiffSaveAsMultiPageFile(img, tempTiffPath, TiffCompression.TiffCompressionAUTO)
                _gdPictureImaging.TiffCloseMultiPageFile(img)
                _gdPictureImaging.ReleaseGdPictureImage(img)
                ' Only page 1 of the rendered TIFF is read.
                Dim intCount As Integer = 1
                IRServices.ReadBarcodes(tempTiffPath, 1, intCount)
                File.Delete(tempTiffPath)
                Dim strPageBarcodeType As String

                Dim strBarcodes As String
                ' When page 1 yields a barcode, its positions, confidence and type replace the
                ' stored values before the regions are drawn.
                If Not "" = IRServices.Item(1) Then
                    strZones = IRServices.PageBarcodePositions(1)
                    strBarcodeConfidence = IRServices.PageConfidence(1)
                    strPageBarcodeType = IRServices.PageBarcodeType(1)
                    strBarcodes = IRServices.Item(1)
                    ErrString = "No barcodes found on page 1 but found " & strPageBarcodeType & " confidence " & strBarcodeConfidence
                    ' check to see if barcodes found are within the captures lengths
                    If strBarcodes.Length < DocTypeProps.MinLength Or strBarcodes.Length > DocTypeProps.MaxLength Then ErrString = ErrString & " Resulting vbalues length is not in Min or Max range."
                End If
                ' Regions are drawn whether or not a barcode was read this time, using either the
                ' stored or the new zones.
                displayBarcodeRegionsinViewer(GDcurrentPDF, strZones, strBarcodeConfidence, GdViewerIndexing)

                dbDisplayQAResults(Path, Barcodes, MiningProps.QAConfidence, PanelIndexFile)
                Me.Cursor = Cursors.Default
            End If
            Me.Cursor = Cursors.Default
            ' The viewer starts on page 1, so Previous is disabled and Next is enabled only for
            ' multi-page files.
            btnIndexPrevPage.Enabled = False
            If GdViewerIndexing.PageCount > 1 Then
                btnIndexNextPage.Enabled = True
            Else
                btnIndexNextPage.Enabled = False
            End If
            ' set the navigator page number
            lblIndexingPage.Text = "Page" & vbCrLf & "1" & " of " & GdViewerIndexing.PageCount.ToString
        Catch ex As Exception
            ' On failure, only the cursor is reset; the viewer and buttons keep whatever state the
            ' steps before the failure left.
            Me.Cursor = Cursors.Default
        End Try

    End Sub

#End Region
End Class
