' Loads index profiles and document types into the settings form, and saves changes to them.
' Choosing an index profile loads its connection into the shared IndexProps. The matching radio
' button and fields are then filled according to the database type. Deleting a profile removes its
' row from the dbindex table and then from the combo box. For document types, a new type resets
' the editor and flags unsaved changes, reloadCurrentADRConfig rebuilds the tree from GdPicture's
' ADR templates, and LoadDocTypeUI fills the editor from a MiningDef. Several steps read or write
' shared form state: MiningProps, DocTypeProps, strregions and blnDocTypeChangesMade.
Imports System.IO
Imports System.Data.OleDb
Imports GdPicture14

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


#Region " Index Profiles "

    ''' <summary>
    ''' The profile name and the status label change before the connection is loaded. If loading
    ''' fails, the label shows the new profile but the controls keep the previous profile's values,
    ''' because SetIndexProfileInterface is skipped.
    ''' </summary>
    Private Sub CombIndexProfile_SelectedIndexChanged(sender As Object, e As EventArgs) Handles combIndexProfile.SelectedIndexChanged
        IndexProps.IndexProfileName = combIndexProfile.Text
        tsLabelIndexProfile.Text = "    Search-Index Profile: " & IndexProps.IndexProfileName
        If LoadIndexProfileConnection(combIndexProfile.Text, IndexProps) Then
            SetIndexProfileInterface(IndexProps)
        Else
            popupNotification("Database not properly configured")
        End If
    End Sub
    ''' <summary>
    ''' The branch depends on IndexDBType in lower case: exact "access", prefix "sql", prefix
    ''' "ditc", or exact "sharepoint". For example, "SQLServer" becomes "sqlserver" and takes the
    ''' SQL branch. An unmatched type leaves all radio buttons and text fields as they were.
    ''' </summary>
    Private Sub SetIndexProfileInterface(ByVal myProps As IndexingDef)


        If myProps.IndexDBType.ToLower = "access" Then
            rbIndexAccess.Checked = True
            ' The Access branch fills neither the backup folder nor the table name, so those boxes
            ' keep whatever an earlier profile put there.
            txtIndexAccessDB.Text = myProps.IndexDBName
            txtIndexSourceFolder.Text = myProps.SourcePath
            txtIndexFileNaming.Text = myProps.fileRenameString
            txtIndexDestFolder.Text = myProps.DestPath
        ElseIf myProps.IndexDBType.ToLower().StartsWith("sql") Then
            rbIndexSQL.Checked = True
            txtTargetSQLDBName.Text = myProps.indexSQLDBName
            txtTargetSQLLogin.Text = myProps.indexSQLLoginName
            txtTargetSQLServer.Text = myProps.indexSQLServer
            txtTargetSQLPassword.Text = myProps.indexSQLPassword
            txtIndexSourceFolder.Text = myProps.SourcePath
            txtIndexFileNaming.Text = myProps.fileRenameString
            txtIndexDestFolder.Text = myProps.DestPath
            txtBackupFolder.Text = myProps.BackupPath
            txtTargetTableName.Text = myProps.indexTableName
        ElseIf myProps.IndexDBType.ToLower().StartsWith("ditc") Then
            rbIndexDITC.Checked = True
            txtTargetSQLDBName.Text = myProps.indexSQLDBName
            txtTargetSQLLogin.Text = myProps.indexSQLLoginName
            txtTargetSQLServer.Text = myProps.indexSQLServer
            txtTargetSQLPassword.Text = myProps.indexSQLPassword
            txtIndexSourceFolder.Text = myProps.SourcePath
            txtIndexFileNaming.Text = myProps.fileRenameString
            txtIndexDestFolder.Text = myProps.DestPath
            txtBackupFolder.Text = myProps.BackupPath
            txtTargetTableName.Text = myProps.indexTableName
        ElseIf myProps.IndexDBType.ToLower = "sharepoint" Then
            ' SharePoint reuses the SQL server, login and database boxes but sets no table name.
            optSharePoint.Checked = True
            txtTargetSQLDBName.Text = myProps.indexSQLDBName
            txtTargetSQLLogin.Text = myProps.indexSQLLoginName
            txtTargetSQLServer.Text = myProps.indexSQLServer
            txtTargetSQLPassword.Text = myProps.indexSQLPassword
            txtIndexSourceFolder.Text = myProps.SourcePath
            txtIndexFileNaming.Text = myProps.fileRenameString
            txtIndexDestFolder.Text = myProps.DestPath
            txtBackupFolder.Text = myProps.BackupPath
        End If

        ' These four save and auto-index flags are applied after whichever branch ran, including
        ' when no branch matched.
        chkIndexSavetoXML.Checked = myProps.SaveTOXML
        chkIndexSavetoDB.Checked = myProps.SavetoDB
        chkIndexSaveCSV.Checked = myProps.SaveToCSV
        chkAutoIndex.Checked = myProps.AutoIndex
    End Sub

    Private Sub BtnProfileDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnProfileDelete.Click

        ' Nothing happens when no profile is selected.
        If combIndexProfile.SelectedIndex >= 0 Then
            Dim strProfileName As String = combIndexProfile.SelectedItem

            If MsgBox("Are you sure you want to delete the Index Profile '" & strProfileName & "' ?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, Nothing) = MsgBoxResult.No Then Exit Sub

            Dim OLEDBCommand As New OleDbCommand
            Dim OLEDBConnection As New OleDbConnection
            Try
                ' OLE DB binds "?" placeholders by position, not by name, so the "@IndexName"
                ' label does not matter; only the order of added parameters does.
                Dim stringSQL = "Delete * from dbindex Where [IndexName] = ?"
                OLEDBConnection.ConnectionString = indexConnString
                OLEDBConnection.Open()
                OLEDBCommand.Connection = OLEDBConnection
                OLEDBCommand.CommandText = stringSQL
                OLEDBCommand.Parameters.AddWithValue("@IndexName", strProfileName)
                OLEDBCommand.ExecuteNonQuery()
                OLEDBConnection.Close()
                ' The combo item is removed only after the delete command succeeds, so a failed
                ' delete leaves the list unchanged.
                combIndexProfile.Items.RemoveAt(combIndexProfile.SelectedIndex)
            Catch ex As Exception
                ' With no Finally or Using block, this close is the only thing that releases a
                ' connection left open by a failure after Open.
                If OLEDBConnection.State = ConnectionState.Open Then
                    OLEDBConnection.Close()
                End If

                MsgBox("Delete Index Profile Error:" & Err.Description, MsgBoxStyle.Exclamation, Nothing)
            End Try
        End If
    End Sub

#End Region

#Region " Document Type Management "

    ''' <summary>
    ''' Freemium sessions are stopped here before any state is touched.
    ''' </summary>
    Private Sub btnCreateNew_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCreateNew.Click
        If IRSession.isFreemium Then
            popupFreemium("This feature is only available with licensed versions of " & Application.ProductName)
            Exit Sub
        End If

        Dim NewDocTypeName As String
        ' InputBox returns an empty string both on Cancel and on a blank entry, so both leave the
        ' editor unchanged.
        NewDocTypeName = InputBox("New Document Type: ")


        If NewDocTypeName <> "" Then
            TabControlSettings.SelectedTab = TabSettingsFolders
            btnDocTypeSaveProfile.Text = "Save DocType"
            ' The defaults for a new type are barcode mining on with Code 128, a maximum barcode
            ' length of 255, text mining off, no workflow, no zones, and an empty viewer.
            btnSaveDocType.Tag = "Save"
            txtDocTypeFileName.Text = ""
            txtDocTypeFolderName.Text = ""
            txtDocTypeDestFolder.Text = ""
            txtDocTypeSourceFolder.Text = ""
            chkBackupDocType.Checked = False
            txtBackupFolder.Text = ""
            MiningProps.HasAnchorString = False
            MiningProps.AnchorString = ""
            txtAnchorWord.Text = ""
            chkShowAnchors.Checked = False
            txtOCRSettingsRegex.Text = ""
            chkSupressCSVColumns.Checked = False
            chkCreateSearchablePDF.Checked = False
            chkMineForBarcodes.Checked = True
            chkTextMining.Checked = False
            BC128.Checked = True
            BarcodeMaxLength.Value = 255
            cmbWorkflows.SelectedIndex = -1
            gdviewerminingOverview.CloseDocument()
            ' The new name goes into both the label and MiningProps.DocumentType; nothing is
            ' stored until the user saves.
            lblProfileName.Text = NewDocTypeName
            MiningProps.DocumentType = NewDocTypeName
            ClearZones()
            enableDocTypeEditing(True)
            ' This flag marks the editor as holding unsaved changes.
            blnDocTypeChangesMade = True
            popupNotification("Please complete the configuration and save it.")
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the children of the first tree root, one node per GdPicture ADR template. Loop
    ''' positions 1..count are turned into template IDs. The tag supplies the name, shown without
    ''' its extension, so "Invoice.pdf" appears as "Invoice". Node.Tag keeps the ID as a string, and
    ''' DataKeyString records the sample count, so 3 images give "DocType|3" and a "3 samples" cell.
    ''' </summary>
    Private Sub reloadCurrentADRConfig()

        Dim intTemplateCount = _gdPictureImaging.ADRGetTemplateCount()

        Dim nodZeroNode As DevComponents.AdvTree.Node = AdvTreeDocTypes.Nodes(0)
        ' The old children are cleared first, so with zero templates the root ends up empty and
        ' the error box is shown.
        nodZeroNode.Nodes.Clear()

        Dim newNode As DevComponents.AdvTree.Node
        Dim cellItem As New DevComponents.AdvTree.Cell()
        Dim cellText As New DevComponents.AdvTree.Cell()
        cellItem.Images.Image = My.Resources.FileSplitting
        nodZeroNode.CellPartLayout = DevComponents.AdvTree.eCellPartLayout.Image

        If intTemplateCount > 0 Then
            For intNode As Integer = 1 To intTemplateCount

                Dim intTemplateID = _gdPictureImaging.ADRGetTemplateID(intNode)
                Dim strTemplateName = _gdPictureImaging.ADRGetTemplateTag(intTemplateID)
                Dim intTemplateImageCount = _gdPictureImaging.ADRGetTemplateImageCount(intTemplateID)
                addTemplateItem(strTemplateName, intTemplateID, intTemplateImageCount)

                newNode = New DevComponents.AdvTree.Node
                newNode.Style = AdvTreeDocTypes.Styles(0)
                ' Fresh cells are made for each template so that no two nodes share the same cell
                ' objects.
                cellItem = New DevComponents.AdvTree.Cell()
                cellText = New DevComponents.AdvTree.Cell()
                newNode.CellPartLayout = DevComponents.AdvTree.eCellPartLayout.Image
                cellItem.Images.Image = My.Resources.PDF64
                newNode.Text = Path.GetFileNameWithoutExtension(strTemplateName)
                newNode.Tag = intTemplateID.ToString
                newNode.CellPartLayout = DevComponents.AdvTree.eCellPartLayout.Image

                newNode.CheckBoxVisible = False
                newNode.DataKeyString = "DocType|" & intTemplateImageCount.ToString

                newNode.Cells.Add(cellItem)
                cellText.Text = intTemplateImageCount.ToString & " samples"
                newNode.Cells.Add(cellText)
                AdvTreeDocTypes.Nodes(0).Nodes.Add(newNode)

            Next
        Else
            MessageBox.Show("No template available!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

    End Sub
    ''' <summary>
    ''' Builds a list row with the template name as its text, the ID as the first sub-item, and the
    ''' image count as the second.
    ''' </summary>
    Private Sub addTemplateItem(ByVal templateName As String, ByVal templateID As Integer, ByVal imageCount As Integer)

        Dim lvItem As New ListViewItem

        lvItem.Text = templateName
        lvItem.SubItems.Add(templateID.ToString)
        lvItem.SubItems.Add(imageCount.ToString)

    End Sub

    ''' <summary>
    ''' Copies a document type's settings into the editor. Any exception ends the method with a
    ''' message, leaving the controls that were not yet reached with their earlier values.
    ''' </summary>
    Private Sub LoadDocTypeUI(ByVal inProps As MiningDef)

        Try
            txtDocTypeFileName.Text = MiningProps.FileRenameString
            txtDocTypeFolderName.Text = MiningProps.FolderString
            txtDocTypeSourceFolder.Text = inProps.SourceFolder
            txtDocTypeDestFolder.Text = MiningProps.DestinationFolder
            txtBackupFolder.Text = inProps.BackupFolder
            chkBackupDocType.Checked = inProps.MoveToBackup
            chkMineForBarcodes.Checked = inProps.BarcodeMining
            chkTextMining.Checked = inProps.TextMining
            chkSplitandSave.Checked = inProps.SplitFiles
            ' Fields are read with indexes 1 to 5, one for each zone; field 1's rule also fills
            ' the OCR settings regex box.
            txtOCRSettingsRegex.Text = inProps.Fields(1).RegexRule
            chkCreateSearchablePDF.Checked = inProps.SearchablePDF
            cmbWorkflows.Text = inProps.WorkflowName

            ' Slots 1 to 5 of strregions receive the region names; slot 0 is not touched.
            strregions(1) = "Field1OCR"
            strregions(2) = "Field2OCR"
            strregions(3) = "Field3OCR"
            strregions(4) = "Field4OCR"
            strregions(5) = "Field5OCR"
            txtSimpleField1.Text = ""
            txtSimpleField2.Text = ""
            txtSimpleField3.Text = ""
            txtSimpleField4.Text = ""
            txtSimpleField5.Text = ""

            ' Mandatory flags come from DocTypeProps, not from inProps. GetDataKey is called with
            ' zero-based positions 0 to 4 of the "|"-separated string, one for each of zones 1 to
            ' 5; so "1|0|1|0|0" would check zones 1 and 3.
            chkZone1.Tag = GetDataKey(DocTypeProps.MandatoryZones, 0, "|")
            chkZone2.Tag = GetDataKey(DocTypeProps.MandatoryZones, 1, "|")
            chkZone3.Tag = GetDataKey(DocTypeProps.MandatoryZones, 2, "|")
            chkZone4.Tag = GetDataKey(DocTypeProps.MandatoryZones, 3, "|")
            chkZone5.Tag = GetDataKey(DocTypeProps.MandatoryZones, 4, "|")
            ' Every box is unchecked first, so a zone whose flag is not exactly "1", including an
            ' empty one, stays unchecked.
            chkZone1.Checked = False
            chkZone2.Checked = False
            chkZone3.Checked = False
            chkZone4.Checked = False
            chkZone5.Checked = False

            If chkZone1.Tag = "1" Then chkZone1.Checked = True
            If chkZone2.Tag = "1" Then chkZone2.Checked = True
            If chkZone3.Tag = "1" Then chkZone3.Checked = True
            If chkZone4.Tag = "1" Then chkZone4.Checked = True
            If chkZone5.Tag = "1" Then chkZone5.Checked = True

            intExtractionConfidence.Value = inProps.QAConfidence

            lblZone1Regex.Text = inProps.Fields(1).RegexRule
            Dim supTooltipfield1 As DevComponents.DotNetBar.SuperTooltipInfo = New DevComponents.DotNetBar.SuperTooltipInfo
            ' A tooltip is set only when the rule is non-empty. Passing Nothing otherwise removes
            ' any tooltip left by a previously loaded type.
            If inProps.Fields(1).RegexRule <> "" Then
                Dim supTooltipzone1 As New DevComponents.DotNetBar.SuperTooltipInfo
                supTooltipzone1.HeaderText = "Regular Expression for Zone 1"
                supTooltipzone1.BodyText = inProps.Fields(1).RegexRule
                supTooltipzone1.FooterVisible = False
                supTooltipzone1.BodyImage = My.Resources._203_info
                Me.SuperTooltip1.SetSuperTooltip(txtSimpleField1, supTooltipzone1)
                lblZone1Regex.Visible = False
            Else
                lblZone1Regex.Visible = False
                Me.SuperTooltip1.SetSuperTooltip(txtSimpleField1, Nothing)
            End If

            lblZone2Regex.Text = inProps.Fields(2).RegexRule
            If inProps.Fields(2).RegexRule <> "" Then
                Dim supTooltipzone2 As New DevComponents.DotNetBar.SuperTooltipInfo
                lblZone2Regex.Visible = False
                supTooltipzone2.HeaderText = "Regular Expression for Zone 2"
                supTooltipzone2.BodyText = inProps.Fields(2).RegexRule
                supTooltipzone2.FooterVisible = False
                supTooltipzone2.BodyImage = My.Resources._203_info
                Me.SuperTooltip1.SetSuperTooltip(txtSimpleField2, supTooltipzone2)
            Else
                lblZone2Regex.Visible = False
                Me.SuperTooltip1.SetSuperTooltip(txtSimpleField2, Nothing)
            End If

            lblZone3Regex.Text = inProps.Fields(3).RegexRule
            If inProps.Fields(3).RegexRule <> "" Then
                Dim supTooltipzone3 As New DevComponents.DotNetBar.SuperTooltipInfo
                lblZone3Regex.Visible = False
                supTooltipzone3.HeaderText = "Regular Expression for Zone 3"
                supTooltipzone3.BodyText = inProps.Fields(3).RegexRule
                supTooltipzone3.FooterVisible = False
                supTooltipzone3.BodyImage = My.Resources._203_info
                Me.SuperTooltip1.SetSuperTooltip(txtSimpleField3, supTooltipzone3)
            Else
                lblZone3Regex.Visible = False
                Me.SuperTooltip1.SetSuperTooltip(txtSimpleField3, Nothing)
            End If

            lblZone4Regex.Text = inProps.Fields(4).RegexRule
            If inProps.Fields(4).RegexRule <> "" Then
                Dim supTooltipzone4 As New DevComponents.DotNetBar.SuperTooltipInfo
                lblZone4Regex.Visible = False
                supTooltipzone4.HeaderText = "Regular Expression for Zone 4"
                supTooltipzone4.BodyText = inProps.Fields(4).RegexRule
                supTooltipzone4.FooterVisible = False
                supTooltipzone4.BodyImage = My.Resources._203_info
                Me.SuperTooltip1.SetSuperTooltip(txtSimpleField4, supTooltipzone4)
            Else
                lblZone4Regex.Visible = False
                Me.SuperTooltip1.SetSuperTooltip(txtSimpleField4, Nothing)
            End If

            lblZone5Regex.Text = inProps.Fields(5).RegexRule
            If inProps.Fields(5).RegexRule <> "" Then
                Dim supTooltipzone5 As New DevComponents.DotNetBar.SuperTooltipInfo
                lblZone5Regex.Visible = False
                supTooltipzone5.HeaderText = "Regular Expression for Zone 5"
                supTooltipzone5.BodyText = inProps.Fields(5).RegexRule
                supTooltipzone5.FooterVisible = False
                supTooltipzone5.BodyImage = My.Resources._203_info
                Me.SuperTooltip1.SetSuperTooltip(txtSimpleField5, supTooltipzone5)
            Else
                lblZone5Regex.Visible = False
                Me.SuperTooltip1.SetSuperTooltip(txtSimpleField5, Nothing)
            End If

            ' WorkflowName fills both the workflow combo and the index-profile combo.
            combIndexProfile.Text = inProps.WorkflowName
            ' A "CloudService:<name>" folder is a cloud connection (005's load): its box is checked and the
            ' connection chosen. A profile without folders ends the load here.
            cmbDestCloud.Visible = False
            ' The cloud combos are hidden whatever the folders contain.
            cmbSourceCloud.Visible = False
            ' The prefix check is case-sensitive. The connection name is the part at position 1
            ' after splitting on ":", so "CloudService:Archive" selects "Archive".
            If inProps.DestinationFolder.StartsWith("CloudService:") Then
                chkDestCloud.Checked = True
                cmbDestCloud.Text = GetDataKey(inProps.DestinationFolder, 1, ":")
            Else
                chkDestCloud.Checked = False
            End If
            If inProps.SourceFolder.StartsWith("CloudService:") Then
                chkSourceCloud.Checked = True
                cmbSourceCloud.Text = GetDataKey(inProps.SourceFolder, 1, ":")
            Else
                chkSourceCloud.Checked = False
            End If

        Catch ex As Exception
            ' Returning from the Catch skips every assignment after the failing one.
            MsgBox("Load Document Type Error:" & ex.Message, MsgBoxStyle.Exclamation)
            Return
        End Try
    End Sub

#End Region

End Class
