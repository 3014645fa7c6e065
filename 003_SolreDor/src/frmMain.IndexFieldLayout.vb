' Builds and drives the index-entry panel for the active document. The checkbox and textbox
' handlers copy each change into the shared ModuleStartUp.IndexProps. LoadUI reads field
' definitions from the first table of ModuleStartUp.ProfileDataSet and creates a label plus a
' textbox, date picker or dropdown for every visible field, filling dropdowns from the index
' database that IndexProps describes. It records editable controls in the 1-based EditableControls
' array, counted by EditableCount, which GdViewerIndexing_MouseUp later uses to route OCR text
' from a rectangle dragged on the page. MouseUp puts that rectangle on the clipboard as
' "OCR:left:top:width:height", the format DisplayOCRZonesIndexing parses to draw zones.
Imports System.IO
Imports GdPicture14

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads the Tag of the selected item and, unless it is the last item, the Tag of the item
    ''' after it. SelectedIndexChanged also fires when the selection is cleared, so
    ''' SelectedItems.Item(0) can throw; the empty Catch swallows that.
    ''' </summary>
    Private Sub LvCloudDocuments_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvCloudDocuments.SelectedIndexChanged
        Try
            Dim selecteditem As ListViewItem
            Dim selectedDocID As String
            Dim selectIndex As Integer
            Dim nextDoID As String

            selecteditem = Me.lvCloudDocuments.SelectedItems.Item(0)
            selectedDocID = selecteditem.Tag
            selectIndex = Me.lvCloudDocuments.SelectedIndices(0)
            nextDoID = ""
            ' Count - 1 is the last index, so for the last item nextDoID stays empty.
            If selectIndex < lvCloudDocuments.Items.Count - 1 Then
                nextDoID = Me.lvCloudDocuments.Items.Item(selectIndex + 1).Tag
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Each handler writes straight into the shared IndexProps on every change, so IndexProps
    ''' always mirrors the form without a separate save step.
    ''' </summary>
    Private Sub chkAutoIndex_CheckedChanged(sender As Object, e As EventArgs) Handles chkAutoIndex.CheckedChanged
        ModuleStartUp.IndexProps.AutoIndex = chkAutoIndex.Checked
    End Sub

    ''' <summary>
    ''' Trim strips blanks because LoadUI pastes this value directly into connection strings.
    ''' </summary>
    Private Sub txtSQLServer_TextChanged(sender As Object, e As EventArgs) Handles txtTargetSQLServer.TextChanged
        ModuleStartUp.IndexProps.indexSQLServer = Trim(txtTargetSQLServer.Text)
    End Sub

    Private Sub txtSQLDBName_TextChanged(sender As Object, e As EventArgs) Handles txtTargetSQLDBName.TextChanged
        ModuleStartUp.IndexProps.indexSQLDBName = Trim(txtTargetSQLDBName.Text)
    End Sub

    Private Sub txtTableName_TextChanged(sender As Object, e As EventArgs) Handles txtTargetTableName.TextChanged
        ' LoadUI uses this as the dropdown source table when a field has no DropDownSourceTable,
        ' falling back to "Documents" when it is empty.
        ModuleStartUp.IndexProps.indexTableName = Trim(txtTargetTableName.Text)
    End Sub

    Private Sub txtIndexAccessDB_TextChanged(sender As Object, e As EventArgs) Handles txtIndexAccessDB.TextChanged
        ' Used as the data source of the Access connection string, which LoadUI takes for any
        ' IndexDBType other than sql, xls or odbc.
        ModuleStartUp.IndexProps.IndexDBName = Trim(txtIndexAccessDB.Text)
    End Sub

    Private Sub chkUseInternalProfiles_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseInternalProfiles.CheckedChanged
        ModuleStartUp.IndexProps.IndexUsingInternalProfiles = chkUseInternalProfiles.Checked
    End Sub

    Private Sub chkIndexSavetoDB_CheckedChanged(sender As Object, e As EventArgs) Handles chkIndexSavetoDB.CheckedChanged
        ModuleStartUp.IndexProps.SavetoDB = chkIndexSavetoDB.Checked
    End Sub

    Private Sub chkIndexSavetoXML_CheckedChanged(sender As Object, e As EventArgs) Handles chkIndexSavetoXML.CheckedChanged
        ModuleStartUp.IndexProps.SaveTOXML = chkIndexSavetoXML.Checked
    End Sub

    Private Sub ChkIndexSaveCSV_CheckedChanged(sender As Object, e As EventArgs) Handles chkIndexSaveCSV.CheckedChanged
        ModuleStartUp.IndexProps.SaveToCSV = chkIndexSaveCSV.Checked
    End Sub
    ''' <summary>
    ''' Rebuilds PanelIndexFile from the profile rows, one label and input per visible field,
    ''' stacked down the panel with nextlabeltopy as the vertical cursor. It also fills
    ''' EditableControls, EditableRegexValues, EditableControlTypes, DropDownBox and the hidden and
    ''' required field lists. With AutoIndex on, it finishes by running ValidData.
    ''' </summary>
    Private Sub LoadUI()
        Dim fldname As String = ""
        Dim ilbl As System.Windows.Forms.Label
        Dim itxtValue As System.Windows.Forms.TextBox
        Dim itxtDate As System.Windows.Forms.DateTimePicker
        Dim iDropdown As System.Windows.Forms.ComboBox
        Dim DisplayName As String
        Dim DataType As String
        Dim DefaultValue As String
        Dim AllowEdit As Boolean
        Dim Required As Boolean
        Dim allowModify As String

        Dim ctr As Integer
        Dim dropdownTable As String
        Dim dropdownTextField As String = ""
        Dim dropDownValueField As String
        Dim popWidth As Integer

        Dim isCombo As Boolean
        Dim myDS As DataSet
        Dim myDR As DataRow
        Dim I As Integer
        Dim J As Integer
        Dim mcbo As Integer
        Dim Editable As String
        Dim IRStyle As String
        Dim ppbarcodes As String
        Dim ppallRegex As String
        Dim fieldRegex As String
        Dim arrValidChars As String
        Dim nextlabeltopy As Integer
        Dim bgColor As Color
        Dim StrDefaultValue As String
        Dim structMiningRule As ModuleStartUp.structTextMining

        Try
            mcbo = 0
            ' The layout cursor starts 15 px from the top. Each visible field adds 18 after its
            ' label, then 24 or 35 after its control. Note fields add another 45.
            nextlabeltopy = 15
            IRStyle = "Stand"
            Required = False
            arrValidChars = ""
            dropdownTable = ""
            dropDownValueField = ""
            fieldRegex = ""
            myDS = ModuleStartUp.ProfileDataSet
            I = 0
            ' Runs backwards because disposing a control removes it from its parent's Controls
            ' collection, and a forward loop would skip entries.
            For oldIdx As Integer = PanelIndexFile.Controls.Count - 1 To 0 Step -1
                Dim oldCtrl As Control = PanelIndexFile.Controls(oldIdx)
                Dim oldFont As System.Drawing.Font = Nothing
                Dim oldImage As System.Drawing.Image = Nothing
                ' A control with no font of its own returns the panel's Font object, so only fonts
                ' that differ from the panel's are disposed. This frees the Font objects each
                ' LoadUI creates without destroying the panel's font.
                If oldCtrl.Font IsNot PanelIndexFile.Font Then oldFont = oldCtrl.Font
                ' Picture boxes hold bitmaps loaded from disk, created below, which are disposed
                ' along with the box.
                If TypeOf oldCtrl Is PictureBox Then oldImage = CType(oldCtrl, PictureBox).Image
                oldCtrl.Dispose()
                If oldFont IsNot Nothing Then oldFont.Dispose()
                If oldImage IsNot Nothing Then oldImage.Dispose()
            Next
            PanelIndexFile.Controls.Clear()
            ' Without a profile dataset there are no field definitions, so a warning is shown and
            ' nothing is built.
            If IsNothing(myDS) Then
                popupWarning("No database has been configured")
                Exit Sub
            End If
            ctr = 0
            Editable = ""
            structMiningRule = New ModuleStartUp.structTextMining
            ' Restarts editable numbering so the new controls occupy EditableControls from index
            ' 1.
            EditableCount = 0
            ' Barcode and regex data of the current split document feed GetIndexDefault when a
            ' field's default is "%filename".
            ppbarcodes = ModuleStartUp.myDocs(ModuleStartUp.ActiveFile.SplitNumber).Barcodes
            ppallRegex = ModuleStartUp.myDocs(ModuleStartUp.ActiveFile.SplitNumber).AllRegexData
            Me.Cursor = Cursors.WaitCursor
            GdViewerIndexing.Cursor = Cursors.WaitCursor
            ' An empty profile table restores the cursors and returns with the panel left empty.
            If myDS.Tables(0).Rows.Count = 0 Then
                Me.Cursor = Cursors.Default
                GdViewerIndexing.Cursor = Cursors.Default
                Exit Sub
            End If
            ' Each row describes one field through columns such as FieldName, DisplayName,
            ' DataType, DefaultValue, AllowModify, ShowUI, Required, RegexRule and the DropDown*
            ' settings.
            For J = 0 To myDS.Tables(0).Rows.Count - 1
                myDR = myDS.Tables(0).Rows(J)
                fldname = myDR("FieldName").ToString
                DisplayName = myDR("DisplayName").ToString
                ' A blank DisplayName falls back to the field name, and a blank DataType below
                ' falls back to "TextBox".
                If DisplayName = "" Then
                    DisplayName = fldname
                End If
                DataType = myDR("DataType").ToString
                If DataType = "" Then
                    DataType = "TextBox"
                End If
                DefaultValue = myDR("DefaultValue").ToString
                StrDefaultValue = DefaultValue
                If fldname.ToLower = "title" Then
                    ' The title default is kept on the form before any %filename substitution.
                    Me.myTitleDefault = DefaultValue
                End If
                AllowEdit = myDR("AllowModify")
                ' Despite its name, allowModify holds the text of Not ShowUI, so "True" means the
                ' field is hidden. Later tests convert it back to Boolean.
                allowModify = Not CBool(myDR("ShowUI"))
                Required = myDR("Required")

                ' ctr counts visible fields and indexes EditableRegexValues, EditableControlTypes
                ' and ComboControlIsItemValueField. It differs from EditableCount, which counts
                ' only editable controls. For example, a read-only field followed by an editable
                ' one gives ctr 2 but EditableCount 1.
                If Not CBool(allowModify) Then
                    ctr += 1
                    EditableRegexValues(ctr) = ""
                    EditableControlTypes(ctr) = LCase(DataType)
                    fieldRegex = myDR("RegexRule").ToString
                    EditableRegexValues(ctr) = fieldRegex
                End If
                dropdownTable = myDR("DropDownSourceTable").ToString
                dropdownTextField = myDR("DropDownTextField").ToString
                dropDownValueField = myDR("DropDownValueField").ToString
                IRStyle = "Stand"

                ' Hidden fields get no control. Their name, type and raw default are appended to
                ' three parallel lists, so one index refers to the same field in each list.
                If allowModify = True Then
                    'add to hidden fields
                    'keep track of the hidden fields

                    arrHiddenFieldName.Add(fldname)
                    arrHiddenFieldType.Add(DataType)
                    arrHiddenFieldValue.Add(DefaultValue)
                    'don't show controls since they are hidden

                Else 'only show if not hidden

                    If Required = True Then
                        arrRequiredFields.Add(fldname)
                    End If
                    'add label
                    ilbl = New System.Windows.Forms.Label
                    ilbl.Name = "lbl_" & fldname
                    If isCombo = False Then
                        ilbl.Text = DisplayName & ":"
                    Else
                        ilbl.Text = DisplayName & ":"
                    End If
                    ilbl.Tag = fldname

                    ' Labels sit at x 10 on the current cursor row, and the cursor then moves 18
                    ' px so the input lands under the label.
                    ilbl.Location = New System.Drawing.Point(10, nextlabeltopy)
                    ilbl.AutoSize = True
                    ilbl.BackColor = Color.Transparent
                    ilbl.ForeColor = Color.White
                    nextlabeltopy = nextlabeltopy + 18
                    ' Each label gets its own Font instance, which the disposal loop at the top
                    ' frees on the next rebuild.
                    ilbl.Font = New System.Drawing.Font("Segoe UI", 10, FontStyle.Bold, GraphicsUnit.Point)

                    ilbl.TextAlign = ContentAlignment.BottomLeft
                    ilbl.Margin = New Padding(4, 0, 4, 0)

                    If allowModify = False Then
                        PanelIndexFile.Controls.Add(ilbl)
                    End If

                    ' InputBoxType, not DataType, decides between a dropdown and the other input
                    ' kinds.
                    If myDR("InputBoxType").ToString = "DropDownBox" Then
                        isCombo = True
                    Else
                        isCombo = False
                    End If

                    bgColor = Color.White
                    ' A "%filename" default is resolved from the original file, barcodes, regex
                    ' data and page count. Any other default is kept only while
                    ' CurrentDoc.isIndexing is true and is blanked otherwise.
                    If DefaultValue.ToLower = "%filename" Then
                        DefaultValue = ModuleStartUp.GetIndexDefault(DefaultValue, ModuleStartUp.ActiveFile.OriginalFile, ppbarcodes, ppallRegex, ModCCP.CurrentDoc.Pagecount.ToString)
                    Else
                        If ModCCP.CurrentDoc.isIndexing Then

                        Else
                            DefaultValue = ""
                        End If

                    End If

                    ' Dropdowns are built only while indexing. Otherwise a dropdown field falls
                    ' through to the date picker or textbox branch.
                    If isCombo = True And ModCCP.CurrentDoc.isIndexing Then

                        iDropdown = New DevComponents.DotNetBar.Controls.ComboBoxEx
                        iDropdown.Location = New System.Drawing.Point(20, nextlabeltopy)

                        iDropdown.Name = "combValue_" & fldname
                        ' The width follows the panel: for a 300 px panel the combo is 265 px
                        ' wide.
                        iDropdown.Width = PanelIndexFile.Width - 35
                        iDropdown.AutoCompleteMode = AutoCompleteMode.Suggest
                        iDropdown.AutoCompleteSource = AutoCompleteSource.ListItems
                        iDropdown.Tag = fldname

                        iDropdown.Font = New System.Drawing.Font("Arial", 10, FontStyle.Bold, GraphicsUnit.Point)

                        iDropdown.Text = DefaultValue
                        Dim sqlstr As String
                        Dim dropdownDS As DataSet
                        Dim db As String
                        Dim ctrlDD As Boolean
                        ctrlDD = True
                        dropdownDS = New DataSet
                        Dim flddispaly As Boolean
                        flddispaly = False
                        ' With no source table the list is the field's own distinct values from
                        ' the index table. For field Vendor and table Invoices this is "SELECT
                        ' Distinct Vendor FROM Invoices where Vendor Is Not null order by Vendor
                        ' ASC".
                        If dropdownTable = "" Then
                            db = "Documents"
                            If IndexProps.indexTableName <> "" Then
                                db = ModuleStartUp.IndexProps.indexTableName
                            End If
                            ' Numeric fields, and fields whose name contains "month", skip the
                            ' null filter and the ordering.
                            If DataType.ToLower = "numeric" Or fldname.ToLower.Contains("month") Then
                                sqlstr = "SELECT Distinct " & fldname & " FROM " & db
                            Else
                                sqlstr = "SELECT Distinct " & fldname & " FROM " & db & " where " & fldname & " Is Not null order by " & fldname & " ASC "
                            End If

                            flddispaly = False
                        Else
                            db = dropdownTable
                            ' If either the text field or the value field is blank, the field's
                            ' own values are read from the source table and shown as plain
                            ' strings.
                            If dropdownTextField = "" Or dropDownValueField = "" Then
                                sqlstr = "SELECT Distinct " & fldname & " FROM " & db & " where " & fldname & " Is Not null order by " & fldname & " ASC "
                                flddispaly = False
                            Else
                                ' This branch is reached only when both fields are set, so the
                                ' two-column query is the one that runs.
                                If dropDownValueField <> "" Then
                                    sqlstr = "SELECT Distinct " & dropdownTextField & "," & dropDownValueField & " FROM " & db & " order by " & dropDownValueField & " ASC "
                                Else
                                    sqlstr = "SELECT Distinct " & dropdownTextField & " FROM " & db
                                End If
                                ' flddispaly True selects data binding with DisplayMember and
                                ' ValueMember instead of adding string items.
                                flddispaly = True
                                ' Records, per visible field, whether the bound value differs from
                                ' the displayed text.
                                If dropdownTextField <> dropDownValueField Then
                                    ComboControlIsItemValueField(ctr) = True
                                Else
                                    ComboControlIsItemValueField(ctr) = False
                                End If
                            End If

                        End If

                        Dim connstr As String
                        ' IndexDBType picks the connection string and the provider tag passed to
                        ' ModDB.getDataSet. Any type other than sql, xls or odbc uses the Access
                        ' branch. popWidth ends up holding the row count, not a width.
                        If LCase(ModuleStartUp.IndexProps.IndexDBType) = "sql" Then
                            connstr = "Server=" & ModuleStartUp.IndexProps.indexSQLServer & ";Database=" & ModuleStartUp.IndexProps.indexSQLDBName & ";User ID=" & ModuleStartUp.IndexProps.indexSQLLoginName & ";Password=" & ModuleStartUp.IndexProps.indexSQLPassword & ";"
                            dropdownDS = ModDB.getDataSet(sqlstr, connstr, "sql")
                            popWidth = dropdownDS.Tables(0).Rows.Count
                        ElseIf LCase(ModuleStartUp.IndexProps.IndexDBType) = "xls" Then
                            connstr = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & indexDBName & "; User Id=; Password="
                            dropdownDS = ModDB.getDataSet(sqlstr, connstr, "xls")
                            popWidth = dropdownDS.Tables(0).Rows.Count
                        ElseIf LCase(ModuleStartUp.IndexProps.IndexDBType) = "odbc" Then
                            ' For ODBC the query is rebuilt as a plain select of the text column,
                            ' or of the text and value columns when both are set.
                            If dropdownTextField <> "" And dropdownTextField <> "" Then
                                sqlstr = "select " & dropdownTextField & " from " & db
                            End If
                            If dropdownTextField <> "" And dropdownTextField <> "" And dropDownValueField <> "" Then
                                sqlstr = "select " & dropdownTextField & "," & dropDownValueField & " from " & db
                            End If
                            ' One specific database name combined with a "patient" text field
                            ' switches to a fixed four-column patient query.
                            If ModuleStartUp.IndexProps.indexSQLDBName.ToLower = "dentrixsql" And dropdownTextField.ToLower = "patient" Then
                                sqlstr = "select Last_Name,First_Name,MI,Patient_ID from " & db
                            End If
                            ' fldname is switched to the column actually selected, so the item
                            ' loop below reads the right column. When both fields are set the
                            ' value field wins, but binding mode is then used anyway.
                            If dropdownTextField <> "" And dropdownTextField <> "" Then
                                fldname = dropdownTextField
                            End If
                            If dropdownTextField <> "" And dropDownValueField <> "" Then
                                fldname = dropDownValueField
                            End If

                            connstr = "Server=" & ModuleStartUp.IndexProps.indexSQLServer & ";Database=" & ModuleStartUp.IndexProps.indexSQLDBName & ";User ID=<odbc-user>;Password=<odbc-password>;DSN=c-treeACE ODBC Driver;port=6597"
                            ' This assignment replaces the previous one, so only the UID/PWD/host
                            ' form reaches getDataSet.
                            connstr = "UID=<odbc-user>;PWD=<odbc-password>;Database=" & ModuleStartUp.IndexProps.indexSQLDBName & ";host=" & ModuleStartUp.IndexProps.indexSQLServer & ";DSN=c-treeACE ODBC Driver;port=6597"

                            dropdownDS = ModDB.getDataSet(sqlstr, connstr, "odbc")
                            popWidth = dropdownDS.Tables(0).Rows.Count
                        Else
                            connstr = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & ModuleStartUp.IndexProps.IndexDBName & "; User Id=; Password="
                            dropdownDS = ModDB.getDataSet(sqlstr, connstr, "access")
                            popWidth = dropdownDS.Tables(0).Rows.Count
                        End If
                        ' With no rows returned, the combo keeps only the default value as its
                        ' text.
                        If popWidth > 0 Then
                            If flddispaly = False Then
                                Dim dropdownRow As DataRow
                                Dim dropdownItem As String
                                Dim ictrl As Integer
                                For K = 0 To popWidth - 1
                                    dropdownRow = dropdownDS.Tables(0).Rows(K)

                                    dropdownItem = ""

                                    ' Numeric values pass through an Integer, so a stored 12.7 is
                                    ' listed as "13" and non-numeric rows yield no item.
                                    If DataType.ToLower = "numeric" Then
                                        ' Numeric fields read the column named by fldname and
                                        ' skip rows where it is not numeric.
                                        If IsNumeric(dropdownRow(fldname)) Then

                                            ictrl = dropdownRow(fldname)
                                            dropdownItem = ictrl
                                        End If
                                    Else

                                        ' A comma-separated fldname joins each listed column with
                                        ' trailing commas. For fldname "Last,First" and a row
                                        ' Smith/John, the item is "Smith,John,".
                                        If fldname.Contains(",") Then
                                            Dim testarrfld() As String
                                            testarrfld = fldname.Split(",")
                                            dropdownItem = ""
                                            For kk = 0 To UBound(testarrfld)
                                                dropdownItem = dropdownItem & RTrim(dropdownRow(testarrfld(kk)).ToString) & ","
                                            Next
                                        Else
                                            ' RTrim drops trailing padding, such as from
                                            ' fixed-width character columns, so items compare
                                            ' equal to the default value.
                                            If dropdownTable = "" Then
                                                dropdownItem = RTrim(dropdownRow(fldname).ToString)
                                            Else
                                                dropdownItem = RTrim(dropdownRow(dropdownTextField).ToString)
                                            End If
                                        End If
                                    End If
                                    ' Blank items are skipped. An item equal to the default
                                    ' becomes the selection, and a later duplicate match overrides
                                    ' an earlier one.
                                    If dropdownItem <> "" Then
                                        iDropdown.Items.Add(dropdownItem)
                                        If dropdownItem = DefaultValue Then
                                            iDropdown.SelectedIndex = iDropdown.Items.Count - 1
                                        End If
                                    End If

                                Next
                            Else
                                iDropdown.Sorted = False
                                ' Sorted is kept False around binding because a sorted combo does
                                ' not accept a DataSource.
                                iDropdown.DataSource = dropdownDS.Tables(0)
                                iDropdown.DisplayMember = dropdownTextField
                                iDropdown.ValueMember = dropDownValueField
                                iDropdown.Sorted = False
                            End If

                        Else
                        End If
                        PanelIndexFile.Controls.Add(iDropdown)
                        mcbo = mcbo + 1
                        ' DropDownBox is 1-based through mcbo, which counts only dropdowns.
                        DropDownBox(mcbo) = iDropdown
                        ' The icon's Tag carries the same mcbo number, linking each dropdown icon
                        ' to its DropDownBox entry.
                        theImage = New PictureBox()

                        theImage.Size = New Size(itemCount, 24)
                        theImage.Tag = mcbo
                        ' The icon sits near the right edge of GroupIndexFile on the combo's row.
                        theImage.Location = New System.Drawing.Point(GroupIndexFile.Width - 40, nextlabeltopy)
                        theImage.Visible = True
                        Dim path1 As String
                        path1 = ModCCP.App_Path & "\Icons\combDropdown.bmp"
                        ' The icon is added only when the bitmap file exists under the application
                        ' path.
                        If File.Exists(path1) Then


                            theImage.Image = New Bitmap(path1)
                            PanelIndexFile.Controls.Add(theImage)
                        End If
                        ' Sending the combo to the back keeps the icon visible where the two
                        ' overlap.
                        iDropdown.SendToBack()
                        ' AllowEdit permits free typing and adds the combo to EditableControls.
                        ' Read-only combos are list-only and cannot be reached by the OCR routing.
                        If AllowEdit Then
                            iDropdown.DropDownStyle = ComboBoxStyle.DropDown
                            Me.EditableCount += 1
                            EditableControls(EditableCount) = iDropdown
                        Else
                            iDropdown.DropDownStyle = ComboBoxStyle.DropDownList
                        End If
                    Else
                        If DataType.ToLower = "datepicker" Then
                            itxtDate = New System.Windows.Forms.DateTimePicker
                            itxtDate.Location = New System.Drawing.Point(20, nextlabeltopy)
                            ' The name is built from the data type, so several date fields share
                            ' one name. The field name is carried in Tag.
                            itxtDate.Name = "txtValue_" & DataType
                            itxtDate.Width = GroupIndexFile.Width - 50
                            itxtDate.Font = New System.Drawing.Font("Arial", 10, FontStyle.Bold, GraphicsUnit.Point)
                            itxtDate.Tag = fldname
                            itxtDate.Text = DefaultValue
                            itxtDate.Enabled = AllowEdit
                            ' A single-space custom format shows the picker blank instead of
                            ' today's date.
                            itxtDate.CustomFormat = " "
                            itxtDate.Format = DateTimePickerFormat.Custom
                            PanelIndexFile.Controls.Add(itxtDate)
                        Else
                            itxtValue = New System.Windows.Forms.TextBox
                            ' Note fields become 60 px multiline boxes and push the cursor a
                            ' further 45 px down.
                            If DataType.ToLower = "note" Then
                                itxtValue.Location = New System.Drawing.Point(20, nextlabeltopy)
                                itxtValue.Height = 60
                                itxtValue.Multiline = True
                                nextlabeltopy = nextlabeltopy + 45
                            Else
                                itxtValue.Location = New System.Drawing.Point(20, nextlabeltopy)
                                itxtValue.Multiline = False
                            End If
                            itxtValue.Name = "txtValue_" & DataType
                            itxtValue.Width = GroupIndexFile.Width - 35
                            itxtValue.Font = New System.Drawing.Font("Segoe UI", 10, FontStyle.Bold, GraphicsUnit.Point)
                            itxtValue.Tag = fldname
                            itxtValue.BackColor = bgColor

                            itxtValue.Padding = New Padding(4, 10, 4, 10)

                            ' This overrides the earlier location, moving the textbox to x 10 and
                            ' 10 px below the cursor.
                            itxtValue.Location = New System.Drawing.Point(10, nextlabeltopy + 10)

                            ' The title textbox becomes myTextControl, the target MouseUp writes
                            ' OCR text into, and it is tinted to stand out.
                            If fldname.ToLower = "title" Then
                                myTextControl = itxtValue
                                Me.lblMouse.Text = "Title"
                                myTextControl.BackColor = Color.BlanchedAlmond

                            End If
                            ' myFirstControl is set only when the first profile row is visible and
                            ' rendered as a textbox.
                            If J = 0 Then
                                Me.myFirstControl = itxtValue
                            End If

                            itxtValue.Text = DefaultValue
                            itxtValue.Enabled = AllowEdit
                            PanelIndexFile.Controls.Add(itxtValue)
                            ' Editable textboxes get a slot in EditableControls and a matching
                            ' OCRAllowedChars entry at the same index, which MouseUp looks up.
                            If AllowEdit Then
                                EditableCount += 1
                                EditableControls(EditableCount) = itxtValue
                                OCRAllowedChars(EditableCount) = arrValidChars
                            End If
                        End If

                    End If
                    ' Forms with more than 10 fields use tighter 24 px spacing instead of 35.
                    If totalfields > 10 Then
                        nextlabeltopy = nextlabeltopy + 24
                    Else
                        nextlabeltopy = nextlabeltopy + 35
                    End If
                End If

            Next

            Me.Cursor = Cursors.Default
            GdViewerIndexing.Cursor = Cursors.Default
            ' After the loop J equals the row count, so five rows give a group height of 5 * 70 +
            ' 20 = 370.
            GroupIndexFile.Height = J * 70 + 20
            ' Previous values are copied back by position among textboxes and combos only, so this
            ' relies on the same field order as the last document. Date pickers are not included.
            If chkPreserveProperties.Checked Then
                I = 0
                Dim c As Control
                For Each c In Me.PanelIndexFile.Controls
                    If TypeOf c Is TextBox Or TypeOf c Is ComboBox Then
                        c.Text = PreviousValue(I)
                        I += 1
                    End If
                Next
            End If

            EditableControls(1).Focus()
            EditableControls(1).Select()
            ' CurrentEditCOntrol is kept in step with the focused control, and MouseUp uses it to
            ' decide between textbox and combo handling.
            CurrentEditCOntrol = 1
            ' With AutoIndex on, invalid data leaves the index button enabled for manual
            ' correction. Valid data re-shows the button by toggling Visible.
            If ModuleStartUp.IndexProps.AutoIndex Then
                If Not ValidData() Then

                    CType(Me.btnIndexDoc, DevComponents.DotNetBar.BaseItem).Enabled = True

                    Exit Sub
                Else


                    CType(Me.btnIndexDoc, DevComponents.DotNetBar.BaseItem).Visible = False
                    CType(Me.btnIndexDoc, DevComponents.DotNetBar.BaseItem).Visible = True
                End If
            End If

        Catch ex As Exception
            Me.Cursor = Cursors.Default
            ' The warning is prefixed with the dropdown text field or the field name that was
            ' being processed when the failure happened.
            If isCombo Then
                popupWarning(dropdownTextField & Err.Description)
            Else
                popupWarning(fldname & Err.Description)

            End If
        End Try
    End Sub

    ''' <summary>
    ''' Draws one zone for a field from a string in the "OCR:X:Y:W:H" form that MouseUp places on
    ''' the clipboard. Strings without "OCR:" are ignored.
    ''' </summary>
    Private Sub DisplayOCRZonesIndexing(ByVal infield As String, ByVal inZones As String, ByVal zonecolor As System.Drawing.Color, gdViewerItem As GdPicture14.GdViewer)
        Try

            GdViewerIndexing.SetZoomWidthViewer()
            GdViewerIndexing.ScrollBars = True
            GdViewerIndexing.Cursor = Cursors.Default
            Dim arrZones(10) As String
            ' Split replaces the 11-element array, so its length comes from the input. For
            ' "OCR:10:20:300:40", X=10, Y=20, W=300 and H=40.
            arrZones = inZones.Split(":")

            If inZones.Contains("OCR:") Then
                If arrZones.Length > 0 Then
                    Dim X, Y, W, H As Integer
                    'OCR:0:0:0:0
                    X = arrZones(1)
                    Y = arrZones(2)
                    W = arrZones(3)
                    H = arrZones(4)

                    ' The region is drawn with an XOR pen in the given colour and is named after
                    ' the field.
                    GdViewerIndexing.AddRegion(infield, X, Y, W, H, ForegroundMixMode.ForegroundMixModeXORPEN, zonecolor)
                    If GdViewerIndexing.GetStat() = GdPicture14.GdPictureStatus.OK Then
                        ' On success the field name is stored at the new region's index, keeping
                        ' strregions parallel to the viewer's region list.
                        strregions(GdViewerIndexing.RegionCount - 1) = infield
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only in area-selection mode. Any other mouse-up switches the viewer to area zooming
    ''' with a hand cursor.
    ''' </summary>
    Private Sub GdViewerIndexing_MouseUp(sender As Object, e As MouseEventArgs) Handles GdViewerIndexing.MouseUp
        Dim tempTiffFile As String
        Dim selelctRectWidth, selRectHeight As Single

        Dim selRectLeft, selRectTop As Single
        Dim ClonedID As Integer
        Dim strocrChars As String
        Dim ik As Integer
        Dim maxConfidenceGOOGLE, maxConfidenceUSE, MaxConfidenceGD1 As Integer
        Dim strgdocr, strgoogleocr, strgdpictureocr, pathTemp As String
        Try
            tempTiffFile = Temp_Path & "IndexDragDropOCR.tif"
            If GdViewerIndexing.MouseMode = GdPicture14.ViewerMouseMode.MouseModeAreaSelection Then

                If GdViewerIndexing.IsRect Then


                    ' Coordinates are taken on the document, not the screen, so they can be reused
                    ' for cropping and for zone strings.
                    GdViewerIndexing.GetRectCoordinatesOnDocument(selRectLeft, selRectTop, selelctRectWidth, selRectHeight)
                    ' A click without a drag gives zero width or height and is rejected.
                    If selelctRectWidth = 0 Or selRectHeight = 0 Then
                        popupWarning("No region selected")
                        Exit Sub
                    End If

                    ' clone image to work with for crop
                    If TypeOf Me.EditableControls(CurrentEditCOntrol) Is TextBox Then
                        If IsNothing(myTextControl) Then
                            Exit Sub
                        End If
                    ElseIf TypeOf Me.EditableControls(CurrentEditCOntrol) Is ComboBox Then
                        If IsNothing(myComboControl) Then
                            Exit Sub
                        End If
                    End If

                    ' PDFs skip OCR and take the embedded text of the area on the current page
                    ' into the textbox.
                    If ModuleStartUp.ActiveFile.ISPDF Then

                        myTextControl.Text = GdViewerIndexing.GetPageTextArea(GdViewerIndexing.CurrentPage, selRectLeft, selRectTop, selelctRectWidth, selRectHeight)

                    Else
                        Dim currentStatus As GdPictureStatus
                        currentStatus = GdPictureStatus.OK
                        ' A zero handle means the active image has not been loaded yet. It is
                        ' loaded once and reused on later selections.
                        If m_currentImage = 0 Then


                            m_currentImage = _gdPictureImaging.CreateGdPictureImageFromFile(ModuleStartUp.ActiveFile.ActiveImage)
                        Else

                        End If
                        ' The viewer's current page is selected before cloning so the crop comes
                        ' from the page being viewed.
                        _gdPictureImaging.SelectPage(m_currentImage, GdViewerIndexing.CurrentPage)
                        ClonedID = _gdPictureImaging.CreateClonedGdPictureImageArea(m_currentImage, selRectLeft, selRectTop, selelctRectWidth, selRectHeight)

                        ' Saves the raw crop as a JPEG before any cleanup is applied.
                        _gdPictureImaging.SaveAsJPEG(ClonedID, "c:\temp\dragdropclip.jpg")

                        Dim textallowed As String
                        textallowed = ""
                        ' Finds the slot of myTextControl among the editable controls to get its
                        ' allowed OCR characters. ik stays at that slot and is reused for the
                        ' regex lookup further down.
                        For ik = 1 To EditableCount
                            If EditableControls(ik) Is myTextControl Then
                                strocrChars = OCRAllowedChars(ik)
                                Exit For
                            End If

                        Next
                        ' Adaptive cleanup binarizes the clip: Bradley with the threshold slider
                        ' when simple thresholding is checked, otherwise Sauvola with sensitivity
                        ' as a fraction, so a slider value of 35 gives 0.35.
                        If chkPerformAdaptiveCleanup.Checked Then

                            If chkSettingsSimpleThresholding.Checked Then
                                _gdPictureImaging.ConvertTo1BppBradley(ClonedID, CByte(sldSettingsThreshold.Value))

                            Else
                                _gdPictureImaging.ConvertTo1BppSauvola(ClonedID, sldSettingsSensitivity.Value / 100.0F, CType(sldSettingsThreshold.Value, Single), intSettingsSmoothingKernel.Value)
                            End If
                        Else

                        End If

                        'use global setting to determine if to erase grid lines here
                        If OCRSettings.OCRRemoveGridLines Then
                            ' Grid-line removal follows the global OCR setting, not a checkbox on
                            ' this form.
                            _gdPictureImaging.RemoveLines(ClonedID, LineRemoveOrientation.Both)


                        End If
                        If chkSettingsSmoothEdges.Checked Then
                            'in memory blur
                            _gdPictureImaging.FxMedian(ClonedID, 1)
                        End If

                        If chkSettingsDespeckle.Checked Then
                            _gdPictureImaging.FxBitonalDespeckleAdvanced(ClonedID, 0, sldSettingsDespeckleStrength.Value)
                            _gdPictureImaging.FxBitonalVigorousDespeckle(ClonedID, True)
                        End If


                        If chkSettingsDeskew.Checked Then
                            _gdPictureImaging.AutoDeskew(ClonedID)
                        End If

                        If chkSettingsThicken.Checked Then
                            _gdPictureImaging.FxBitonalDilate8(ClonedID)
                        End If

                        ' Modes containing "lanmerix" or "dual" run the first engine on a CCITT4
                        ' TIFF of the clip. Other modes still save the TIFF, because the second
                        ' engine reads it, and start from zero confidence.
                        If OCRSettings.OCRMode.ToLower.Contains("lanmerix") Or OCRSettings.OCRMode.ToLower.Contains("dual") Then
                            currentStatus = _gdPictureImaging.SaveAsTIFF(ClonedID, tempTiffFile, GdPicture14.TiffCompression.TiffCompressionCCITT4)
                            strgoogleocr = IRServices.OCRNicomClipboard(tempTiffFile, maxConfidenceUSE, pathTemp)
                            strgoogleocr = PrepareOCRString(strgoogleocr)
                        Else
                            currentStatus = _gdPictureImaging.SaveAsTIFF(ClonedID, tempTiffFile, GdPicture14.TiffCompression.TiffCompressionCCITT4)
                            strgoogleocr = ""
                            maxConfidenceUSE = 0
                        End If

                        ' The clone is released once the TIFF is on disk, since both OCR calls
                        ' read the file.
                        _gdPictureImaging.ReleaseGdPictureImage(ClonedID)
                        IRServices.GDSetOCRROI(0, 0, 0, 0)
                        ' The ROI is reset to zero before the second engine reads the whole TIFF,
                        ' restricted to the allowed characters.
                        strgdocr = IRServices.GDOcrClipboard(tempTiffFile, 0, MaxConfidenceGD1, maxConfidenceGOOGLE, strocrChars)

                        strgdpictureocr = PrepareOCRString(strgdocr)

                        ' The higher confidence wins, and a tie keeps the first engine's text. For
                        ' example, 70 against 85 takes the second engine's result.
                        If MaxConfidenceGD1 > maxConfidenceUSE Then
                            maxConfidenceUSE = MaxConfidenceGD1
                            strgoogleocr = strgdpictureocr
                        End If
                        GdViewerIndexing.ClearRect()
                        Dim SearchPattern As String
                        If EditableRegexValues(ik) <> "" Then
                            SearchPattern = EditableRegexValues(ik)
                        End If
                        ' Document-type settings can strip all spaces, for example to turn "AB 12
                        ' 34" into "AB1234".
                        If DocTypeProps.enhanceProps.zoneRemoveSpaces Then
                            strgoogleocr = Replace(strgoogleocr, " ", "")
                        End If

                        If strgoogleocr <> "" Then ' we have an ocr result. we dont care about confidence here
                            If TypeOf Me.EditableControls(CurrentEditCOntrol) Is TextBox Then ' just one line txt for now
                                myTextControl.Text = strgoogleocr
                                ' Confidence colours the textbox: above 80 green, 66 to 80 gold,
                                ' anything lower salmon. A confidence of 72 shows gold.
                                If maxConfidenceUSE > 80 Then
                                    myTextControl.BackColor = Color.LightGreen
                                ElseIf maxConfidenceUSE > 65 Then
                                    myTextControl.BackColor = Color.Gold
                                Else
                                    myTextControl.BackColor = Color.Salmon
                                End If

                            ElseIf TypeOf Me.EditableControls(CurrentEditCOntrol) Is ComboBox Then
                                myComboControl.Text = strgoogleocr
                            End If

                            ' DoEvents lets the new text and colour paint before the handler
                            ' continues.
                            System.Windows.Forms.Application.DoEvents()
                        End If
                        Dim isRVL As Boolean
                        isRVL = True


                        Clipboard.Clear()
                        ' The selection is published in the same "OCR:left:top:width:height" form
                        ' that DisplayOCRZonesIndexing parses, so it can be pasted as a zone
                        ' definition.
                        Clipboard.SetText("OCR:" & selRectLeft.ToString & ":" & selRectTop.ToString & ":" & selelctRectWidth.ToString & ":" & selRectHeight.ToString)


                    End If
                Else
                    Exit Sub
                End If
            Else
                GdViewerIndexing.MouseMode = GdPicture14.ViewerMouseMode.MouseModeAreaZooming
                GdViewerIndexing.Cursor = Cursors.Hand
            End If
        Catch ex As Exception
            ' Failures are logged rather than shown, so a failed OCR leaves the field unchanged
            ' without a message.
            WriteLog("Viewer1_Mouseup", Err.Description)

        End Try
    End Sub

    ''' <summary>
    ''' Moves a file into BackupFolder under its own name. If that name is taken, GetSequFileName
    ''' supplies another. Returns False when MoveFile throws and True otherwise.
    ''' </summary>
    Private Function MoveToBackup(sourceFile As String, BackupFolder As String) As Boolean
        Dim destFile As String
        ' Only the file-name part of the source is kept, so files from different folders land side
        ' by side in the backup folder.
        destFile = BackupFolder & "\" & Path.GetFileName(sourceFile)
        If File.Exists(destFile) Then
            destFile = GetSequFileName(destFile)
        End If
        Try
            MoveFile(sourceFile, destFile)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Private Sub prepareRenameData(ByRef inFields() As String, ByRef inValues() As String, ByRef inCount As Integer, inPath As String, inPage As Integer)


    End Sub

End Class
