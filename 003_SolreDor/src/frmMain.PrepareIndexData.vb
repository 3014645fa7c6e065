Imports System.Data.OleDb
Imports System.IO
Imports System.Runtime.InteropServices
Imports GdPicture14
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.SharePoint.Client
Imports System.Text.RegularExpressions
Imports System.Drawing.Imaging
Imports GdPicture14.DocumentConverter
Imports nsoftware.CloudStorage
Imports ZenreRio.ModuleStartUp

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private Sub RbIndexAccess_CheckedChanged(sender As Object, e As EventArgs) Handles rbIndexAccess.CheckedChanged
        If rbIndexAccess.Checked Then
            IndexProps.IndexDBType = "Access"
            gboxTargetAccess.Visible = True
            gboxTargetSQL.Visible = False
        End If
    End Sub

    Private Function PrepareIndexData(ByVal strXMLName() As String, ByRef strXMLValue() As String, ByRef FieldCount As Integer, ByRef outDestPath As String, ByRef InstrPage As String, ByVal strUniqueID As String) As Boolean

        Try


            Dim childControl As Control
            Dim strControlText As String	' stores text of txtbox
            Dim strControlTag As String	' stores the tag property of the control
            Dim strControlValueText As String = ""	' stores the field value
            Dim strItemTag As String = "" ' Stores the tag names of the items for transfer into the appropriate fields
            Dim strColumnList As String = ""	' String for the column names
            Dim strValueList As String = ""	' String for the values
            Dim strSearchList As String = ""	' String for the search field names
            Dim strSearchValues As String = ""	' String for the search values
            Dim strReportExportList As String = ""	' String for the search field names
            Dim strReportExportValues As String = ""	' String for the search values
            Dim strIndexExportXML As String = ""
            Dim strItemValueList As String = ""
            Dim strDBFileName As String
            Dim strNewFileName As String = ""
            Dim strTempControlTag As String = ""

            ' First, analyse the filename file - the replacement string will only work if the characters within the index field 
            ' are the same as the characters within the file name
            For Each childControl In PanelIndexFile.Controls
                strTempControlTag = ""
                If TypeOf (childControl) Is TextBox Then
                    If InStr(MiningProps.FileRenameString.ToLower, childControl.Tag.tolower) > 0 Then
                        strTempControlTag = childControl.Text
                        strNewFileName = "%" & childControl.Tag
                        Exit For
                    End If
                End If
            Next

            Dim strNewOutputFolder As String = MiningProps.FolderString.ToLower
            ' now replace the folder text with the new values
            For Each childControl In PanelIndexFile.Controls
                If TypeOf (childControl) Is TextBox Or TypeOf (childControl) Is ComboBox Then
                    Dim strReplaceText As String = childControl.Text
                    strReplaceText = Replace(strReplaceText, "\", "")  ' correct problem with backslashes at the end of the text
                    strReplaceText = Trim(strReplaceText)
                    If InStr(MiningProps.FolderString.ToLower, childControl.Tag.tolower) > 0 Then
                        strNewOutputFolder = Replace(strNewOutputFolder, "%" & childControl.Tag.tolower, childControl.Text)
                    End If
                End If
            Next
            If MiningProps.BarcodeMining Then
                strNewOutputFolder = GetOutputString(MiningProps.FolderString, IRServices(1), "|", "", "1")
            End If

            Dim MyCount As Integer = 0	' Counts to see if the field is appearing again
            strSearchList = ""	' String for the search field names
            strSearchValues = ""	' String for the search values
            FieldCount = 1
            For Each childControl In PanelIndexFile.Controls
                strControlText = "" '      stores text of txtbox
                strControlTag = "" '      stores the tag property of the control
                strControlValueText = ""  '      stores the field value
                strItemTag = ""  '      stores the tag of the item value field (for a combobox only)
                If TypeOf (childControl) Is TextBox Or TypeOf (childControl) Is ComboBox Or TypeOf (childControl) Is DateTimePicker Then
                    If Not childControl.Tag Is Nothing Then
                        strControlTag = childControl.Tag.ToString
                    End If
                End If
                If TypeOf (childControl) Is DateTimePicker Then
                    If Mid(childControl.Name, 1, 9) = "txtValue_" Then
                        strControlText = Replace(childControl.Text, "'", "''")
                        If IsNothing(strControlText) Then
                            strControlText = ""
                        End If
                    End If

                ElseIf TypeOf (childControl) Is TextBox Then
                    If Mid(childControl.Name, 1, 9) = "txtValue_" Then
                        strControlText = Replace(childControl.Text, "'", "''")
                        strControlText = Trim(strControlText)
                        If IndexProps.IndexRepeatedTitles Then
                            MyCount = MyCount + 1
                        End If
                        If IsNothing(strControlText) Then
                            strControlText = ""
                        End If
                    End If
                ElseIf TypeOf (childControl) Is ComboBox Then
                    Dim ctlCombo As ComboBox
                    ctlCombo = childControl
                    If Mid(childControl.Name, 1, 10) = "combValue_" Then
                        strControlText = Replace(childControl.Text, "'", "''")
                        strControlText = Trim(strControlText)
                        strControlValueText = Replace(ctlCombo.SelectedValue, "'", "''")
                    End If
                    ' test if this is a single value combo or a multi-value combo
                    ' if a multi-value combo, set up the tag to be searched 
                    If InStr(strControlTag, ",") > 0 Then        ' then it is a comma separated combo
                        Dim intCommaPos As Array
                        intCommaPos = Split(strControlTag, ",")
                        strControlTag = intCommaPos(0)
                        ' take the first half of the tag to be searched
                        strItemTag = intCommaPos(1)
                        ' take the second half of the tag to be searched for entry into the itemtag value of the combo
                    End If

                End If
                If strControlTag <> "" And strControlText.Trim <> "" Then
                    If strSearchList <> "" Then

                        strSearchList = strSearchList & ","
                        ' only append a comma if the item in the comma has been inserted for the item above to pevent a trailing comma after the list of fields
                    End If
                    strSearchList = strSearchList & strControlTag
                    If strSearchValues <> "" Then
                        strSearchValues = strSearchValues & ","
                    End If
                    If EditableControlTypes(FieldCount).ToLower = "numeric" Then
                        If strControlText = "" Then
                            strControlText = "0"
                        End If
                        If ComboControlIsItemValueField(FieldCount) And strControlValueText <> "" Then
                            strControlText = strControlValueText
                        End If
                        strSearchValues = strSearchValues & strControlText
                    ElseIf EditableControlTypes(FieldCount).ToLower = "date" Then
                        strControlText = Trim(strControlText)
                        If strControlText.Trim <> "" Then
                            If IndexProps.IndexDateSource <> "" Then
                                strControlText = CType(DateTime.Parse(strControlText).ToString, DateTime).ToString(IndexProps.IndexDateDest)
                            End If
                            If Not IsDate(strControlText) Then
                                popupWarning("Please enter a valid date in the field: " & strControlTag)
                                Return False
                            End If
                            If IndexProps.IndexDBType.ToLower = "sql" Then
                                strControlText = "'" & strControlText & "'"
                            Else
                                strControlText = "#" & strControlText & "#"
                            End If
                            strSearchValues = strSearchValues & strControlText.Trim
                        End If
                    Else
                        strSearchValues = strSearchValues & "'" & strControlText & "'"
                    End If
                    If Trim(strItemTag) <> "" Then
                        If strSearchList <> "" Then
                            strSearchList = strSearchList & ","
                            ' only append a comma if the item in the comma has been inserted for the item above to pevent a trailing comma after the list of fields
                        End If
                        strSearchList = strSearchList & strItemTag
                        If strSearchValues <> "" Then
                            strSearchValues = strSearchValues & ","
                        End If
                        ' It is a combo, so therefore a string field
                        strSearchValues = strSearchValues & "'" & strControlValueText & "'"
                    End If

                    Dim strNewValue As String = ""
                    strNewValue = Replace(MiningProps.FileRenameString, strNewFileName.ToLower, strTempControlTag)

                    If strNewValue = "" Then ' if an empty file naming string, then populate with a unique value

                        strNewValue = "%date%time"

                    End If
                    If strNewValue.ToLower.Contains("%split") Then
                        strNewValue = strNewValue.Replace("%split", ActiveFile.SplitNumber.ToString)
                    End If
                    If strNewValue.ToLower.Contains("%seq") Then
                        strNewValue = strNewValue.Replace("%seq", ActiveFile.SplitNumber.ToString)
                    End If
                    If strNewValue.ToLower.Contains("%filename") Then

                        strNewValue = strNewValue.Replace("%filename", IO.Path.GetFileNameWithoutExtension(ActiveFile.SourcePDF))
                        strNewValue = strNewValue.Replace("%Filename", IO.Path.GetFileNameWithoutExtension(ActiveFile.SourcePDF))
                        strNewValue = strNewValue.Replace("%FileName", IO.Path.GetFileNameWithoutExtension(ActiveFile.SourcePDF))

                    End If
                    If strNewValue <> "" And strNewFileName <> "" Then
                        strControlText = Replace(strControlText, strNewFileName.ToLower, strTempControlTag)
                    End If

                    strXMLName(FieldCount) = strControlTag
                    strXMLValue(FieldCount) = strControlText
                    FieldCount = FieldCount + 1

                Else
                    If strControlTag <> "" Then
                        FieldCount = FieldCount + 1
                    End If
                End If
            Next
            'populate the select list with the name of the file to rename
            Dim strFileRename As String = MiningProps.FileRenameString
            Dim intLoopCounter As Integer = 0

            For intLoopCounter = 1 To FieldCount - 1
                If strXMLName(intLoopCounter) <> "" Then
                    If strFileRename.ToLower.Contains(strXMLName(intLoopCounter).ToLower) Then
                        strFileRename = Regex.Replace(strFileRename, "%" & strXMLName(intLoopCounter), strXMLValue(intLoopCounter).Replace("$", "$$"), RegexOptions.IgnoreCase)
                    End If
                    strFileRename = Regex.Replace(strFileRename, "%field" & intLoopCounter.ToString & "(?!\d)", strXMLValue(intLoopCounter).Replace("$", "$$"), RegexOptions.IgnoreCase)
                End If
            Next

            '% check AllRegexData variable//the index field may
            'contain a zonal regex value which may break the index process

            strFileRename = GetFileName(strFileRename, IRServices(1), "|", strFileRename, myDocs(ActiveFile.SplitNumber).AllRegexData, 1)
            If strFileRename = "" Then
                strFileRename = Guid.NewGuid.ToString
            End If
            If strFileRename.ToLower.Contains("%split") Then
                strFileRename = strFileRename.Replace("%split", ActiveFile.SplitNumber.ToString)
            End If
            If strFileRename.ToLower.Contains("%seq") Then
                strFileRename = strFileRename.Replace("%seq", ActiveFile.SplitNumber.ToString)
            End If
            If strFileRename.ToLower.Contains("%filename") Then

                strFileRename = strFileRename.Replace("%filename", IO.Path.GetFileNameWithoutExtension(ActiveFile.SourcePDF))
                strFileRename = strFileRename.Replace("%Filename", IO.Path.GetFileNameWithoutExtension(ActiveFile.SourcePDF))
                strFileRename = strFileRename.Replace("%FileName", IO.Path.GetFileNameWithoutExtension(ActiveFile.SourcePDF))

            End If

            If strFileRename.Contains("%") Then
                For Each childControl In PanelIndexFile.Controls
                    If TypeOf (childControl) Is TextBox Or TypeOf (childControl) Is ComboBox Then
                        If InStr(strFileRename.ToLower, childControl.Tag.tolower) > 0 Then
                            strFileRename = Replace(strFileRename, "%" & childControl.Tag.tolower, childControl.Text, 1, -1, CompareMethod.Text)
                        End If
                    End If
                Next
                If strFileRename.Contains("%page") Then
                    strFileRename = Replace(strFileRename, "%page", InstrPage)
                End If
            End If
            strFileRename = ReplaceSpecialCharacters(strFileRename, True)

            If MiningProps.FolderString <> "" Then
                strNewOutputFolder = GetFileName(MiningProps.FolderString, IRServices(1), "|", strFileRename, myDocs(ActiveFile.SplitNumber).AllRegexData, 1)

                If strNewOutputFolder.Contains("%") Then

                    For Each childControl In PanelIndexFile.Controls
                        If TypeOf (childControl) Is TextBox Or TypeOf (childControl) Is ComboBox Then
                            If InStr(strNewOutputFolder.ToLower, childControl.Tag.tolower) > 0 Then
                                strNewOutputFolder = Replace(strNewOutputFolder, "%" & childControl.Tag.tolower, childControl.Text, 1, -1, CompareMethod.Text)
                            End If
                        End If
                    Next
                    If strNewOutputFolder.Contains("%page") Then

                        strNewOutputFolder = Replace(strNewOutputFolder, "%page", InstrPage)

                    End If


                End If

                For intLoopCounter = 1 To FieldCount - 1

                    If strXMLName(intLoopCounter) <> "" Then
                        strNewOutputFolder = Regex.Replace(strNewOutputFolder, "%" & strXMLName(intLoopCounter), strXMLValue(intLoopCounter).Replace("$", "$$"), RegexOptions.IgnoreCase)
                        strNewOutputFolder = Regex.Replace(strNewOutputFolder, "%field" & intLoopCounter.ToString & "(?!\d)", strXMLValue(intLoopCounter).Replace("$", "$$"), RegexOptions.IgnoreCase)
                    End If

                Next
                strNewOutputFolder = ReplaceSpecialCharacters(strNewOutputFolder, True)  ' remove invalid filepath characters (escape characcters for access and double quotes for sql)
                If strNewOutputFolder.ToLower.Contains("%split") Then
                    strNewOutputFolder = strNewOutputFolder.Replace("%split", ActiveFile.SplitNumber.ToString)
                End If
                If strNewOutputFolder.ToLower.Contains("%seq") Then
                    strNewOutputFolder = strNewOutputFolder.Replace("%seq", ActiveFile.SplitNumber.ToString)
                End If
                outDestPath = strNewOutputFolder & "\" & strFileRename & ".pdf"
            Else
                outDestPath = strFileRename & ".pdf"
            End If
            outDestPath = ModuleStartUp.MiningProps.DestinationFolder & "\" & outDestPath
            If IO.File.Exists(outDestPath) Then
                outDestPath = GetSequFileName(outDestPath)
            End If

            strIndexExportXML = ""	' XML for the index export. 
            strValueList = ""	' String for the values
            strColumnList = ""	' String for the column names
            strReportExportList = ""	' String for the search field names
            strReportExportValues = ""	' String for the search values
            If Not IsNothing(IndexProps.IndexProfileName) Then

                If IndexProps.IndexProfileName.ToLower = "internal" Or arrHiddenFieldName.Count = 0 Then
                    arrHiddenFieldName.Clear()
                    arrHiddenFieldType.Clear()
                    arrHiddenFieldValue.Clear()
                    arrHiddenFieldName.Add("FilePath")
                    arrHiddenFieldType.Add("Text")
                    arrHiddenFieldValue.Add("%FilePath")
                End If
            End If
            For intLoopCounter = 0 To arrHiddenFieldName.Count - 1
                strDBFileName = arrHiddenFieldName(intLoopCounter)
                If arrHiddenFieldValue(intLoopCounter).tolower = "%filepath" Then

                    strControlText = Replace(outDestPath, "'", "''")
                Else
                    strControlText = GetIndexDefault(arrHiddenFieldValue(intLoopCounter), strFileRename, strIndexExportXML, strItemValueList, "1")

                End If
                If strReportExportList <> "" Then
                    strReportExportList = strReportExportList & ","
                End If
                strReportExportList = strReportExportList & strDBFileName
                If strReportExportValues <> "" Then
                    strReportExportValues = strReportExportValues & ","
                End If

                If arrHiddenFieldType(intLoopCounter) = "Numeric" Then
                    strReportExportValues = strReportExportValues & strControlText
                ElseIf arrHiddenFieldType(intLoopCounter) = "UniqueGUID" Then
                    strControlText = Guid.NewGuid.ToString
                    strReportExportValues = strReportExportValues & "'" & strControlText & "'"
                Else
                    If LCase(strControlText) = "[date/time]" Then
                        If LCase(IndexProps.IndexDBType) = "sql" Then
                            strControlText = "GETDATE()"
                        Else
                            strControlText = "Now()"
                        End If
                        strReportExportValues = strReportExportValues & strControlText
                    Else
                        strReportExportValues = strReportExportValues & "'" & strControlText & "'"
                    End If
                End If
                ' Set up values for XML strings to be exported if necessary
                strXMLName(FieldCount) = strDBFileName
                strXMLValue(FieldCount) = strControlText
                FieldCount = FieldCount + 1
            Next

            strColumnList = strSearchList
            strValueList = strSearchValues

            If strReportExportList <> "" And strReportExportValues <> "" Then
                strColumnList = strColumnList & "," & strReportExportList
                strValueList = strValueList & "," & strReportExportValues
            End If
            FieldCount = FieldCount - 1	' adjust fieldcount back to correct level

            Return True


        Catch pdexcept As Exception
            popupWarning(pdexcept.Message)
            ' Write an error back to the document
            dbUpdateDocumentStatus(strUniqueID, "DBIndexRejected", pdexcept.Message, 0)
            Return False
        End Try


    End Function

    Private Function CheckDestPath(ByVal strUniqueID As String, ByVal ststrFileName As String) As Boolean

        Try
            If Not Directory.Exists(Path.GetDirectoryName(ststrFileName)) Then
                Try
                    ' Try and create the directory
                    Directory.CreateDirectory(Path.GetDirectoryName(ststrFileName))
                Catch pdexcept As Exception
                    popupWarning("Problem creating destination directory " & Path.GetDirectoryName(ststrFileName))
                    ' Write an error back to the document
                    dbUpdateDocumentStatus(strUniqueID, "DBIndexRejected", "Destination path " & ststrFileName & " could not be created.", 0)
                    Return False
                End Try

            End If
            Return True
        Catch pdexcept As Exception
            popupWarning(pdexcept.Message)
            dbUpdateDocumentStatus(strUniqueID, "DBIndexRejected", pdexcept.Message, 0)
            Return False
        End Try

    End Function

    Private Function GetSearchFields() As String
        ' function to get the list of tags for the search boxes
        Try

            Dim childControl As Control
            Dim strControlTag As String	' stores the tag property of the control
            Dim strSearchList As String = ""	' String for the search field names
            Dim strSearchValues As String = ""	' String for the search values

            strControlTag = ""  '      stores the tag property of the control
            strSearchList = ""	' String for the search field names
            strSearchValues = ""
            For Each childControl In PanelIndexFile.Controls
                If TypeOf (childControl) Is TextBox Or TypeOf (childControl) Is ComboBox Then
                    strControlTag = strControlTag & childControl.Tag & "|"
                End If
            Next
            strControlTag = Microsoft.VisualBasic.Left(strControlTag, strControlTag.Length - 1)
            Return strControlTag


        Catch pdexcept As Exception
            popupWarning(pdexcept.Message)
            Return ""
        End Try

    End Function

    Private Function GetTextFields() As String
        ' function to get the list of tags for the search boxes
        Try

            Dim childControl As Control
            Dim strControlTag As String	' stores the tag property of the control
            Dim strSearchList As String = ""	' String for the search field names
            Dim strSearchValues As String = ""	' String for the search values

            strControlTag = ""  '      stores the tag property of the control
            strSearchList = ""	' String for the search field names
            strSearchValues = ""	' String for the search values
            For Each childControl In PanelIndexFile.Controls
                If TypeOf (childControl) Is TextBox And childControl.Tag.tolower <> "title" Then
                    strControlTag = strControlTag & childControl.Tag & "|"
                End If
            Next
            strControlTag = Microsoft.VisualBasic.Left(strControlTag, strControlTag.Length - 1)
            Return strControlTag

        Catch pdexcept As Exception
            popupWarning(pdexcept.Message)
            Return ""
        End Try

    End Function

    Private Function GetProximity(ByVal data() As Double, ByVal datasize As Integer, ByVal bestscore As Double) As Double
        ' function to get the proximity to the next value for SVM confidence score

        ' returns 2 for multiple match
        ' otherwise returns the smallest difference to another value


        Try

            Dim countmatches As Integer = 0
            Dim intLoopCounter As Integer
            For intLoopCounter = 0 To datasize - 1
                If data(intLoopCounter) = bestscore Then

                    countmatches = countmatches + 1

                End If
            Next
            Dim mindiff As Double = 99
            Dim currentdiff As Double
            For intLoopCounter = 0 To datasize - 1
                currentdiff = bestscore - data(intLoopCounter)
                If currentdiff < mindiff And currentdiff <> 0 Then
                    mindiff = currentdiff
                End If

            Next
            If countmatches > 1 Then
                mindiff = 2
            Else
                Return mindiff
                ' no multiple matches found, returning the minimum difference detected
            End If
            Return mindiff
        Catch pdexcept As Exception
            Return 0
        End Try
    End Function

    Shared Function StandardDeviation(ByVal data() As Double, ByVal datasize As Integer) As Double
        Dim mean As Double = 0.0
        Dim sumSquares As Double = 0.0
        Dim intLoopCounter As Integer
        For intLoopCounter = 0 To datasize - 1
            mean += data(intLoopCounter)
        Next
        mean /= datasize
        For intLoopCounter = 0 To datasize - 1
            sumSquares += (data(intLoopCounter) - mean) * (data(intLoopCounter) - mean)
        Next
        Return Math.Sqrt(sumSquares / datasize)
    End Function

    Private Sub CombIndexProfile_SelectedIndexChanged(sender As Object, e As EventArgs) Handles combIndexProfile.SelectedIndexChanged


        IndexProps.IndexProfileName = combIndexProfile.Text
        tsLabelIndexProfile.Text = "    Search-Index Profile: " & IndexProps.IndexProfileName
        If LoadIndexProfileConnection(combIndexProfile.Text, IndexProps) Then
            SetIndexProfileInterface(IndexProps)

        Else
            popupNotification("Database not properly configured")
        End If

    End Sub
    Private Sub SetIndexProfileInterface(myProps As IndexingDef)


        If myProps.IndexDBType.ToLower = "access" Then
            rbIndexAccess.Checked = True
            txtIndexAccessDB.Text = myProps.IndexDBName
            txtIndexSourceFolder.Text = myProps.SourcePath
            txtIndexFileNaming.Text = myProps.fileRenameString
            txtIndexDestFolder.Text = myProps.DestPath
        ElseIf myProps.IndexDBType.ToLower.StartsWith("sql") Then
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
        ElseIf myProps.IndexDBType.ToLower = "sharepoint" Then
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
        chkIndexSavetoXML.Checked = myProps.SaveTOXML
        chkIndexSavetoDB.Checked = myProps.SavetoDB
        chkIndexSaveCSV.Checked = myProps.SaveToCSV
        chkAutoIndex.Checked = myProps.AutoIndex
    End Sub


End Class
