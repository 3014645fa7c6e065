' Loads document profiles into a tree, edits regex rules for five mining zones, and shows files
' picked from the search results tree or from the QA queue in the indexing viewer. Profile rows
' from ProfileDataSet fill AdvTreeDocTypes and cmbBookmarkTypes. Each zone dialog writes back into
' MiningProps.Fields and the database. A results-tree click displays a file, converting Word, RTF,
' HTML and image files into a temporary PDF first. The watch form is embedded once, and its
' FileSenttoQA event refreshes the QA count. A QA-tree click loads stored results and profile
' settings into MiningProps, then can reread barcodes, sharing CurrentDoc, ActiveFile and
' IRSession mode flags with the rest of the form.
Imports System.IO
Imports DevComponents.DotNetBar.Controls
Imports DevComponents.Editors
Imports DevComponents.Tree
Imports GdPicture14

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
#Region "Declarations"


#End Region

    ''' <summary>
    ''' This rebuilds the profile nodes under the first tree node and the bookmark type list from
    ''' table 0 of ProfileDataSet. Rows with a null DocClassName are skipped. Exceptions are
    ''' reported, and a failure can leave a partly filled tree.
    ''' </summary>
    Private Sub reloadCurrentDBDocTypes()
        ' The tree branch and the combo are both cleared first, so a reload replaces the earlier
        ' entries instead of adding to them.
        Try
            Dim intRows As Integer = 0
            Dim rdoQuery As DataRow
            Dim docNode As DevComponents.AdvTree.Node = AdvTreeDocTypes.Nodes(0)
            docNode.Nodes.Clear()
            cmbBookmarkTypes.Items.Clear()
            Dim clml As DevComponents.Tree.Cell = New Cell
            Dim cln2 As Cell = New Cell
            ' IsNothing is tested before Tables is read, because reading Tables on a missing
            ' dataset would throw; an empty dataset also triggers a reload.
            If IsNothing(ProfileDataSet) Then LoadProfileSettings()
            If ProfileDataSet.Tables.Count = 0 Then LoadProfileSettings()
            intRows = ProfileDataSet.Tables(0).Rows.Count
            ' With zero rows the message is shown, but control still reaches the refresh and
            ' expand below.
            If intRows > 0 Then
                For i = 0 To intRows - 1
                    rdoQuery = ProfileDataSet.Tables(0).Rows(i)
                    Dim intProfileID As Integer = rdoQuery("ID")
                    Dim strdocTypeName As String
                    Dim strSampleFile As String = ""

                    If Not IsDBNull(rdoQuery("DocClassName")) Then
                        strdocTypeName = rdoQuery("DocClassName")
                        Dim intProjectID As Integer = rdoQuery("ID")
                        Dim blnbarcodes As Boolean = CBool(rdoQuery("MineBarcodes"))
                        Dim blnText As Boolean = CBool(rdoQuery("MineText"))
                        Dim blnSearchPDF As Boolean = CBool(rdoQuery("SearchablePDF"))
                        If Not IsDBNull(rdoQuery("SampleFile")) Then strSampleFile = rdoQuery("SampleFile")
                        Dim blnRedactionReplacement As Boolean = False
                        Dim strRedactionPolicy As String = ""
                        If Not IsDBNull(rdoQuery("WorkflowName")) Then
                            strRedactionPolicy = rdoQuery("WorkflowName")
                            If strRedactionPolicy.Length > 0 Then blnRedactionReplacement = True
                        End If

                        ' The image checks run in order and each later match overwrites the
                        ' earlier one, so the priority is redaction, then text, then barcodes,
                        ' then searchable PDF, then the default. For example, a row with
                        ' MineBarcodes and MineText both true gets the OCR image.
                        Dim node1 As New DevComponents.AdvTree.Node
                        ' The node shows the name without its extension; for example "Invoice.pdf"
                        ' appears as "Invoice", while the combo below keeps "Invoice.pdf".
                        node1.Text = Path.GetFileNameWithoutExtension(strdocTypeName)
                        node1.Tag = ""
                        node1.Image = My.Resources.PDF48
                        If blnSearchPDF Then node1.Image = My.Resources._42SearchablePDF
                        If blnbarcodes Then node1.Image = My.Resources._42barcode3
                        If blnText Then node1.Image = My.Resources._42OCRMining2
                        If blnRedactionReplacement Then node1.Image = My.Resources._42Redaction
                        node1.Style = AdvTreeDocTypes.Styles(0)
                        node1.Style.BackColor = Color.Transparent
                        node1.Style.BackColor2 = Color.Transparent
                        node1.Style.TextColor = Color.White
                        node1.CheckBoxVisible = False
                        ' Every profile node gets the same key string, so nodes are told apart by
                        ' their text, not by this key.
                        node1.DataKeyString = "DocType|0"
                        docNode.Nodes.Add(node1)
                        cmbBookmarkTypes.Items.Add(strdocTypeName)
                    End If
                Next
            Else
                MessageBox.Show("No template available!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

            AdvTreeDocTypes.Refresh()
            AdvTreeDocTypes.Nodes(0).ExpandAll()
        Catch ex As Exception
            popupWarning(ex.Message)
        End Try
    End Sub

#Region "Ribbon Index"
    ''' <summary>
    ''' Zone 1 is gated on the Pro or Enterprise edition, while zones 2 to 5 are gated on isFreemium
    ''' and the FeatureSet bits instead.
    ''' </summary>
    Private Sub btnEditZone1Regex_Click(sender As Object, e As EventArgs) Handles btnEditZone1Regex.Click
        Dim blnPlus As Boolean = (IRSession.FeatureSet And 3) <> 0
        If IRSession.ProEdition = False And IRSession.EntEdition = False Then
            popupFreemium("This feature is only available with Pro or Enterprise versions of " & Application.ProductName)
            Exit Sub
        End If

        ' The dialog is seeded with the zone's current rule, OCR character set and field name,
        ' taken from Fields(1).
        Dim dlgRegEx As New frmRegexEditor(MiningProps.Fields(1).RegexRule, MiningProps.Fields(1).ocrChars, MiningProps.Fields(1).Name)
        ' The zone number is set before ShowDialog, so it already holds the zone being edited
        ' while the dialog is open.
        mvarselectedzone = 1
        ' On OK, the form-level strOutbound values are copied to the label, to the in-memory field
        ' and to the database with the same zone number; any other result leaves all three
        ' unchanged.
        If dlgRegEx.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            lblZone1Regex.Text = strOutboundRegex
            lblZone1Regex.Visible = True
            MiningProps.Fields(1).ocrChars = strOutboundOCRChars
            MiningProps.Fields(1).RegexRule = strOutboundRegex
            DBUpdateZoneSettings(MiningProps.DocumentType, 1, strOutboundOCRChars, strOutboundFieldName, strOutboundRegex)
        End If
        ' A form shown with ShowDialog is not disposed when it closes, so it is disposed here
        ' explicitly.
        dlgRegEx.Dispose()
    End Sub

    Private Sub btnEditZone2Regex_Click(sender As Object, e As EventArgs) Handles btnEditZone2Regex.Click
        Dim blnPlus As Boolean = (IRSession.FeatureSet And 3) <> 0
        ' A freemium session, or FeatureSet with neither of its two low bits set, stops here
        ' before any dialog opens.
        If IRSession.isFreemium Or blnPlus = False Then
            popupFreemium("This feature is only available with licensed versions of " & Application.ProductName)
            Exit Sub
        End If
        Dim dlgRegEx As New frmRegexEditor(MiningProps.Fields(2).RegexRule, MiningProps.Fields(2).ocrChars, MiningProps.Fields(2).Name)
        mvarselectedzone = 2
        If dlgRegEx.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            lblZone2Regex.Text = strOutboundRegex
            lblZone2Regex.Visible = True
            MiningProps.Fields(2).ocrChars = strOutboundOCRChars
            MiningProps.Fields(2).RegexRule = strOutboundRegex
            DBUpdateZoneSettings(MiningProps.DocumentType, 2, strOutboundOCRChars, strOutboundFieldName, strOutboundRegex)
        End If
        dlgRegEx.Dispose()
    End Sub
    Private Sub btnEditZone3Regex_Click(sender As Object, e As EventArgs) Handles btnEditZone3Regex.Click
        Dim blnPlus As Boolean = (IRSession.FeatureSet And 3) <> 0
        If IRSession.isFreemium Or blnPlus = False Then
            popupFreemium("This feature is only available with licensed versions of " & Application.ProductName)
            Exit Sub
        End If
        Dim dlgRegEx As New frmRegexEditor(MiningProps.Fields(3).RegexRule, MiningProps.Fields(3).ocrChars, MiningProps.Fields(3).Name)
        mvarselectedzone = 3
        If dlgRegEx.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            lblZone3Regex.Text = strOutboundRegex
            lblZone3Regex.Visible = True
            MiningProps.Fields(3).ocrChars = strOutboundOCRChars
            MiningProps.Fields(3).RegexRule = strOutboundRegex
            DBUpdateZoneSettings(MiningProps.DocumentType, 3, strOutboundOCRChars, strOutboundFieldName, strOutboundRegex)
        End If
        dlgRegEx.Dispose()
    End Sub

    Private Sub btnEditZone4Regex_Click(sender As Object, e As EventArgs) Handles btnEditZone4Regex.Click
        Dim blnPlus As Boolean = (IRSession.FeatureSet And 3) <> 0
        If IRSession.isFreemium Or blnPlus = False Then
            popupFreemium("This feature is only available with licensed versions of " & Application.ProductName)
            Exit Sub
        End If
        Dim dlgRegEx As New frmRegexEditor(MiningProps.Fields(4).RegexRule, MiningProps.Fields(4).ocrChars, MiningProps.Fields(4).Name)
        mvarselectedzone = 4
        If dlgRegEx.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            lblZone4Regex.Text = strOutboundRegex
            lblZone4Regex.Visible = True
            MiningProps.Fields(4).ocrChars = strOutboundOCRChars
            MiningProps.Fields(4).RegexRule = strOutboundRegex
            DBUpdateZoneSettings(MiningProps.DocumentType, 4, strOutboundOCRChars, strOutboundFieldName, strOutboundRegex)
        End If
        dlgRegEx.Dispose()
    End Sub

    Private Sub btnEditZone5Regex_Click(sender As Object, e As EventArgs) Handles btnEditZone5Regex.Click
        Dim blnPlus As Boolean = (IRSession.FeatureSet And 3) <> 0
        If IRSession.isFreemium Or blnPlus = False Then
            popupFreemium("This feature is only available with licensed versions of " & Application.ProductName)
            Exit Sub
        End If
        Dim dlgRegEx As New frmRegexEditor(MiningProps.Fields(5).RegexRule, MiningProps.Fields(5).ocrChars, MiningProps.Fields(5).Name)

        mvarselectedzone = 5

        If dlgRegEx.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            lblZone5Regex.Text = strOutboundRegex
            lblZone5Regex.Visible = True
            MiningProps.Fields(5).ocrChars = strOutboundOCRChars
            MiningProps.Fields(5).RegexRule = strOutboundRegex
            ' The zone number passed to DBUpdateZoneSettings must match the Fields index used
            ' above, or the database and memory would describe different zones.
            DBUpdateZoneSettings(MiningProps.DocumentType, 5, strOutboundOCRChars, strOutboundFieldName, strOutboundRegex)
        End If
        dlgRegEx.Dispose()
    End Sub
    Private Sub chkSaveXMLDoctype_CheckedChanged(sender As Object, e As EventArgs) Handles chkSaveXMLDocType.CheckedChanged
        ' The checkbox state is copied into MiningProps at once, with no separate save step.
        MiningProps.SaveXML = chkSaveXMLDocType.Checked
    End Sub

    Private Sub chkSaveCSVDoctype_CheckedChanged(sender As Object, e As EventArgs) Handles chkSaveCSVDocType.CheckedChanged
        MiningProps.SaveCSV = chkSaveCSVDocType.Checked
    End Sub
    Private Sub TreeGXResults_NodeClick(sender As Object, e As TreeGXNodeMouseEventArgs) Handles treeGXResults.NodeClick

        Try
            Dim strFilePath As String
            Dim strResults As String
            Dim intDataset As Integer = 0
            ' The node's Tag holds the file path, and DataKeyString holds the pipe-delimited field
            ' values used further down.
            strFilePath = treeGXResults.SelectedNode.Tag
            strResults = treeGXResults.SelectedNode.DataKeyString
            Threading.Thread.Sleep(100)
            ' A Tag that is not an existing path is treated as a name inside the EldaDor8 results
            ' folder.
            If Not File.Exists(strFilePath) Then strFilePath = "c:\program Files (x86)\EldaDor8\Results\" & strFilePath
            If File.Exists(strFilePath) Then
                Me.Cursor = Cursors.AppStarting
                ' The file is first shown as it is; converted formats are then shown again from
                ' the temporary PDF below.
                GdViewerIndexing.DisplayFromFile(strFilePath)

                lblIndexingPage.Text = "Page" & vbCrLf & "1 of " & GdViewerIndexing.PageCount.ToString
                System.Windows.Forms.Application.DoEvents()

                CurrentDoc.FileName = strFilePath
                CurrentDoc.DocTitle = Path.GetFileNameWithoutExtension(strFilePath)
                ' For example, C:\in\memo.docx maps to Temp_Path() & "memo.pdf", so two sources
                ' with the same base name share one temporary file.
                Dim strNewTempPDF As String = Temp_Path() & Path.GetFileNameWithoutExtension(strFilePath) & ".pdf"
                Dim strExt = Path.GetExtension(strFilePath).ToUpper
                Select Case strExt
                    Case ".DOCX", ".DOC", ".RTF"
                        Dim strFileType As String = "text"
                        Me.Cursor = Cursors.WaitCursor
                        IRServices.ConvertRTFDocxtoPDF(strFilePath, strNewTempPDF)
                        strFilePath = strNewTempPDF
                    Case ".HTML", ".HTM"
                        Me.Cursor = Cursors.WaitCursor
                        IRServices.COnvertHTMLtoPDF(strFilePath, strNewTempPDF)
                        strFilePath = strNewTempPDF
                    Case ".TIF", ".TIFF", ".JPG", ".JPEG", ".PNG"
                        Dim strFileType As String = "image"
                        Dim intPageCount As Integer
                        Me.Cursor = Cursors.WaitCursor
                        IRServices.ConvertImageToPDF(strFilePath, strNewTempPDF, IRSession.RenderDPI, intPageCount)
                        strFilePath = strNewTempPDF
                End Select
                ' The path equals the temporary name only after a conversion branch ran; a .pdf or
                ' any unlisted extension keeps the first display.
                If strFilePath = strNewTempPDF Then
                    GdViewerIndexing.DisplayFromFile(strFilePath)
                    lblIndexingPage.Text = "Page" & vbCrLf & "1 of " & GdViewerIndexing.PageCount.ToString
                End If
                ' Navigation is reset to page 1: Previous is off, and Next is on only when there
                ' is more than one page.
                btnIndexPrevPage.Enabled = False
                If GdViewerIndexing.PageCount > 1 Then
                    btnIndexNextPage.Enabled = True
                Else
                    btnIndexNextPage.Enabled = False
                End If
                blnIndexingTree = True
                Me.Cursor = Cursors.Default
            Else
                popupWarning("File Not found " & strFilePath)

            End If
            ' This step runs even when the file was not found, filling the text and combo boxes
            ' from strResults as long as search mode is on and no indexing is in progress.
            If chkFeatSearch.Checked = True And CurrentDoc.isIndexing = False Then

                For Each unit As Control In PanelIndexFile.Controls
                    If TypeOf unit Is TextBox Or TypeOf unit Is ComboBox Then
                        ' Each text or combo box takes the next delimited value by index,
                        ' following the order of PanelIndexFile.Controls, so reordering those
                        ' controls changes which value lands where.
                        unit.Text = GetDataKey(strResults, intDataset, "|")
                        intDataset += 1
                    End If
                Next

            End If
            ' If anything above throws, the exception is reported and this tab switch is skipped.
            tabMain.SelectedTab = TabItemIndexingUI

        Catch ex As Exception
            Me.Cursor = Cursors.Default
            popupWarning(ex.Message)
        End Try

    End Sub

    Private Sub btnResultsZoomIn_Click(sender As Object, e As EventArgs) Handles btnZoomSearchIn.Click
        ' Each step scales the zoom by 1.25, so one zoom in from 1.0 gives 1.25, and one zoom out
        ' returns it to 1.0.
        treeGXResults.Zoom = treeGXResults.Zoom * 1.25
    End Sub
    Private Sub btnResultsZoomOut_Click(sender As Object, e As EventArgs) Handles btnZoomSearchOut.Click
        treeGXResults.Zoom = treeGXResults.Zoom / 1.25
    End Sub

#End Region

#Region "Watch Tab"
    Private Sub TabIWatching_Click(sender As Object, e As EventArgs) Handles TabItemWatching.Click
        ' The main splitter is moved to 25 and the menu panel is hidden before the watch view is
        ' built or shown again.
        scMain.Top = 25

        HideMenuPanel()
        LoadWatch()

    End Sub
    Private Sub LoadWatch()
        Try
            DisableAnimations()

            If IRSession.ProEdition = False And IRSession.EntEdition = False Then
                ' The profile count is the number of children under the first tree node, as built
                ' by reloadCurrentDBDocTypes; this step only warns and limits nothing itself.
                If AdvTreeDocTypes.Nodes(0).Nodes.Count > 3 Then
                    popupNotification("This License only supports processing 3 document profiles.  Only 3 will be processed.")
                End If
            End If
            Dim intCount As Integer
            ' A watch form already in the panel (perhaps watching) is shown again; a new one is
            ' created and added only on the first call.
            If TabControlPanelWatch.Controls.OfType(Of frmWatchFolder).Any Then
                tabMain.SelectedTab = TabItemWatch
                CollapseMenuPanel()
                Exit Sub
            End If
            Dim frmWatch2 As New frmWatchFolder

            ' Each tile shows the database count for one status, wrapped in bold markup with a +8
            ' font size.
            intCount = dbGetDocStatusCount("QC")
            frmWatch2.mtQA.Text = "<b><font size=" & ControlChars.Quote & "+8" & ControlChars.Quote & "> " & intCount.ToString & "</font><br/></b>"

            intCount = dbGetDocStatusCount("Completed")
            frmWatch2.mtProcessed.Text = "<b><font size=" & ControlChars.Quote & "+8" & ControlChars.Quote & "> " & intCount.ToString & "</font><br/></b>"

            intCount = dbGetDocStatusCount("Rejected")
            frmWatch2.mtRejects.Text = "<b><font size=" & ControlChars.Quote & "+8" & ControlChars.Quote & "> " & intCount.ToString & "</font><br/></b>"

            intCount = dbGetDocStatusCount("Pending")
            frmWatch2.mtPendingTasks.Text = "<b><font size=" & ControlChars.Quote & "+8" & ControlChars.Quote & "> " & intCount.ToString & "</font><br/></b>"

            tabMain.SelectedTab = TabItemWatch

            DisableAnimations()
            frmWatch2.ShowInTaskbar = False
            frmWatch2.FormBorderStyle = FormBorderStyle.None
            frmWatch2.ControlBox = False
            ' TopLevel must be False before a Form can be added to another control's Controls
            ' collection; otherwise WinForms throws.
            frmWatch2.TopLevel = False
            frmWatch2.Text = ""
            frmWatch2.Visible = True
            frmWatch2.Left = 0
            frmWatch2.Dock = DockStyle.Fill
            frmWatch2.Top = 0
            TabControlPanelWatch.Controls.Add(frmWatch2)
            tabMain.SelectedTab = TabItemWatch
            CollapseMenuPanel()
            ' The handler is attached only when a new watch form is created, and the early exit
            ' above keeps a second one from being built, so the event is not subscribed twice.
            AddHandler frmWatch2.FileSenttoQA, AddressOf FileSenttoQA
        Catch ex As Exception
            popupWarning(ex.Message)
        End Try

    End Sub

#End Region

#Region "QC Processing"
    Private Sub intExtractionConfidence_ValueChanged(sender As Object, e As EventArgs) Handles intExtractionConfidence.ValueChanged
        ' The value stored here is the threshold that the QA node click passes to
        ' dbGetQAFileResults and DBDisplayQAResults.
        MiningProps.QAConfidence = intExtractionConfidence.Value
    End Sub
    Private Sub cmbWorkflows_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbWorkflows.SelectedIndexChanged
        MiningProps.WorkflowName = cmbWorkflows.Text

    End Sub

    Private Sub TabItemQA_Click(sender As Object, e As EventArgs) Handles mtQA.Click, RibbonTabQuality.Click

        ' Non-Pro, non-Enterprise sessions are stopped before any tree or layout change is made.
        If IRSession.ProEdition = False And IRSession.EntEdition = False Then
            popupFreemium("QA Processing is only available with Pro or Enterprise versions of " & Application.ProductName)
            Exit Sub
        End If
        scHome.SplitterDistance = 105
        Try
            Dim intCount As Integer = DBFillTreeWithQA(TreeGXQA)

            mtQA.Text = "<br/><b><font size=" & ControlChars.Quote & "+8" & ControlChars.Quote & "> " & intCount.ToString & "</font><br/></b>"
            tabMain.SelectedTab = TabItemIndexingUI

            btnSkipFile.Visible = False
            btnIndexDoc.Visible = False
            ExpandMenuPanel()
            ' Of the three indexing mode flags, only QCIndexing is left true, marking the indexing
            ' tab as reviewing QA files.
            IRSession.DBIndexing = False
            IRSession.FileIndexing = False
            IRSession.QCIndexing = True
            btnRemove2.Enabled = True

            mtQA.Text = "<br/><b><font size=" & ControlChars.Quote & "+8" & ControlChars.Quote & "> " & intCount.ToString & "</font><br/></b>"

            mtQA.Refresh()
            scIndexing2.Panel1Collapsed = False

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Called through the watch form's FileSenttoQA event, this refills the QA tree and updates the
    ''' QA tile count; any error is ignored.
    ''' </summary>
    Private Sub FileSenttoQA(InGUID As String)

        Try
            Dim intCount As Integer = DBFillTreeWithQA(TreeGXQA)
            mtQA.Text = "<br/><b><font size=" & ControlChars.Quote & "+8" & ControlChars.Quote & "> " & intCount.ToString & "</font><br/></b>"

        Catch ex As Exception
        End Try


    End Sub
    Private Sub TreeGXQA_NodeClick(sender As Object, e As TreeGXNodeMouseEventArgs) Handles TreeGXQA.NodeClick
        Try
            Dim strGuid As String = ""
            Dim intPageNo As Integer = 0
            Dim strBadmessage As String = ""
            Dim strQADoctypeName As String = ""
            Dim strQASearchablePDF As String = ""
            Dim strRejectNotes As String = ""
            Dim strFileSource As String = ""
            Dim strOriginalFileSource As String = ""
            Dim strconfidence As String = ""
            Dim stroriginalFilename As String = ""
            Dim strProducedJSON As String
            ' A node with no Tag leaves the GUID empty, and that empty value is still passed to
            ' the database lookup.
            If IsNothing(TreeGXQA.SelectedNode.Tag) = False Then
                strGuid = TreeGXQA.SelectedNode.Tag
            End If


            'Get Results from QC
            Call dbGetQAFileResults(strGuid, strFileSource, strQADoctypeName, strQASearchablePDF, strconfidence, strRejectNotes, strOriginalFileSource, stroriginalFilename, strBadmessage, MiningProps.QAConfidence)
            'Load Profile Settings
            Call LoadProfileDBSettings(strQADoctypeName, MiningProps)
            'Create the connector dataset
            Call CreateDataTypeDS(MiningProps)
            ' Clearing isIndexing lets the results-tree click fill the index fields while a QA
            ' file is loaded.
            CurrentDoc.isIndexing = False
            'display the file
            ActiveFile.SplitNumber = 1
            'Shows the btns in the ui for this file
            LoadUI()
            btnReject2.Enabled = True
            btnRelease2.Enabled = True


            'Load Search results
            Call loadQCUI(strQASearchablePDF, strconfidence, strRejectNotes, strQADoctypeName, strBadmessage)
            ' The viewer and the shared PDF object are closed before a new file is loaded into
            ' them.
            GdViewerIndexing.CloseDocument()
            GdViewerIndexing.Clear()
            GDcurrentPDF.CloseDocument()
            Dim strRedactedFile As String = strFileSource
            GDcurrentPDF.CloseDocument()
            Dim intImageID As Integer
            Dim strNewFilepath As String

            ' For example, D:\qa\scan.pdf.rejected becomes scan.pdf in the temporary folder; an
            ' existing copy there is reused and not overwritten.
            If Path.GetExtension(strRedactedFile).ToLower = ".rejected" Then
                strNewFilepath = Replace(strRedactedFile, ".rejected", "")
                strNewFilepath = Temp_Path() & IO.Path.GetFileName(strNewFilepath)
                If File.Exists(strNewFilepath) = False Then
                    File.Copy(strRedactedFile, strNewFilepath)
                End If
                strRedactedFile = strNewFilepath
            End If

            ' OriginalFile points at the temporary copy when the source was a .rejected file.
            ActiveFile.OriginalFile = strRedactedFile

            If File.Exists(strRedactedFile) = True Then
                ' A PDF is loaded into GDcurrentPDF so its pages can be rendered later; any other
                ' file is shown directly and kept as ActiveImage.
                If Path.GetExtension(strRedactedFile).ToLower = ".pdf" Then
                    GDcurrentPDF.LoadFromFile(strRedactedFile, False)
                    ActiveFile.SourcePDF = strRedactedFile
                    GdViewerIndexing.DisplayFromGdPicturePDF(GDcurrentPDF)
                Else
                    GdViewerIndexing.DisplayFromFile(strRedactedFile)
                    ActiveFile.ActiveImage = strRedactedFile
                End If

                GdViewerIndexing.DisplayFirstPage()
            Else
                popupNotification("The QA File " & strRedactedFile & " does not exist")
            End If
            Dim intWidth As Single
            Dim intHeight As Single

            ' The page size is read only when the last PDF call succeeded, and any nonzero status
            ' adds a load failure line to the message.
            If GDcurrentPDF.GetStat = GdPicture14.GdPictureStatus.OK Then

                intWidth = GDcurrentPDF.GetPageWidth
                intHeight = GDcurrentPDF.GetPageHeight
            End If
            If CInt(GDcurrentPDF.GetStat) <> 0 Then
                strBadmessage += vbCrLf & "The file in QC could Not be loaded."
            End If
            tabMain.SelectedTab = TabItemIndexingUI

            If MiningProps.TextMining = True Then
                GroupIndexFile.Visible = True
                DBDisplayQAResults(strQASearchablePDF, strconfidence, MiningProps.QAConfidence, PanelIndexFile)
            End If

            ' DocTypeProps must be loaded before the barcode block, because its MinLength and
            ' MaxLength are checked there.
            DocTypeProps = LoadProcessingSettings(strQADoctypeName)

            ' For a .pdf this renders a page of GDcurrentPDF at RenderDPI; an image file is loaded
            ' directly. The image is saved into a TIFF with a fresh GUID name, and
            ' barcodes are read from that file rather than from the source; it is deleted once read.
            If MiningProps.BarcodeMining = True Then
                Dim newJob As String = Temp_Path() & "\" & Guid.NewGuid.ToString & ".tif"
                If Path.GetExtension(strRedactedFile).ToLower = ".pdf" Then
                    ' Only one page is rendered at RenderDPI, and that single page is the one
                    ' whose barcodes are read.
                    intImageID = GDcurrentPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True)
                Else
                    intImageID = _gdPictureImaging.CreateGdPictureImageFromFile(strRedactedFile)
                End If
                _gdPictureImaging.TiffSaveAsMultiPageFile(intImageID, newJob, GdPicture14.TiffCompression.TiffCompressionAUTO)
                ' The TIFF is closed and the image handle released before reading, so the file can
                ' be deleted right after.
                _gdPictureImaging.TiffCloseMultiPageFile(intImageID)
                _gdPictureImaging.ReleaseGdPictureImage(intImageID)
                IRServices.ReadBarcodes(newJob, 1, intPageNo)
                File.Delete(newJob)

                ' For example, with MinLength 5 and MaxLength 10, a barcode "ABC" of length 3 adds
                ' the out-of-range note to the message.
                If IRServices.PageData(1) <> "" Then
                    strProducedJSON = IRServices.PageBarcodePositions(1)

                    strconfidence = IRServices.PageConfidence(1)
                    Dim strbarcodetype As String = IRServices.PageBarcodeType(1)
                    Dim strbarcode As String = IRServices.PageData(1)
                    strBadmessage = "No barcodes found on page 1 but found " & strbarcodetype & " confidence " & strconfidence
                    If strbarcode.Length < DocTypeProps.MinLength Or strbarcode.Length > DocTypeProps.MaxLength Then
                        strBadmessage += " Resulting vbalues length is not in Min or Max range."
                    End If

                End If
                ' The regions from the position JSON are drawn over the viewer, and the fields are
                ' shown again with the barcode confidence in place of the stored one.
                Call displayBarcodeRegionsinViewer(GDcurrentPDF, strProducedJSON, strconfidence, GdViewerIndexing)

                DBDisplayQAResults(strQASearchablePDF, strconfidence, MiningProps.QAConfidence, PanelIndexFile)
                Me.Cursor = Cursors.Default
            End If
            Me.Cursor = Cursors.Default
            ' Navigation and the page label are reset to page 1 for the file just displayed.
            btnIndexPrevPage.Enabled = False
            If GdViewerIndexing.PageCount > 1 Then
                btnIndexNextPage.Enabled = True
            Else
                btnIndexNextPage.Enabled = False
            End If
            lblIndexingPage.Text = "Page" & vbCrLf & "1 of " & GdViewerIndexing.PageCount.ToString
        Catch ex As Exception
            ' An error here only restores the cursor; no message is shown, and the view may be
            ' left partly loaded.
            Me.Cursor = Cursors.Default
        End Try

    End Sub

#End Region
End Class
