' Builds the data-entry panel for indexing a document and fills its fields, either by hand or by
' OCR of a region the user drags on the image viewer. LoadUI reads one profile row per field and
' creates a label plus a text box, date picker or lookup combo. Lookup combos are filled from a
' SQL, spreadsheet, ODBC or Access source chosen by IndexProps. LoadUI also fills the shared
' arrays EditableControls, EditableRegexValues and OCRAllowedChars and sets myTextControl, and the
' viewer's MouseUp handler reads all of these, so LoadUI has to run before a region is selected.
' MouseUp puts an "OCR:left:top:width:height" string on the clipboard, and DisplayOCRZonesIndexing
' parses strings with that prefix back into viewer regions.
Imports System.Data.SqlClient
Imports GdPicture14
Imports SolreDor.EldaDorLib
Partial Public Class frmMain
    ''' <summary>
    ''' The settings handlers below copy their control's value into IndexProps on every change, so
    ''' IndexProps follows the form without a separate save step.
    ''' </summary>
    Private Sub chkAutoIndex_CheckedChanged(sender As Object, e As EventArgs) Handles chkAutoIndex.CheckedChanged
        IndexProps.AutoIndex = chkAutoIndex.Checked
    End Sub
    ''' <summary>
    ''' Text settings are trimmed before they are stored, so " server1 " is kept as "server1" and
    ''' later goes into connection strings without the spaces.
    ''' </summary>
    Private Sub txtSQLServer_TextChanged(sender As Object, e As EventArgs) Handles txtTargetSQLServer.TextChanged
        IndexProps.indexSQLServer = Trim(txtTargetSQLServer.Text)
    End Sub
    Private Sub txtSQLDBName_TextChanged(sender As Object, e As EventArgs) Handles txtTargetSQLDBName.TextChanged
        IndexProps.indexSQLDBName = Trim(txtTargetSQLDBName.Text)
    End Sub
    Private Sub txtTableName_TextChanged(sender As Object, e As EventArgs) Handles txtTargetTableName.TextChanged
        IndexProps.indexTableName = Trim(txtTargetTableName.Text)
    End Sub
    Private Sub txtIndexAccessDB_TextChanged(sender As Object, e As EventArgs) Handles txtIndexAccessDB.TextChanged
        IndexProps.IndexDBName = Trim(txtIndexAccessDB.Text)
    End Sub
    Private Sub chkUseInternalProfiles_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseInternalProfiles.CheckedChanged
        IndexProps.IndexUsingInternalProfiles = chkUseInternalProfiles.Checked
    End Sub
    Private Sub chkIndexSavetoDB_CheckedChanged(sender As Object, e As EventArgs) Handles chkIndexSavetoDB.CheckedChanged
        IndexProps.SavetoDB = chkIndexSavetoDB.Checked
    End Sub
    Private Sub chkIndexSavetoXML_CheckedChanged(sender As Object, e As EventArgs) Handles chkIndexSavetoXML.CheckedChanged
        IndexProps.SaveTOXML = chkIndexSavetoXML.Checked
    End Sub

    Private Sub ChkIndexSaveCSV_CheckedChanged(sender As Object, e As EventArgs) Handles chkIndexSaveCSV.CheckedChanged
        IndexProps.SaveToCSV = chkIndexSaveCSV.Checked
    End Sub
    
    ''' <summary>
    ''' Rebuilds the index panel from ProfileDataSet, one row per field in row order. A visible row
    ''' adds a label and an input control, laid out downward from y = 15. A hidden row adds nothing
    ''' to the panel and only records its name, type and default in the arrHidden lists. Only
    ''' modifiable controls go into EditableControls, counted by EditableCount. Any exception ends
    ''' the build early and shows a warning.
    ''' </summary>
    Private Sub LoadUI()
        Dim myfieldName As String = ""
        Dim myStartValue As String
        Dim myDisplayName As String
        Dim myDataType As String
        Dim myRegex As String = ""
        Dim combolbl As Label
        Dim combTextBox As TextBox
        Dim dtpDateSelector As DateTimePicker
        Dim cboLookup As ComboBox
        Dim six As Integer
        ' yml is the running vertical position. For example, with 10 or fewer fields the first
        ' label sits at 15, its input at 33 and the next label at 33 + 35 = 68.
        Dim yml As Integer = 15
        ' Set from the current row's InputBoxType after that row's label is made, and read by the
        ' catch block to choose which name prefixes the error text.
        Dim oganized As Boolean = False
        Dim hiddenField As String
        Dim required As Boolean = False
        Dim DropDownSourceTable As String = ""
        Dim DropDownTextField As String = ""
        Dim DropDownValueField As String = ""
        Dim barcodes As String = ""
        Dim regexData As String = ""
        Dim limitList As String = ""
        Dim ds As DataSet
        Dim dr As DataRow
        Dim controlValue As Boolean
        Dim FindPosition As Integer
        Dim ctrlCount As Integer = 0
        Dim sixColor As Color
        Dim indexCount As Integer
        Dim fieldName As String
        Dim lookDownrow As DataRow
        Dim lookdownTable As String
        Dim rowcount As Integer
        Dim sixCount As Integer
        Dim SixFields As String
        Dim mySQLstring As String
        Dim myFieldNames() As String
        Dim fieldIndex As Integer

        'Loops through Profile file and create Index UI

        Try
            ''read in definition defined in profile
            ds = ProfileDataSet
            indexCount = 0
            ' Controls are walked from the last to the first because disposing a control takes it
            ' out of the parent's Controls collection, which would shift the indexes of a forward
            ' loop. A font is disposed only when it is not the panel's shared font, and any
            ' picture box image is disposed along with its control.
            For oldIdx As Integer = PanelIndexFile.Controls.Count - 1 To 0 Step -1
                Dim oldCtrl As Control = PanelIndexFile.Controls(oldIdx)
                Dim oldFont As System.Drawing.Font = Nothing
                Dim oldImage As System.Drawing.Image = Nothing
                If oldCtrl.Font IsNot PanelIndexFile.Font Then oldFont = oldCtrl.Font
                If TypeOf oldCtrl Is PictureBox Then oldImage = CType(oldCtrl, PictureBox).Image
                oldCtrl.Dispose()
                If oldFont IsNot Nothing Then oldFont.Dispose()
                If oldImage IsNot Nothing Then oldImage.Dispose()
            Next
            PanelIndexFile.Controls.Clear()
            ' The old controls are removed before this check, so a missing profile leaves an empty
            ' panel as well as the warning.
            If IsNothing(ds) Then
                popupWarning("No database has been configured")
                Exit Sub
            End If

            FindPosition = 0
            ' EditableCount restarts at zero, but the EditableControls slots from an earlier build
            ' are not cleared here. Entries are overwritten from index 1 upward.
            EditableCount = 0

            ' The barcode and regex data of the current split document feed GetIndexDefault when a
            ' default is "%filename".
            barcodes = myDocs(ActiveFile.SplitNumber).Barcodes
            regexData = myDocs(ActiveFile.SplitNumber).AllRegexData
            Cursor = Cursors.WaitCursor
            GdViewerIndexing.Cursor = Cursors.WaitCursor
            ' An empty profile table returns with both cursors reset, before any field is built
            ' and before the focus step at the end.
            If ds.Tables(0).Rows.Count = 0 Then
                Cursor = Cursors.Default
                GdViewerIndexing.Cursor = Cursors.Default
                Exit Sub
            End If
            With PanelIndexFile
                For six = 0 To ds.Tables(0).Rows.Count - 1
                    dr = ds.Tables(0).Rows(six)
                    myfieldName = dr("FieldName").ToString
                    myDisplayName = dr("DisplayName").ToString
                    ' A blank DisplayName falls back to the field name, and a blank DataType is
                    ' treated as "TextBox".
                    If myDisplayName = "" Then
                        myDisplayName = myfieldName
                    End If
                    myDataType = dr("DataType").ToString
                    If myDataType = "" Then
                        myDataType = "TextBox"
                    End If
                    myStartValue = dr("DefaultValue").ToString
                    If myfieldName.ToLower = "title" Then
                        myTitleDefault = myStartValue
                    End If
                    controlValue = CBool(dr("AllowModify"))
                    ' hiddenField is a String, so the Boolean comparison is stored as "True" or
                    ' "False". The CBool calls below turn it back into a Boolean. A row with
                    ' ShowUI false is hidden.
                    hiddenField = CBool(dr("ShowUI")) = False
                    required = CBool(dr("Required"))
                    ' FindPosition counts visible fields only, starting at 1. EditableRegexValues,
                    ' EditableControlTypes and ComboControlIsItemValueField are indexed by this
                    ' visible-field position, not by EditableCount.
                    If CBool(hiddenField) = False Then
                        FindPosition = FindPosition + 1
                        EditableRegexValues(FindPosition) = ""
                        EditableControlTypes(FindPosition) = LCase(myDataType)
                        myRegex = dr("RegexRule").ToString
                        EditableRegexValues(FindPosition) = myRegex
                    End If
                    DropDownSourceTable = dr("DropDownSourceTable").ToString
                    DropDownTextField = dr("DropDownTextField").ToString
                    DropDownValueField = dr("DropDownValueField").ToString
                    If CBool(hiddenField) = True Then
                        'Hidden index fields should be hidden
                        arrHiddenFieldName.Add(myfieldName)
                        arrHiddenFieldType.Add(myDataType)
                        arrHiddenFieldValue.Add(myStartValue)
                    Else
                        ' Required fields are recorded by field name in arrRequiredFields. Hidden
                        ' rows are never added, even when they are marked as required.
                        If required = True Then
                            arrRequiredFields.Add(myfieldName)
                        End If
                        combolbl = New Label()
                        combolbl.Name = "lbl_" + myfieldName
                        If oganized = False Then
                            combolbl.Text = myDisplayName + ":"
                        Else
                            combolbl.Text = myDisplayName + ":"
                        End If
                        ' Each input control also keeps the field name in Tag, which is how a
                        ' control is tied back to its field. Control names are built from prefixes
                        ' and are not always unique.
                        combolbl.Tag = myfieldName 'stores the name of the field
                        combolbl.Location = New Point(10, yml)
                        combolbl.AutoSize = True
                        combolbl.BackColor = Color.Transparent
                        combolbl.ForeColor = Color.White
                        yml += 18  'height of label
                        combolbl.Font = New Font("Segoe UI", 10, FontStyle.Bold, GraphicsUnit.Point)

                        combolbl.TextAlign = ContentAlignment.BottomLeft
                        combolbl.Margin = New Padding(4, 0, 4, 0)

                        If CBool(hiddenField) = True Then
                        Else
                            PanelIndexFile.Controls.Add(combolbl)  'adds label for all (ok)
                        End If
                        ' A row whose InputBoxType is "DropDownBox" gets a lookup combo below, but
                        ' only while CurrentDoc.isIndexing is true. Otherwise it falls through to
                        ' the date picker or text box branches.
                        If dr("InputBoxType").ToString = "DropDownBox" Then
                            oganized = True
                        Else
                            oganized = False

                        End If
                        sixColor = Color.White
                        ' A "%filename" default is expanded through GetIndexDefault from the
                        ' original file, barcodes, regex data and page count. Any other default is
                        ' kept only while the document is being indexed, and is blanked otherwise.
                        If myStartValue.ToLower = "%filename" Then 'not really an issues if we hide these
                            myStartValue = GetIndexDefault(myStartValue, ActiveFile.OriginalFile, barcodes, regexData, CurrentDoc.Pagecount.ToString)
                        Else
                            If CurrentDoc.isIndexing = False Then
                                myStartValue = ""
                            End If
                        End If
                        'Populate new TextBox
                        If (oganized And CurrentDoc.isIndexing) Then
                            'add combo or array values
                            cboLookup = New DevComponents.DotNetBar.Controls.ComboBoxEx()
                            cboLookup.Location = New Point(20, yml)
                            cboLookup.Name = "combValue_" + myfieldName
                            cboLookup.Width = PanelIndexFile.Width - 35
                            cboLookup.AutoCompleteMode = AutoCompleteMode.Suggest
                            cboLookup.AutoCompleteSource = AutoCompleteSource.ListItems
                            cboLookup.Tag = myfieldName
                            cboLookup.Font = New Font("Arial", 10, FontStyle.Bold, GraphicsUnit.Point)
                            cboLookup.Text = myStartValue
                            Dim dsIndex As New DataSet
                            Dim useTextandValue As Boolean = False
                            ' With no DropDownSourceTable, values are drawn from the field's own
                            ' column in the index table, which is "Documents" unless
                            ' IndexProps.indexTableName is set.
                            If DropDownSourceTable = "" Then
                                lookdownTable = "Documents"
                                If IndexProps.indexTableName <> "" Then
                                    lookdownTable = IndexProps.indexTableName
                                End If
                                ' Numeric fields and fields whose name contains "month" get an
                                ' unfiltered, unordered DISTINCT list. Other fields skip nulls and
                                ' are sorted ascending.
                                If myDataType.ToLower = "numeric" Or myfieldName.ToLower().Contains("month") Then
                                    mySQLstring = "SELECT Distinct " + myfieldName + " FROM " + lookdownTable
                                Else
                                    mySQLstring = "SELECT Distinct " + myfieldName + " FROM " + lookdownTable + " where " + myfieldName + " Is Not null order by " + myfieldName + " ASC "
                                End If

                                useTextandValue = False
                            Else
                                lookdownTable = DropDownSourceTable
                                ' With a source table but no text field or no value field, the
                                ' field's own column is read from that table. With both named, the
                                ' text and value columns are selected, ordered by the value
                                ' column, and later bound as display and value members.
                                If DropDownTextField = "" Or DropDownValueField = "" Then
                                    mySQLstring = "SELECT Distinct " + myfieldName + " FROM " + lookdownTable + " where " + myfieldName + " Is Not null order by " + myfieldName + " ASC "
                                    useTextandValue = False
                                Else
                                    If DropDownValueField <> "" Then
                                        mySQLstring = "SELECT Distinct " + DropDownTextField + "," + DropDownValueField + " FROM " + lookdownTable + " order by " + DropDownValueField + " ASC "
                                    Else
                                        mySQLstring = "SELECT Distinct " + DropDownTextField + " FROM " + lookdownTable
                                    End If
                                    useTextandValue = True
                                    ' Records, at this visible-field position, whether the combo
                                    ' shows one column but carries another as its value.
                                    If DropDownTextField <> DropDownValueField Then
                                        ComboControlIsItemValueField(FindPosition) = True
                                    Else
                                        ComboControlIsItemValueField(FindPosition) = False
                                    End If
                                End If

                            End If

                            ' The lookup source is chosen by IndexDBType with no case sensitivity:
                            ' "sql" uses a SQL Server login string, "xls" and any other type use
                            ' the Jet OLE DB provider, and "odbc" uses a DSN string. Each branch
                            ' reads the row count of the first returned table.
                            If LCase(IndexProps.IndexDBType) = "sql" Then
                                SixFields = "Server=" + IndexProps.indexSQLServer + ";Database=" + IndexProps.indexSQLDBName + ";User ID=" + IndexProps.indexSQLLoginName + ";Password=" + IndexProps.indexSQLPassword + ";"
                                dsIndex = getDataSet(mySQLstring, SixFields, "sql")
                                rowcount = dsIndex.Tables(0).Rows.Count()
                            ElseIf LCase(IndexProps.IndexDBType) = "xls" Then

                                ' The xls branch opens indexDBName, not IndexProps.IndexDBName as
                                ' the Access branch does.
                                SixFields = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" + indexDBName + "; User Id=; Password="
                                dsIndex = getDataSet(mySQLstring, SixFields, "xls")
                                rowcount = dsIndex.Tables(0).Rows.Count()

                            ElseIf LCase(IndexProps.IndexDBType) = "odbc" Then
                                If DropDownTextField <> "" And DropDownTextField <> "" Then
                                    mySQLstring = "select " + DropDownTextField + " from " + lookdownTable
                                End If
                                If DropDownTextField <> "" And DropDownTextField <> "" And DropDownValueField <> "" Then
                                    mySQLstring = "select " + DropDownTextField + "," + DropDownValueField + " from " + lookdownTable
                                End If
                                ' For one fixed database name, a text field of "patient" is
                                ' replaced by a query for four fixed name and ID columns.
                                If IndexProps.indexSQLDBName.ToLower() = "dentrixsql" And DropDownTextField.ToLower = "patient" Then
                                    mySQLstring = "select Last_Name,First_Name,MI,Patient_ID from " + lookdownTable
                                End If
                                ' On the ODBC path, myfieldName is switched to the value column
                                ' when both dropdown fields are set, or else to the text column.
                                ' The row reading below and the catch message then use that column
                                ' name.
                                If DropDownTextField <> "" And DropDownTextField <> "" Then
                                    myfieldName = DropDownTextField
                                End If

                                If DropDownTextField <> "" And DropDownValueField <> "" Then
                                    myfieldName = DropDownValueField
                                End If

                                SixFields = "Server=" + IndexProps.indexSQLServer + ";Database=" + IndexProps.indexSQLDBName + ";User ID=<odbc-user>;Password=<odbc-password>;DSN=c-treeACE ODBC Driver;port=6597"
                                ' Only this second assignment reaches getDataSet. It passes the
                                ' server as host, the database name, a DSN and port 6597.
                                SixFields = "UID=<odbc-user>;PWD=<odbc-password>;Database=" + IndexProps.indexSQLDBName + ";host=" + IndexProps.indexSQLServer + ";DSN=c-treeACE ODBC Driver;port=6597"

                                dsIndex = getDataSet(mySQLstring, SixFields, "odbc")
                                rowcount = dsIndex.Tables(0).Rows.Count()
                            Else
                                SixFields = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" + IndexProps.IndexDBName + "; User Id=; Password="
                                dsIndex = getDataSet(mySQLstring, SixFields, "access")
                                rowcount = dsIndex.Tables(0).Rows.Count()
                            End If


                            ' When the lookup returns no rows, the combo keeps no items and shows
                            ' only the start value that was put in its text.
                            If rowcount > 0 Then
                                If useTextandValue = False Then
                                    For sixCount = 0 To rowcount - 1
                                        lookDownrow = dsIndex.Tables(0).Rows(sixCount)
                                        fieldName = ""
                                        ' Numeric lists read the column named by myfieldName.
                                        ' Non-numeric entries are skipped, and numeric ones are
                                        ' converted with CInt, so "3.0" becomes "3".
                                        If LCase(myDataType) = "numeric" Then 'numeric fields dont have a word behind them
                                            If IsNumeric(lookDownrow(myfieldName)) Then
                                                fieldName = CInt(lookDownrow(myfieldName))
                                            End If
                                        Else
                                            ' A comma list in the field name joins those columns,
                                            ' each right-trimmed and followed by a comma. For
                                            ' example, "Last,First" over "Smith " and "Ann" gives
                                            ' "Smith,Ann,".
                                            If myfieldName.Contains(",") Then 'some items are a combo of fields
                                                myFieldNames = myfieldName.Split(",")
                                                fieldName = ""
                                                For fieldIndex = 0 To UBound(myFieldNames)
                                                    fieldName &= RTrim(lookDownrow(myFieldNames(fieldIndex)).ToString) & ","
                                                Next
                                            Else
                                                If DropDownSourceTable = "" Then ' when not specified it uses the same name as the field
                                                    fieldName = RTrim(lookDownrow(myfieldName).ToString)
                                                Else
                                                    fieldName = RTrim(lookDownrow(DropDownTextField).ToString)
                                                End If
                                            End If
                                        End If

                                        ' Blank values are not added. A value equal to the start
                                        ' value becomes the selected item, so a later duplicate
                                        ' that also matches moves the selection to itself.
                                        If fieldName <> "" Then
                                            cboLookup.Items.Add(fieldName)
                                            If fieldName = myStartValue Then
                                                cboLookup.SelectedIndex = cboLookup.Items.Count - 1
                                            End If
                                        End If
                                    Next
                                Else
                                    ' Bound mode: the returned table becomes the combo's
                                    ' DataSource, with the text column displayed and the value
                                    ' column as the value.
                                    cboLookup.Sorted = False
                                    cboLookup.DataSource = dsIndex.Tables(0)
                                    cboLookup.DisplayMember = DropDownTextField
                                    cboLookup.ValueMember = DropDownValueField
                                    cboLookup.Sorted = False
                                End If

                            End If

                            PanelIndexFile.Controls.Add(cboLookup)
                            ctrlCount += 1
                            ' DropDownBox slots count combos only, from 1. The icon's Tag holds
                            ' the same number, which ties the icon to its combo.
                            DropDownBox(ctrlCount) = cboLookup ' assign the combobox to the array of variables presented to user
                            theImage = New PictureBox
                            theImage.Size = New Size(itemCount, 24)
                            theImage.Tag = ctrlCount
                            theImage.Location = New Point(GroupIndexFile.Width - 40, yml)
                            theImage.Visible = True
                            ' The dropdown icon is added only when the bitmap file exists under
                            ' the application's Icons folder. The combo is then sent to the back
                            ' so the icon draws over its right edge.
                            If IO.File.Exists(App_Path() & "\Icons\combDropdown.bmp") Then
                                theImage.Image = New Bitmap(App_Path() & "\Icons\combDropdown.bmp")
                                PanelIndexFile.Controls.Add(theImage)
                            End If
                            cboLookup.SendToBack()
                            ' A modifiable combo accepts typed text and is registered as editable.
                            ' A locked one is a fixed list and never enters EditableControls.
                            If controlValue = True Then
                                cboLookup.DropDownStyle = ComboBoxStyle.DropDown
                                EditableCount += 1
                                EditableControls(EditableCount) = cboLookup
                            Else
                                cboLookup.DropDownStyle = ComboBoxStyle.DropDownList
                            End If

                        ElseIf myDataType.ToLower = "datepicker" Then
                            'need to popup a Calendar to select a date and suggest directly in the textbox
                            dtpDateSelector = New System.Windows.Forms.DateTimePicker()
                            dtpDateSelector.Location = New Point(20, yml)
                            dtpDateSelector.Name = "txtValue_" + myDataType
                            dtpDateSelector.Width = GroupIndexFile.Width - 50
                            dtpDateSelector.Font = New Font("Arial", 10, FontStyle.Bold, GraphicsUnit.Point)
                            dtpDateSelector.Tag = myfieldName
                            dtpDateSelector.Text = myStartValue
                            dtpDateSelector.Enabled = controlValue
                            ' A single-space custom format makes the picker show blank text
                            ' whatever date it holds. Date pickers are disabled when the field is
                            ' not modifiable, and they are never added to EditableControls.
                            dtpDateSelector.CustomFormat = " "
                            dtpDateSelector.Format = DateTimePickerFormat.Custom
                            PanelIndexFile.Controls.Add(dtpDateSelector)
                        Else
                            'Standard Text input
                            combTextBox = New TextBox()
                            ' Note fields are 60 pixels tall and multiline, and they push the
                            ' layout down a further 45 pixels.
                            If LCase(myDataType) = "note" Then
                                combTextBox.Location = New Point(20, yml)
                                combTextBox.Height = 60
                                combTextBox.Multiline = True
                                yml += 45
                            Else
                                combTextBox.Location = New Point(20, yml)
                                combTextBox.Multiline = False
                            End If
                            combTextBox.Name = "txtValue_" + myDataType
                            combTextBox.Width = GroupIndexFile.Width - 35
                            combTextBox.Font = New Font("Segoe UI", 10, FontStyle.Bold, GraphicsUnit.Point)
                            combTextBox.Tag = myfieldName
                            combTextBox.BackColor = sixColor

                            combTextBox.Padding = New Padding(4, 10, 4, 10)
                            combTextBox.Location = New Point(10, yml + 10)
                            ' The field named "title" becomes myTextControl, the box that region
                            ' OCR in MouseUp writes into, and it gets a distinct background.
                            If myfieldName.ToLower() = "title" Then
                                myTextControl = combTextBox
                                lblMouse.Text = "Title"
                                myTextControl.BackColor = Color.BlanchedAlmond
                            End If
                            ' myFirstControl is set only when the first profile row produces a
                            ' text box. It is left unchanged when that row is hidden, a combo or a
                            ' date picker.
                            If six = 0 Then
                                myFirstControl = combTextBox
                            End If
                            combTextBox.Text = myStartValue
                            combTextBox.Enabled = controlValue
                            PanelIndexFile.Controls.Add(combTextBox)
                            ' Only modifiable text boxes are registered, and their OCR character
                            ' list is stored in the same EditableCount slot that MouseUp searches.
                            If controlValue = True Then
                                EditableCount += 1
                                EditableControls(EditableCount) = combTextBox
                                OCRAllowedChars(EditableCount) = CStr((limitList))
                            End If

                        End If
                        ' totalfields picks the spacing after each field: 24 pixels when it is
                        ' over 10, otherwise 35.
                        If totalfields > 10 Then
                            yml += 24 'panel height for the rest
                        Else
                            yml += 35 'height for the rest less than 10 fields
                        End If
                    End If

                Next
            End With
            Cursor = Cursors.Default
            GdViewerIndexing.Cursor = Cursors.Default
            ' After the For loop, six equals the row count, so 4 profile rows give a group height
            ' of 4 * 70 + 20 = 300, counting hidden rows too.
            GroupIndexFile.Height = (six * 70) + 20
            If chkPreserveProperties.Checked Then
                indexCount = 0
                ' Earlier values are restored by position. The n-th TextBox or ComboBox in panel
                ' order takes PreviousValue(n), counting from 0, and labels, pickers and icons are
                ' skipped.
                For Each ctrl As Control In PanelIndexFile.Controls
                    If TypeOf ctrl Is TextBox Or TypeOf ctrl Is ComboBox Then
                        ctrl.Text = PreviousValue(indexCount)
                        indexCount += 1
                    End If
                Next
            End If
            ' This requires slot 1 of EditableControls to hold a control. If no field is
            ' modifiable on any build, the access fails and the catch block shows a warning.
            EditableControls(1).Focus()
            EditableControls(1).Select()
            CurrentEditCOntrol = 1
            ' With auto-index on, the index button is enabled when ValidData returns False.
            ' Otherwise the button is hidden and shown again.
            If IndexProps.AutoIndex = True Then
                If Not ValidData() Then
                    btnIndexDoc.Enabled = True
                Else 'we need to index one more time
                    btnIndexDoc.Visible = False
                    btnIndexDoc.Visible = True
                End If
            End If

        Catch ex As Exception
            ' Only the form cursor is reset here, and the message is prefixed with the dropdown
            ' text field or the field name, depending on the last row processed.
            Cursor = Cursors.Default
            If oganized = True Then
                popupWarning(DropDownTextField + Err.Description)
            Else
                popupWarning(myfieldName + Err.Description)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Draws one stored OCR zone on the indexing viewer. inZones is expected as "OCR:a:b:c:d". For
    ''' example, "OCR:100:200:300:50" splits into ["OCR","100","200","300","50"], and items 1 to 4
    ''' go to AddRegion as left, top, right and bottom. Strings without "OCR:" draw nothing.
    ''' </summary>
    Private Sub DisplayOCRZonesIndexing(infield As String, inZones As String, zonecolor As Color, gdViewerItem As GdViewer)
        Dim vZones() As String
        Dim zoneLeft As Integer
        Dim zoneTop As Integer
        Dim zoneRight As Integer
        Dim zoneBottom As Integer

        Try
            ' The viewer is zoomed to fit width and scrolling is turned on before the region is
            ' added, whether or not the string holds a zone.
            GdViewerIndexing.SetZoomWidthViewer()
            GdViewerIndexing.ScrollBars = True
            GdViewerIndexing.Cursor = Cursors.Default
            ReDim vZones(10)
            'indexing viewer
            vZones = inZones.Split(":")
            If inZones.Contains("OCR:") Then
                If vZones.Length > 0 Then
                    ' The string parts are converted implicitly to Integer. A non-numeric part, or
                    ' fewer than five parts, throws, and the catch shows the message in a message
                    ' box.
                    zoneLeft = vZones(1)
                    zoneTop = vZones(2)
                    zoneRight = vZones(3)
                    zoneBottom = vZones(4)
                    ' The XOR pen keeps the zone outline visible on both light and dark pixels.
                    GdViewerIndexing.AddRegion(infield, zoneLeft, zoneTop, zoneRight, zoneBottom, ForegroundMixMode.ForegroundMixModeXORPEN, zonecolor)
                    If GdViewerIndexing.GetStat() = GdPictureStatus.OK Then
                        ' When AddRegion reports OK, the newest region index, RegionCount - 1, is
                        ' mapped to the field name in strregions.
                        strregions(GdViewerIndexing.RegionCount() - 1) = infield
                    End If
                End If

            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Fills the current editable field from a rectangle dragged on the indexing viewer. Outside
    ''' area-selection mode, a mouse-up switches the viewer to pan mode. PDFs use the page's text
    ''' layer, while images are cropped, cleaned and OCRed by one or two engines, and the
    ''' higher-confidence result wins. Any exception is only logged.
    ''' </summary>
    Private Sub GdViewerIndexing_MouseUp(sender As Object, e As MouseEventArgs) Handles GdViewerIndexing.MouseUp
        Dim tempFile As String
        Dim rectL As Single
        Dim rectT As Single
        Dim rectW As Single
        Dim rectH As Single
        Dim conf As Integer
        Dim MatchLocation As Integer
        Dim conf2 As Integer
        Dim ocr3 As String
        Dim ocr1 As String
        Dim ocr2 As String
        Dim imageindex As Integer

        Try
            tempFile = Temp_Path() & "IndexDragDropOCR.tif"
            If GdViewerIndexing.MouseMode = ViewerMouseMode.MouseModeAreaSelection Then
                If GdViewerIndexing.IsRect() Then
                    ' Retrieve the rectangle coordinates (on the displayed image & on the original document).
                    GdViewerIndexing.GetRectCoordinatesOnDocument(rectL, rectT, rectW, rectH)
                    If ActiveFile.ISPDF Then
                        ' For PDFs the rectangle is rescaled by 1275/8600 horizontally and
                        ' 1650/11100 vertically. For example, rectL = 4300 becomes 1275 * 0.5 =
                        ' 637.5.
                        rectL = 1275 * (rectL / 8600)
                        rectT = 1650 * (rectT / 11100)
                        rectW = (1275 * rectW) / 8600
                        rectH = (1650 * rectH) / 11100
                    End If
                    ' A zero width or height, such as a click without a drag, is treated as no
                    ' selection.
                    If rectW = 0 Or rectH = 0 Then
                        popupWarning("No region selected")
                        Exit Sub
                    Else
                        ' The current editable slot picks which target must exist: myTextControl
                        ' for a TextBox slot or myComboControl for a ComboBox slot. If that target
                        ' is missing, the handler returns without OCR.
                        If TypeOf EditableControls(CurrentEditCOntrol) Is TextBox Then
                            If IsNothing(myTextControl) Then
                                Exit Sub
                            End If
                        ElseIf TypeOf EditableControls(CurrentEditCOntrol) Is ComboBox Then
                            If IsNothing(myComboControl) Then
                                Exit Sub
                            End If
                        End If

                        If ActiveFile.ISPDF Then
                            ' On PDFs the text is read straight from the page text area and
                            ' written to myTextControl. OCR, clipboard output and background
                            ' colours are skipped on this path.
                            myTextControl.Text = GdViewerIndexing.GetPageTextArea(GdViewerIndexing.CurrentPage, rectL, rectT, rectW, rectH)
                        Else
                            ' m_currentImage set to 0 means no image is loaded. The active image
                            ' is loaded once and then reused for later selections, with the
                            ' viewer's current page selected on it before each crop.
                            If m_currentImage = 0 Then
                                m_currentImage = _gdPictureImaging.CreateGdPictureImageFromFile(ActiveFile.ActiveImage)
                            End If
                            _gdPictureImaging.SelectPage(m_currentImage, GdViewerIndexing.CurrentPage)
                            imageindex = _gdPictureImaging.CreateClonedGdPictureImageArea(m_currentImage, rectL, rectT, rectW, rectH)
                            _gdPictureImaging.SaveAsJPEG(imageindex, "c:\temp\dragdropclip.jpg")

                            Dim myRegEx As String = ""
                            Dim LimitList As String = ""

                            Dim iPosition As Integer

                            ' The allowed-character list comes from the editable control that is
                            ' myTextControl. When none matches, LimitList
                            ' stays empty and iPosition ends at EditableCount + 1.
                            For iPosition = 1 To EditableCount
                                If EditableControls(iPosition) Is myTextControl Then
                                    LimitList = OCRAllowedChars(iPosition)
                                    Exit For
                                End If
                            Next

                            ' Binarization runs first, using Bradley with a threshold or Sauvola
                            ' with sensitivity slider / 100, so that the later bitonal despeckle
                            ' and dilate steps work on a 1-bpp image when cleanup is on. The steps
                            ' run in this fixed order: binarize, remove lines, median, despeckle,
                            ' deskew, thicken.
                            If chkPerformAdaptiveCleanup.Checked Then
                                If chkSettingsSimpleThresholding.Checked Then
                                    _gdPictureImaging.ConvertTo1BppBradley(imageindex, sldSettingsThreshold.Value)
                                Else
                                    _gdPictureImaging.ConvertTo1BppSauvola(imageindex, sldSettingsSensitivity.Value / 100, sldSettingsThreshold.Value, intSettingsSmoothingKernel.Value)
                                End If
                            End If
                            If OCRSettings.OCRRemoveGridLines Then
                                _gdPictureImaging.RemoveLines(imageindex, LineRemoveOrientation.Horizontal Or LineRemoveOrientation.Vertical)
                            End If
                            If chkSettingsSmoothEdges.Checked Then
                                _gdPictureImaging.FxMedian(imageindex, 1)
                            End If
                            If chkSettingsDespeckle.Checked Then
                                _gdPictureImaging.FxBitonalDespeckleAdvanced(imageindex, DespeckleType.DespeckleTypeNormal, sldSettingsDespeckleStrength.Value)
                                _gdPictureImaging.FxBitonalVigorousDespeckle(imageindex, True)
                            End If
                            If chkSettingsDeskew.Checked Then
                                _gdPictureImaging.AutoDeskew(imageindex)
                            End If
                            If chkSettingsThicken.Checked Then
                                _gdPictureImaging.FxBitonalDilate8(imageindex)
                            End If
                            'clean up image 

                            If OCRSettings.OCRMode.ToLower.Contains("docufi") Or OCRSettings.OCRMode.ToLower.Contains("dual") Then
                                'try first directed ocr
                                _gdPictureImaging.SaveAsTIFF(imageindex, tempFile, GdPicture14.TiffCompression.TiffCompressionCCITT4)
                                ocr1 = IRServices.OCRNicomClipboard(tempFile, conf2, ocr3)
                                ocr1 = PrepareOCRString(ocr1)
                            Else
                                _gdPictureImaging.SaveAsTIFF(imageindex, tempFile, GdPicture14.TiffCompression.TiffCompressionCCITT4)
                                ocr1 = ""
                                conf2 = 0
                            End If

                            ' The cropped image is released after it is saved. The second engine
                            ' reads tempFile, not the image handle, and runs with its region of
                            ' interest set to zero.
                            _gdPictureImaging.ReleaseGdPictureImage(imageindex)
                            IRServices.GDSetOCRROI(0, 0, 0, 0)
                            ' LimitList from the matched editable control restricts the characters
                            ' the second engine may return.
                            ocr2 = IRServices.GDOcrClipboard(tempFile, 0, conf, MatchLocation, LimitList)
                            ocr2 = PrepareOCRString(ocr2)


                            ' The second result replaces the first only when its confidence is
                            ' strictly higher. For example, 72 against 72 keeps the first engine's
                            ' text.
                            If conf > conf2 Then
                                conf2 = conf
                                ocr1 = ocr2
                            End If
                            GdViewerIndexing.ClearRect()
                            If EditableRegexValues(iPosition) <> "" Then 'need to run the regex 
                                myRegEx = EditableRegexValues(iPosition)
                            End If

                            If DocTypeProps.enhanceProps.zoneRemoveSpaces Then
                                ocr1 = Replace(ocr1, " ", "")
                            End If

                            ' An empty result leaves the field unchanged. A text box is coloured
                            ' by the winning confidence: above 80 is light green, 66 to 80 is
                            ' gold, and 65 or lower is salmon.
                            If ocr1 <> "" Then
                                If TypeOf EditableControls(CurrentEditCOntrol) Is TextBox Then
                                    myTextControl.Text = ocr1
                                    If conf2 > 80 Then
                                        myTextControl.BackColor = Color.LightGreen
                                    Else
                                        If conf2 > 65 Then
                                            myTextControl.BackColor = Color.Gold
                                        Else
                                            myTextControl.BackColor = Color.Salmon
                                        End If
                                    End If
                                ElseIf TypeOf EditableControls(CurrentEditCOntrol) Is ComboBox Then
                                    myComboControl.Text = ocr1
                                End If
                                Application.DoEvents()
                            End If

                            Clipboard.Clear()
                            ' The clipboard receives the rectangle as "OCR:left:top:width:height",
                            ' with PDF values already rescaled. This is the prefix
                            ' DisplayOCRZonesIndexing looks for.
                            Clipboard.SetText("OCR:" & rectL.ToString & ":" & rectT.ToString & ":" & rectW.ToString & ":" & rectH.ToString)
                        End If
                    End If
                End If
            Else
                GdViewerIndexing.MouseMode = ViewerMouseMode.MouseModePan
                GdViewerIndexing.Cursor = Cursors.Hand
            End If

        Catch ex As Exception
            WriteLog("Viewer1_Mouseup", Err.Description)
        End Try
    End Sub
    ''' <summary>
    ''' Moves sourceFile into BackupFolder under the same file name. When that name is taken,
    ''' GetSequFileName supplies the destination instead. The result is True after MoveFile returns,
    ''' and False when it throws. Building the path is outside the Try, so errors there reach the
    ''' caller.
    ''' </summary>
    Private Function MoveToBackup(sourceFile As String, BackupFolder As String) As Boolean
        Dim destfile As String
        destfile = BackupFolder & "\" & System.IO.Path.GetFileName(sourceFile)
        If IO.File.Exists(destfile) Then
            destfile = GetSequFileName(destfile)
        End If
        Try
            MoveFile(sourceFile, destfile)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Private Sub prepareRenameData(ByRef inFields() As String, ByRef inValues() As String, ByRef inCount As Integer, inPath As String, inPage As Integer)
    End Sub

End Class
