' Handles the search-filter buttons, the workflow status tiles, annotation merging and the QC
' release of redacted documents. Search filters turn the index panel's fields into a SQL LIKE
' condition and pass it to a filter dialog. The status tiles query FileInfractions by status into
' the audit grid, then reload the documents for the selected workflow. The merge buttons burn
' annotations into the page and save the project PDF. Release burns redactions into GDcurrentPDF
' and saves over the original file. It then copies the file to the destination folder, marks the
' records Completed and moves to the next QC item. The steps share PageChanged, DocumentChanged,
' GDcurrentPDF, CurrentDoc and MiningProps.
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Windows.Forms.Application
Imports DevComponents.DotNetBar.Controls
Imports System.Runtime.InteropServices

Imports System.IO
Imports System.Drawing.Imaging
Imports DevComponents.DotNetBar
Imports DevComponents.Editors
Imports DevComponents.Tree
Imports DevComponents.AdvTree


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Search Filters"

    ''' <summary>
    ''' Builds a condition from every non-empty text box or combo box in the index panel, using each
    ''' control's Tag as the column name, and opens the filter dialog in Save mode. No dialog opens
    ''' when all fields are empty, and any exception is swallowed.
    ''' </summary>
    Private Sub btnSearchFilterAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearchFilterAdd.Click
        Try
            Dim strSearchCriteria As String = ""
            Dim strSearchDisplay As String = ""
            For Each ctl In PanelIndexFile.Controls
                If TypeOf ctl Is TextBox Or TypeOf ctl Is ComboBox Then
                    If ctl.text <> "" Then
                        ' Single quotes are doubled so typed text stays inside the literal.
                        ' Example: Tag Surname with text O'Brien adds Surname LIKE '%O''Brien%'
                        ' AND to the condition.
                        strSearchCriteria = strSearchCriteria & ctl.tag & " LIKE '%" & CStr(ctl.text).Replace("'", "''") & "%' AND "
                        ' The display string holds only the column tags joined by dashes, for
                        ' example Surname-City-, not the typed values.
                        strSearchDisplay = strSearchDisplay & ctl.tag & "-"
                    End If
                End If
            Next
            If strSearchCriteria.Length = 0 Then
                popupWarning("Please enter a search criteria in any of the available fields")
                Exit Sub
            Else
                ' Cuts the last four characters, the final AND and its trailing space, so the
                ' condition ends after the last LIKE term.
                strSearchCriteria = Strings.Left(strSearchCriteria, strSearchCriteria.Length - 4)
            End If
            Dim frm As New frmSearchFilter(strSearchCriteria, strSearchDisplay, "Save")
            frm.ShowDialog()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reopens a saved filter in Update mode. The selected combo item carries its condition in Tag
    ''' and its name in Text.
    ''' </summary>
    Private Sub btnSearchFilterEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearchFilterEdit.Click
        Try
            Dim strSearchCriteria As String = ""
            Dim item As ComboBoxItem
            If cmbSearchFilters2.SelectedIndex >= 0 Then
                item = cmbSearchFilters2.SelectedItem
                strSearchCriteria = CType(item.Tag, String)
                Dim frm As New frmSearchFilter(strSearchCriteria, item.Text, "Update")
                frm.ShowDialog()
            Else
                popupWarning("Please select an Search Filter to edit.")
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnSearchFilterDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearchFilterDelete.Click
        Try
            Dim strSearchCriteria As String = ""
            Dim strFilterName As String = ""
            Dim item As ComboBoxItem
            If cmbSearchFilters2.SelectedIndex >= 0 Then
                item = cmbSearchFilters2.SelectedItem
                strSearchCriteria = CType(item.Tag, String)
                ' The filter is deleted by the record ID kept in WatermarkText, not by the displayed
                ' text.
                strFilterName = item.WatermarkText
                ' The item leaves the combo only when the database delete reports success, so a
                ' failed delete keeps it listed.
                If MsgBox("Are you sure you want to remove the filter ", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    If DBDeleteSearchFilter(strFilterName) Then
                        cmbSearchFilters2.Items.Remove(item)
                    End If
                End If
            Else
                popupWarning("Please select an Search Filter to edit.")
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub btnSearchResults_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearchResults.Click
        tabControlNavigation.SelectedTab = TabItemSearchResults
    End Sub

#End Region

#Region "Workflow"
    ''' <summary>
    ''' One handler serves all four status tiles. The sender decides which FileInfractions status is
    ''' queried, plus the panel color and the label. Each branch writes its row count into its own
    ''' tile as markup, so the tile shows a large number.
    ''' </summary>
    Private Sub MtitemCloudIndexing_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mtitemCloudIndexing.Click, mtItemCloudRejected.Click, mtItemCloudArchived.Click, mtItemCloudQA.Click
        Dim myData As New DataSet
        Try

            If IRSession.QCIndexing = True Then
                If sender Is mtitemCloudIndexing Then
                    panelWOrkflowDocuments.BackColor = System.Drawing.Color.Purple
                    myData = getDataSet("SELECT  UserEmail, Destpath, InfractionTypes, CreatedDate, QCDate FROM FileInfractions WHERE STATUS='Releasing' ", strPrivacyAuditConn, IRSession.AuditDBType)
                    If myData.Tables.Count = 0 Then Exit Sub
                    Dim intQA As Integer = myData.Tables(0).Rows.Count
                    mtitemCloudIndexing.text = "<br/><b><font size=""+8""> " & intQA.ToString & "</font><br/></b>"
                    lblAudits.Text = "Releasing Documents"
                ElseIf sender Is mtItemCloudRejected Then
                    panelWOrkflowDocuments.BackColor = System.Drawing.Color.Red
                    ' The rejected query has no QCDate, so its table has four columns. The width
                    ' step below checks the column count before touching a fifth column.
                    myData = getDataSet("SELECT  UserEmail, Destpath, InfractionTypes, CreatedDate FROM FileInfractions WHERE STATUS='Rejected' ", strPrivacyAuditConn, IRSession.AuditDBType)
                    If myData.Tables.Count = 0 Then Exit Sub
                    Dim intQA As Integer = myData.Tables(0).Rows.Count
                    mtItemCloudRejected.text = "<br/><b><font size=""+8""> " & intQA.ToString & "</font><br/></b>"
                    lblAudits.Text = "Rejected Documents"
                ElseIf sender Is mtItemCloudQA Then
                    panelWOrkflowDocuments.BackColor = System.Drawing.Color.Blue
                    myData = getDataSet("SELECT  UserEmail, Destpath, InfractionTypes, CreatedDate, QCDate FROM FileInfractions WHERE STATUS='QC' ", strPrivacyAuditConn, IRSession.AuditDBType)
                    If myData.Tables.Count = 0 Then Exit Sub
                    Dim intQA As Integer = myData.Tables(0).Rows.Count
                    mtItemCloudQA.text = "<br/><b><font size=""+8""> " & intQA.ToString & "</font><br/></b>"
                    lblAudits.Text = "Quality Control Documents"

                Else
                    panelWOrkflowDocuments.BackColor = System.Drawing.Color.DarkGreen
                    panelWOrkflowDocuments.BackColor = System.Drawing.Color.Blue
                    myData = getDataSet("SELECT  UserEmail, Destpath, InfractionTypes, CreatedDate, QCDate FROM FileInfractions WHERE STATUS='Completed' ", strPrivacyAuditConn, IRSession.AuditDBType)
                    If myData.Tables.Count = 0 Then Exit Sub

                    Dim intQA = myData.Tables(0).Rows.Count
                    mtItemCloudArchived.text = "<br/><b><font size=""+8""> " & intQA.ToString & "</font><br/></b>"
                    lblAudits.Text = "Completed Documents"

                End If
            End If
            DataGridAudit.DataSource = myData.Tables(0)

            ' Widths are set by position, so they follow the column order of the SELECT lists
            ' above.
            DataGridAudit.Columns(0).Width = 55
            DataGridAudit.Columns(1).Width = 250 'Dest Path
            DataGridAudit.Columns(2).Width = 350
            DataGridAudit.Columns(3).Width = 125 'Created Date
            If DataGridAudit.Columns.Count > 4 Then DataGridAudit.Columns(4).Width = 125
            DataGridAudit.Refresh()

            'Refresh document data
            If IsNothing(treeGXWorkflows.SelectedNode) Then Exit Sub
            Me.Cursor = Cursors.WaitCursor
            ' Documents reload only when a workflow node is selected and its Tag is non-empty. The
            ' node Tag names the workflow, and the clicked tile's Tag gives the status passed to
            ' LoadIRAIDocumentsbyStatus.
            If treeGXWorkflows.SelectedNode.Tag <> "" Then
                lvCloudDocuments.Items.Clear()
                If sender Is mtitemCloudIndexing Then ' get the index Process Flag
                    panelWOrkflowDocuments.BackColor = System.Drawing.Color.Purple
                ElseIf sender Is mtItemCloudRejected Then
                    panelWOrkflowDocuments.BackColor = System.Drawing.Color.Red
                ElseIf sender Is mtItemCloudQA Then
                    panelWOrkflowDocuments.BackColor = System.Drawing.Color.Blue
                Else
                    panelWOrkflowDocuments.BackColor = System.Drawing.Color.DarkGreen
                End If
                ' Lets the color change and the wait cursor paint before the document load starts.
                Application.DoEvents()
                lblWorkflowTitle.Text = treeGXWorkflows.SelectedNode.Text
                LoadIRAIDocumentsbyStatus(treeGXWorkflows.SelectedNode.Tag, sender.tag)
            End If
            Me.Cursor = Cursors.Default
        Catch ex As Exception
            ' Errors are not reported; only the cursor is restored.
            Me.Cursor = Cursors.Default

        End Try
    End Sub

    ''' <summary>
    ''' Follows one of three paths. With pending page edits that the user accepts, it burns and
    ''' saves. With only document changes, it reloads and saves. With neither, it only reloads the
    ''' PDF and thumbnail tags.
    ''' </summary>
    Private Sub btnMergeAnnotation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMergeAnnotation.Click, btnPrivacyMergeAnnotation.Click
        Try
            If PageChanged = True Then
                If MsgBox("You have changes on your page, would you like to make them permanent?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    ' Burns the viewer's annotations into the page, so they become page content
                    ' before the tags are reloaded and the PDF saved.
                    GdViewer1.BurnAnnotationsToPage(True)
                    PageChanged = False
                    DocumentChanged = False
                    reloadPDFandThumbTags()
                    PageChanged = False
                    DocumentChanged = False

                    If GDcurrentPDF.GetPageCount > 0 And CurrentUser.Authorized Then
                        ' Saves to ProjectFolder\CurrentProject.pdf, so C:\Work and Case1 give
                        ' C:\Work\Case1.pdf. It runs only for a document with pages and an
                        ' authorized user.
                        gdSaveToPDF(ProjectFolder & "\" & CurrentUser.CurrentProject & ".pdf", GDcurrentPDF, ThumbPages2, False, 0)
                        DesktopAlert.Show("EldaDor Save Completed.", Char.ConvertFromUtf32(&HF005), , , , eAlertPosition.BottomRight, , _RunningAlertId, AddressOf AlertClicked)
                        DocumentChanged = False
                    End If
                Else
                    ' Declining leaves the page unburned and switches to the pages tab.
                    tabMain.SelectedTab = TabItemPages2
                End If
            Else
                ' With no pending page edits but a changed document, the reload and save run
                ' without the authorization check used above.
                If DocumentChanged Then
                    reloadPDFandThumbTags()
                    PageChanged = False
                    DocumentChanged = True
                    If GDcurrentPDF.GetPageCount > 0 Then
                        gdSaveToPDF(ProjectFolder & "\" & CurrentUser.CurrentProject & ".pdf", GDcurrentPDF, ThumbPages2, False, 0)
                        DesktopAlert.PlaySound = False
                        DesktopAlert.Show("EldaDor Save Completed.", Char.ConvertFromUtf32(&HF005), , , , eAlertPosition.BottomRight, , _RunningAlertId, AddressOf AlertClicked)
                        DocumentChanged = False
                    End If
                Else
                    reloadPDFandThumbTags()
                End If

            End If
            ' Disabled on every path that does not throw, including a declined prompt.
            btnPrivacyMergeAnnotation.Enabled = False
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Same flow as btnMergeAnnotation_Click, but it burns the indexing viewer. Declining changes
    ''' no tab, and no button is disabled afterwards.
    ''' </summary>
    Private Sub btnQCMergeAnnotation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnQCMergeAnnotations.Click
        Try
            If PageChanged = True Then
                If MsgBox("You have changes on your page, would you like to make them permanent?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    GdViewerIndexing.BurnAnnotationsToPage(True)
                    PageChanged = False
                    DocumentChanged = False
                    reloadPDFandThumbTags()
                    PageChanged = False
                    DocumentChanged = False
                    If GDcurrentPDF.GetPageCount > 0 And CurrentUser.Authorized Then
                        gdSaveToPDF(ProjectFolder & "\" & CurrentUser.CurrentProject & ".pdf", GDcurrentPDF, ThumbPages2, False, 0)
                        DesktopAlert.Show("EldaDor Save Completed.", Char.ConvertFromUtf32(&HF005), , , , eAlertPosition.BottomRight, , _RunningAlertId, AddressOf AlertClicked)
                        DocumentChanged = False
                    End If
                End If
            Else
                If DocumentChanged Then
                    reloadPDFandThumbTags()
                    PageChanged = False
                    DocumentChanged = True
                    If GDcurrentPDF.GetPageCount > 0 Then
                        gdSaveToPDF(ProjectFolder & "\" & CurrentUser.CurrentProject & ".pdf", GDcurrentPDF, ThumbPages2, False, 0)
                        DesktopAlert.PlaySound = False
                        DesktopAlert.Show("EldaDor Save Completed.", Char.ConvertFromUtf32(&HF005), , , , eAlertPosition.BottomRight, , _RunningAlertId, AddressOf AlertClicked)
                        DocumentChanged = False
                    End If
                Else
                    reloadPDFandThumbTags()
                End If

            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Arranges the layout for auditing: moves the home splitter to 105, shows the inspector on the
    ''' left and the auditor tab in the main area.
    ''' </summary>
    Private Sub btnPrivacyQA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        scHome.SplitterDistance = 105
        TabControlLeft.SelectedTab = TabItemInspector
        tabMain.SelectedTab = tabItemAuditor
    End Sub

    ''' <summary>
    ''' Releases the selected QC document to the destination folder. It first checks the selection,
    ''' the tree contents and the folder setting. It then optionally burns and saves redactions,
    ''' copies the file, updates three database statuses and loads the next QC item.
    ''' </summary>
    Private Sub btnQCRelease_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrivacyRelease.Click, btnQCRelease.Click
        Try
            ' Release needs a selected QC node, whose Tag is the record ID used by every database
            ' update below.
            If IsNothing(TreeGXQA.SelectedNode) Then
                popupWarning("Releasing files is for QA based files, please use save/save as for others.")
                Exit Sub
            End If
            ' Nodes(0) is the root whose children are the QC documents.
            If TreeGXQA.Nodes(0).Nodes.Count = 0 Then
                popupWarning("There are no files in QC to release, please refresh.")
                Exit Sub
            End If

            Dim strReleaseNodeID As String = TreeGXQA.SelectedNode.Tag
            Dim strReleaseNode As String = TreeGXQA.SelectedNode.DataKeyString

            Dim Destfolder As String
            ' The destination comes from MiningProps, which txtDocTypeDestFolder_TextChanged keeps
            ' in step with the text box.
            If ModuleStartUp.MiningProps.DestinationFolder = "" Then
                popupWarning("Please set up the Destination Folder location")
                Exit Sub
            End If
            Destfolder = ModuleStartUp.MiningProps.DestinationFolder
            Dim FileName As String = ReplaceSpecialCharacters(GetFileName(ModuleStartUp.MiningProps.FileRenameString, "", "|", System.IO.Path.GetFileNameWithoutExtension(CurrentDoc.OriginalFile), "", 1), True)

            If PageChanged = True Then
                ' Declining the prompt cancels the whole release, not just the burn.
                If MsgBox("You have changes on your page, would you like to make them permanent?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then

                    ' An exception in BurnRedactions is rethrown and ends in this handler's Catch,
                    ' so nothing is copied or marked Completed.
                    BurnRedactions()
                    PageChanged = False
                    DocumentChanged = True

                Else
                    Exit Sub
                End If
                ' The redacted PDF overwrites the original file, which then serves as the copy
                ' source below. The destination folder is created here if it is missing.
                If GDcurrentPDF.GetPageCount > 0 And CurrentUser.Authorized = True Then
                    'If a path does not exist, create the path
                    If Not Directory.Exists(Destfolder) Then
                        Directory.CreateDirectory(Destfolder)
                    End If

                    gdSaveToPDF(CurrentDoc.OriginalFile, GDcurrentPDF, ThumbPages2, False, 0)
                    DocumentChanged = False
                    DesktopAlert.Show("Redacted File Saved as " & Path.GetFileName(CurrentDoc.OriginalFile) & ".", Char.ConvertFromUtf32(&HF005), , , , eAlertPosition.BottomRight, , _RunningAlertId, AddressOf AlertClicked)
                End If
            Else
                ' With no pending page edits, the file is released as it already stands on disk.
                DesktopAlert.Show("Redacted File released as " & Path.GetFileName(CurrentDoc.OriginalFile) & ".", Char.ConvertFromUtf32(&HF005), , , , eAlertPosition.BottomRight, , _RunningAlertId, AddressOf AlertClicked)
                DocumentChanged = False
            End If
            ' Destfolder now holds the full target path; for example, D:\Out and original
            ' C:\Temp\scan1.pdf give D:\Out\scan1.pdf.
            Destfolder = Destfolder & "\" & Path.GetFileName(CurrentDoc.OriginalFile)
            ' A file with the same name already at the destination is replaced. A document that
            ' the worker already saved there is released where it stands.
            If Destfolder <> CurrentDoc.OriginalFile Then
                If File.Exists(Destfolder) Then
                    File.Delete(Destfolder)
                End If
                File.Copy(CurrentDoc.OriginalFile, Destfolder)
            End If


            ' Marks the QC record Completed, stores where the file went and marks the document
            ' Completed. All three calls use the node ID read before the tree is refilled.
            DBUpdateQCStatus(strReleaseNodeID, "Completed", "")
            DBUpdateQCDest(strReleaseNodeID, Destfolder)
            DBUpdateDocumentStatus(strReleaseNodeID, "Completed", "", 0)


            txtPrivacyReason.Text = ""
            Dim cloudFolders As clsCloudFolders
            Dim QATotal As Integer
            Dim IndexingTotal As Integer
            ' Refills the QC tree and returns both totals ByRef; these replace the counts shown on
            ' the two tiles.
            DBFillTreeWithQC(TreeGXQA, QATotal, IndexingTotal)
            mtItemCloudQA.text = "<br/><b><font size=""+8""> " & QATotal.ToString & "</font><br/></b>"
            mtitemCloudIndexing.text = "<br/><b><font size=""+8""> " & IndexingTotal.ToString & "</font><br/></b>"
            mtItemCloudQA.Refresh()
            mtitemCloudIndexing.Refresh()
            ' Close the document in the viewer
            GdViewerIndexing.CloseDocument()
            gdcurrentPDF.CloseDocument()
            gdviewer1.CloseDocument()
            ' Kept before the next node is loaded, so the delete below still names the released
            ' file even if loading the next item moves CurrentDoc.
            Dim strCurrentFile As String = CurrentDoc.OriginalFile
            'Auto select the next item in the tree
            If TreeGXQA.Nodes(0).Nodes.Count > 0 Then TreeGXQA.SelectedNode = TreeGXQA.Nodes(0).Nodes(0)
            ' Loads the first remaining QC item so the next release needs no manual pick. With an
            ' empty tree, nothing is selected or loaded.
            If TreeGXQA.Nodes(0).Nodes.Count > 0 Then
                TreeGXQA.SelectedNode = TreeGXQA.Nodes(0).Nodes(0)
                SelectQANode(CStr(TreeGXQA.SelectedNode.Tag))
            End If
            ' The original is deleted only once the copy exists at a different path, so an
            ' in-place release keeps its single file.
            If File.Exists(Destfolder) And strCurrentFile <> Destfolder Then
                File.Delete(strCurrentFile)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Turns each rectangle annotation in GdViewer1 into a region on GDcurrentPDF. Black and white
    ''' rectangles become applied redactions, and any other fill becomes a gold highlight. All
    ''' annotations are then burned into the viewer's page.
    ''' </summary>
    Private Sub BurnRedactions()
        Try
            Dim fileRedactedImageTif As String
            Dim sngDPI1, sngDPI2 As Single
            Dim imageLeft As Single
            Dim imageTop As Single
            Dim imageWidth As Single
            Dim imageHeight As Single
            Dim pageHeight As Single
            Dim pageWidth As Single

            Dim RedactType As String = "black"

            Dim recAnnotation2 As Single
            Dim colColor As Color
            Dim numPageCurrent As Integer

            Dim totalPages = GdViewerIndexing.PageCount

            Dim currentAnnotation As GdPicture14.Annotations.Annotation = Nothing
            Dim numAnnotationCount As Integer = GdViewer1.GetAnnotationCount
            Dim currentRedact As GdPicture14.Annotations.AnnotationRectangle
            Dim pdfImageL As Single
            Dim pdfImageT As Single
            Dim pdfImageW As Single
            Dim pdfImageH As Single

            Dim pdfPageL As Single = 0
            Dim pdfPageT As Single = 0
            Dim pdfPageW As Single = 0
            Dim pdfPageH As Single = 0

            Dim selectedImage As String
            selectedImage = TreeGXQA.SelectedNode.Tag
            ' The TIFF named after the selected node's Tag in the temp folder supplies each page's
            ' size in inches for the coordinate conversion.
            fileRedactedImageTif = ModCCP.Temp_Path & selectedImage & ".tif"

            ' redactions here
            'get all annotation redacts
            For idxRedAnnot = 1 To numAnnotationCount
                ' The viewer indexes annotations from zero while the loop counts from 1, hence the
                ' minus one. With no annotations the loop is skipped and only the final burn runs.
                currentAnnotation = GdViewer1.GetAnnotationFromIdx(idxRedAnnot - 1)
                'determine page for redaction
                If IsNumeric(currentAnnotation.Tag) Then
                    numPageCurrent = currentAnnotation.Tag
                End If

                ' Only rectangles are redactions. Other annotation kinds are burned with the rest
                ' below.
                If Not TypeOf currentAnnotation Is GdPicture14.Annotations.AnnotationRectangle Then Continue For
                currentRedact = CType(currentAnnotation, GdPicture14.Annotations.AnnotationRectangle)
                Debug.WriteLine("Redact:" & currentRedact.Left.ToString & ":" & currentRedact.Top.ToString & ":" & currentRedact.Width.ToString & ":" & currentRedact.Height.ToString & ":" & currentRedact.FillColor.ToString)

                ' The fill color picks the mode: a name of ff000000 means black redaction,
                ' ffffffff means white, and anything else means a gold highlight.
                If currentRedact.FillColor.Name = "ff000000" Then
                    Me.gdcurrentPDF.SetFillColor(Color.Black)
                    RedactType = "black"
                ElseIf currentRedact.FillColor.Name = "ffffffff" Then
                    Me.GDcurrentPDF.SetFillColor(Color.White)
                    RedactType = "white"
                Else
                    RedactType = "yellow"
                    GDcurrentPDF.SetFillColor(Color.Gold)
                End If

                GDcurrentPDF.SetOrigin(GdPicture14.PdfOrigin.PdfOriginTopLeft)
                GDcurrentPDF.SetMeasurementUnit(GdPicture14.PdfMeasurementUnit.PdfMeasurementUnitUndefined)
                ' Returns the rectangle as fractions of the image page's size in inches, and the
                ' page size below scales them onto the PDF page. Example: Left 2 on an 8-inch-wide
                ' image gives 0.25, and a page width of 612 gives 144.
                ConvertImageInchesToPDFCoordinates(fileRedactedImageTif, numPageCurrent, currentRedact.Left, currentRedact.Top, currentRedact.Width, currentRedact.Height, pdfImageL, pdfImageT, pdfImageW, pdfImageH)

                GDcurrentPDF.SelectPage(numPageCurrent)
                pageWidth = GDcurrentPDF.GetPageWidth
                pageHeight = GDcurrentPDF.GetPageHeight
                GDcurrentPDF.GetPageImageResolution(1, sngDPI1, sngDPI2)

                pdfPageL = pdfImageL * (pageWidth)
                pdfPageT = pdfImageT * (pageHeight)
                pdfPageW = pdfImageW * (pageWidth)
                pdfPageH = pdfImageH * (pageHeight)


                Select Case RedactType.ToLower
                    Case "black"
                        ' Black and white regions are applied immediately with the matching RGB,
                        ' one annotation per pass.
                        gdcurrentPDF.AddRedactionRegion(pdfPageL, pdfPageT, pdfPageW, pdfPageH, 0, 0, 0)
                        gdcurrentPDF.ApplyRedaction()
                    Case "white"
                        GDcurrentPDF.AddRedactionRegion(pdfPageL, pdfPageT, pdfPageW, pdfPageH, 255, 255, 255)
                        Me.gdcurrentPDF.ApplyRedaction()
                    Case Else
                        ' Highlights are drawn as a semi-transparent filled rectangle instead of a
                        ' redaction, so the content under them stays.
                        GDcurrentPDF.SetFillAlpha(75)
                        GDcurrentPDF.SetFillColor(Color.Gold)
                        GDcurrentPDF.DrawRectangle(pdfPageL, pdfPageT, pdfPageW, pdfPageH, True, False)
                End Select


            Next

            ' Afterwards every annotation, rectangles included, is burned into the page in the
            ' viewer.
            GdViewer1.BurnAnnotationsToPage(True)

        Catch ex As Exception
            ' Rethrown so that btnQCRelease_Click stops before copying or updating the database.
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Converts pixel coordinates to inches by dividing by the image's resolution on the given
    ''' page; for example, a left of 300 at 300 DPI gives 1. The resolution is read and the image
    ''' released before dividing. On an error, the outputs keep the values passed in.
    ''' </summary>
    Private Sub ConvertImageToPDFCoordinates(ByVal inImage As String, ByVal inpage As Integer, ByVal inL As Single, ByVal inT As Single, ByVal inW As Single, ByVal inH As Single, ByRef outl As Double, ByRef outt As Double, ByRef outw As Double, ByRef outh As Double)
        Try

            Dim imageId As Integer = _gdPictureImaging.CreateGdPictureImageFromFile(inImage)
            _gdPictureImaging.SelectPage(imageId, inpage)
            Dim intImageXRes As Integer = _gdPictureImaging.GetHorizontalResolution(imageId)
            Dim intImageYRes As Integer = _gdPictureImaging.GetVerticalResolution(imageId)
            _gdPictureImaging.ReleaseGdPictureImage(imageId)

            Dim pageWidth As Single
            Dim pageHeight As Single
            Dim imageWidth As Single
            Dim imageHeight As Single
            'screen real estate relative to page -- further relativity to real estate of image
            outl = inL / intImageXRes

            'screen top real estate of region user selected
            outt = inT / intImageYRes

            'screen real estate of width annotation/region relative to screen real estate of page width relative to real estate of whole image
            outw = inW / intImageXRes

            'screen real estate of height annotation/region relative to screen real estate of page height relative to real estate of whole image
            outh = inH / intImageYRes
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Divides inch coordinates by the page's width and height in inches, giving fractions of the
    ''' page; BurnRedactions multiplies these by the PDF page size. On an error, the outputs keep
    ''' their prior values.
    ''' </summary>
    Private Sub ConvertImageInchesToPDFCoordinates(ByVal inImage As String, ByVal inpage As Integer, ByVal inL As Single, ByVal inT As Single, ByVal inW As Single, ByVal inH As Single, ByRef outl As Double, ByRef outt As Double, ByRef outw As Double, ByRef outh As Double)

        Try

            Dim imageId As Integer = _gdPictureImaging.CreateGdPictureImageFromFile(inImage)
            _gdPictureImaging.SelectPage(imageId, inpage)

            Dim intImageWidth As Integer = _gdPictureImaging.GetWidth(imageId)
            Dim intImageHeight As Integer = _gdPictureImaging.GetHeight(imageId)

            Dim imageWidthInches As Single = _gdPictureImaging.GetWidthInches(imageId)
            Dim imageHeightInches As Single = _gdPictureImaging.GetHeightInches(imageId)

            'screen real estate relative to page -- further relativity to real estate of image
            outl = inL / imageWidthInches

            'screen top real estate of region user selected
            outt = inT / imageHeightInches

            'screen real estate of width annotation/region relative to screen real estate of page width relative to real estate of whole image
            outw = inW / imageWidthInches

            'screen real estate of height annotation/region relative to screen real estate of page height relative to real estate of whole image
            outh = inH / imageHeightInches

            _gdPictureImaging.ReleaseGdPictureImage(imageId)

        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Each keystroke writes the folder into MiningProps, which btnQCRelease_Click reads at release
    ''' time.
    ''' </summary>
    Private Sub txtDocTypeDestFolder_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDocTypeDestFolder.TextChanged
        ModuleStartUp.MiningProps.DestinationFolder = txtDocTypeDestFolder.Text
    End Sub

    ''' <summary>
    ''' Likewise stores the rename pattern that btnQCRelease_Click passes to GetFileName when it
    ''' builds the release file name.
    ''' </summary>
    Private Sub txtDocTypeFileName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDocTypeFileName.TextChanged
        ModuleStartUp.MiningProps.FileRenameString = txtDocTypeFileName.Text
    End Sub

#End Region

End Class
