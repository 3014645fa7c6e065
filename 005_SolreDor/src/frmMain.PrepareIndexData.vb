' Gathers the index values entered in the dynamic field controls of PanelIndexFile and turns them
' into SQL-ready column and value lists. It also fills the parallel name and value arrays and
' builds the destination PDF path from the rename and folder templates in MiningProps.
' PrepareIndexData fills strXMLName and strXMLValue from index 1, first with visible fields and
' then with hidden fields, and hands back the last filled index through FieldCount. The radio
' buttons and the profile combo set IndexProps.IndexDBType and IndexProfileName, which
' PrepareIndexData reads to choose date delimiters and default hidden fields. CheckDestPath
' creates the folder of a target path when it is missing, and two numeric helpers score a value
' set by its gap to the best score and by its standard deviation.
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports DevComponents.Editors
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Data.OleDb
Imports IRAuthenticator
Imports System.Text.RegularExpressions
Imports System.Math
Imports QlmLicenseLib
Imports Newtonsoft.Json
Imports RestSharp
Imports SolreDor.EldaDorLib.EldaDorAPI

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Selecting SQL shows the SQL target box in place of the Access box and reveals the table name
    ''' input; IndexDBType "SQL" later makes PrepareIndexData quote dates with apostrophes and use
    ''' GETDATE().
    ''' </summary>
    Private Sub rbIndexSQL_CheckedChanged(sender As Object, e As EventArgs) Handles rbIndexSQL.CheckedChanged
        If rbIndexSQL.Checked Then
            ModuleStartUp.IndexProps.IndexDBType = "SQL"
            gboxTargetAccess.Visible = False
            gboxTargetSQL.Visible = True
            gboxTargetSQL.Text = "SQL Server"
            lblTargetSQLDBName.Text = "Database"
            lblTableName.Visible = True
            txtTargetTableName.Visible = True
            ' Aligning the tops puts the SQL box exactly where the now hidden Access box was.
            gboxTargetSQL.Top = gboxTargetAccess.Top
        End If
    End Sub

    ''' <summary>
    ''' With any type other than "sql", PrepareIndexData wraps dates in # and turns date/time
    ''' defaults into Now().
    ''' </summary>
    Private Sub RbIndexAccess_CheckedChanged(sender As Object, e As EventArgs) Handles rbIndexAccess.CheckedChanged
        If rbIndexAccess.Checked Then
            ModuleStartUp.IndexProps.IndexDBType = "Access"
            gboxTargetAccess.Visible = True
            gboxTargetSQL.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Arrays are 1-based: FieldCount starts at 1 as the next free slot and, on success, is set
    ''' back to the last filled index. Returns False after a warning when a numeric or date field
    ''' fails validation, or after any exception, which also marks the document DBIndexRejected.
    ''' outDestPath receives the full target PDF path, and InstrPage fills %page tokens.
    ''' </summary>
    Private Function PrepareIndexData(ByVal strXMLName As String(), ByRef strXMLValue As String(), ByRef FieldCount As Integer, ByRef outDestPath As String, ByRef InstrPage As String, ByVal strUniqueID As String) As Boolean
        Try
            Dim ctrl As Control
            Dim FieldVal As String
            Dim FieldName As String
            Dim srcFieldValue As String = ""
            Dim srcFieldName As String = ""
            Dim AllFieldNames As String = ""
            Dim AllFieldValues As String = ""
            Dim FieldNames As String = ""
            Dim FieldValues As String = ""
            Dim HiddenFieldNames As String = ""
            Dim FieldSQLValues As String = ""
            Dim srcFieldIDName As String = ""
            Dim srcFieldIDValue As String = ""

            Dim tmpFldName As String
            Dim tmpFldValue As String

            Dim RenameText As String = ""
            Dim FileRenameValue As String = ""
            ' Finds the first text box whose tag appears in the rename template and keeps its text
            ' and "%tag" for substitution into field values later. If none matches, both stay
            ' empty and that substitution is skipped.
            For Each ctrl In PanelIndexFile.Controls
                FileRenameValue = ""
                If TypeOf ctrl Is TextBox AndAlso InStr(MiningProps.FileRenameString.ToLower, ctrl.Tag.tolower) > 0 Then
                    FileRenameValue = ctrl.Text
                    RenameText = "%" & ctrl.Tag
                    Exit For
                End If
            Next


            Dim OutDestFolder As String = ""
            OutDestFolder = MiningProps.FolderString.ToLower
            ' Replaces "%tag" tokens in the lowercased folder template with each text or combo
            ' box's text; when FolderString is set, the folder is rebuilt from the template again
            ' further down.
            For Each ctrl In PanelIndexFile.Controls
                If TypeOf ctrl Is TextBox Or TypeOf ctrl Is ComboBox Then
                    FieldVal = Trim(Replace(ctrl.Text, "\", ""))
                    If InStr(MiningProps.FolderString.ToLower, ctrl.Tag.tolower) > 0 Then
                        OutDestFolder = Replace(OutDestFolder, "%" & ctrl.Tag.tolower, ctrl.Text)
                    End If
                End If
            Next
            ' Barcode mining takes the folder from the barcode output string instead.
            If MiningProps.BarcodeMining Then
                OutDestFolder = IRServices.GetOutputString(MiningProps.FolderString, IRServices(1), "|", "", "1")
            End If

            Dim I As Integer = 0

            FieldNames = ""
            FieldValues = ""
            ' EditableControlTypes and ComboControlIsItemValueField are read at this same index,
            ' so the counter must follow the order of named controls.
            FieldCount = 1

            Dim OutDestFile As String
            For Each ctrl In PanelIndexFile.Controls

                FieldVal = ""
                FieldName = ""
                srcFieldValue = ""
                srcFieldName = ""

                If TypeOf ctrl Is TextBox Or TypeOf ctrl Is ComboBox Or TypeOf ctrl Is DateTimePicker Then
                    If ctrl.Tag IsNot Nothing Then FieldName = ctrl.Tag.ToString 'tag contains the name of the field
                End If
                If TypeOf ctrl Is DateTimePicker Then
                    ' Only controls whose names carry the value prefix supply values; other tagged
                    ' controls keep an empty value and are only counted below.
                    If Mid(ctrl.Name, 1, 9) = "txtValue_" Then
                        ' Doubling apostrophes keeps the text valid inside a quoted SQL literal,
                        ' so O'Neil becomes O''Neil.
                        FieldVal = Replace(ctrl.Text, "'", "''")
                        If IsNothing(FieldVal) Then FieldVal = "" 'for Oracle BLOB
                    End If
                ElseIf TypeOf ctrl Is TextBox Then
                    If Mid(ctrl.Name, 1, 9) = "txtValue_" Then
                        FieldVal = Replace(ctrl.Text, "'", "''")
                        FieldVal = Trim(FieldVal)
                        If IndexProps.IndexRepeatedTitles Then
                            I += 1
                        End If
                        If IsNothing(FieldVal) Then FieldVal = "" 'for Oracle BLOB
                    End If
                ElseIf TypeOf ctrl Is ComboBox Then
                    Dim ccbo As ComboBox = CType(ctrl, ComboBox)
                    If Mid(ctrl.Name, 1, 10) = "combValue_" Then
                        FieldVal = Replace(ctrl.Text, "'", "''")
                        FieldVal = Trim(FieldVal)
                        ' SelectedValue holds the item's underlying value, which replaces the
                        ' display text for numeric fields flagged as item-value combos.
                        srcFieldValue = Replace(CStr(ccbo.SelectedValue), "'", "''")
                    End If
                    'also look for source SSP
                    If InStr(FieldName, ",") > 0 Then
                        Dim temp As Array
                        temp = Split(FieldName, ",")
                        FieldName = temp(0)
                        srcFieldName = temp(1)
                    End If

                End If


                ' A field enters the lists only when it has both a name and a non-blank value.
                If FieldName <> "" And FieldVal.Trim <> "" Then

                    If FieldNames <> "" Then FieldNames = FieldNames & ","
                    FieldNames = FieldNames & FieldName


                    If FieldValues <> "" Then FieldValues = FieldValues & ","
                    ' Numeric values go in unquoted and must pass IsNumeric, so "12.5" is accepted
                    ' while "12a" ends the whole method with False.
                    If EditableControlTypes(FieldCount).ToLower = "numeric" Then
                        If FieldVal = "" Then FieldVal = "0"
                        If ComboControlIsItemValueField(FieldCount) And srcFieldValue <> "" Then FieldVal = srcFieldValue 'use combo list value
                        If Not IsNumeric(FieldVal) Then
                            popupWarning("Please enter a valid number in the field: " & FieldName)
                            Return False
                        End If
                        FieldValues = FieldValues & FieldVal


                    ElseIf EditableControlTypes(FieldCount).ToLower = "date" Then
                        FieldVal = Trim(FieldVal)
                        If FieldVal.Trim <> "" Then
                            ' When a source date format is configured, the value is parsed with
                            ' the current culture and reformatted to IndexDateDest before
                            ' validation; an unparseable value raises an exception that ends in
                            ' the catch block.
                            If IndexProps.IndexDateSource <> "" Then
                                Dim dateparse As Date
                                dateparse = CDate(Date.Parse(FieldVal).ToString)
                                FieldVal = dateparse.ToString(IndexProps.IndexDateDest)
                            End If
                            If Not IsDate(FieldVal) Then
                                popupWarning("Please enter a valid date in the field: " & FieldName)
                                Return False
                            Else
                                ' SQL Server receives dates as quoted strings and Access receives
                                ' them as #...# literals.
                                If IndexProps.IndexDBType.ToLower = "sql" Then
                                    FieldVal = "'" & FieldVal & "'"
                                Else
                                    FieldVal = "#" & FieldVal & "#"
                                End If
                                FieldValues = FieldValues & FieldVal.Trim
                            End If
                        End If
                    Else
                        FieldValues = FieldValues & "'" & FieldVal & "'"
                    End If

                    ' The source column from a paired tag is appended right after its field,
                    ' always as a quoted string.
                    If Trim(srcFieldName) <> "" Then
                        If FieldNames <> "" Then FieldNames = FieldNames & ","
                        FieldNames = FieldNames & srcFieldName
                        If FieldValues <> "" Then FieldValues = FieldValues & ","
                        FieldValues = FieldValues & "'" & srcFieldValue & "'"
                    End If

                    Dim maskedIndexfolder As String = ""

                    maskedIndexfolder = Replace(MiningProps.FileRenameString, RenameText.ToLower, FileRenameValue)
                    ' With no rename template the mask falls back to "%date%time", so it is never
                    ' empty and the later check depends only on RenameText.
                    If maskedIndexfolder = "" Then maskedIndexfolder = "%date%time"

                    If maskedIndexfolder.ToLower.Contains("%split") Then maskedIndexfolder = maskedIndexfolder.Replace("%split", ActiveFile.SplitNumber.ToString)
                    If maskedIndexfolder.ToLower.Contains("%seq") Then maskedIndexfolder = maskedIndexfolder.Replace("%seq", ActiveFile.SplitNumber.ToString)
                    If maskedIndexfolder.ToLower.Contains("%filename") Then
                        maskedIndexfolder = maskedIndexfolder.Replace("%filename", System.IO.Path.GetFileNameWithoutExtension(ActiveFile.SourcePDF))
                        maskedIndexfolder = maskedIndexfolder.Replace("%Filename", System.IO.Path.GetFileNameWithoutExtension(ActiveFile.SourcePDF))
                        maskedIndexfolder = maskedIndexfolder.Replace("%FileName", System.IO.Path.GetFileNameWithoutExtension(ActiveFile.SourcePDF))
                    End If
                    ' Swaps the lowercase "%tag" of the rename box for that box's text wherever it
                    ' occurs in this value.
                    If maskedIndexfolder <> "" And RenameText <> "" Then FieldVal = Replace(FieldVal, RenameText.ToLower, FileRenameValue)

                    ' The stored value is the same SQL-ready text: apostrophes are doubled and
                    ' dates are wrapped in quotes or #, and numeric item-value combos store the
                    ' selected value.
                    strXMLName(FieldCount) = FieldName
                    strXMLValue(FieldCount) = FieldVal
                    FieldCount = FieldCount + 1
                Else
                    ' An empty field still advances the counter, which keeps later fields aligned
                    ' with their type entries; the skipped slot's name is not written.
                    If FieldName <> "" Then FieldCount = FieldCount + 1
                End If

            Next


            ' Each field fills the "%Name" and "%fieldN" tokens of the rename template, ignoring
            ' case. The lookahead stops %field1 from matching inside %field12. "$" is doubled
            ' because it is special in regex replacement text, so a value A$1 stays A$1.
            OutDestFile = MiningProps.FileRenameString
            For j As Integer = 1 To FieldCount - 1
                If strXMLName(j) <> "" Then
                    If OutDestFile.ToLower.Contains(strXMLName(j).ToLower) Then
                        OutDestFile = Regex.Replace(OutDestFile, "%" & strXMLName(j), strXMLValue(j).Replace("$", "$$"), RegexOptions.IgnoreCase)
                    End If
                    OutDestFile = Regex.Replace(OutDestFile, "%field" & j.ToString & "(?!\d)", strXMLValue(j).Replace("$", "$$"), RegexOptions.IgnoreCase)
                End If
            Next
            ' GetFileName resolves the remaining template parts against the current split's regex
            ' data, and an empty result falls back to a random GUID name.
            OutDestFile = GetFileName(OutDestFile, IRServices(1), "|", OutDestFile, myDocs(ActiveFile.SplitNumber).AllRegexData, 1)
            If OutDestFile = "" Then OutDestFile = Guid.NewGuid.ToString
            ' %split and %seq both become the split number. The %filename test ignores case, but
            ' only the three listed spellings are replaced.
            If OutDestFile.ToLower.Contains("%split") Then OutDestFile = OutDestFile.Replace("%split", ActiveFile.SplitNumber.ToString)
            If OutDestFile.ToLower.Contains("%seq") Then OutDestFile = OutDestFile.Replace("%seq", ActiveFile.SplitNumber.ToString)
            If OutDestFile.ToLower.Contains("%filename") Then
                OutDestFile = OutDestFile.Replace("%filename", System.IO.Path.GetFileNameWithoutExtension(ActiveFile.SourcePDF))
                OutDestFile = OutDestFile.Replace("%Filename", System.IO.Path.GetFileNameWithoutExtension(ActiveFile.SourcePDF))
                OutDestFile = OutDestFile.Replace("%FileName", System.IO.Path.GetFileNameWithoutExtension(ActiveFile.SourcePDF))
            End If

            'Append destination page if Tag combo is present
            If OutDestFile.Contains("%") Then
                For Each ctrl In PanelIndexFile.Controls
                    If TypeOf ctrl Is TextBox Or TypeOf ctrl Is ComboBox Then
                        If InStr(OutDestFile.ToLower, ctrl.Tag.tolower) > 0 Then
                            OutDestFile = Replace(OutDestFile, "%" & ctrl.Tag.tolower, ctrl.Text, 1, -1, CompareMethod.Text)
                        End If
                    End If
                Next
                If OutDestFile.Contains("%page") Then
                    OutDestFile = Replace(OutDestFile, "%page", InstrPage)
                End If
            End If


            OutDestFile = ReplaceSpecialCharacters(OutDestFile, True)

            ' With a folder template, the folder is rebuilt by the same token steps, with the
            ' finished file name passed to GetFileName; without one, the PDF sits directly under
            ' DestinationFolder.
            If MiningProps.FolderString <> "" Then


                OutDestFolder = GetFileName(MiningProps.FolderString, IRServices(1), "|", OutDestFile, myDocs(ActiveFile.SplitNumber).AllRegexData, 1)
                If OutDestFolder.Contains("%") Then
                    For Each ctrl In PanelIndexFile.Controls
                        If TypeOf ctrl Is TextBox Or TypeOf ctrl Is ComboBox Then
                            If InStr(OutDestFolder.ToLower, ctrl.Tag.tolower) > 0 Then
                                OutDestFolder = Replace(OutDestFolder, "%" & ctrl.Tag.tolower, ctrl.Text, 1, -1, CompareMethod.Text)
                            End If
                        End If
                    Next
                    If OutDestFolder.Contains("%page") Then
                        OutDestFolder = Replace(OutDestFolder, "%page", InstrPage)
                    End If
                End If

                For j As Integer = 1 To FieldCount - 1
                    If strXMLName(j) <> "" Then
                        OutDestFolder = Regex.Replace(OutDestFolder, "%" & strXMLName(j), strXMLValue(j).Replace("$", "$$"), RegexOptions.IgnoreCase)
                        OutDestFolder = Regex.Replace(OutDestFolder, "%field" & j.ToString & "(?!\d)", strXMLValue(j).Replace("$", "$$"), RegexOptions.IgnoreCase)
                    End If
                Next
                OutDestFolder = ReplaceSpecialCharacters(OutDestFolder, True)
                If OutDestFolder.ToLower.Contains("%split") Then OutDestFolder = OutDestFolder.Replace("%split", ActiveFile.SplitNumber.ToString)
                If OutDestFolder.ToLower.Contains("%seq") Then OutDestFolder = OutDestFolder.Replace("%seq", ActiveFile.SplitNumber.ToString)
                outDestPath = OutDestFolder & "\" & OutDestFile & ".pdf"
            Else
                outDestPath = OutDestFile & ".pdf"
            End If
            outDestPath = MiningProps.DestinationFolder & "\" & outDestPath

            ' When the path already exists, GetSequFileName supplies the path that is used
            ' instead.
            If File.Exists(outDestPath) Then
                outDestPath = GetSequFileName(outDestPath)
            End If

            srcFieldIDName = ""
            AllFieldValues = ""
            AllFieldNames = ""
            HiddenFieldNames = ""
            FieldSQLValues = ""

            'Add the default input fields 
            If Not IsNothing(IndexProps.IndexProfileName) AndAlso (IndexProps.IndexProfileName.ToLower = "internal" Or arrHiddenFieldName.Count = 0) Then
                arrHiddenFieldName.Clear()
                arrHiddenFieldType.Clear()
                arrHiddenFieldValue.Clear()
                'Add our default fields
                arrHiddenFieldName.Add("FilePath")
                arrHiddenFieldType.Add("Text")
                arrHiddenFieldValue.Add("%FilePath")
            End If

            'Look for additional fields 
            For k As Integer = 0 To arrHiddenFieldName.Count - 1
                tmpFldName = arrHiddenFieldName(k)
                If arrHiddenFieldValue(k).tolower = "%filepath" Then
                    tmpFldValue = Replace(outDestPath, "'", "''")
                Else
                    tmpFldValue = GetIndexDefault(arrHiddenFieldValue(k), OutDestFile, srcFieldIDName, srcFieldIDValue, "1")
                End If

                If HiddenFieldNames <> "" Then HiddenFieldNames = HiddenFieldNames & ","
                HiddenFieldNames = HiddenFieldNames & tmpFldName

                If FieldSQLValues <> "" Then FieldSQLValues = FieldSQLValues & ","
                ' Numeric values go in unquoted and UniqueGUID gets a fresh GUID on each call. A
                ' [date/time] default becomes the database's unquoted current-time function, and
                ' every other value is quoted.
                If arrHiddenFieldType(k) = "Numeric" Then
                    FieldSQLValues = FieldSQLValues & tmpFldValue
                ElseIf arrHiddenFieldType(k) = "UniqueGUID" Then
                    tmpFldValue = Guid.NewGuid.ToString
                    FieldSQLValues = FieldSQLValues & "'" & tmpFldValue & "'"
                ElseIf LCase(tmpFldValue) = "[date/time]" Then
                    If LCase(IndexProps.IndexDBType) = "sql" Then
                        tmpFldValue = "GETDATE()"
                    Else
                        tmpFldValue = "Now()"
                    End If
                    FieldSQLValues = FieldSQLValues & tmpFldValue
                Else
                    FieldSQLValues = FieldSQLValues & "'" & tmpFldValue & "'"
                End If

                strXMLName(FieldCount) = tmpFldName
                strXMLValue(FieldCount) = tmpFldValue
                FieldCount = FieldCount + 1

            Next

            AllFieldNames = FieldNames
            AllFieldValues = FieldValues

            ' Hidden columns are joined only when both their name list and their value list are
            ' non-empty.
            If HiddenFieldNames <> "" And FieldSQLValues <> "" Then
                AllFieldNames = AllFieldNames & "," & HiddenFieldNames
                AllFieldValues = AllFieldValues & "," & FieldSQLValues
            End If

            ' FieldCount was the next free slot, so stepping back makes it the last used index;
            ' three named visible controls plus one hidden field end at 4.
            FieldCount = FieldCount - 1

            Return True

        Catch ex As Exception
            ' Any failure, including an unparseable date, warns the user and records the rejection
            ' with the exception text against strUniqueID.
            popupWarning(ex.Message)
            dbUpdateDocumentStatus(strUniqueID, "DBIndexRejected", ex.Message, 0)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Makes sure the folder of the given file path exists and creates it when needed. A creation
    ''' failure or any other error marks the document DBIndexRejected and returns False.
    ''' </summary>
    Private Function CheckDestPath(ByVal strUniqueID As String, ByVal ststrFileName As String) As Boolean
        Try
            'Check for destination directory
            If Not Directory.Exists(Path.GetDirectoryName(ststrFileName)) Then
                Try
                    Directory.CreateDirectory(Path.GetDirectoryName(ststrFileName))
                Catch ex As Exception
                    popupWarning("Problem creating destination directory " & Path.GetDirectoryName(ststrFileName))
                    dbUpdateDocumentStatus(strUniqueID, "DBIndexRejected", "Destination path " & ststrFileName & " could not be created.", 0)
                    Return False
                End Try
            End If
            Return True
        Catch ex As Exception
            popupWarning(ex.Message)
            dbUpdateDocumentStatus(strUniqueID, "DBIndexRejected", ex.Message, 0)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Returns the tags of all text and combo boxes joined by "|", such as Name|Date. With no such
    ''' controls, Left receives a length of -1 and throws, so the catch warns and returns an empty
    ''' string.
    ''' </summary>
    Private Function GetSearchFields() As String
        Dim ctrl As Control
        Dim searchFields As String

        Try
            searchFields = ""
            For Each ctrl In PanelIndexFile.Controls

                If TypeOf ctrl Is TextBox Or TypeOf ctrl Is ComboBox Then
                    searchFields = searchFields & (ctrl.Tag & "|")
                End If
            Next
            searchFields = Strings.Left(searchFields, searchFields.Length - 1)
            Return searchFields
        Catch ex As Exception
            popupWarning(ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Works like GetSearchFields but covers text boxes only and leaves out the one tagged "title"
    ''' in any case.
    ''' </summary>
    Private Function GetTextFields() As String
        Dim ctrl As Control
        Dim searchFields As String

        Try
            searchFields = ""
            For Each ctrl In PanelIndexFile.Controls

                If TypeOf ctrl Is TextBox And ctrl.Tag.tolower <> "title" Then
                    searchFields = searchFields & (ctrl.Tag & "|")
                End If
            Next
            searchFields = Strings.Left(searchFields, searchFields.Length - 1)
            Return searchFields
        Catch ex As Exception
            popupWarning(ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Measures how clearly bestscore stands out among the first datasize entries by returning the
    ''' smallest nonzero value of bestscore minus an entry, starting from 99. If no entry differs,
    ''' the result stays 99. When bestscore is the largest, as in {0.9, 0.7, 0.85} with best 0.9,
    ''' the differences 0, 0.2 and 0.05 give 0.05. Two or more entries equal to bestscore give 2,
    ''' and an exception gives 0.
    ''' </summary>
    Private Function GetProximity(ByVal data As Double(), ByVal datasize As Integer, ByVal bestscore As Double) As Double
        Try

            Dim i As Integer
            Dim ctr As Integer = 0
            Dim proximity As Double
            Dim current As Double
            For i = 0 To datasize - 1
                If data(i) = bestscore Then ctr += 1
            Next

            'Lets get the lowest greater value
            proximity = 99
            For i = 0 To datasize - 1
                current = bestscore - data(i)
                If current < proximity And current <> 0 Then
                    proximity = current
                End If
            Next
            If ctr > 1 Then 'there are multiples
                proximity = 2
            Else
                Return proximity
            End If

            Return proximity

        Catch ex As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Computes the population standard deviation of the first datasize values, dividing by
    ''' datasize rather than datasize-1. For {2, 4} the mean is 3, the squared deviations sum to
    ''' 1+1, 2/2 = 1, and the result is 1. A datasize of 0 yields NaN from the double division.
    ''' </summary>
    Public Shared Function StandardDeviation(data As Double(), datasize As Integer) As Double
        Dim mean As Double = 0.0
        Dim sum_deviation As Double = 0.0

        ' Calculate the mean.
        For i = 0 To datasize - 1
            mean += data(i)
        Next i
        mean /= datasize

        ' Calculate the deviations.
        For i = 0 To datasize - 1
            sum_deviation += (data(i) - mean) * (data(i) - mean)
        Next i

        Return Math.Sqrt(sum_deviation / datasize)
    End Function


    ''' <summary>
    ''' Stores the chosen profile name, shows it in the status strip, then loads that profile's
    ''' connection into IndexProps; the interface is updated only when loading succeeds.
    ''' </summary>
    Private Sub CombIndexProfile_SelectedIndexChanged(sender As Object, e As EventArgs) Handles combIndexProfile.SelectedIndexChanged
        ModuleStartUp.IndexProps.IndexProfileName = combIndexProfile.Text
        tsLabelIndexProfile.Text = "    Search-Index Profile: " & ModuleStartUp.IndexProps.IndexProfileName
        If ModDB.LoadIndexProfileConnection(combIndexProfile.Text, ModuleStartUp.IndexProps) = True Then
            SetIndexProfileInterface(ModuleStartUp.IndexProps)
        Else
            popupNotification("Database not properly configured")
        End If
    End Sub

End Class
