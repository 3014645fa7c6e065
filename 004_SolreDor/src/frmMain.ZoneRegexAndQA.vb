' Handles the main form's profile list, the five zone regex editors, the embedded watch-folder
' view and the quality-control review pane. Profile rows from ModuleStartUp.ProfileDataSet fill a
' tree and a bookmark combo. Each zone button opens frmRegexEditor and copies the form-level
' outbound values into MiningProps.Fields and the database. Every QC entry point (tab click,
' reload buttons, node click, the FileSenttoQA event) refills or reads TreeGXQA and ends in
' SelectQANode, which marks the file Releasing, loads its data, opens it in the viewers and lays
' out the result panels. MiningProps and ProfileDataSet are shared state: CreateDataTypeDS
' replaces ProfileDataSet's tables with a zone-field table, which is why reloadCurrentDBDocTypes
' calls LoadProfileSettings before it reads table 0.
Imports System.IO
Imports GdPicture14
Imports SolreDor.EldaDorLib
Imports DevComponents.DotNetBar
Imports DevComponents.AdvTree
Imports DevComponents.Tree
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports DevComponents.DotNetBar.Controls
Imports System.Drawing.Printing
Imports System.Reflection
Imports Newtonsoft.Json

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rebuilds the children of the first root node of AdvTreeDocTypes and the items of
    ''' cmbBookmarkTypes from table 0 of ProfileDataSet. Both are cleared first, so repeated calls
    ''' do not duplicate entries. A row with a null DocClassName is skipped entirely. Every other
    ''' row adds one node and one combo item, which keeps the tree and the combo in the same order.
    ''' </summary>
    Private Sub reloadCurrentDBDocTypes()
        Try
            Dim myCount As Integer = 0
            Dim myParent As DevComponents.AdvTree.Node = AdvTreeDocTypes.Nodes(0)
            myParent.Nodes.Clear()
            cmbBookmarkTypes.Items.Clear()
            Dim newCheckedCell As DevComponents.Tree.Cell = New DevComponents.Tree.Cell()

            Dim newCell As DevComponents.Tree.Cell = New DevComponents.Tree.Cell()
            myCount = ModuleStartUp.ProfileDataSet.Tables(0).Rows.Count
            LoadProfileSettings()
            ' The count is read again after LoadProfileSettings, so the loop uses whatever rows
            ' that call leaves in table 0.
            myCount = ModuleStartUp.ProfileDataSet.Tables(0).Rows.Count
            ' When table 0 has no rows, an error box is shown, but the code still reaches the
            ' refresh and expand below, leaving the root with no children.
            If myCount > 0 Then
                For i = 0 To myCount - 1
                    Dim tmpRow = ModuleStartUp.ProfileDataSet.Tables(0).Rows(i)
                    Dim myID = CInt(tmpRow.Item("ID"))
                    If Not IsDBNull(tmpRow.Item("DocClassName")) Then
                        Dim myProfileName = CType(tmpRow.Item("DocClassName"), String)
                        Dim myDocID = CInt(tmpRow.Item("ID"))
                        ' CBool throws on DBNull, so a null in any of these three columns sends
                        ' control to the Catch. The message is shown and the remaining rows are
                        ' not added.
                        Dim MineBarcodes As Boolean = CBool(tmpRow.Item("MineBarcodes"))
                        Dim MineText As Boolean = CBool(tmpRow.Item("MineText"))
                        Dim SearchablePDF As Boolean = CBool(tmpRow.Item("SearchablePDF"))
                        If Not IsDBNull(tmpRow.Item("SampleFile")) Then
                            Dim SampleFile = CStr(tmpRow.Item("SampleFile"))
                        End If
                        Dim blnIsPrivacy = False
                        ' A non-empty WorkflowName marks the profile for the privacy icon.
                        If Not IsDBNull(tmpRow.Item("WorkflowName")) Then
                            If CType(tmpRow.Item("WorkflowName"), String).Length > 0 Then
                                blnIsPrivacy = True
                            End If
                        End If
                        ' The node text drops any extension, so "Invoice.pdf" shows as "Invoice",
                        ' while the combo below receives the full DocClassName.
                        Dim myNode As New DevComponents.AdvTree.Node With {.Text = Path.GetFileNameWithoutExtension(myProfileName), .Tag = ""}
                        ' The icon checks run in rising priority because each true flag overwrites
                        ' the image. A profile with both SearchablePDF and MineBarcodes shows the
                        ' barcode icon, and a workflow name overrides all the others.
                        myNode.Image = My.Resources.Resources.PDF48
                        If SearchablePDF = True Then
                            myNode.Image = My.Resources.Resources._42SearchablePDF
                        End If
                        If MineBarcodes = True Then
                            myNode.Image = My.Resources.Resources._42barcode3
                        End If
                        If MineText = True Then
                            myNode.Image = My.Resources.Resources._42OCRMining2
                        End If
                        If blnIsPrivacy = True Then
                            myNode.Image = My.Resources.Resources._42PrivacyInspector
                        End If
                        ' Style is assigned the tree's Styles(0) object itself, so the colour
                        ' settings below are made on that shared style object.
                        myNode.Style = AdvTreeDocTypes.Styles(0)
                        myNode.Style.BackColor = Color.Transparent
                        myNode.Style.BackColor2 = Color.Transparent
                        myNode.Style.TextColor = Color.White
                        myNode.CheckBoxVisible = False
                        ' Every profile node gets the same fixed key "DocType|0"; the row ID is
                        ' not encoded in it.
                        myNode.DataKeyString = "DocType|" & 0
                        myParent.Nodes.Add(myNode)
                        cmbBookmarkTypes.Items.Add(myProfileName)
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

    ''' <summary>
    ''' Opens the regex editor seeded with field 1's current rule, OCR characters and name. On OK,
    ''' the new values are read from the form-level strOutboundRegex, strOutboundOCRChars and
    ''' strOutboundFieldName, not from the dialog object. They are applied to the label, to
    ''' MiningProps.Fields(1) and to the database, in that order. Cancel changes nothing. The editor
    ''' is disposed on both paths, because a form shown with ShowDialog is not disposed on close.
    ''' This zone is gated on ZoneOCR alone.
    ''' </summary>
    Private Sub btnEditZone1Regex_Click(sender As Object, e As EventArgs) Handles btnEditZone1Regex.Click
        If IRSession.ZoneOCR = False Then
            popupFreemium("This feature is only available with Advanced versions of " & Application.ProductName)
            Return
        End If
        Dim myRumor = New frmRegexEditor(MiningProps.Fields(1).RegexRule, MiningProps.Fields(1).ocrChars, MiningProps.Fields(1).Name)
        ' mvarselectedzone is set before ShowDialog, so it already holds 1 while the editor is
        ' open.
        mvarselectedzone = 1
        If myRumor.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            lblZone1Regex.Text = strOutboundRegex
            lblZone1Regex.Visible = True
            MiningProps.Fields(1).ocrChars = strOutboundOCRChars
            MiningProps.Fields(1).RegexRule = strOutboundRegex

            ' The row is keyed by MiningProps.DocumentType and zone index 1. The edited field name
            ' goes only to the database; MiningProps.Fields(1).Name is not updated here.
            DBUpdateZoneSettings(MiningProps.DocumentType, 1, strOutboundOCRChars, strOutboundFieldName, strOutboundRegex)
        End If
        myRumor.Dispose()
    End Sub

    ''' <summary>
    ''' Same flow for zone 2, and this gate also turns away freemium sessions. The index 2 appears
    ''' in the Fields lookups, the label, mvarselectedzone and the database call. All of them must
    ''' agree, or the rule is stored against a different zone.
    ''' </summary>
    Private Sub btnEditZone2Regex_Click(sender As Object, e As EventArgs) Handles btnEditZone2Regex.Click
        If IRSession.isFreemium = True Or IRSession.ZoneOCR = False Then
            popupFreemium("This feature is only available with licensed versions of " & Application.ProductName)
            Return
        End If
        Dim myRumor = New frmRegexEditor(MiningProps.Fields(2).RegexRule, MiningProps.Fields(2).ocrChars, MiningProps.Fields(2).Name)
        mvarselectedzone = 2
        If myRumor.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            lblZone2Regex.Text = strOutboundRegex
            lblZone2Regex.Visible = True
            MiningProps.Fields(2).ocrChars = strOutboundOCRChars
            MiningProps.Fields(2).RegexRule = strOutboundRegex

            DBUpdateZoneSettings(MiningProps.DocumentType, 2, strOutboundOCRChars, strOutboundFieldName, strOutboundRegex)
        End If
        myRumor.Dispose()
    End Sub

    ''' <summary>
    ''' Zone 3 version of the same flow. Every index in it must stay 3.
    ''' </summary>
    Private Sub btnEditZone3Regex_Click(sender As Object, e As EventArgs) Handles btnEditZone3Regex.Click
        If IRSession.isFreemium = True Or IRSession.ZoneOCR = False Then
            popupFreemium("This feature is only available with licensed versions of " & Application.ProductName)
            Return
        End If
        Dim myRumor = New frmRegexEditor(MiningProps.Fields(3).RegexRule, MiningProps.Fields(3).ocrChars, MiningProps.Fields(3).Name)
        mvarselectedzone = 3
        If myRumor.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            lblZone3Regex.Text = strOutboundRegex
            lblZone3Regex.Visible = True
            MiningProps.Fields(3).ocrChars = strOutboundOCRChars
            MiningProps.Fields(3).RegexRule = strOutboundRegex

            DBUpdateZoneSettings(MiningProps.DocumentType, 3, strOutboundOCRChars, strOutboundFieldName, strOutboundRegex)
        End If
        myRumor.Dispose()
    End Sub

    ''' <summary>
    ''' Zone 4 version. MiningProps.Fields is indexed directly from 1, so index 4 must exist in it.
    ''' </summary>
    Private Sub btnEditZone4Regex_Click(sender As Object, e As EventArgs) Handles btnEditZone4Regex.Click
        If IRSession.isFreemium = True Or IRSession.ZoneOCR = False Then
            popupFreemium("This feature is only available with licensed versions of " & Application.ProductName)
            Return
        End If
        Dim myRumor = New frmRegexEditor(MiningProps.Fields(4).RegexRule, MiningProps.Fields(4).ocrChars, MiningProps.Fields(4).Name)
        mvarselectedzone = 4
        If myRumor.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            lblZone4Regex.Text = strOutboundRegex
            lblZone4Regex.Visible = True
            MiningProps.Fields(4).ocrChars = strOutboundOCRChars
            MiningProps.Fields(4).RegexRule = strOutboundRegex

            DBUpdateZoneSettings(MiningProps.DocumentType, 4, strOutboundOCRChars, strOutboundFieldName, strOutboundRegex)
        End If
        myRumor.Dispose()
    End Sub

    ''' <summary>
    ''' Last of the five zone handlers. Five is also the loop bound in CreateDataTypeDS and
    ''' displayQARegionsinViewer, so adding a sixth zone means changing those loops too.
    ''' </summary>
    Private Sub btnEditZone5Regex_Click(sender As Object, e As EventArgs) Handles btnEditZone5Regex.Click
        If IRSession.isFreemium = True Or IRSession.ZoneOCR = False Then
            popupFreemium("This feature is only available with licensed versions of " & Application.ProductName)
            Return
        End If
        Dim myRumor = New frmRegexEditor(MiningProps.Fields(5).RegexRule, MiningProps.Fields(5).ocrChars, MiningProps.Fields(5).Name)
        mvarselectedzone = 5
        If myRumor.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            lblZone5Regex.Text = strOutboundRegex
            lblZone5Regex.Visible = True
            MiningProps.Fields(5).ocrChars = strOutboundOCRChars
            MiningProps.Fields(5).RegexRule = strOutboundRegex

            DBUpdateZoneSettings(MiningProps.DocumentType, 5, strOutboundOCRChars, strOutboundFieldName, strOutboundRegex)
        End If

        myRumor.Dispose()
    End Sub

    ''' <summary>
    ''' Hides the menu panel, then either re-shows the existing watch view or builds it.
    ''' </summary>
    Private Sub TabIWatching_Click(sender As Object, e As EventArgs) Handles TabItemWatching.Click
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
            If Not (ModCCP.IRSession.ProEdition Or ModCCP.IRSession.EntEdition) Then
                ' Counts the profile nodes built by reloadCurrentDBDocTypes. With 4 or more, the
                ' notice appears on every call, including calls that only re-show an existing
                ' watch form.
                If 3 < AdvTreeDocTypes.Nodes(0).Nodes.Count Then
                    popupNotification("This License only supports processing 3 document profiles.  Only 3 will be processed.")
                End If
            End If
            Dim intcount = 0
            ' Only one frmWatchFolder is ever added. If the panel already holds one, the method
            ' selects the tab and exits before any counts are queried, so the tiles keep their
            ' first-load numbers.
            If TabControlPanelWatch.Controls.OfType(Of frmWatchFolder).Any Then
                tabMain.SelectedTab = Me.TabItemWatch
                CollapseMenuPanel()
                Exit Sub
            End If
            Dim chWatch As New frmWatchFolder()
            ' Four status counts are read from the database and written into the tiles as markup.
            ' For example, 12 documents in QC gives "<b><font size="+8"> 12</font><br/></b>".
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
            ' The taskbar entry, border and control box are removed so the docked form looks like
            ' part of the tab page.
            chWatch.ShowInTaskbar = False
            chWatch.FormBorderStyle = FormBorderStyle.None
            chWatch.ControlBox = False
            ' A Form must stop being top-level before it can be added to another control's
            ' Controls collection.
            chWatch.TopLevel = False
            chWatch.Text = ""
            chWatch.Visible = True
            chWatch.Left = 0
            ' With Dock set to Fill, the Left and Top values are overridden once the form sits in
            ' the panel.
            chWatch.Dock = DockStyle.Fill
            chWatch.Top = 0

            Me.TabControlPanelWatch.Controls.Add(chWatch)
            tabMain.SelectedTab = Me.TabItemWatch
            CollapseMenuPanel()
            ' The handler is attached only on the creation path, so each watch form instance
            ' raises into FileSenttoQA through a single subscription.
            AddHandler chWatch.FileSenttoQA, AddressOf FileSenttoQA
        Catch ex As Exception
            popupWarning(ex.Message)
        End Try
    End Sub

    Private Sub intExtractionConfidence_ValueChanged(sender As Object, e As EventArgs) Handles intExtractionConfidence.ValueChanged
        ' The value is copied on every change and later passed to dbGetQAFileResults and
        ' DBDisplayQAResults in SelectQANode.
        MiningProps.QAConfidence = intExtractionConfidence.Value
    End Sub

    Private Sub cmbWorkflows_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbWorkflows.SelectedIndexChanged
        ' Only a change of selected index copies the text; typing without selecting an item does
        ' not raise this event.
        MiningProps.WorkflowName = cmbWorkflows.Text
    End Sub


    ''' <summary>
    ''' Opens the QC view by setting the splitter, the left QC tab and the annotations tab. TreeGXQA
    ''' is filled only when its root has no children, so later visits keep the existing list;
    ''' BtnQcReload_Click is the path that refills it.
    ''' </summary>
    Private Sub TabItemQA_Click(sender As Object, e As EventArgs) Handles RibbonTabQuality.Click, btnQCViewer.Click
        scHome.SplitterDistance = 105
        TabControlLeft.SelectedTab = TabLeftQC
        tabMain.SelectedTab = TabItemAnnotations
        scMain.Panel1Collapsed = False
        Dim strfile As String
        If TreeGXQA.Nodes(0).Nodes.Count = 0 Then
            Dim mycounter1 As Integer
            Dim mycounter2 As Integer
            ' The two counters passed here feed two tiles: the first goes to the cloud QA tile and
            ' the second to the indexing tile.
            DBFillTreeWithQC(TreeGXQA, mycounter1, mycounter2)
            tsProgressBar.Visible = False
            Me.Cursor = Cursors.Default

            ' These mode flags are set before SelectQANode runs, because it branches on QCIndexing
            ' to load infraction data instead of mining results.
            IRSession.FileIndexing = False
            IRSession.QCIndexing = True
            mtItemCloudQA.Text = "<br/><b><font size=" & Chr(34) & "+8" & Chr(34) & "> " & mycounter1.ToString & "</font><br/></b>"
            mtItemCloudQA.Refresh()
            mtitemCloudIndexing.Text = "<br/><b><font size=" & Chr(34) & "+8" & Chr(34) & "> " & mycounter2.ToString & "</font><br/></b>"
            mtitemCloudIndexing.Refresh()

            ' The first QC file is opened automatically. Its node Tag string is the key that
            ' SelectQANode uses for database lookups and for the temp file name.
            If TreeGXQA.Nodes(0).Nodes.Count > 0 Then
                TreeGXQA.SelectedNode = TreeGXQA.Nodes(0).Nodes(0)
                strfile = TreeGXQA.SelectedNode.Tag
                SelectQANode(strfile)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Reload shared by four buttons, and allowed only when isPrivacy is set. Before the refill,
    ''' the first node's file is set back to status "QC". This returns a file that SelectQANode had
    ''' marked "Releasing" to the queue.
    ''' </summary>
    Private Sub BtnQcReload_Click(sender As Object, e As EventArgs) Handles mtQA.Click, btnQCReload.Click, btnFileStartQA.Click, btnPrivacyReload.Click
        Dim iPrivacy As Integer
        Dim iQC As Integer
        Try
            If IRSession.isPrivacy = False Then
                popupFreemium("Quality Control Processing is only available with the Privacy or Indexing Editions of " & Application.ProductName)
                Return
            End If
            Me.Cursor = Cursors.WaitCursor
            scIndexing2.Panel1Collapsed = True
            If TreeGXQA.Nodes(0).Nodes.Count > 0 Then
                dbUpdateQCStatus(TreeGXQA.Nodes(0).Nodes(0).Tag, "QC", "")
            End If
            If IRSession.DBIndexing = True Then
                DBFillTreeWithQC(TreeGXQA, iPrivacy, iQC)
            Else
                DBFillTreeWithQC(TreeGXQA, iPrivacy, iQC)
            End If

            mtItemCloudQA.Text = "<br/><b><font size=" & Chr(34) & "+8" & Chr(34) & "> " & iPrivacy.ToString & "</font><br/></b>"
            mtItemCloudQA.Refresh()
            btnSkipFile.Visible = False
            btnIndexDoc.Visible = False
            ExpandMenuPanel()
            ' The flags are set after the fill and before the automatic selection, so SelectQANode
            ' runs in QC mode.
            IRSession.DBIndexing = True
            IRSession.FileIndexing = False
            IRSession.QCIndexing = True
            btnRemove2.Enabled = True
            tsProgressBar.Visible = False
            Me.Cursor = Cursors.Default
            Dim strfile As String
            If TreeGXQA.Nodes(0).Nodes.Count > 0 Then
                TreeGXQA.SelectedNode = TreeGXQA.Nodes(0).Nodes(0)
                strfile = TreeGXQA.SelectedNode.Tag
                SelectQANode(strfile)
            End If
        Catch ex As Exception
            ' A failure only restores the cursor; no message is shown.
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Raised by the embedded watch form. The whole QA tree is refilled from the database instead
    ''' of adding a single node, and the returned count is written to the mtQA tile. Exceptions are
    ''' swallowed silently.
    ''' </summary>
    Private Sub FileSenttoQA(ByVal InGUID As String)
        Try
            Dim mycount As Integer
            mycount = DBFillTreeWithQA(TreeGXQA)
            mtQA.Text = "<br/><b><font size=" & Chr(34) & "+8" & Chr(34) & "> " & mycount.ToString & "</font><br/></b>"

        Catch ex As Exception
        End Try

    End Sub

    Private Sub TreeGXQA_NodeClick(sender As Object, e As DevComponents.Tree.TreeGXNodeMouseEventArgs) Handles TreeGXQA.NodeClick
        Dim strfile As String
        Try
            strfile = ""
            ' Setting IRSession.LoadQConClick to False turns off loading on click, so a click then
            ' only changes the selection.
            If IRSession.LoadQConClick = False Then
                Return
            End If
            ' A node without a Tag, such as the root, loads nothing.
            If IsNothing(TreeGXQA.SelectedNode.Tag) = False Then
                strfile = TreeGXQA.SelectedNode.Tag
                SelectQANode(strfile)
            End If

        Catch ex As Exception
            Me.Cursor = Cursors.Default
        End Try

    End Sub


    ''' <summary>
    ''' Loads one QC or QA file by its key. It resets the tree icons, marks the file Releasing, and
    ''' then fetches either the infraction file and message (QC mode) or the full mining results and
    ''' profile (QA mode). It then opens the file in the viewers, draws the mining results and
    ''' resets page navigation. Any exception only restores the cursor.
    ''' </summary>
    Private Sub SelectQANode(ByVal strFilenameGUID As String)
        Try
            Dim strMessage As String = ""
            Dim strJSONResults As String = ""
            Dim strIndexingProfile As String = ""
            Dim strpageBarcodes As String = ""
            Dim sprogress As String = ""
            Dim barcodesLocations As String = ""
            Dim strQAConfidence As String = ""
            Dim bordercolor As String
            Dim templatename As String
            Dim strAnnotatedFile As String = ""
            ' Every child icon is reset to the redaction image. In QC mode the selected node then
            ' gets the annotate icon, so only the current file stands out.
            For i As Integer = 0 To TreeGXQA.Nodes(0).Nodes.Count - 1
                TreeGXQA.Nodes(0).Nodes.Item(i).Image = My.Resources._32Redaction1
            Next
            ' The status changes before anything is loaded, so if a later step fails the file
            ' stays Releasing until a reload resets the first node.
            dbUpdateQCStatus(strFilenameGUID, "Releasing", "")
            If IRSession.QCIndexing = True Then
                dbGetFileInfractions(strFilenameGUID, strAnnotatedFile, strMessage)
                CurrentDoc.FileName = strAnnotatedFile
                txtPrivacyReason.Text = strMessage
                tsFileName.Text = Path.GetFileName(strAnnotatedFile)
                tsProgressBar.Visible = False
                TreeGXQA.SelectedNode.Image = My.Resources._42Annotate
            Else

                ' The empty strings declared above are passed in here, and the code after this
                ' relies on the call having filled them.
                dbGetQAFileResults(strFilenameGUID, strAnnotatedFile, strIndexingProfile, strJSONResults, strQAConfidence, strpageBarcodes, sprogress, barcodesLocations, strMessage, MiningProps.QAConfidence)

                ' Order matters here. The profile is loaded into MiningProps first, then
                ' CreateDataTypeDS builds the zone table from MiningProps, and only then does
                ' LoadUI run with that table in place.
                LoadProfileDBSettings(strIndexingProfile, MiningProps)
                CreateDataTypeDS(MiningProps)
                CurrentDoc.isIndexing = False
                CurrentDoc.SplitNumber = 1
                LoadUI()
                tsFileName.Text = Path.GetFileName(strAnnotatedFile)
                loadQCUI(strJSONResults, strQAConfidence, strpageBarcodes, sprogress, strMessage)


            End If
            btnReject2.Enabled = True
            btnRelease2.Enabled = True
            ' The temp TIFF path built from the key is used only for barcode reading below.
            templatename = Temp_Path() & strFilenameGUID & ".tif"
            ' The previous document is closed in both viewers and in GDcurrentPDF before the next
            ' file is opened.
            GdViewer1.CloseDocument()
            GdViewer1.Clear()
            GDcurrentPDF.CloseDocument()

            ' A ".rejected" file is copied to the temp folder under its name without that suffix.
            ' For example, "a.pdf.rejected" becomes Temp_Path() & "a.pdf", so the extension test
            ' below sees ".pdf". An existing copy is reused rather than overwritten.
            If Path.GetExtension(strAnnotatedFile).ToLower = ".rejected" Then
                Dim temppath As String
                temppath = Replace(strAnnotatedFile, ".rejected", "")
                temppath = Temp_Path() & Path.GetFileName(temppath)
                If File.Exists(temppath) = False Then
                    File.Copy(strAnnotatedFile, temppath)
                End If

                strAnnotatedFile = temppath

            End If
            CurrentDoc.OriginalFile = strAnnotatedFile
            CurrentDoc.ActiveImage = ""
            If File.Exists(strAnnotatedFile) = True Then
                ' PDFs are opened through OpenPDFFile into GDcurrentPDF and recorded in recents
                ' and the document tree. Other files are shown directly from disk in
                ' GdViewerIndexing and become the ActiveImage.
                If Path.GetExtension(strAnnotatedFile).ToLower = ".pdf" Then

                    GDcurrentPDF.NewPDF()
                    CurrentUser.CurrentProject = Path.GetFileNameWithoutExtension(strAnnotatedFile)
                    If OpenPDFFile(strAnnotatedFile) Then

                        Dim strDocType As String
                        AddtoMostRecents(CurrentUser.CurrentProject, strAnnotatedFile)
                        strDocType = GetDocType(GDcurrentPDF)
                        AddNewTreeItem(strAnnotatedFile, strDocType)
                        GdViewer1.DisplayFromGdPicturePDF(GDcurrentPDF)
                        ThumbPages2.LoadFromGdPicturePDF(GDcurrentPDF)
                        LoadPDFThumbTags(1)
                        RenumberPages()
                        blnDocTypeChangesMade = True
                        TotalDocCOunt = 1

                    Else
                        ClearProject()
                    End If


                    CurrentDoc.SourcePDF = strAnnotatedFile
                    GdViewerIndexing.DisplayFromGdPicturePDF(GDcurrentPDF)
                Else
                    GdViewerIndexing.DisplayFromFile(strAnnotatedFile)
                    CurrentDoc.ActiveImage = strAnnotatedFile
                End If
                GdViewerIndexing.DisplayFirstPage()
                GdViewerIndexing.SetZoomHeightViewer()
            Else
                ' A missing file only triggers a notification. The method carries on, so the page
                ' labels below reflect whatever GdViewerIndexing still holds.
                popupNotification("The QC File " & strAnnotatedFile & " does not exist")
            End If

            ' GetStat reports the result of the last GDcurrentPDF operation. When it is not OK, a
            ' note is appended to strMessage.
            If GDcurrentPDF.GetStat = GdPictureStatus.OK Then
                Dim cw As Integer = GDcurrentPDF.GetPageWidth()
                Dim ch As Integer = GDcurrentPDF.GetPageHeight()
            Else
                strMessage = strMessage & vbCrLf & "The file in QC could Not be loaded."
            End If

            ' Text-mining results are drawn into PanelIndexFile using the profile's QAConfidence.
            If MiningProps.TextMining = True Then
                GroupIndexFile.Visible = True
                DBDisplayQAResults(strJSONResults, strQAConfidence, MiningProps.QAConfidence, PanelIndexFile)
            End If
            ' Barcode mining reads page 1 of the temp TIFF. When IRServices(1) is non-empty, its
            ' positions, confidence and type replace the values loaded from the database.
            If MiningProps.BarcodeMining = True Then

                IRServices.ReadBarcodes(templatename, 1, 1, tsProgressBar)
                If IRServices(1) <> "" Then
                    barcodesLocations = IRServices.PageBarcodePositions(1)
                    sprogress = IRServices.PageConfidence(1)
                    bordercolor = IRServices.PageBarcodeType(1)
                    Dim foundbarcode = IRServices(1)
                    strMessage = "No barcodes found on page 1 but found " & bordercolor & " confidence " & sprogress
                    ' The found value is checked against the document type's length range. With
                    ' MinLength 5 and MaxLength 10, a 12-character value adds the range note.
                    If foundbarcode.Length < DocTypeProps.MinLength Or foundbarcode.Length > DocTypeProps.MaxLength Then
                        strMessage = strMessage & " Resulting vbalues length is not in Min or Max range."
                    End If

                End If
                ' Regions are drawn even when nothing was read, using the barcodesLocations
                ' returned by dbGetQAFileResults in that case.
                displayBarcodeRegionsinViewer(GDcurrentPDF, barcodesLocations, sprogress, GdViewerIndexing)

                DBDisplayQAResults(strJSONResults, strQAConfidence, MiningProps.QAConfidence, PanelIndexFile)

                Me.Cursor = Cursors.Default
            End If

            Me.Cursor = Cursors.Default
            ' Navigation restarts at page 1. Previous is always disabled and Next is enabled only
            ' for 2 or more pages. A 3-page file gives "Page", a line break, then "1 of 3", and
            ' this text is copied to the quality and privacy buttons.
            btnIndexPrevPage.Enabled = False
            If GdViewerIndexing.PageCount > 1 Then
                btnIndexNextPage.Enabled = True
            Else
                btnIndexNextPage.Enabled = False
            End If
            lblIndexingPage.Text = "Page" & vbCrLf & "1" & " of " & GdViewerIndexing.PageCount.ToString
            btnQualityPage.Text = lblIndexingPage.Text
            btnPrivacyPage.Text = btnQualityPage.Text

            Me.Cursor = Cursors.Default
        Catch ex As Exception
            Me.Cursor = Cursors.Default
        End Try

    End Sub

    ''' <summary>
    ''' Builds a table with one row for each of zones 1 to 5 that has a location, and replaces every
    ''' table in ProfileDataSet with it, so table 0 becomes this zone table. Returns False when the
    ''' dataset is Nothing or any step throws.
    ''' </summary>
    Private Function CreateDataTypeDS(ByVal myProps As MiningDef) As Boolean
        Try
            If IsNothing(ModuleStartUp.ProfileDataSet) = True Then
                popupNotification("  Indexing dataset is missing ")
                Return False
            End If

            ' This needs an existing table 0; if none exists the call throws and the function
            ' returns False before the new table is added.
            ModuleStartUp.ProfileDataSet.Tables(0).Rows.Clear()

            Dim mynewDTable As New DataTable
            mynewDTable.Columns.Add("FieldName", GetType(String))
            mynewDTable.Columns.Add("DisplayName", GetType(String))
            mynewDTable.Columns.Add("DataType", GetType(String))
            mynewDTable.Columns.Add("AllowModify", GetType(Boolean))
            mynewDTable.Columns.Add("ShowUI", GetType(Boolean))
            mynewDTable.Columns.Add("Required", GetType(Boolean))
            mynewDTable.Columns.Add("Regexrule", GetType(String))
            mynewDTable.Columns.Add("InputBoxType", GetType(String))
            mynewDTable.Columns.Add("DropDownSourceTable", GetType(String))
            mynewDTable.Columns.Add("DropDownTextField", GetType(String))
            mynewDTable.Columns.Add("DropDownValueField", GetType(String))
            mynewDTable.Columns.Add("DefaultValue", GetType(String))
            Dim CurrentUDI As Integer
            Dim newProfileRow As DataRow
            For CurrentUDI = 1 To 5
                newProfileRow = mynewDTable.NewRow
                newProfileRow.Item("FieldName") = "zone" & CurrentUDI.ToString
                newProfileRow.Item("DisplayName") = "Zone" & CurrentUDI.ToString
                newProfileRow.Item("DataType") = "TextBox"
                ' The string "True" is converted to Boolean True when it is stored in these
                ' Boolean columns.
                newProfileRow.Item("AllowModify") = "True"
                newProfileRow.Item("ShowUI") = "True"
                newProfileRow.Item("Required") = "True"
                newProfileRow.Item("Regexrule") = myProps.Fields(CurrentUDI).RegexRule
                newProfileRow.Item("InputBoxType") = "TextBox"
                newProfileRow.Item("DropDownSourceTable") = ""
                newProfileRow.Item("DropDownTextField") = ""
                newProfileRow.Item("DropDownValueField") = ""
                newProfileRow.Item("DefaultValue") = myProps.Fields(CurrentUDI).zoneLocation
                If myProps.Fields(CurrentUDI).Name <> "" Then
                    ' A named zone gets its name in parentheses, so zone 2 named "Invoice" shows
                    ' as "Zone2 (Invoice)".
                    newProfileRow.Item("DisplayName") = newProfileRow.Item("DisplayName") & " (" & myProps.Fields(CurrentUDI).Name & ")"
                End If
                ' A zone with an empty zoneLocation gets no row. The rows keep zone order, but
                ' their numbering can skip, for example zone1 and zone3 only.
                If newProfileRow.Item("DefaultValue").ToString <> "" Then
                    mynewDTable.Rows.Add(newProfileRow)
                End If

            Next


            ModuleStartUp.ProfileDataSet.Tables.Clear()
            ModuleStartUp.ProfileDataSet.Tables.Add(mynewDTable)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Arranges the result boxes in four cases built from the TextMining and BarcodeMining flags,
    ''' and always shows the QC reason. With both flags set, the barcode box sits 50 below the
    ''' bottom of GroupIndexFile and the reason box 50 below that. When called from SelectQANode, a
    ''' later step sets GroupIndexFile visible again whenever TextMining is on, so the hiding done
    ''' here in that case does not last. Exceptions are ignored.
    ''' </summary>
    Private Sub loadQCUI(ByVal InText As String, ByVal inTextConf As String, ByVal inBars As String, ByVal inBarConfidence As String, ByVal inDesc As String)
        Try
            gboxBarcodeResults.Visible = False
            gboxQCReason.Visible = True
            txtQCReason.Text = inDesc
            If MiningProps.TextMining = True Then
                GroupIndexFile.Visible = True
                If MiningProps.BarcodeMining = True Then
                    gboxBarcodeResults.Visible = True
                    txtResultsBarcodes.Text = inBars
                    txtResultsBarConfidence.Text = inBarConfidence
                    gboxBarcodeResults.Top = GroupIndexFile.Top + GroupIndexFile.Height + 50
                    gboxQCReason.Top = gboxBarcodeResults.Top + gboxBarcodeResults.Height + 50
                    GroupIndexFile.Visible = False
                Else
                    gboxBarcodeResults.Visible = False
                    ' Without barcodes, the reason box is placed by GroupIndexFile's height plus
                    ' 20 from the container top, not relative to GroupIndexFile.Top.
                    gboxQCReason.Top = GroupIndexFile.Height + 20
                End If
            Else
                GroupIndexFile.Visible = False
                If MiningProps.BarcodeMining = True Then
                    gboxBarcodeResults.Visible = True
                    txtResultsBarcodes.Text = inBars
                    txtResultsBarConfidence.Text = inBarConfidence
                    gboxBarcodeResults.Top = GroupIndexFile.Top
                    gboxQCReason.Top = gboxBarcodeResults.Top + gboxBarcodeResults.Height + 20
                    GroupIndexFile.Visible = False
                Else
                    gboxBarcodeResults.Visible = False
                    gboxQCReason.Top = GroupIndexFile.Height
                End If
            End If

            Dim extractedstrings(4) As String

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Renders the first page and draws one non-editable coloured region for each of zones 1 to 5
    ''' that has a location. Each region's colour comes from that zone's confidence, taken from the
    ''' pipe-separated strtextconfidence at position i - 1. For example, with "90|40|75", zone 2
    ''' uses 40.
    ''' </summary>
    Private Sub displayQARegionsinViewer(ByRef inPDF As GdPicturePDF, ByVal inProps As MiningDef, ByVal strtextconfidence As String, ByVal inviewer As GdViewer, inwidth As Single, inheight As Single)
        Try
            Dim x1 As Integer
            Dim y1 As Integer
            Dim x2 As Integer
            Dim y2 As Integer
            Dim z As Integer
            Dim myLocations(10) As String

            ' Locations are copied for fields 1 to 9 although only five are drawn, so
            ' inProps.Fields needs entries up to index 9.
            For i As Integer = 1 To 9
                myLocations(i) = inProps.Fields(i).zoneLocation
            Next

            ' Existing regions are removed before rendering, so a render failure below leaves the
            ' viewer with no regions.
            inviewer.RemoveAllRegions()

            inPDF.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitUndefined)

            Dim myWidth = inviewer.PageWidth
            Dim myheight = inviewer.PageHeight
            ' The previous rendered image is released unless it is also mvarrenderpage, so an
            ' image that is still referenced there is not freed.
            If m_currentImage <> 0 AndAlso m_currentImage <> mvarrenderpage Then _gdPictureImaging.ReleaseGdPictureImage(m_currentImage)
            m_currentImage = inPDF.RenderPageToGdPictureImage(CSng(IRSession.RenderDPI), True, 0)
            ' A render result of 0 means no image was produced; the warning is shown and nothing
            ' is drawn.
            If m_currentImage = 0 Then
                popupWarning("No file Is loaded to process")
                Return
            End If
            inviewer.DisplayFirstPage()
            inviewer.SetZoomWidthViewer()
            For i As Integer = 1 To 5
                ' Location strings of 3 characters or fewer are skipped. Items 1 to 4 of a
                ' location give x1, y1, x2 and y2. A Nothing location throws here, which ends the
                ' drawing silently.
                If myLocations(i).Length > 3 Then
                    x1 = GetZoneItem(myLocations(i), 1)
                    y1 = GetZoneItem(myLocations(i), 2)
                    x2 = GetZoneItem(myLocations(i), 3)
                    y2 = GetZoneItem(myLocations(i), 4)
                    z = myLocations(i).Split(":"c).Length
                    ' CInt throws on a missing or non-numeric confidence item, and the silent
                    ' Catch then stops drawing the remaining zones.
                    Dim myvalue = CInt(GetDataKey(strtextconfidence, i - 1, "|"))
                    Dim mcolor = GetTargetColor(myvalue)
                    ' The region label comes from the form's MiningProps, while its coordinates
                    ' come from inProps.
                    Dim bID As Integer = inviewer.AddRegion(MiningProps.Fields(i).Name, x1, y1, x2, y2, ForegroundMixMode.ForegroundMixModeMaskPen, mcolor)
                    inviewer.SetRegionEditable(bID, False)
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

End Class
