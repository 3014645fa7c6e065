' Handles the settings-form actions for index profiles and document types. It can delete an index
' profile from the indexing database, start a new document type by resetting the folder and mining
' controls to defaults, rebuild the document-type tree from the templates loaded in
' _gdPictureImaging, and fill the form from a MiningDef. Creating a type writes its name to the
' shared MiningProps and sets blnDocTypeChangesMade. LoadDocTypeUI reads the mandatory-zone flags
' from DocTypeProps rather than from its argument, so DocTypeProps must already describe the type
' being shown.
Imports System.IO
Imports System.Data.OleDb
Imports DevComponents.DotNetBar
Imports DevComponents.AdvTree
Imports GdPicture14

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' After confirmation, deletes every dbindex row whose IndexName equals the selected profile.
    ''' The combo item is removed only when the command returns without error, so a failed delete
    ''' leaves the list unchanged.
    ''' </summary>
    Private Sub BtnProfileDelete_Click(sender As Object, e As EventArgs) Handles btnProfileDelete.Click
        Dim strIndex As String
        ' With no selection (index -1) the handler does nothing.
        If combIndexProfile.SelectedIndex < 0 Then Exit Sub
        strIndex = combIndexProfile.SelectedItem
        If MsgBox("Are you sure you want to delete the Index Profile '" & strIndex & "' ?", vbQuestion + vbYesNo) = vbNo Then Exit Sub
        Dim objcmd As New OleDbCommand
        Dim objConn As New OleDbConnection
        Try
            ' OleDb binds ? placeholders by position, so the name given to the parameter below has
            ' no effect; only its order counts. The profile name travels as a value and is not
            ' concatenated into the SQL.
            Dim strsql As String = "Delete * from dbindex Where [IndexName] = ?"
            objConn.ConnectionString = ModuleStartUp.indexConnString
            objConn.Open()
            objcmd.Connection = objConn
            objcmd.CommandText = strsql
            objcmd.Parameters.AddWithValue("@IndexName", strIndex)
            objcmd.ExecuteNonQuery()
            objConn.Close()
            ' SelectedIndex still points at the item that was confirmed, so RemoveAt drops exactly
            ' that entry.
            combIndexProfile.Items.RemoveAt(combIndexProfile.SelectedIndex)
        Catch ex As Exception
            ' The failure may come before or after Open, so the connection is closed only if it
            ' actually reached the Open state.
            If objConn.State = ConnectionState.Open Then objConn.Close()
            MsgBox("Delete Index Profile Error:" & Err.Description, vbExclamation)
        End Try
    End Sub
    ''' <summary>
    ''' Freemium sessions are stopped before any prompt. An empty InputBox result, which is also
    ''' what Cancel returns, ends the handler before any control changes.
    ''' </summary>
    Private Sub btnCreateNew_Click(sender As Object, e As EventArgs) Handles btnCreateNew.Click
        If IRSession.isFreemium Then
            popupFreemium("This feature is only available with licensed versions of " & Application.ProductName)
            Exit Sub
        End If

        Dim strNewDocType As String
        strNewDocType = InputBox("New Document Type: ")
        If strNewDocType = "" Then Exit Sub

        TabControlSettings.SelectedTab = TabSettingsFolders
        btnDocTypeSaveProfile.Text = "Save DocType"

        ' set the flag for saving a new DocType
        btnSaveDocType.Tag = "Save"

        ' clear all fields in the tab
        txtDocTypeFileName.Text = ""
        txtDocTypeFolderName.Text = ""
        txtDocTypeDestFolder.Text = ""
        txtDocTypeSourceFolder.Text = ""
        chkBackupDocType.Checked = False
        txtBackupFolder.Text = ""
        txtAnchorWord.Text = ""
        chkShowAnchors.Checked = False
        ' Anchor settings are reset on the shared MiningProps as well as in the text box, so an
        ' anchor from the previously loaded type does not carry over into the new one.
        MiningProps.HasAnchorString = False
        MiningProps.AnchorString = ""
        txtOCRSettingsRegex.Text = ""
        chkSaveCSVDocType.Checked = False
        chkSaveXMLDocType.Checked = False
        chkSupressCSVColumns.Checked = False
        chkCreateSearchablePDF.Checked = False
        ' Defaults for a new type are barcode mining on, Code 128 selected and a maximum barcode
        ' length of 255, with text mining and all output options off.
        chkMineForBarcodes.Checked = True
        chkTextMining.Checked = False
        BC128.Checked = True
        BarcodeMaxLength.Value = 255

        TabControlSettings.SelectedTab = TabSettingsFolders
        ' Index -1 leaves no workflow selected, so the new type starts with no indexing profile
        ' attached.
        cmbWorkflows.SelectedIndex = -1

        gdviewerminingOverview.CloseDocument()

        ' set the profile name and clear the zones
        lblProfileName.Text = strNewDocType
        tsStatusLabel1.Text = strNewDocType
        ' The new name goes to the label, the status bar and MiningProps.DocumentType before the
        ' zones are cleared, so the cleared zones belong to the new type.
        ModuleStartUp.MiningProps.DocumentType = strNewDocType
        CLearZones()

        enableDocTypeEditing(True)
        ' Editing is enabled and the change flag is set, which marks the type as unsaved until the
        ' user saves it.
        blnDocTypeChangesMade = True

        popupNotification("Please complete the configuration and save it.")
    End Sub
    ''' <summary>
    ''' Rebuilds the children of the tree's first node from the ADR templates. Positions run from 1
    ''' to the template count; each position is mapped to a template ID, which then supplies the tag
    ''' and the sample count. For example, a template with ID 7 and 3 images becomes a node tagged
    ''' "7" with DataKeyString "DocType|3" and a second cell reading "3 samples".
    ''' </summary>
    Private Sub reloadCurrentADRConfig()
        Dim intNumTemplates As Integer
        intNumTemplates = _gdPictureImaging.ADRGetTemplateCount

        Dim intTemplateID As Integer
        Dim strTemplateName As String
        Dim intImageCount As Integer

        Dim nodCurrent As Node

        ' Remove all docment types from the Advanced Tree that are in memory...
        Dim nodType As Node = AdvTreeDocTypes.Nodes(0)
        ' The old children are cleared first so that repeated reloads do not duplicate nodes.
        nodType.Nodes.Clear()

        Dim cellType As New Cell
        Dim cellText As New Cell

        cellType.Images.Image = My.Resources.Resources.FileSplitting
        nodType.CellPartLayout = eCellPartLayout.Vertical

        ' With zero templates the root node stays empty and an error box is shown instead.
        If intNumTemplates > 0 Then
            For i As Integer = 1 To intNumTemplates
                intTemplateID = _gdPictureImaging.ADRGetTemplateID(i)
                strTemplateName = _gdPictureImaging.ADRGetTemplateTag(intTemplateID)
                intImageCount = _gdPictureImaging.ADRGetTemplateImageCount(intTemplateID)
                addTemplateItem(strTemplateName, intTemplateID, intImageCount)

                nodCurrent = New Node()
                nodCurrent.Style = AdvTreeDocTypes.Styles(0)

                ' Fresh cells are created for each node so that no cell is shared between nodes.
                cellType = New Cell
                cellText = New Cell

                nodCurrent.CellPartLayout = eCellPartLayout.Vertical
                cellType.Images.Image = My.Resources.Resources.PDF64
                ' The displayed name drops any extension from the template tag, while Tag keeps
                ' the numeric ID as a string for later lookup.
                nodCurrent.Text = Path.GetFileNameWithoutExtension(strTemplateName)

                nodCurrent.Tag = intTemplateID.ToString
                nodCurrent.CellPartLayout = eCellPartLayout.Vertical
                nodCurrent.CheckBoxVisible = False
                ' DataKeyString joins the "DocType" marker and the image count with "|".
                nodCurrent.DataKeyString = "DocType|" + intImageCount.ToString
                nodCurrent.Cells.Add(cellType)

                cellText.Text = intImageCount.ToString + " samples"
                nodCurrent.Cells.Add(cellText)
                AdvTreeDocTypes.Nodes(0).Nodes.Add(nodCurrent)
            Next
        Else
            MessageBox.Show("No template available!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub
    ''' <summary>
    ''' Builds a list row with the template name as its text, followed by sub-items for the ID and
    ''' the image count.
    ''' </summary>
    Private Sub addTemplateItem(templateName As String, templateID As Integer, imageCount As Integer)
        Dim item As ListViewItem = New ListViewItem()
        item.Text = templateName
        item.SubItems.Add(templateID.ToString)
        item.SubItems.Add(imageCount.ToString)

    End Sub
    ''' <summary>
    ''' Copies a MiningDef into the form controls. Fields is read at indexes 1 to 5, one per zone.
    ''' Any exception is caught and reported in a single message box, so the controls filled before
    ''' the failing step keep their new values.
    ''' </summary>
    Private Sub LoadDocTypeUI(inProps As MiningDef)
        Try
            ' Buttons tab
            txtDocTypeFileName.Text = inProps.FileRenameString
            txtDocTypeFolderName.Text = inProps.FolderString
            txtDocTypeSourceFolder.Text = inProps.SourceFolder
            txtDocTypeDestFolder.Text = inProps.DestinationFolder
            txtBackupFolder.Text = inProps.BackupFolder
            chkBackupDocType.Checked = inProps.MoveToBackup
            chkMineForBarcodes.Checked = inProps.BarcodeMining
            chkTextMining.Checked = inProps.TextMining
            chkSplitandSave.Checked = inProps.SplitFiles
            txtOCRSettingsRegex.Text = inProps.Fields(1).RegexRule
            chkSaveCSVDocType.Checked = inProps.SaveCSV
            chkSaveXMLDocType.Checked = inProps.SaveXML
            chkCreateSearchablePDF.Checked = inProps.SearchablePDF

            ' When SourceFolder is Nothing, the method returns after the basic fields. The cloud,
            ' workflow, zone and indexing controls then keep whatever they showed before.
            If IsNothing(inProps.SourceFolder) Then Exit Sub
            ' Cloud Service Checkboxes
            cmbDestCloud.Visible = False
            cmbSourceCloud.Visible = False

            ' A "CloudService:" prefix marks a cloud location. The combo receives the GetDataKey
            ' result for index 1 with ":" as the separator.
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

            ' Indexing profiles
            cmbWorkflows.Text = inProps.WorkflowName

            ' Zones
            strregions(1) = "Field1OCR"
            ' Entries 1 to 5 of strregions name the OCR region for each zone, matching Fields 1 to
            ' 5.
            strregions(2) = "Field2OCR"
            strregions(3) = "Field3OCR"
            strregions(4) = "Field4OCR"
            strregions(5) = "Field5OCR"

            txtSimpleField1.Text = ""
            txtSimpleField2.Text = ""
            txtSimpleField3.Text = ""
            txtSimpleField4.Text = ""
            txtSimpleField5.Text = ""

            ' See if mandatory flag is set for each zone, use zone boxes for this
            chkZone1.Tag = GetDataKey(DocTypeProps.MandatoryZones, 0, "|")
            chkZone2.Tag = GetDataKey(DocTypeProps.MandatoryZones, 1, "|")
            chkZone3.Tag = GetDataKey(DocTypeProps.MandatoryZones, 2, "|")
            chkZone4.Tag = GetDataKey(DocTypeProps.MandatoryZones, 3, "|")
            chkZone5.Tag = GetDataKey(DocTypeProps.MandatoryZones, 4, "|")
            ' init all zones checkboxes to unchecked
            chkZone1.Checked = False
            chkZone2.Checked = False
            chkZone3.Checked = False
            chkZone4.Checked = False
            chkZone5.Checked = False
            ' now see if they should be checked
            If chkZone1.Tag = "1" Then chkZone1.Checked = True
            If chkZone2.Tag = "1" Then chkZone2.Checked = True
            If chkZone3.Tag = "1" Then chkZone3.Checked = True
            If chkZone4.Tag = "1" Then chkZone4.Checked = True
            If chkZone5.Tag = "1" Then chkZone5.Checked = True

            ' The QA confidence from the profile is shown in the extraction confidence input.
            intExtractionConfidence.Value = inProps.QAConfidence

            lblZone1Regex.Text = inProps.Fields(1).RegexRule
            Dim tooltip As New SuperTooltipInfo()
            ' For each zone, a non-empty regex attaches a tooltip showing that rule to the zone's
            ' text field. An empty rule passes Nothing, which removes any tooltip left over from a
            ' previously loaded type.
            If inProps.Fields(1).RegexRule <> "" Then
                Dim superTooltipInfo1 As New DevComponents.DotNetBar.SuperTooltipInfo()
                superTooltipInfo1.HeaderText = "Regular Expression for Zone 1"
                superTooltipInfo1.BodyText = inProps.Fields(1).RegexRule
                superTooltipInfo1.FooterVisible = False
                superTooltipInfo1.BodyImage = My.Resources.Resources._203_info
                SuperTooltip1.SetSuperTooltip(txtSimpleField1, superTooltipInfo1)
                lblZone1Regex.Visible = False
            Else
                lblZone1Regex.Visible = False
                SuperTooltip1.SetSuperTooltip(txtSimpleField1, Nothing)
            End If

            lblZone2Regex.Text = inProps.Fields(2).RegexRule
            If inProps.Fields(2).RegexRule <> "" Then
                Dim superTooltipInfo2 As New DevComponents.DotNetBar.SuperTooltipInfo()
                lblZone2Regex.Visible = False
                superTooltipInfo2.HeaderText = "Regular Expression for Zone 2"
                superTooltipInfo2.BodyText = inProps.Fields(2).RegexRule
                superTooltipInfo2.FooterVisible = False
                superTooltipInfo2.BodyImage = My.Resources.Resources._203_info
                SuperTooltip1.SetSuperTooltip(txtSimpleField2, superTooltipInfo2)
            Else
                lblZone2Regex.Visible = False
                SuperTooltip1.SetSuperTooltip(txtSimpleField2, Nothing)
            End If

            lblZone3Regex.Text = inProps.Fields(3).RegexRule
            If inProps.Fields(3).RegexRule <> "" Then
                Dim superTooltipInfo3 As New DevComponents.DotNetBar.SuperTooltipInfo()
                lblZone3Regex.Visible = False
                superTooltipInfo3.HeaderText = "Regular Expression for Zone 3"
                superTooltipInfo3.BodyText = inProps.Fields(3).RegexRule
                superTooltipInfo3.FooterVisible = False
                superTooltipInfo3.BodyImage = My.Resources.Resources._203_info
                SuperTooltip1.SetSuperTooltip(txtSimpleField3, superTooltipInfo3)
            Else
                lblZone3Regex.Visible = False
                SuperTooltip1.SetSuperTooltip(txtSimpleField3, Nothing)
            End If

            lblZone4Regex.Text = inProps.Fields(4).RegexRule
            If inProps.Fields(4).RegexRule <> "" Then
                Dim superTooltipInfo4 As New DevComponents.DotNetBar.SuperTooltipInfo()
                lblZone4Regex.Visible = False
                superTooltipInfo4.HeaderText = "Regular Expression for Zone 4"
                superTooltipInfo4.BodyText = inProps.Fields(4).RegexRule
                superTooltipInfo4.FooterVisible = False
                superTooltipInfo4.BodyImage = My.Resources.Resources._203_info
                SuperTooltip1.SetSuperTooltip(txtSimpleField4, superTooltipInfo4)
            Else
                lblZone4Regex.Visible = False
                SuperTooltip1.SetSuperTooltip(txtSimpleField4, Nothing)
            End If

            lblZone5Regex.Text = inProps.Fields(5).RegexRule
            If inProps.Fields(5).RegexRule <> "" Then
                Dim superTooltipInfo5 As New DevComponents.DotNetBar.SuperTooltipInfo()
                lblZone5Regex.Visible = False
                superTooltipInfo5.HeaderText = "Regular Expression for Zone 5"
                superTooltipInfo5.BodyText = inProps.Fields(5).RegexRule
                superTooltipInfo5.FooterVisible = False
                superTooltipInfo5.BodyImage = My.Resources.Resources._203_info
                SuperTooltip1.SetSuperTooltip(txtSimpleField5, superTooltipInfo5)
            Else
                lblZone5Regex.Visible = False
                SuperTooltip1.SetSuperTooltip(txtSimpleField5, Nothing)
            End If

            ' The index profile connection is loaded only when a workflow is named and database
            ' indexing is enabled. If loading fails, a notification is shown and the rest of the
            ' form stays loaded.
            If inProps.WorkflowName <> "" And IRSession.DBIndexing Then
                If LoadIndexProfileConnection(inProps.WorkflowName, IndexProps) Then
                    SetIndexProfileInterface(IndexProps)
                Else
                    popupNotification("Indexing Database not properly configured")
                End If
            End If
            ' The index profile combo shows the workflow name whether or not the indexing
            ' connection loaded.
            combIndexProfile.Text = inProps.WorkflowName

        Catch ex As Exception
            MsgBox("Load Document Type Error:" & ex.Message, MsgBoxStyle.Exclamation)
        End Try

    End Sub
End Class
