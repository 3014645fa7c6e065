' Fills the main form's document-type and indexing-profile controls from stored settings, and
' handles creating document types and deleting index profiles. LoadDocTypeUI copies a MiningDef
' into the folder, OCR, results and zone controls. When that document type names a workflow and
' database indexing is on, it loads the index profile of the same name into IndexProps through
' LoadIndexProfileConnection and passes it to SetIndexProfileInterface. btnCreateNew_Click resets
' the same controls and the shared MiningProps for a new type, and BtnProfileDelete_Click removes
' an index profile row and its combo entry. reloadCurrentADRConfig rebuilds the first branch of
' the document type tree from the templates held by _gdPictureImaging.
Imports System.Data.OleDb
Imports System.Data
Imports SolreDor.ModuleUtilities
Imports System.IO
Imports System.Threading.Thread
Imports ImapX
Imports ImapX.Enums
Imports Limilabs.Client.IMAP
Imports Limilabs.Mail
Imports Limilabs.Mail.MIME
Imports PdfSharp.Pdf
Imports GdPicture14
Imports iTextSharp.text.pdf
Imports Ghostscript.NET
Imports IronBarCode
Imports System.ComponentModel
Imports System.Web.HttpUtility
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports System.Runtime.InteropServices
Imports iTextSharp.text
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports System.Collections.Concurrent
Imports Microsoft
Imports Microsoft.SharePoint.Client
Imports nsoftware.CloudStorage
Imports ComposerAPIWrapper
Imports System.ServiceProcess
Imports Microsoft.Win32
Imports System.Drawing
Imports nsoftware.CloudStorage.StorageMethods
Imports RestSharp
Imports Newtonsoft.Json
Imports System.Xml.Serialization
Imports SolreLor
Imports GdPicture14.DocumentConverter
Imports RestSharp.Serialization
Imports QlmLicenseLib
Imports SolreLor.modClient
Imports SautinSoft.Document
Imports System.Net.Http
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Windows.Forms
Imports NameMunger
Imports SolreDor.mod_CCPService

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    'Main form for solreDor
    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

    'this variable holds the different regular expression labels in mining setup
#Region "Forms Designer vars"

#End Region

    ''' <summary>
    ''' Chooses the database radio button from IndexDBType, compared in lower case: exactly
    ''' "access", anything starting with "sql", or exactly "sharepoint". Any other value leaves the
    ''' database controls as they were, but the four save and auto-index checkboxes below are still
    ''' set.
    ''' </summary>
    Private Sub SetIndexProfileInterface(myProps As IndexingDef)
        ' IndexDBType must not be Nothing, because calling ToLower on Nothing throws before any
        ' control is set.
        If myProps.IndexDBType.ToLower = "access" Then
            rbIndexAccess.Checked = True
            txtIndexAccessDB.Text = myProps.IndexDBName

            txtIndexSourceFolder.Text = myProps.SourcePath
            txtIndexFileNaming.text = myProps.fileRenameString
            txtIndexDestFolder.Text = myProps.DestPath
        ElseIf myProps.IndexDBType.ToLower.StartsWith("sql") Then
            rbIndexSQL.Checked = True
            txtTargetSQLDBName.Text = myProps.indexSQLDBName
            txtTargetSQLLogin.Text = myProps.indexSQLLoginName
            txtTargetSQLServer.Text = myProps.indexSQLServer
            txtTargetSQLPassword.Text = myProps.indexSQLPassword


            txtIndexSourceFolder.Text = myProps.SourcePath
            txtIndexFileNaming.text = myProps.fileRenameString
            txtIndexDestFolder.Text = myProps.DestPath
            txtBackupFolder.Text = myProps.BackupPath
            txtTargetTableName.Text = myProps.indexTableName
        ElseIf myProps.IndexDBType.ToLower = "sharepoint" Then
            ' SharePoint reuses the SQL server, login, database and password text boxes, so both
            ' kinds share those fields. Unlike the SQL branch, it does not set the table name, so
            ' the box keeps its previous value.
            optSharePoint.Checked = True
            txtTargetSQLDBName.Text = myProps.indexSQLDBName
            txtTargetSQLLogin.Text = myProps.indexSQLLoginName
            txtTargetSQLServer.Text = myProps.indexSQLServer
            txtTargetSQLPassword.Text = myProps.indexSQLPassword


            txtIndexSourceFolder.Text = myProps.SourcePath
            txtIndexFileNaming.text = myProps.fileRenameString
            txtIndexDestFolder.Text = myProps.DestPath
            txtBackupFolder.Text = myProps.BackupPath
        End If


        ' These run whichever branch matched, including when none did.
        chkIndexSavetoXML.Checked = myProps.SaveTOXML
        chkIndexSavetoDB.Checked = myProps.SavetoDB
        chkIndexSaveCSV.Checked = myProps.SaveToCSV
        chkAutoIndex.Checked = myProps.AutoIndex

    End Sub
    ''' <summary>
    ''' Runs only with a profile selected. After the user confirms, it deletes every dbindex row
    ''' with that IndexName, so duplicate names are all removed. It then drops the entry from the
    ''' combo.
    ''' </summary>
    Sub BtnProfileDelete_Click(sender As Object, e As EventArgs) Handles btnProfileDelete.Click
        If combIndexProfile.SelectedIndex >= 0 Then
            Dim strIndexName As String = CType(combIndexProfile.SelectedItem, String)
            Dim result = MsgBox("Are you sure you want to delete the Index Profile '" & strIndexName & "' ?", _
                                    MsgBoxStyle.Question + MsgBoxStyle.YesNo)
            ' The inverted test lets any answer except No fall through to the delete.
            If Not result = vbNo Then
            Else
                Exit Sub
            End If

            Dim indexCMD As New OleDbCommand
            Dim indexConn As New OleDbConnection
            Dim mySQL As String

            Try
                ' OleDb binds "?" parameters by position, so the name given to AddWithValue has no
                ' effect; only the order of the parameters matters.
                mySQL = "Delete * from dbindex Where [IndexName] = ?"
                indexConn.ConnectionString = indexConnString
                indexConn.Open()
                indexCMD.Connection = indexConn
                indexCMD.CommandText = mySQL
                indexCMD.Parameters.AddWithValue("?", strIndexName)
                indexCMD.ExecuteNonQuery()
                indexConn.Close()
                ' The combo entry is removed only after ExecuteNonQuery succeeds, so a failed
                ' delete keeps the list in step with the table. SelectedIndex still points at the
                ' same item because the confirmation box was modal.
                combIndexProfile.Items.RemoveAt(combIndexProfile.SelectedIndex)
            Catch ex As Exception
                ' The failure may come from Open itself, so the connection is closed only when it
                ' actually opened.
                If indexConn.State = ConnectionState.Open Then indexConn.Close()
                MsgBox("Delete Index Profile Error:" & Err.Description, MsgBoxStyle.Exclamation)
            End Try

        End If

    End Sub


    ''' <summary>
    ''' Sets up the form for an unsaved new document type. Freemium sessions stop at a popup.
    ''' Otherwise the folder, anchor, OCR and result controls are cleared, and barcode mining is
    ''' turned on with Code 128 and a maximum length of 255.
    ''' </summary>
    Private Sub btnCreateNew_Click(sender As Object, e As EventArgs) Handles btnCreateNew.Click

        'this code simply adds a new document type to the list

        If IRSession.isFreemium Then
            popupFreemium("This feature is only available with licensed versions of " & Application.ProductName)
            Return
        End If

        ' InputBox returns "" both on Cancel and for a blank entry, so the test below treats them
        ' alike. A name of only spaces still passes.
        Dim strNewDocType As String = InputBox("New Document Type: ", "")

        If strNewDocType = "" Then
            Exit Sub
        Else
            'code for new document type!

            'SETUP TAB
            TabControlSettings.SelectedTab = TabSettingsFolders
            btnDocTypeSaveProfile.Text = "Save DocType"
            btnSaveDocType.Tag = "Save"


            'FOLDERS
            txtDocTypeFileName.Text = ""
            txtDocTypeFolderName.Text = ""
            txtDocTypeDestFolder.Text = ""
            txtDocTypeSourceFolder.Text = ""
            chkBackupDocType.Checked = False
            txtBackupFolder.Text = ""

            'mining anchor
            txtAnchorWord.Text = ""
            chkShowAnchors.Checked = False
            ' Clears the anchor on the shared MiningProps so an anchor from the previously loaded
            ' type does not carry into the new one.
            MiningProps.HasAnchorString = False
            MiningProps.AnchorString = ""

            'OCR
            txtOCRSettingsRegex.Text = ""

            'RESULTS
            chkSaveCSVDocType.Checked = False
            chkSaveXMLDocType.Checked = False
            chkSupressCSVColumns.Checked = False
            chkCreateSearchablePDF.Checked = False

            'OTHER
            chkMineForBarcodes.Checked = True
            chkTextMining.Checked = False
            BC128.Checked = True
            BarcodeMaxLength.Value = 255

            TabControlSettings.SelectedTab = TabSettingsFolders
            ' With no workflow selected, the new type starts without a linked index profile.
            cmbWorkflows.SelectedIndex = -1

            gdviewerminingOverview.CloseDocument()
            lblProfileName.Text = strNewDocType
            tsStatusLabel1.Text = strNewDocType
            ' The entered name becomes the type's identity both on screen and in MiningProps.
            MiningProps.DocumentType = strNewDocType
            CLearZones()
            enableDocTypeEditing(True)
            ' Marks the configuration as changed so it is treated as unsaved until the user saves
            ' it.
            blnDocTypeChangesMade = True

            popupNotification("Please complete the configuration and save it.")
        End If


    End Sub


    ''' <summary>
    ''' Enumerates templates by position from 1 to count. Each position is mapped to an id, and the
    ''' tag and sample image count are then read by that id. For example, a template tagged
    ''' "Invoice.pdf" with id 7 and 3 images gives a node with Text "Invoice", Tag "7",
    ''' DataKeyString "DocType|3" and a cell reading "3 samples".
    ''' </summary>
    Private Sub reloadCurrentADRConfig()

        'this function loads current templates to the treeview

        Dim count As Integer

        count = _gdPictureImaging.ADRGetTemplateCount

        Dim tmpItem As Node


        Dim ItemNode0 As Node

        'clear the items in this branch first. In the future, have a proper procedure to examine each item
        'in the branch and determine if template has been deleted or modified from templates that have been modified.
        ItemNode0 = AdvTreeDocTypes.Nodes(0)
        ' Clears the branch first so repeated reloads do not add duplicate nodes.
        ItemNode0.Nodes.Clear()
        Dim editNodeCell As New DevComponents.AdvTree.Cell
        Dim cacheCell1 As DevComponents.AdvTree.Cell
        Dim cacheCell2 As New DevComponents.AdvTree.Cell

        editNodeCell.Images.Image = My.Resources.FileSplitting

        ItemNode0.CellPartLayout = DevComponents.AdvTree.eCellPartLayout.Vertical


        ' With zero templates the branch stays empty after the clear above, and an error box is
        ' shown.
        If count > 0 Then
            For i As Integer = 1 To count
                Dim id As Integer
                Dim templateName As String
                Dim imageCount As Integer

                id = _gdPictureImaging.ADRGetTemplateID(i)
                templateName = _gdPictureImaging.ADRGetTemplateTag(id)
                imageCount = _gdPictureImaging.ADRGetTemplateImageCount(id)

                addTemplateItem(templateName, id, imageCount)

                tmpItem = New Node
                tmpItem.Style = AdvTreeDocTypes.Styles(0)


                cacheCell1 = New DevComponents.AdvTree.Cell
                cacheCell2 = New DevComponents.AdvTree.Cell
                tmpItem.CellPartLayout = DevComponents.AdvTree.eCellPartLayout.Vertical

                cacheCell1.Images.Image = My.Resources.PDF64

                tmpItem.Text = System.IO.Path.GetFileNameWithoutExtension(templateName)
                ' The template id is kept as a string in Tag for later lookup from the selected
                ' node.
                tmpItem.Tag = id.ToString
                tmpItem.CellPartLayout = DevComponents.AdvTree.eCellPartLayout.Vertical
                tmpItem.CheckBoxVisible = False

                ' Stores a "DocType|<imageCount>" key, marking the node as a document type and
                ' carrying its sample count after the separator.
                tmpItem.DataKeyString = "DocType" & "|" & imageCount.ToString

                tmpItem.Cells.Add(cacheCell1)

                'sampleImageCount
                cacheCell2.Text = imageCount.ToString & " samples"
                tmpItem.Cells.Add(cacheCell2)

                AdvTreeDocTypes.Nodes(0).Nodes.Add(tmpItem)


            Next
        Else
            MessageBox.Show("No template available!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub
    ''' <summary>
    ''' Builds a ListViewItem with the template name as its text, followed by the id and the image
    ''' count as sub-items.
    ''' </summary>
    Private Sub addTemplateItem(templateName As String, templateID As Integer, imageCount As Integer)

        'this function builds a list item for a template

        Dim Item As New ListViewItem
        Item.Text = templateName
        Item.SubItems.Add(templateID.ToString)
        Item.SubItems.Add(imageCount.ToString)

    End Sub

    ''' <summary>
    ''' The order matters. Folder, barcode, OCR and result values are set before the SourceFolder
    ''' check, so a MiningDef without a source folder fills only those and skips cloud, zone,
    ''' tooltip and index-profile setup. Any exception is reported in a message box and leaves the
    ''' controls partly filled.
    ''' </summary>
    Private Sub LoadDocTypeUI(inProps As MiningDef)

        Try

            'FOLDERS TAB
            'Load the folders tab values
            txtDocTypeFileName.Text = inProps.FileRenameString
            txtDocTypeFolderName.Text = inProps.FolderString
            txtDocTypeSourceFolder.Text = inProps.SourceFolder
            txtDocTypeDestFolder.Text = inProps.DestinationFolder
            txtBackupFolder.Text = inProps.BackupFolder
            chkBackupDocType.Checked = inProps.MoveToBackup

            'OTHER TAB

            chkMineForBarcodes.Checked = inProps.BarcodeMining
            chkTextMining.Checked = inProps.TextMining
            chkSplitandSave.Checked = inProps.SplitFiles

            'OCR TAB
            txtOCRSettingsRegex.Text = inProps.Fields(1).RegexRule

            'RESULTS TAB
            chkSaveCSVDocType.Checked = inProps.SaveCSV
            chkSaveXMLDocType.Checked = inProps.SaveXML
            chkCreateSearchablePDF.Checked = inProps.SearchablePDF

            ' Only SourceFolder is checked for Nothing. A Nothing DestinationFolder would still
            ' throw at StartsWith below and end in the catch.
            If IsNothing(inProps.SourceFolder) Then Exit Sub
            cmbDestCloud.Visible = False
            cmbSourceCloud.Visible = False
            ' A "CloudService:" prefix marks a cloud location. The combo text comes from
            ' GetDataKey with index 1 and ":" as the separator.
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

            cmbWorkflows.Text = inProps.WorkflowName

            ' Entries 1 to 5 get fixed OCR region names, one per zone.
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
            'mandatory zones
            'this relates to the DocType mandatory search
            chkZone1.Tag = GetDataKey(DocTypeProps.MandatoryZones, 0, "|")
            chkZone2.Tag = GetDataKey(DocTypeProps.MandatoryZones, 1, "|")
            chkZone3.Tag = GetDataKey(DocTypeProps.MandatoryZones, 2, "|")
            chkZone4.Tag = GetDataKey(DocTypeProps.MandatoryZones, 3, "|")
            chkZone5.Tag = GetDataKey(DocTypeProps.MandatoryZones, 4, "|")
            ' All five boxes are cleared first, and only a Tag equal to "1" re-checks one, so
            ' checks from a previously loaded type never remain.
            chkZone1.Checked = False
            chkZone2.Checked = False
            chkZone3.Checked = False
            chkZone4.Checked = False
            chkZone5.Checked = False
            If chkZone1.Tag = "1" Then
                chkZone1.Checked = True


            End If

            If chkZone2.Tag = "1" Then
                chkZone2.Checked = True


            End If

            If chkZone3.Tag = "1" Then
                chkZone3.Checked = True


            End If

            If chkZone4.Tag = "1" Then
                chkZone4.Checked = True


            End If

            If chkZone5.Tag = "1" Then
                chkZone5.Checked = True


            End If

            intExtractionConfidence.Value = inProps.QAConfidence
            lblZone1Regex.Text = inProps.Fields(1).RegexRule


            Dim mySuperTooltip As New DevComponents.DotNetBar.SuperTooltipInfo

            'zone1
            If inProps.Fields(1).RegexRule <> "" Then
                Dim mySuperTooltipz1 As New DevComponents.DotNetBar.SuperTooltipInfo
                mySuperTooltipz1.HeaderText = "Regular Expression for Zone 1"
                mySuperTooltipz1.BodyText = inProps.Fields(1).RegexRule
                mySuperTooltipz1.FooterVisible = False
                mySuperTooltipz1.BodyImage = My.Resources._203_info
                SuperTooltip1.SetSuperTooltip(txtSimpleField1, mySuperTooltipz1)
                lblZone1Regex.Visible = False
            Else
                lblZone1Regex.Visible = False
                SuperTooltip1.SetSuperTooltip(txtSimpleField1, Nothing)
            End If

            'zone 2
            lblZone2Regex.Text = inProps.Fields(2).RegexRule
            If inProps.Fields(2).RegexRule <> "" Then
                Dim mySuperTooltipz2 As New DevComponents.DotNetBar.SuperTooltipInfo
                lblZone2Regex.Visible = False

                mySuperTooltipz2.HeaderText = "Regular Expression for Zone 2"
                mySuperTooltipz2.BodyText = inProps.Fields(2).RegexRule
                mySuperTooltipz2.FooterVisible = False
                mySuperTooltipz2.BodyImage = My.Resources._203_info
                SuperTooltip1.SetSuperTooltip(txtSimpleField2, mySuperTooltipz2)
            Else
                lblZone2Regex.Visible = False
                SuperTooltip1.SetSuperTooltip(txtSimpleField2, Nothing)
            End If

            'zone 3
            lblZone3Regex.Text = inProps.Fields(3).RegexRule
            If inProps.Fields(3).RegexRule <> "" Then
                Dim mySuperTooltipz3 As New DevComponents.DotNetBar.SuperTooltipInfo
                lblZone3Regex.Visible = False
                mySuperTooltipz3.HeaderText = "Regular Expression for Zone 3"

                mySuperTooltipz3.BodyText = inProps.Fields(3).RegexRule
                mySuperTooltipz3.FooterVisible = False
                mySuperTooltipz3.BodyImage = My.Resources._203_info
                SuperTooltip1.SetSuperTooltip(txtSimpleField3, mySuperTooltipz3)


            Else
                lblZone3Regex.Visible = False
                SuperTooltip1.SetSuperTooltip(txtSimpleField3, Nothing)
            End If

            'zone 4
            lblZone4Regex.Text = inProps.Fields(4).RegexRule
            If inProps.Fields(4).RegexRule <> "" Then
                Dim mySuperTooltipz4 As New DevComponents.DotNetBar.SuperTooltipInfo
                lblZone4Regex.Visible = False
                mySuperTooltipz4.HeaderText = "Regular Expression for Zone 4"
                mySuperTooltipz4.BodyText = inProps.Fields(4).RegexRule
                mySuperTooltipz4.FooterVisible = False
                mySuperTooltipz4.BodyImage = My.Resources._203_info
                SuperTooltip1.SetSuperTooltip(txtSimpleField4, mySuperTooltipz4)

            Else
                lblZone4Regex.Visible = False
                SuperTooltip1.SetSuperTooltip(txtSimpleField4, Nothing)
            End If

            'zone 5
            lblZone5Regex.Text = inProps.Fields(5).RegexRule
            If inProps.Fields(5).RegexRule <> "" Then
                Dim mySuperTooltipz5 As New DevComponents.DotNetBar.SuperTooltipInfo
                lblZone5Regex.Visible = False
                mySuperTooltipz5.HeaderText = "Regular Expression for Zone 5"

                mySuperTooltipz5.BodyText = inProps.Fields(5).RegexRule
                mySuperTooltipz5.FooterVisible = False
                mySuperTooltipz5.BodyImage = My.Resources._203_info
                SuperTooltip1.SetSuperTooltip(txtSimpleField5, mySuperTooltipz5)


            Else
                lblZone5Regex.Visible = False
                SuperTooltip1.SetSuperTooltip(txtSimpleField5, Nothing)
            End If
            'dbindex extractions
            Dim success As Boolean

            ' Uses And, so both conditions are always evaluated. The profile is loaded only when a
            ' workflow is named and DBIndexing is on, and the interface is filled only when
            ' LoadIndexProfileConnection reports success.
            If inProps.WorkflowName <> "" And IRSession.DBIndexing Then
                success = LoadIndexProfileConnection(inProps.WorkflowName, IndexProps)

                If success = True Then SetIndexProfileInterface(IndexProps) Else popupNotification("Indexing Database not properly configured")


            End If

            ' Set even when no profile was loaded, so the index profile combo always shows the
            ' workflow name, which also serves as the index profile name.
            combIndexProfile.Text = inProps.WorkflowName


        Catch ex As Exception
            MsgBox("Load Document Type Error:" & ex.Message, MsgBoxStyle.Exclamation)
        End Try

    End Sub

End Class
