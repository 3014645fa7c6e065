' Turns the values typed into the index panel into field arrays and a destination PDF path for the
' current document. PrepareIndexData walks PanelIndexFile's controls several times. It collects
' each named field's value into the ByRef arrays, then appends hidden fields, and it fills
' %-placeholders in the rename and folder patterns from those values, the panel controls, the
' split number and the page text. The radio handlers set IndexProps.IndexDBType, and that setting
' later decides how dates and the [date/time] default are written. CheckDestPath creates the
' destination folder, the two Get...Fields helpers join panel control tags with "|", and
' GetProximity and StandardDeviation do arithmetic over the first datasize entries of a Double
' array.
Imports System.IO
Imports System.Text.RegularExpressions
Imports SolreDor.EldaDorLib

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Choosing SQL stores "SQL" as the index database type, so later dates are not wrapped in #
    ''' and a [date/time] hidden default becomes GETDATE().
    ''' </summary>
    Private Sub rbIndexSQL_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbIndexSQL.CheckedChanged
        If rbIndexSQL.Checked = True Then
            ModuleStartUp.IndexProps.IndexDBType = "SQL"
            gboxTargetAccess.Visible = False
            gboxTargetSQL.Visible = True
            gboxTargetSQL.Text = "SQL Server"
            lblTargetSQLDBName.Text = "Database"
            lblTableName.Visible = True
            txtTargetTableName.Visible = True
            ' The SQL group box takes the screen position of the Access group box it replaces.
            gboxTargetSQL.Top = gboxTargetAccess.Top
        End If
    End Sub
    ''' <summary>
    ''' With "Access" as the type, PrepareIndexData wraps valid dates in # and turns a [date/time]
    ''' hidden default into Now().
    ''' </summary>
    Private Sub RbIndexAccess_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbIndexAccess.CheckedChanged
        If rbIndexAccess.Checked = True Then
            ModuleStartUp.IndexProps.IndexDBType = "Access"
            gboxTargetAccess.Visible = True
            gboxTargetSQL.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Fills strXMLName and strXMLValue from index 1 upward, visible fields first and then hidden
    ''' fields, and leaves FieldCount at the last filled index. The arrays must be large enough for
    ''' every tagged control plus every hidden field, or the write throws into the Catch. Returns
    ''' False after an invalid date or any exception, and an exception also marks strUniqueID as
    ''' DBIndexRejected.
    ''' </summary>
    Private Function PrepareIndexData(ByVal strXMLName() As String, ByRef strXMLValue() As String,
                                           ByRef FieldCount As Integer, ByRef outDestPath As String,
                                           ByRef InstrPage As String, ByVal strUniqueID As String) As Boolean
        Try
            '*******************************************
            ' prepare index data for insert in Ditc
            '*******************************************
            Dim ctl As Control
            Dim strTextValue As String
            Dim strOtherFields As String = ""
            Dim strOtherData As String = ""
            Dim FieldName As String = ""
            Dim FieldNames As String = ""
            Dim FieldData As String = ""
            Dim ComboText As String = ""
            Dim strTitle As String = ""
            Dim strfilepath As String = ""
            ' Finds the first TextBox whose tag occurs in the lower-cased rename string, matching
            ' without regard to case. Its text and "%" plus its tag are kept, and if no TextBox
            ' matches, strTitle stays "".
            For Each ctl In PanelIndexFile.Controls
                '*************************************************************
                'get filepath first so that to update filepath on other fields
                '*************************************************************
                strfilepath = ""
                If TypeOf (ctl) Is TextBox Then
                    If InStr(MiningProps.FileRenameString.ToLower, ctl.Tag.tolower) > 0 Then
                        strfilepath = ctl.Text
                        strTitle = "%" & ctl.Tag
                        Exit For
                    End If
                End If

            Next


            Dim arfFolder As String 'rename sub folder
            arfFolder = MiningProps.FolderString.ToLower
            For Each ctl In PanelIndexFile.Controls
                'get rename subfolder string
                If TypeOf (ctl) Is TextBox Or TypeOf (ctl) Is ComboBox Then

                    Dim ctlName As String = Trim(Replace(ctl.Text, "\", ""))
                    If InStr(MiningProps.FolderString.ToLower, ctl.Tag.tolower) > 0 Then
                        arfFolder = Replace(arfFolder, "%" & ctl.Tag.tolower, ctl.Text)

                    End If

                End If
            Next

            ' Extract Barcode 
            If MiningProps.BarcodeMining = True Then
                arfFolder = ModCCP.GetOutputString(MiningProps.FolderString, IRServices(1), "|", "", False, "1")
            End If

            Dim titleCount As Integer = 0

            'From each control, get the name and value and 
            'add commas between fields
            strOtherFields = ""
            strOtherData = ""
            ' FieldCount starts at 1 and advances for every control with a field name, kept or
            ' not, so it also indexes EditableControlTypes and ComboControlIsItemValueField in the
            ' same control order.
            FieldCount = 1

            Dim strInstr As String = ""

            For Each ctl In PanelIndexFile.Controls
                'get Fieldname from Tag
                FieldName = ""
                strTextValue = ""
                ComboText = ""
                strInstr = ""
                ' Only TextBox, ComboBox and DateTimePicker tags become field names, and an
                ' untagged control leaves FieldName "" so it is skipped below.
                If TypeOf (ctl) Is TextBox Or TypeOf (ctl) Is ComboBox Or TypeOf (ctl) Is DateTimePicker Then
                    If Not ctl.Tag Is Nothing Then
                        'extract each field then separate by comma
                        FieldName = ctl.Tag.ToString
                    End If

                End If

                If TypeOf (ctl) Is DateTimePicker Then
                    ' Values come only from controls whose names start with "txtValue_" (9
                    ' characters). Single quotes are doubled for SQL literals, so O'Brien becomes
                    ' O''Brien.
                    If Mid(ctl.Name, 1, 9) = "txtValue_" Then
                        ' get value
                        strTextValue = Replace(ctl.Text, "'", "''")
                        If IsNothing(strTextValue) = True Then
                            strTextValue = ""
                        End If
                    End If

                ElseIf TypeOf (ctl) Is TextBox Then
                    'use 9th character to qualify Value Textbox control
                    If Mid(ctl.Name, 1, 9) = "txtValue_" Then
                        ' get value
                        strTextValue = Replace(ctl.Text, "'", "''")
                        strTextValue = Trim(strTextValue)
                        If IndexProps.IndexRepeatedTitles = True Then
                            titleCount += 1
                        End If

                        If IsNothing(strTextValue) = True Then
                            strTextValue = ""
                        End If
                    End If
                ElseIf TypeOf (ctl) Is ComboBox Then
                    Dim cmbValue As ComboBox = ctl
                    ' Combo values come only from controls named with the 10-character
                    ' "combValue_" prefix. ComboText keeps the SelectedValue, which may differ
                    ' from the displayed text.
                    If Mid(ctl.Name, 1, 10) = "combValue_" Then
                        ' get value
                        strTextValue = Replace(ctl.Text, "'", "''")
                        strTextValue = Trim(strTextValue)
                        ComboText = Replace(cmbValue.SelectedValue, "'", "''")
                    End If
                    ' A combo tag such as "Client,ClientID" names two columns. With the text
                    ' "Acme" and value "42" on a plain text field, the lists gain Client,ClientID
                    ' and 'Acme','42'.
                    If InStr(FieldName, ",") > 0 Then
                        Dim arrField As Array = Split(FieldName, ",")
                        FieldName = arrField(0)
                        strInstr = arrField(1)
                    End If

                End If

                ' append the field and data
                If FieldName <> "" And strTextValue.Trim <> "" Then
                    'add comma between fields
                    If strOtherFields <> "" Then
                        strOtherFields = strOtherFields & ","
                    End If

                    ' A field enters the column list only when it has a name and a non-blank
                    ' value. Blank fields still advance FieldCount at the Else branch, so array
                    ' indexes stay aligned with the control order.
                    strOtherFields = strOtherFields & FieldName
                    If strOtherData <> "" Then
                        strOtherData = strOtherData & ","
                    End If


                    ' Numeric fields are appended without quotes. When the combo is flagged as an
                    ' item-value field, its selected value replaces the displayed text.
                    If EditableControlTypes(FieldCount).ToLower = "numeric" Then
                        If strTextValue = "" Then
                            strTextValue = "0"
                        End If
                        'Get the value of the combo box because the control value is the TEXT
                        If ComboControlIsItemValueField(FieldCount) = True And ComboText <> "" Then
                            strTextValue = ComboText
                        End If
                        strOtherData = strOtherData & strTextValue
                    ElseIf EditableControlTypes(FieldCount).ToLower = "date" Or FieldName.ToLower.Contains("date") Then
                        ' expects Access format of #30 Aug 2014# only
                        strTextValue = Trim(strTextValue)
                        ' The date branch is also taken for any field whose name contains "date",
                        ' whatever its declared type.
                        If strTextValue.Trim <> "" Then
                            'check for convert date
                            If ModuleStartUp.IndexProps.IndexDateSource <> "" Then
                                ' When a source format is configured, the text is parsed with the
                                ' current culture and rewritten in the IndexDateDest format before
                                ' validation.
                                Dim dtDateValue As Date = Date.Parse(strTextValue).ToString
                                strTextValue = dtDateValue.ToString(ModuleStartUp.IndexProps.IndexDateDest)
                            End If
                            ' A value that fails IsDate makes the function warn and return False.
                            ' If neither Convert.ToDateTime nor the dd/MM/yyyy ParseExact accepts
                            ' it, the exception reaches the outer Catch, which also marks the
                            ' document rejected.
                            If IsDate(strTextValue) = False Then
                                'check for dd/mm/yyyy
                                Dim newDate As Date
                                Try
                                    newDate = Convert.ToDateTime(strTextValue)
                                Catch ex As Exception
                                    newDate = DateTime.ParseExact(strTextValue, "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                                End Try

                                strTextValue = newDate.ToString("MM/dd/yyyy")
                                popupWarning("Please enter a valid date in the field (Month/Day/Year): " & FieldName)
                                Return False
                            Else
                                ' Valid dates are normalised to MM/dd/yyyy. For types other than
                                ' sql and ditc they are wrapped in #, so 30 Aug 2014 becomes
                                ' #08/30/2014#.
                                strTextValue = Convert.ToDateTime(strTextValue).ToString("MM/dd/yyyy")
                                If Not (ModuleStartUp.IndexProps.IndexDBType.ToLower = "sql" Or _
                                    ModuleStartUp.IndexProps.IndexDBType.ToLower = "ditc") Then
                                    strTextValue = "#" & strTextValue & "#"
                                End If
                                strOtherData = strOtherData & strTextValue.Trim
                            End If
                        End If
                    Else
                        ' Every other type is appended as a quoted string literal, and the value
                        ' already has its quotes doubled.
                        strOtherData = strOtherData & "'" & strTextValue & "'"
                    End If

                    'add field name and corresponding field value. Remove comma above on first field entry
                    If Trim(strInstr) <> "" Then
                        If strOtherFields <> "" Then
                            strOtherFields = strOtherFields & ","
                        End If
                        strOtherFields = strOtherFields & strInstr
                        If strOtherData <> "" Then
                            strOtherData = strOtherData & ","
                        End If
                        strOtherData = strOtherData & "'" & ComboText & "'"
                    End If

                    Dim strAFieldName As String = ""
                    strAFieldName = Replace(MiningProps.FileRenameString, strTitle.ToLower, strfilepath)
                    If strAFieldName = "" Then
                        strAFieldName = "%date%time"
                    End If

                    If strAFieldName.ToLower.Contains("%split") = True Then
                        strAFieldName = strAFieldName.Replace("%split", CurrentDoc.SplitNumber.ToString)
                    End If

                    If strAFieldName.ToLower.Contains("%seq") = True Then
                        strAFieldName = strAFieldName.Replace("%seq", CurrentDoc.SplitNumber.ToString)
                    End If

                    ' get filename without extension
                    If strAFieldName.ToLower.Contains("%filename") = True Then
                        strAFieldName = strAFieldName.Replace("%filename", Path.GetFileNameWithoutExtension(CurrentDoc.SourcePDF))
                    End If

                    If strAFieldName <> "" And strTitle <> "" Then
                        strTextValue = Replace(strTextValue, strTitle.ToLower, strfilepath)
                    End If
                    ' The array value is the processed text, with doubled quotes and any date
                    ' formatting, and it feeds the %FieldName and %fieldN substitutions below.
                    strXMLName(FieldCount) = FieldName
                    strXMLValue(FieldCount) = strTextValue
                    FieldCount = FieldCount + 1

                Else
                    ' A named but empty field still uses an index, so later %fieldN numbers match
                    ' the control positions.
                    If FieldName <> "" Then 'preserve name for updating default from indexing field values
                        FieldCount = FieldCount + 1
                    End If
                End If
            Next

            ' With the "internal" profile, or when no hidden fields are loaded, the hidden list
            ' becomes a single FilePath text field whose value is later set to the final
            ' destination path.
            If IsNothing(IndexProps.IndexProfileName) = False Then
                If IndexProps.IndexProfileName.ToLower = "internal" _
                Or arrHiddenFieldName.Count = 0 Then
                    arrHiddenFieldName.Clear()
                    arrHiddenFieldType.Clear()
                    arrHiddenFieldValue.Clear()

                    arrHiddenFieldName.Add("FilePath")
                    arrHiddenFieldType.Add("Text")
                    arrHiddenFieldValue.Add("%FilePath")
                End If
            End If


            ''***********************************
            ' set the new values for the filename
            ' and the destination path

            Dim strRename As String = MiningProps.FileRenameString
            Dim nFieldName As String
            Dim nFieldValue As String
            'find the filepath from the hidden fields
            For i As Integer = 0 To arrHiddenFieldName.Count - 1
                nFieldName = arrHiddenFieldName.Item(i)
                If arrHiddenFieldValue.Item(i).tolower = "%filepath" Then
                    strRename = arrHiddenFieldValue.Item(i)
                End If

            Next

            ' now find the filepath in the default table
            Dim row As DataRow
            For rowIndex As Integer = 0 To mIndexFile.IndexDataSet.Tables(0).Rows.Count - 1
                row = mIndexFile.IndexDataSet.Tables(0).Rows(rowIndex)
                If row("FieldName").ToString.ToLower = "filepath" Then
                    strRename = row("DefaultValue").ToString
                End If
            Next

            ' Each named field fills %FieldName and %fieldN without regard to case. Dollar signs
            ' are doubled so values stay literal in Regex.Replace, and (?!\d) stops %field1 from
            ' matching inside %field12.
            For j = 1 To FieldCount - 1
                If strXMLName(j) <> "" Then
                    'replace filepath with field
                    If strRename.ToLower().Contains(strXMLName(j).ToLower()) Then
                        strRename = System.Text.RegularExpressions.Regex.Replace(strRename, "%" & strXMLName(j), strXMLValue(j).Replace("$", "$$"), RegexOptions.IgnoreCase)

                    End If
                    strRename = System.Text.RegularExpressions.Regex.Replace(strRename, "%field" & j.ToString & "(?!\d)", strXMLValue(j).Replace("$", "$$"), RegexOptions.IgnoreCase)
                End If
            Next

            ' If resolving the pattern yields an empty name, a new GUID is used so the output file
            ' still gets a name.
            strRename = GetFileName(strRename, IRServices(1), "|", strRename, myDocs(CurrentDoc.SplitNumber).AllRegexData, 1)
            If strRename = "" Then
                strRename = System.Guid.NewGuid.ToString
            End If

            ' Both %split and %seq become the current split number, and the Replace calls here
            ' match case exactly.
            If strRename.ToLower.Contains("%split") = True Then
                strRename = strRename.Replace("%split", CurrentDoc.SplitNumber.ToString)
            End If

            If strRename.ToLower.Contains("%seq") = True Then
                strRename = strRename.Replace("%seq", CurrentDoc.SplitNumber.ToString)
            End If

            ' get filename without extension
            If strRename.ToLower.Contains("%filename") = True Then
                strRename = strRename.Replace("%filename", Path.GetFileNameWithoutExtension(CurrentDoc.FileName))
            End If

            ' get filename without extension
            If strRename.ToLower.Contains("%filepath") = True Then
                ' %filepath is replaced with the current file name without extension, the same
                ' value %filename gets.
                strRename = strRename.Replace("%filepath", Path.GetFileNameWithoutExtension(CurrentDoc.FileName))
            End If
            ' output the index file name 
            ' but first substitute variables with data
            If strRename.Contains("%") Then
                For Each ctl In PanelIndexFile.Controls
                    If TypeOf (ctl) Is TextBox Or TypeOf (ctl) Is ComboBox Then

                        If InStr(strRename.ToLower(), ctl.Tag.tolower) > 0 Then
                            strRename = Replace(strRename, "%" & ctl.Tag.tolower, ctl.Text, 1, -1, CompareMethod.Text)

                        End If
                    End If
                Next
                ' replace %page
                If strRename.Contains("%page") Then
                    strRename = Replace(strRename, "%page", InstrPage)
                End If
            End If

            strRename = ReplaceSpecialCharacters(strRename, True)


            '   set the new name
            'rename file name
            If MiningProps.FolderString <> "" Then
                arfFolder = GetFileName(MiningProps.FolderString, IRServices(1), "|", strRename, myDocs(CurrentDoc.SplitNumber).AllRegexData, 1)
                If arfFolder.Contains("%") Then
                    For Each ctl In PanelIndexFile.Controls
                        If TypeOf (ctl) Is TextBox Or TypeOf (ctl) Is ComboBox Then

                            If InStr(arfFolder.ToLower(), ctl.Tag.tolower) > 0 Then
                                arfFolder = Replace(arfFolder, "%" & ctl.Tag.tolower, ctl.Text, 1, -1, CompareMethod.Text)

                            End If
                        End If
                    Next
                    ' replace %page
                    If arfFolder.Contains("%page") Then
                        arfFolder = Replace(arfFolder, "%page", InstrPage)
                    End If
                End If
                For j = 1 To FieldCount - 1
                    If strXMLName(j) <> "" Then
                        arfFolder = System.Text.RegularExpressions.Regex.Replace(arfFolder, "%" & strXMLName(j), strXMLValue(j).Replace("$", "$$"), RegexOptions.IgnoreCase)
                        arfFolder = System.Text.RegularExpressions.Regex.Replace(arfFolder, "%field" & j.ToString & "(?!\d)", strXMLValue(j).Replace("$", "$$"), RegexOptions.IgnoreCase)
                    End If
                Next
                arfFolder = ReplaceSpecialCharacters(arfFolder, True)
                If arfFolder.ToLower.Contains("%split") = True Then
                    arfFolder = arfFolder.Replace("%split", CurrentDoc.SplitNumber.ToString)
                End If

                If arfFolder.ToLower.Contains("%seq") = True Then
                    arfFolder = arfFolder.Replace("%seq", CurrentDoc.SplitNumber.ToString)
                End If
                outDestPath = arfFolder & "\" & strRename & ".pdf"
            Else
                outDestPath = strRename & ".pdf"
            End If

            ' For every type except ditc, the path is rooted at DestinationFolder. If that file
            ' already exists, GetSequFileName supplies the path instead.
            If Not ModuleStartUp.IndexProps.IndexDBType.ToLower = "ditc" Then
                outDestPath = MiningProps.DestinationFolder & "\" & outDestPath
                If File.Exists(outDestPath) = True Then
                    outDestPath = GetSequFileName(outDestPath)
                End If
            End If

            Dim strvalue As String = ""
            Dim strDataType As String = ""
            'add each field to strXMLname() and strXMLValues()
            FieldData = ""
            FieldNames = ""
            Dim strHiddenFields As String = ""
            Dim strHiddenData As String = ""

            'Add any default values here
            For i As Integer = 0 To arrHiddenFieldName.Count - 1

                nFieldName = arrHiddenFieldName.Item(i)
                If arrHiddenFieldValue.Item(i).tolower = "%filepath" Then
                    nFieldValue = Replace(outDestPath, "'", "''")

                Else

                    nFieldValue = ModuleStartUp.GetIndexDefault(arrHiddenFieldValue.Item(i), strRename, strvalue, strDataType, "1")
                End If
                If strHiddenFields <> "" Then
                    strHiddenFields = strHiddenFields & ","
                End If
                strHiddenFields = strHiddenFields & nFieldName

                If strHiddenData <> "" Then
                    strHiddenData = strHiddenData & ","
                End If

                ' Numeric values stay unquoted and UniqueGUID gets a fresh GUID. A [date/time]
                ' value becomes GETDATE() for sql or Now() otherwise, and it is appended unquoted.
                If arrHiddenFieldType.Item(i) = "Numeric" Then
                    strHiddenData = strHiddenData & nFieldValue
                ElseIf arrHiddenFieldType.Item(i) = "UniqueGUID" Then
                    nFieldValue = Guid.NewGuid.ToString

                    strHiddenData = strHiddenData & "'" & nFieldValue & "'"
                Else
                    If LCase(nFieldValue) = "[date/time]" Then
                        If LCase(ModuleStartUp.IndexProps.IndexDBType) = "sql" Then
                            nFieldValue = "GETDATE()"
                        Else
                            nFieldValue = "Now()"
                        End If
                        strHiddenData = strHiddenData & nFieldValue
                    Else
                        strHiddenData = strHiddenData & "'" & nFieldValue & "'"
                    End If
                End If
                strXMLName(FieldCount) = nFieldName
                strXMLValue(FieldCount) = nFieldValue
                FieldCount = FieldCount + 1
            Next

            FieldNames = strOtherFields
            FieldData = strOtherData

            If strHiddenFields <> "" And strHiddenData <> "" Then
                FieldNames = FieldNames & "," & strHiddenFields
                FieldData = FieldData & "," & strHiddenData
            End If

            ' The count was one past the last entry. For example, two visible fields and one
            ' hidden field leave it at 4, which becomes 3 here.
            FieldCount = FieldCount - 1  'Subtract last addition in index table
            Return True
        Catch ex As Exception
            ' Any failure is reported with the method name and stored as the document's
            ' DBIndexRejected reason.
            popupWarning("PrepareIndexData" & ex.Message)
            ModDB.dbUpdateDocumentStatus(strUniqueID, "DBIndexRejected", ex.Message, 0)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Creates the folder part of ststrFileName when it is missing. A creation failure warns, marks
    ''' the document DBIndexRejected and returns False, and other failures such as an invalid path
    ''' go to the outer Catch with the same result.
    ''' </summary>
    Private Function CheckDestPath(ByVal strUniqueID As String, ByVal ststrFileName As String) As Boolean
        Try
            If Directory.Exists(Path.GetDirectoryName(ststrFileName)) = False Then
                Try
                    Directory.CreateDirectory(Path.GetDirectoryName(ststrFileName))
                Catch ex As Exception
                    popupWarning("Problem creating destination directory " & Path.GetDirectoryName(ststrFileName))
                    ModDB.dbUpdateDocumentStatus(strUniqueID, "DBIndexRejected", "Destination path " & ststrFileName & " could not be created.", 0)
                    Return False
                End Try
            End If
            Return True
        Catch ex As Exception
            popupWarning(ex.Message)
            ModDB.dbUpdateDocumentStatus(strUniqueID, "DBIndexRejected", ex.Message, 0)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Joins the tags of panel TextBoxes and ComboBoxes in control order, for example "Name|Date".
    ''' With no such controls, Strings.Left gets length -1 and throws, so the method warns and
    ''' returns "".
    ''' </summary>
    Private Function GetSearchFields() As String
        ' this gets the fields to be searched for the next PDF, DitcDB index entry
        Try

            Dim ctl As Control
            Dim strItems As String = ""
            For Each ctl In PanelIndexFile.Controls
                If TypeOf (ctl) Is TextBox Or TypeOf (ctl) Is ComboBox Then
                    strItems &= ctl.Tag & "|"
                End If
            Next
            'Strip last delimeter
            strItems = Strings.Left(strItems, strItems.Length - 1)
            Return strItems
        Catch ex As Exception
            popupWarning("GetSearchFields" & ex.Message)
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Same as GetSearchFields but limited to TextBoxes and skipping the tag "title" in any casing.
    ''' A TextBox with no tag throws here, and the method then returns "".
    ''' </summary>
    Private Function GetTextFields() As String
        ' this gets the fields to be searched for the next PDF, DitcDB index entry
        Try

            Dim ctl As Control
            Dim strItems As String = ""
            For Each ctl In PanelIndexFile.Controls
                If TypeOf (ctl) Is TextBox And ctl.Tag.tolower <> "title" Then
                    strItems &= ctl.Tag & "|"
                End If
            Next
            'Strip last delimeter
            strItems = Strings.Left(strItems, strItems.Length - 1)
            Return strItems
        Catch ex As Exception
            popupWarning("GetTextFields" & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the smallest non-zero gap between bestscore and an entry, starting from 99. For
    ''' {0.9, 0.7, 0.5} with best 0.9 the gaps are 0, 0.2 and 0.4, so the result is 0.2. An entry
    ''' above bestscore gives a negative gap that wins, and if bestscore occurs more than once the
    ''' result is 2.
    ''' </summary>
    Private Function GetProximity(ByVal data() As Double, ByVal datasize As Integer,
                                  ByVal bestscore As Double) As Double

        Try

            ' this counts the number of matches encountered
            Dim score As Integer = 0
            For i = 0 To datasize - 1
                If data(i) = bestscore Then score = score + 1
            Next i

            ' this sets the difference between the top score and all others as the proximity.
            Dim proximity As Double = 99
            Dim distance As Double
            For i = 0 To datasize - 1
                distance = bestscore - data(i)
                If distance < proximity And distance <> 0 Then proximity = distance
            Next i

            ' if there is more than one entry at best score then no proximity
            If score > 1 Then
                proximity = 2
            Else
                Return proximity
            End If
            Return proximity

        Catch ex As Exception
            ' Any exception, such as datasize exceeding the array, yields 0.
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Population standard deviation of the first datasize entries, dividing by datasize. For
    ''' {2,4,4,4,5,5,7,9} the mean is 5, the squared differences sum to 32, the variance is 4 and
    ''' the result is 2. A datasize of 0 gives 0/0, so the result is NaN.
    ''' </summary>
    Public Shared Function StandardDeviation(ByVal data() As Double, _
                                     ByVal datasize As Integer) As Double
        ' Compute the Average      
        Dim Sum As Double = 0.0
        Dim Avg As Double
        Dim iX As Integer
        For iX = 0 To datasize - 1
            Sum += data(iX)
        Next
        Avg = Sum / datasize

        'Compute the Sum of Squared Differences
        Dim SqDiff As Double = 0.0
        For iX = 0 To datasize - 1
            SqDiff += (data(iX) - Avg) * (data(iX) - Avg)
        Next

        'Compute the variance
        Dim Variance As Double = SqDiff / datasize

        'Compute the StdDev
        Return Math.Sqrt(Variance)
    End Function

End Class
