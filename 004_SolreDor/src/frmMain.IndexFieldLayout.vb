' Builds the indexing panel of the main form from the field-definition rows in
' mIndexFile.IndexDataSet. Each visible field gets a label plus a combo box, date picker or text
' box, and hidden, required and editable fields are recorded in shared form-level lists and
' 1-based arrays. Combo boxes are filled by querying the configured index database for distinct
' values. The viewer mouse-up handler depends on the EditableControls, OCRAllowedChars and
' CurrentEditControl state that LoadUI fills. It OCRs a rectangle drawn on the page into the
' active field, and DisplayOCRZonesIndexing draws saved "OCR:Left:Top:Width:Height" zones as
' viewer regions.
Imports SolreDor.EldaDorLib
Imports SolreDor.ModCCP
Imports System.IO
Imports Newtonsoft.Json
Imports RestSharp
Imports System.Net.Http
Imports GdPicture14
Imports DevComponents.DotNetBar

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' Rebuilds PanelIndexFile from scratch, one row of table 0 per field, stacking controls
    ''' downward with tboxLabelTop as a running vertical cursor. It also resets and refills the
    ''' form-level arrays that other handlers read (EditableControls, EditableRegexValues,
    ''' DropDownBox and others), so it must run before OCR or validation use them.
    ''' </summary>
    Private Sub LoadUI()
        Dim FieldName As String = ""
        Dim fieldnameDD As String = ""
        Dim bDropDown As Boolean
        Dim fieldLabel As Label
        Dim BoxTextBox As TextBox
        Dim boxDropDown As ComboBox
        Dim thisDate As DateTimePicker
        Dim tboxLabelTop As Int32
        Dim controlcount As Int32
        Dim displayname As String
        Dim DataType As String
        Dim DefaultValue As String
        Dim AllowModify As Boolean
        Dim Masked As String
        Dim ShowUI As Boolean
        Dim Required As String
        Dim DropDownSourceTable As String
        Dim dropdownValueField As String
        Dim regexRule As String
        Dim tConnectionString As String
        Dim IndexDataSet As DataSet
        Dim oRow As DataRow
        Dim intColloop As Int32
        Dim i As Int32
        Dim boxbackColor As Color
        Dim intLoop As Int32
        Dim tSQL As String
        Dim tableSource As String
        Dim oValueRow As DataRow
        Dim RecCount As Int32
        Dim cRec As Int32
        Dim FieldValue As String
        Dim hasComboItemValueField As Boolean


        Dim arrFieldValues() As String
        Dim arrCounter As Int32
        Dim AllBarcodes As String
        Dim AllRegexData As String
        Dim nextControl As Control
        Try
            ' controlcount numbers combo boxes only and is the 1-based slot in DropDownBox; the
            ' first field's label sits 15 px from the top of the panel.
            controlcount = 0
            tboxLabelTop = 15
            Required = False
            Masked = ""
            DropDownSourceTable = ""
            dropdownValueField = ""
            regexRule = ""

            IndexDataSet = mIndexFile.IndexDataSet
            intColloop = 0

            ' Walks backwards because disposing a child control removes it from the parent's
            ' Controls collection, so a forward index would skip every other control. A font is
            ' disposed only when it is not the panel's own Font instance, which children without
            ' their own font return. A PictureBox's image is disposed separately because disposing
            ' the box does not release its bitmap.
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


            ' This check runs after the old controls are removed, so a missing data set leaves an
            ' empty panel plus the warning.
            If IsNothing(IndexDataSet) Then
                popupWarning("No database has been configured")
                Exit Sub
            End If

            ' intLoop counts visible fields starting at 1 and indexes EditableRegexValues,
            ' EditableControlTypes and ComboControlIsItemValueField. EditableCount counts only
            ' controls whose field allows modification.
            intLoop = 0
            EditableCount = 0
            ' Barcode and regex text from the first loaded document feeds GetIndexDefault when
            ' defaults are resolved.
            AllBarcodes = myDocs(0).Barcodes
            AllRegexData = myDocs(0).AllRegexData


            Me.Cursor = Cursors.WaitCursor
            GdViewerIndexing.Cursor = Cursors.WaitCursor

            ' An empty definition table stops here, but the wait cursors must be restored first
            ' because the normal reset comes after the loop.
            If IndexDataSet.Tables(0).Rows.Count = 0 Then
                Me.Cursor = Cursors.Default
                GdViewerIndexing.Cursor = Cursors.Default
                Exit Sub
            End If
            For i = 0 To IndexDataSet.Tables(0).Rows.Count - 1
                oRow = IndexDataSet.Tables(0).Rows(i)

                FieldName = oRow("FieldName").ToString
                displayname = oRow("DisplayName").ToString
                ' Missing metadata falls back to the raw field name as the caption and to a plain
                ' text box as the type.
                If displayname = "" Then
                    displayname = FieldName
                End If
                DataType = oRow("DataType").ToString
                If DataType = "" Then
                    DataType = "TextBox"
                End If
                DefaultValue = oRow("DefaultValue").ToString
                ' The default of a field named "title" (any case) is kept in myTitleDefault before
                ' any %filename or barcode substitution.
                If FieldName.ToLower = "title" Then
                    myTitleDefault = DefaultValue
                End If
                AllowModify = CBool(oRow("AllowModify"))
                ' The local flag is the negation of the ShowUI column, so ShowUI = True here means
                ' the field is hidden and False means it gets a control.
                ShowUI = Not CBool(oRow("ShowUI"))
                Required = CBool(oRow("Required"))
                ' Visible fields take consecutive slots from 1. For example, three rows where the
                ' second is hidden fill slots 1 and 2 with the first and third fields.
                If Not ShowUI Then
                    intLoop = intLoop + 1
                    EditableRegexValues(intLoop) = ""
                    EditableControlTypes(intLoop) = LCase(DataType)
                    regexRule = oRow("RegexRule").ToString
                    EditableRegexValues(intLoop) = regexRule
                End If

                DropDownSourceTable = oRow("DropDownSourceTable").ToString
                fieldnameDD = oRow("DropDownTextField").ToString
                dropdownValueField = oRow("DropDownValueField").ToString
                ' Hidden fields keep name, type and default in three parallel lists that share one
                ' index per field, and no control is created for them.
                If ShowUI Then
                    arrHiddenFieldName.Add(FieldName)
                    arrHiddenFieldType.Add(DataType)
                    arrHiddenFieldValue.Add(DefaultValue)
                Else

                    If Required Then
                        arrRequiredFields.Add(FieldName)
                    End If
                    fieldLabel = New Label
                    fieldLabel.Name = "lbl_" & FieldName
                    If Not bDropDown Then
                        fieldLabel.Text = displayname + ":"
                    Else
                        fieldLabel.Text = displayname + ":"
                    End If
                    fieldLabel.Tag = FieldName


                    fieldLabel.Location = New Point(10, tboxLabelTop)
                    fieldLabel.AutoSize = True
                    fieldLabel.BackColor = Color.Transparent
                    fieldLabel.ForeColor = Color.White
                    ' The label takes an 18 px row and the input control is placed directly
                    ' beneath it at the advanced cursor.
                    tboxLabelTop = tboxLabelTop + 18
                    fieldLabel.Font = New Drawing.Font("Arial", 9, FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
                    fieldLabel.TextAlign = ContentAlignment.BottomLeft
                    If Not ShowUI Then
                        Me.PanelIndexFile.Controls.Add(fieldLabel)
                    End If


                    ' InputBoxType, not DataType, decides whether a combo box is built, so a
                    ' "DropDownBox" field becomes a combo even if its DataType is "datepicker".
                    If oRow("InputBoxType").ToString = "DropDownBox" Then
                        bDropDown = True
                    Else
                        bDropDown = False
                    End If
                    boxbackColor = Color.White


                    ' A "%filename" default is always resolved. Other defaults pass through
                    ' GetIndexDefault only when barcode mining is on, otherwise the literal text
                    ' is used.
                    If DefaultValue.ToLower = "%filename" Then
                        DefaultValue = ModuleStartUp.GetIndexDefault(DefaultValue, CurrentDoc.FileName, AllBarcodes, AllRegexData, CurrentDoc.Pagecount.ToString)
                    Else
                        If MiningProps.BarcodeMining Then
                            DefaultValue = ModuleStartUp.GetIndexDefault(DefaultValue, CurrentDoc.FileName, AllBarcodes, AllRegexData, CurrentDoc.Pagecount.ToString)
                        End If
                    End If

                    If bDropDown Then

                        ' ComboBoxEx derives from ComboBox, which lets it sit in the
                        ' ComboBox-typed variable and in the EditableControls and DropDownBox
                        ' arrays.
                        boxDropDown = New DevComponents.DotNetBar.Controls.ComboBoxEx
                        boxDropDown.Location = New Point(20, tboxLabelTop)
                        boxDropDown.Name = "combValue_" + FieldName


                        boxDropDown.Width = PanelIndexFile.Width - 35

                        boxDropDown.AutoCompleteMode = AutoCompleteMode.Suggest
                        boxDropDown.AutoCompleteSource = AutoCompleteSource.ListItems


                        boxDropDown.Tag = FieldName
                        boxDropDown.Font = New Drawing.Font("Arial", 10, FontStyle.Bold, System.Drawing.GraphicsUnit.Point)

                        ' The default is shown as text before any items exist. If a later list
                        ' item equals it exactly, that item becomes the selection.
                        boxDropDown.Text = DefaultValue

                        Dim valueDataSet As DataSet
                        valueDataSet = New DataSet
                        hasComboItemValueField = False

                        If DropDownSourceTable = "" Then
                            If IndexProps.IndexDBType.ToLower = "ditc" Then
                                tableSource = IndexProps.indexTableName
                            Else
                                tableSource = "Documents"
                            End If

                            If IndexProps.indexTableName <> "" Then tableSource = IndexProps.indexTableName


                            ' Numeric fields and any field whose name contains "month" skip the
                            ' null filter and ordering; other fields list non-null values sorted
                            ' ascending.
                            If DataType.ToLower = "numeric" Or FieldName.ToLower.Contains("month") Then
                                tSQL = "SELECT Distinct " & FieldName & " FROM " & tableSource
                            Else
                                tSQL = "SELECT Distinct " & FieldName & " FROM " & tableSource & " where " & FieldName & " Is Not null order by " & FieldName & " ASC "
                            End If
                            hasComboItemValueField = False
                        Else
                            'dropdown values come from another table
                            'check to see how many fields we are working with
                            'may pull only one field or two fields 
                            tableSource = DropDownSourceTable
                            ' Unless both a display column and a value column are configured, the
                            ' combo lists the field's own column from the source table as plain
                            ' items.
                            If fieldnameDD = "" Or dropdownValueField = "" Then
                                tSQL = "SELECT Distinct " & FieldName & " FROM " & tableSource & " where " & FieldName & " Is Not null order by " & FieldName & " ASC "
                                hasComboItemValueField = False
                            Else
                                If dropdownValueField <> "" Then
                                    'if we have an item field and a value field
                                    tSQL = "SELECT Distinct " & fieldnameDD & "," & dropdownValueField & " FROM " & tableSource & " order by " & dropdownValueField & " ASC "
                                Else
                                    'thus only display field, no value
                                    tSQL = "SELECT Distinct " & fieldnameDD & " FROM " & tableSource
                                End If

                                ' True means the combo will be data-bound with separate display
                                ' and value members instead of being filled item by item.
                                hasComboItemValueField = True

                                ' Recorded per visible-field slot, this tells other code whether
                                ' the combo's shown text differs from the value it stores.
                                If fieldnameDD <> dropdownValueField Then
                                    ComboControlIsItemValueField(intLoop) = True
                                Else
                                    ComboControlIsItemValueField(intLoop) = False
                                End If
                            End If
                        End If
                        ' SQL Server and "ditc" databases build the same connection string from
                        ' IndexProps and both query in "sql" mode.
                        If LCase(IndexProps.IndexDBType) = "sql" Then
                            tConnectionString = "Server=" & IndexProps.indexSQLServer & ";Database=" & IndexProps.indexSQLDBName & ";User ID=" & IndexProps.indexSQLLoginName & ";Password=" & IndexProps.indexSQLPassword & ";"
                            valueDataSet = getDataSet(tSQL, tConnectionString, "sql")
                            RecCount = valueDataSet.Tables(0).Rows.Count

                        ElseIf LCase(IndexProps.IndexDBType) = "ditc" Then

                            tConnectionString = "Server=" & IndexProps.indexSQLServer & ";Database=" & IndexProps.indexSQLDBName & ";User ID=" & IndexProps.indexSQLLoginName & ";Password=" & IndexProps.indexSQLPassword & ";"
                            valueDataSet = getDataSet(tSQL, tConnectionString, "sql")
                            RecCount = valueDataSet.Tables(0).Rows.Count

                        ElseIf LCase(IndexProps.IndexDBType) = "xls" Then
                            ' Spreadsheet sources are read through the Jet OLE DB provider, with
                            ' the workbook path taken from indexDBName.
                            tConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & indexDBName & "; User Id=; Password="
                            valueDataSet = getDataSet(tSQL, tConnectionString, "xls")
                            RecCount = valueDataSet.Tables(0).Rows.Count

                        ElseIf LCase(IndexProps.IndexDBType) = "odbc" Then
                            ' ODBC replaces the query with a plain select of the display column,
                            ' or of display and value columns, with no DISTINCT or ordering.
                            If fieldnameDD <> "" And fieldnameDD <> "" Then tSQL = "select " & fieldnameDD & " from " & tableSource
                            If fieldnameDD <> "" And fieldnameDD <> "" And dropdownValueField <> "" Then tSQL = "select " & fieldnameDD & "," & dropdownValueField & " from " & tableSource
                            'special handing for Dentrix
                            If IndexProps.indexSQLDBName.ToLower = "dentrixsql" And fieldnameDD.ToLower = "patient" Then
                                tSQL = "select Last_Name,First_Name,MI,Patient_ID from " & tableSource
                            End If
                            ' FieldName is rebound here to the value column, or to the display
                            ' column when no value column exists. Later reads in this iteration
                            ' and the error message then use that column; the next row resets it.
                            If fieldnameDD <> "" And fieldnameDD <> "" Then FieldName = fieldnameDD
                            If fieldnameDD <> "" And dropdownValueField <> "" Then FieldName = dropdownValueField
                            tConnectionString = "Server=" & IndexProps.indexSQLServer & ";Database=" & IndexProps.indexSQLDBName & ";User ID=<odbc-user>;Password=<odbc-password>;DSN=c-treeACE ODBC Driver;port=6597"
                            tConnectionString = "UID=<odbc-user>;PWD=<odbc-password>;Database=" & IndexProps.indexSQLDBName & ";host=" & IndexProps.indexSQLServer & ";DSN=c-treeACE ODBC Driver;port=6597"
                            valueDataSet = getDataSet(tSQL, tConnectionString, "odbc")
                            RecCount = valueDataSet.Tables(0).Rows.Count


                        Else
                            tConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & IndexProps.IndexDBName & "; User Id=; Password="
                            valueDataSet = getDataSet(tSQL, tConnectionString, "access")
                            RecCount = valueDataSet.Tables(0).Rows.Count
                        End If

                        ' When the query returns no rows, the combo keeps only the default text
                        ' and has no list items.
                        If RecCount > 0 Then
                            If hasComboItemValueField = False Then
                                For cRec = 0 To RecCount - 1
                                    oValueRow = valueDataSet.Tables(0).Rows(cRec)
                                    FieldValue = ""

                                    ' Each value is converted with CInt, so a stored 12.6 appears
                                    ' as "13". Rows whose column is not numeric leave FieldValue
                                    ' empty and are dropped below.
                                    If DataType.ToLower = "numeric" Then
                                        ' Numeric lists read the column named by FieldName and
                                        ' keep only rows where it is numeric.
                                        If IsNumeric(oValueRow(FieldName)) Then
                                            FieldValue = CInt(oValueRow(FieldName))
                                        End If

                                    Else

                                        ' A comma-separated FieldName joins several columns into
                                        ' one item, each right-trimmed and followed by a comma.
                                        ' For example, "Last,First" with "Smith  " and "Ann" gives
                                        ' "Smith,Ann,".
                                        If FieldName.Contains(",") Then
                                            'this field is a combination of single field values
                                            arrFieldValues = FieldName.Split(",")
                                            FieldValue = ""
                                            For arrCounter = 0 To UBound(arrFieldValues)
                                                'combine field values into a single value
                                                FieldValue = FieldValue & RTrim(oValueRow(arrFieldValues(arrCounter)).ToString) & ","
                                            Next
                                        Else
                                            ' Single-column items come from the field's own column
                                            ' when values are read from the index table, otherwise
                                            ' from the configured display column.
                                            If DropDownSourceTable = "" Then
                                                FieldValue = RTrim(oValueRow(FieldName).ToString)
                                            Else
                                                FieldValue = RTrim(oValueRow(fieldnameDD).ToString)
                                            End If
                                        End If
                                    End If
                                    ' Empty values are skipped. An item equal to the default is
                                    ' selected as soon as it is added, replacing the bare default
                                    ' text.
                                    If FieldValue <> "" Then
                                        boxDropDown.Items.Add(FieldValue)
                                        If FieldValue = DefaultValue Then
                                            boxDropDown.SelectedIndex = boxDropDown.Items.Count - 1
                                        End If
                                    End If
                                Next
                            Else

                                ' Sorted stays False around the binding because a ComboBox with a
                                ' DataSource cannot be sorted. DisplayMember shows the display
                                ' column and ValueMember supplies the stored value.
                                boxDropDown.Sorted = False
                                boxDropDown.DataSource = valueDataSet.Tables(0)
                                boxDropDown.DisplayMember = fieldnameDD
                                boxDropDown.ValueMember = dropdownValueField
                                boxDropDown.Sorted = False

                            End If
                        End If
                        ' DropDownBox is 1-based in the order the combos were created, and the
                        ' icon's Tag holds the same index.
                        Me.PanelIndexFile.Controls.Add(boxDropDown)
                        controlcount = controlcount + 1
                        DropDownBox(controlcount) = boxDropDown

                        ' The icon sits 40 px from the right edge of the group at the combo's row
                        ' and is added to the panel only when the bitmap file exists.
                        theImage = New PictureBox
                        theImage.Size = New Size(itemCount, 24)
                        theImage.Tag = controlcount
                        theImage.Location = New Point(GroupIndexFile.Width - 40, tboxLabelTop)
                        theImage.Visible = True
                        If File.Exists(App_Path() + "\Icons\combDropdown.bmp") Then
                            theImage.Image = New Bitmap(App_Path() + "\Icons\combDropdown.bmp")
                            Me.PanelIndexFile.Controls.Add(theImage)
                        End If

                        ' The combo is sent behind sibling controls so the icon placed at the same
                        ' row is drawn over it.
                        boxDropDown.SendToBack()
                        ' Modifiable combos accept typed or OCR text and join EditableControls.
                        ' Read-only combos use DropDownList, which limits them to list items, and
                        ' they stay out of the OCR targets.
                        If AllowModify Then
                            boxDropDown.DropDownStyle = ComboBoxStyle.DropDown
                            'add to controls allowed for OCR
                            EditableCount = EditableCount + 1
                            EditableControls(EditableCount) = boxDropDown
                        Else
                            boxDropDown.DropDownStyle = ComboBoxStyle.DropDownList
                        End If
                    ElseIf LCase(DataType) = "datepicker" Then

                        ' A date picker is never added to EditableControls, so it cannot receive
                        ' OCR text. AllowModify only enables or disables it, and an empty default
                        ' shows the current date in MM/dd/yyyy.
                        thisDate = New DateTimePicker
                        thisDate.Location = New Point(20, tboxLabelTop)
                        thisDate.Name = "txtValue_" + DataType
                        thisDate.Width = Me.GroupIndexFile.Width - 50
                        thisDate.Font = New Drawing.Font("Arial", 10, FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
                        thisDate.Tag = FieldName
                        thisDate.Text = DefaultValue
                        thisDate.Enabled = AllowModify
                        thisDate.CustomFormat = "MM/dd/yyyy"
                        thisDate.Format = DateTimePickerFormat.Custom
                        If DefaultValue = "" Then thisDate.Value = Now

                        Me.PanelIndexFile.Controls.Add(thisDate)

                    Else
                        BoxTextBox = New TextBox

                        ' A "note" field becomes a 60 px multiline box, and the cursor moves an
                        ' extra 45 px so the next label clears it.
                        If LCase(DataType) = "note" Then
                            BoxTextBox.Location = New Point(20, tboxLabelTop)
                            BoxTextBox.Height = 60

                            BoxTextBox.Multiline = True
                            tboxLabelTop = tboxLabelTop + 45
                        Else
                            BoxTextBox.Location = New Point(20, tboxLabelTop)
                            BoxTextBox.Multiline = False
                        End If
                        BoxTextBox.Name = "txtValue_" + DataType
                        BoxTextBox.Width = GroupIndexFile.Width - 35
                        BoxTextBox.Font = New Drawing.Font("Arial", 10, FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
                        BoxTextBox.Tag = FieldName
                        BoxTextBox.BackColor = boxbackColor

                        ' The title box becomes myTextControl, the box the mouse-up OCR writes
                        ' into, and is highlighted so it stands out.
                        If FieldName.ToLower = "title" Then
                            myTextControl = BoxTextBox
                            lblMouse.Text = "Title"
                            myTextControl.BackColor = Color.BlanchedAlmond
                        End If
                        ' myFirstControl is set only when the very first definition row produces a
                        ' text box.
                        If i = 0 Then
                            myFirstControl = BoxTextBox
                        End If
                        BoxTextBox.Text = DefaultValue
                        BoxTextBox.Enabled = AllowModify

                        Me.PanelIndexFile.Controls.Add(BoxTextBox)
                        ' OCRAllowedChars uses the same index as EditableControls. The mouse-up
                        ' handler finds the target control there by identity and passes its entry
                        ' to the OCR engine as the allowed characters.
                        If AllowModify Then
                            'add to controls allowed for OCR
                            EditableCount = EditableCount + 1
                            EditableControls(EditableCount) = BoxTextBox
                            OCRAllowedChars(EditableCount) = Masked
                        End If
                    End If

                    ' With more than 10 fields each row gets 24 px of spacing instead of 35, so
                    ' long forms stay compact.
                    If totalfields > 10 Then
                        tboxLabelTop = tboxLabelTop + 24
                    Else
                        tboxLabelTop = tboxLabelTop + 35
                    End If
                End If
            Next
            Me.Cursor = Cursors.Default
            GdViewerIndexing.Cursor = Cursors.Default

            ' The group grows to fit the last control plus a 40 px margin. The search-filter box
            ' sits 40 px below it and is shown only when cmbSearchFilters2 has items.
            GroupIndexFile.Height = tboxLabelTop + 40
            gboxSearchFilters.Top = GroupIndexFile.Height + 40
            If cmbSearchFilters2.Items.Count > 0 Then
                gboxSearchFilters.Visible = True
            Else
                gboxSearchFilters.Visible = False
            End If

            ' DoEvents lets the rebuilt panel paint before any values are restored or auto-index
            ' validation runs.
            Application.DoEvents()

            ' Previous values are matched by position among TextBox and ComboBox controls in panel
            ' order, skipping labels, icons and date pickers. This works only if PreviousValue was
            ' stored in that same control order.
            If chkPreserveProperties.Checked Then

                intLoop = 0
                For Each nextControl In PanelIndexFile.Controls
                    If TypeOf (nextControl) Is TextBox Or TypeOf (nextControl) Is ComboBox Then
                        nextControl.Text = PreviousValue(intLoop)
                        intLoop = intLoop + 1
                    End If
                Next
            End If

            ' Focus goes to the first modifiable control, and CurrentEditControl = 1 makes it the
            ' target the OCR handler checks.
            EditableControls(1).Focus()
            EditableControls(1).Select()
            CurrentEditControl = 1


            ' With auto-indexing on, failed validation leaves the index button enabled for manual
            ' correction. Success toggles its visibility, which forces it to redraw.
            If IndexProps.AutoIndex Then
                If Not ValidData() Then
                    btnIndexDoc.Enabled = True
                    Exit Sub
                Else
                    'make sure the index button is enabled
                    btnIndexDoc.Visible = False
                    btnIndexDoc.Visible = True
                End If
            End If

        Catch ex As Exception
            ' The warning names the column being processed: the display column when the last field
            ' handled was a combo, otherwise FieldName.
            Me.Cursor = Cursors.Default
            If bDropDown Then
                popupWarning(fieldnameDD & Err.Description)
            Else
                popupWarning(FieldName & Err.Description)
            End If
        End Try

    End Sub


    ''' <summary>
    ''' Draws one saved OCR zone on the indexing viewer. inZones is expected as
    ''' "OCR:Left:Top:Width:Height" in document coordinates. For example, "OCR:100:200:300:50"
    ''' splits into five parts, and parts 1 to 4 give left 100, top 200, width 300 and height 50.
    ''' </summary>
    Private Sub DisplayOCRZonesIndexing(ByVal infield As String, ByVal inZones As String, ByVal zonecolor As Color, ByVal gdViewerItem As GdPicture14.GdViewer)
        Try


            Dim tLeft As Int32
            Dim tTop As Int32
            Dim tWidth As Int32
            Dim tHeight As Int32

            ' The viewer is set to fit-width with scroll bars before the region is added so the
            ' zone is drawn against the whole page width.
            GdViewerIndexing.SetZoomWidthViewer()
            Me.GdViewerIndexing.ScrollBars = True

            GdViewerIndexing.Cursor = Cursors.Default

            Dim inSelection As String()
            ReDim inSelection(10)
            ' Split replaces the array, so inSelection ends up with exactly as many parts as the
            ' zone string has colon-separated pieces.
            inSelection = inZones.Split(":")

            'OCR:Left:Top:Width:Height
            If inZones.Contains("OCR:") Then
                'OCR zone for processing

                If inSelection.Length > 0 Then
                    tLeft = CInt(inSelection(1))
                    tTop = CInt(inSelection(2))
                    tWidth = CInt(inSelection(3))
                    tHeight = CInt(inSelection(4))


                    ' The XOR pen inverts the pixels under the zone, so it stays visible on both
                    ' light and dark areas. The region is named after the field.
                    GdViewerIndexing.AddRegion(infield, tLeft, tTop, tWidth, tHeight, ForegroundMixMode.ForegroundMixModeXORPEN, zonecolor)


                    ' Only a successful AddRegion is recorded. The new region's index is
                    ' RegionCount - 1, and strregions maps that index back to the field name.
                    If GdViewerIndexing.GetStat = GdPictureStatus.OK Then
                        strregions(GdViewerIndexing.RegionCount - 1) = infield
                    End If
                End If
            End If


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' On mouse release in area-selection mode, reads text from the drawn rectangle into the
    ''' current editable field. PDF pages use the text layer directly; raster pages are cropped,
    ''' cleaned up and OCR'd by up to two engines. In any other mouse mode the viewer is switched to
    ''' panning.
    ''' </summary>
    Private Sub GdViewerIndexing_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles GdViewerIndexing.MouseUp
        Dim OCRString As String
        Dim xRect As Single,
            yRect As Single, wRect As Single, hRect As Single
        Dim sTiffImage As String
        Dim nloop As Int32
        Dim tAllowedChars As String

        Dim OCRScore As Integer
        Dim OCROutput As Integer

        Dim ISText As String
        Dim strScript As String
        Dim matchtext As String
        Dim imageNum As Int32
        Dim costOCR As Int32


        Try

            ' The cropped area is written to this fixed TIFF in the temp folder, and both OCR
            ' engines read it from there.
            sTiffImage = Temp_Path() + "IndexDragDropOCR.tif"

            If Me.GdViewerIndexing.MouseMode = ViewerMouseMode.MouseModeAreaSelection Then
                ' Any selected text enables the blackout button, independent of whether a
                ' rectangle was drawn.
                If GdViewerIndexing.GetSelectedText <> "" Then
                    Me.btnQCBlackoutWord.Enabled = True
                End If
                If GdViewerIndexing.IsRect Then

                    GdViewerIndexing.GetRectCoordinatesOnDocument(xRect, yRect, wRect, hRect)

                    ' A click without a drag gives zero width or height and is rejected before any
                    ' imaging work.
                    If wRect = 0 Or hRect = 0 Then
                        popupWarning("No region selected")
                        Exit Sub
                    End If


                    ' The type of the current editable control decides which target must exist:
                    ' myTextControl for text boxes, myComboControl for combos.
                    If TypeOf (EditableControls(CurrentEditControl)) Is TextBox Then
                        If IsNothing(myTextControl) Then Exit Sub

                    ElseIf TypeOf (EditableControls(CurrentEditControl)) Is ComboBox Then
                        If IsNothing(myComboControl) Then Exit Sub
                    End If

                    ' PDF pages with a text layer are read directly into myTextControl, with no
                    ' OCR, colouring or clipboard update.
                    If CurrentDoc.isPDF Then

                        myTextControl.Text = GdViewerIndexing.GetPageTextArea(GdViewerIndexing.CurrentPage, xRect, yRect, wRect, hRect)
                    Else


                        ' m_currentImage = 0 means the document image is not loaded yet, so the
                        ' file is opened only once and reused. The current viewer page is then
                        ' selected before the area is cloned.
                        If m_currentImage = 0 Then m_currentImage = _gdPictureImaging.CreateGdPictureImageFromFile(CurrentDoc.ActiveImage)
                        _gdPictureImaging.SelectPage(m_currentImage, GdViewerIndexing.CurrentPage)
                        imageNum = _gdPictureImaging.CreateClonedGdPictureImageArea(m_currentImage, xRect, yRect, wRect, hRect)

                        _gdPictureImaging.SaveAsJPEG(imageNum, "c:\temp\dragdropclip.jpg")

                        'determine if allowed characters are needed for the OCR
                        tAllowedChars = ""

                        ' The mask comes from the editable control that is myTextControl, the box
                        ' the text goes into.
                        For nloop = 1 To EditableCount
                            'data control clicked on.
                            If EditableControls(nloop) Is myTextControl Then
                                ' The allowed-character mask comes from the OCRAllowedChars slot
                                ' of the editable control that is myTextControl; with no match the
                                ' mask stays empty.
                                tAllowedChars = OCRAllowedChars(nloop)
                                Exit For
                            End If
                        Next


                        ' Adaptive cleanup binarises the crop using either Bradley thresholding or
                        ' Sauvola. For Sauvola the sensitivity slider is divided by 100, so 35
                        ' becomes a factor of 0.35.
                        If chkPerformAdaptiveCleanup.Checked Then
                            If chkSettingsSimpleThresholding.Checked Then
                                _gdPictureImaging.ConvertTo1BppBradley(imageNum, sldSettingsThreshold.Value)
                            Else
                                _gdPictureImaging.ConvertTo1BppSauvola(imageNum, sldSettingsSensitivity.Value / 100, sldSettingsThreshold.Value, intSettingsSmoothingKernel.Value)
                            End If
                        End If


                        ' The optional filters run in a fixed order (line removal, median
                        ' smoothing, despeckle, deskew, thickening), and each works on the
                        ' already-modified crop.
                        If OCRSettings.OCRRemoveGridLines Then
                            _gdPictureImaging.RemoveLines(imageNum, (GdPicture14.LineRemoveOrientation.Both))
                        End If

                        If Me.chkSettingsSmoothEdges.Checked Then
                            _gdPictureImaging.FxMedian(imageNum, 1)
                        End If


                        If Me.chkSettingsDespeckle.Checked Then
                            _gdPictureImaging.FxBitonalDespeckleAdvanced(imageNum, DespeckleType.RemoveRectangularSpecks, sldSettingsDespeckleStrength.Value)
                            _gdPictureImaging.FxBitonalVigorousDespeckle(imageNum, True)
                        End If

                        If Me.chkSettingsDeskew.Checked Then
                            _gdPictureImaging.AutoDeskew(imageNum)
                        End If
                        If Me.chkSettingsThicken.Checked Then
                            _gdPictureImaging.FxBitonalDilate8(imageNum)
                        End If


                        ' In the two matching modes the first engine reads the TIFF, and its
                        ' confidence lands in OCROutput. Otherwise the TIFF is still saved for the
                        ' second engine and the first result starts empty with score 0.
                        If OCRSettings.OCRMode.ToLower.Contains("docufi") Or OCRSettings.OCRMode.ToLower.Contains("dual") Then
                            'do DocuFinder first
                            _gdPictureImaging.SaveAsTIFF(imageNum, sTiffImage, TiffCompression.TiffCompressionCCITT4)
                            strScript = ""

                            ISText = IRServices.OCRNicomClipboard(sTiffImage, OCROutput, strScript)
                            ISText = PrepareOCRString(ISText)
                        Else
                            _gdPictureImaging.SaveAsTIFF(imageNum, sTiffImage, TiffCompression.TiffCompressionCCITT4)
                            ISText = ""
                            OCROutput = 0
                        End If
                        ' The cloned area is released once it is saved to disk, since both engines
                        ' read the TIFF file rather than the in-memory image.
                        _gdPictureImaging.ReleaseGdPictureImage(imageNum)
                        ' A zero region of interest makes the second engine read the whole saved
                        ' crop.
                        IRServices.GDSetOCRROI(0, 0, 0, 0)
                        OCRString = IRServices.GDOcrClipboard(sTiffImage, 0, OCRScore, costOCR, tAllowedChars)
                        matchtext = OCRString

                        ' The higher confidence wins. For example, first engine 70 and second 85
                        ' gives the second text with score 85, while 90 and 85 keep the first
                        ' engine's text.
                        If OCRScore > OCROutput Then
                            OCROutput = OCRScore
                            ISText = PrepareOCRString(matchtext)
                        End If
                        OCRString = PrepareOCRString(OCRString)
                        GdViewerIndexing.ClearRect()

                        'get rid of spaces
                        If DocTypeProps.enhanceProps.zoneRemoveSpaces Then ISText = Replace(ISText, " ", "")

                        'populate the control
                        If ISText <> "" Then
                            ' Text boxes are coloured by confidence: above 80 green, above 65
                            ' gold, otherwise salmon, so 72 shows gold. Combo boxes get the text
                            ' with no colouring.
                            If TypeOf (EditableControls(CurrentEditControl)) Is TextBox Then
                                myTextControl.Text = ISText
                                If OCROutput > 80 Then
                                    myTextControl.BackColor = Color.LightGreen
                                ElseIf OCROutput > 65 Then
                                    myTextControl.BackColor = Color.Gold
                                Else
                                    myTextControl.BackColor = Color.Salmon
                                End If
                            ElseIf TypeOf (EditableControls(CurrentEditControl)) Is ComboBox Then
                                myComboControl.Text = ISText
                            End If
                            Application.DoEvents()
                        End If

                        ' The clipboard receives the rectangle in the same
                        ' "OCR:Left:Top:Width:Height" format that DisplayOCRZonesIndexing parses.
                        System.Windows.Forms.Clipboard.Clear()

                        System.Windows.Forms.Clipboard.SetText("OCR:" & xRect.ToString + ":" + yRect.ToString() + ":" + wRect.ToString + ":" + hRect.ToString)

                    End If
                End If
            Else
                ' Any other mouse mode switches the viewer to panning with a hand cursor.
                GdViewerIndexing.MouseMode = ViewerMouseMode.MouseModePan
                GdViewerIndexing.Cursor = Cursors.Hand
                If GdViewerIndexing.GetSelectedText <> "" Then
                    btnQCBlackoutWord.Enabled = True
                End If

            End If

        Catch ex As Exception
            ' Errors are logged rather than shown, so a failed OCR leaves the field unchanged
            ' without a prompt.
            WriteLog("Viewer1_Mouseup", Err.Description)
        End Try



    End Sub


    ''' <summary>
    ''' Moves sourceFile into BackupFolder under its own file name, asking GetSequFileName for
    ''' another name when that file already exists. The move is attempted only inside the Try, so a
    ''' failed move returns False; an exception from the name lookup is not caught here.
    ''' </summary>
    Private Function MoveToBackup(ByVal sourceFile As String, ByVal BackupFolder As String) As Boolean
        Dim destFile As String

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


    Private Sub prepareRenameData(ByRef inFields() As String, ByRef inValues() As String, ByRef inCount As Int32, ByVal inPath As String, ByVal inPage As Int32)

    End Sub

#End Region


End Class
