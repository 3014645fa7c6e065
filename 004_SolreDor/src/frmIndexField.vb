''' <summary>
''' Dialog for adding or editing one index field definition: a row in dbindex or IndexProfiles
''' naming a field, its data type, default value and input-box settings. Load picks a connection
''' string from IndexProps and fills the combo boxes. In edit mode, LoadUI reads the existing row
''' into the controls and keeps its ID in SelFieldId, which later keys the UPDATE. cmdOK_Click
''' validates the input, may add a matching column to the Documents table, builds the pipe-delimited
''' tempFieldNameReturn for the caller, then inserts or updates through SqlClient or OleDb depending
''' on IndexDBType. Shared state (tempFieldMode, tempIndexName, tempFieldName, tempFieldMaxOrder)
''' decides which path runs, and the regex and default-value buttons only append text.
''' </summary>
Public Class frmIndexField
    Private Const FeatIndexing As Integer = 32
    ''' <summary>
    ''' Connection string used by LoadUI, IsFieldExists and the save in cmdOK_Click. Load sets it,
    ''' and LoadUI overwrites it for non-internal SQL and dratetro profiles, so later queries run
    ''' against that server.
    ''' </summary>
    Dim ConnString As String
    Dim DBName As String
    ''' <summary>
    ''' ID of the row read by LoadUI. It is assigned only in edit mode and is the last parameter of
    ''' the UPDATE's WHERE ID clause.
    ''' </summary>
    Dim SelFieldId As Integer

    Private Sub frmIndexField_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Defaults to the Access settings file. Only the internal-profile branch below replaces it
        ' here.
        DBName = SettingDatabaseFile
        ConnString = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & DBName & "; User Id=; Password="

        ' Type and profile names are lower-cased first, so "SQL", "Sql" and "sql" all select the
        ' same branch.
        If IndexProps.IndexUsingInternalProfiles = True Or IndexProps.IndexProfileName.ToLower = "internal" Then
            If IndexProps.IndexDBType.ToLower = "sql" Then
                ConnString = "Server=" & IndexProps.indexSQLServer & ";Database=" & IndexProps.indexSQLDBName & ";User ID=" & IndexProps.indexSQLLoginName & ";Password=" & IndexProps.indexSQLPassword & ";"
            ElseIf IndexProps.IndexDBType.ToLower = "dratetro" Then
                ConnString = "Data Source=" & IndexProps.indexSQLServer & "; Initial Catalog=DRATETROServiceOrders; User id=" & IndexProps.indexSQLLoginName & "; Password=" & IndexProps.indexSQLPassword & ";"
            ElseIf IndexProps.IndexDBType.ToLower = "access" Then
                DBName = IndexProps.IndexDBName
                ConnString = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & DBName & "; User Id=; Password="
            End If
        End If

        ' The item order is relied on elsewhere by index: Text=0, Numeric=1, Date=2, DatePicker=3,
        ' Unique GUID=4, Note=5. LoadUI sets SelectedIndex by these positions.
        combType.Items.Add("Text")
        combType.Items.Add("Numeric")
        combType.Items.Add("Date")
        combType.Items.Add("DatePicker")
        combType.Items.Add("Unique GUID")
        combType.Items.Add("Note")

        ' Index 0 means Yes and 1 means No, here and in the two Yes/No combos below. cmdOK_Click
        ' turns index 0 into True.
        combShowUI.Items.Add("Yes")
        combShowUI.Items.Add("No")

        ' Index 1 is the drop-down. cmdOK_Click saves the text without spaces ("DropDownBox"),
        ' which is the exact string LoadUI compares against when reading it back.
        combControlType.Items.Add("Text Box")
        combControlType.Items.Add("Drop Down Box")

        combAllowModify.Items.Add("Yes")
        combAllowModify.Items.Add("No")

        combAllowEmpty.Items.Add("Yes")
        combAllowEmpty.Items.Add("No")
        ' Setting SelectedIndex fires the SelectedIndexChanged handlers. With these defaults
        ' ClientSideBar is shown and the drop-down group stays hidden.
        If tempFieldMode = "NEW" Then
            Me.Text = "Add a New Field"
            combType.SelectedIndex = 0

            combShowUI.SelectedIndex = 0
            combControlType.SelectedIndex = 0
            combAllowModify.SelectedIndex = 0
            combAllowEmpty.SelectedIndex = 0
        Else
            Me.Text = "Edit Field:   " & tempFieldName
            ' LoadUI runs only when editing. In NEW mode the combos keep the defaults set above.
            LoadUI()
            LoadFieldListforIndexing(indexConnString, cmbFieldNameScripts, 8)
        End If
    End Sub

    Private Sub LoadUI()

        ' Any failure, such as a missing column or an unreachable server, ends in the message box
        ' below. Controls already filled keep their values.
        Try
            Dim sqlstring As String
            Dim DSCollections As New DataSet
            ' With internal profiles the row comes from dbindex using the ConnString from Load.
            ' Otherwise SQL-like and dratetro types read IndexProfiles and replace ConnString, and
            ' Access reads dbindex through Jet.
            If IndexProps.IndexUsingInternalProfiles Then 'index from local settings
                If IndexProps.IndexDBType.ToLower = "sql" Then
                    ' The @p0/@p1 names match the names AddParameters generates, so SqlClient
                    ' binds the index name and the field name by name.
                    sqlstring = "Select * from dbindex where IndexName=@p0 and FieldName=@p1"
                    Dim da2 As New SqlClient.SqlDataAdapter(sqlstring, ConnString)
                    AddParameters(da2.SelectCommand, {tempIndexName, tempFieldName})
                    da2.Fill(DSCollections)
                ElseIf IndexProps.IndexDBType.ToLower = "access" Then
                    ' OleDb ignores parameter names and binds each ? by position, so the value
                    ' order passed to AddParameters must follow the markers.
                    sqlstring = "Select * from dbindex where IndexName=? and FieldName=?"
                    Dim da As New OleDb.OleDbDataAdapter(sqlstring, ConnString)
                    AddParameters(da.SelectCommand, {tempIndexName, tempFieldName})
                    da.Fill(DSCollections)
                End If
            ElseIf IndexProps.IndexDBType.ToLower.StartsWith("sql") Then
                ConnString = "Server=" & IndexProps.indexSQLServer & ";Database=" & IndexProps.indexSQLDBName & ";User ID=" & IndexProps.indexSQLLoginName & ";Password=" & IndexProps.indexSQLPassword & ";"
                sqlstring = "Select * from IndexProfiles where IndexName=@p0 and FieldName=@p1"
                Dim da2 As New SqlClient.SqlDataAdapter(sqlstring, ConnString)
                AddParameters(da2.SelectCommand, {tempIndexName, tempFieldName})
                da2.Fill(DSCollections)
            ElseIf IndexProps.IndexDBType.ToLower = "dratetro" Then
                ConnString = "Data Source=" & IndexProps.indexSQLServer & "; Initial Catalog=DRATETROServiceOrders; User id=" & IndexProps.indexSQLLoginName & "; Password=" & IndexProps.indexSQLPassword & ";"
                sqlstring = "Select * from IndexProfiles where IndexName=@p0 and FieldName=@p1"
                Dim da2 As New SqlClient.SqlDataAdapter(sqlstring, ConnString)
                AddParameters(da2.SelectCommand, {tempIndexName, tempFieldName})
                da2.Fill(DSCollections)
            ElseIf IndexProps.IndexDBType.ToLower = "access" Then
                sqlstring = "Select * from dbindex where IndexName=? and FieldName=?"
                Dim da As New OleDb.OleDbDataAdapter(sqlstring, ConnString)
                AddParameters(da.SelectCommand, {tempIndexName, tempFieldName})
                da.Fill(DSCollections)
            End If


            Dim mytablecols As Integer = DSCollections.Tables(0).Columns.Count
            Dim rc As DataRow
            Dim i As Integer = 0
            ' Every matching row is copied in turn, so the last row wins. With no rows, SelFieldId
            ' stays 0 and the controls stay empty.
            For i = 0 To DSCollections.Tables(0).Rows.Count - 1
                rc = DSCollections.Tables(0).Rows(i)
                Me.SelFieldId = rc("ID")
                txtFieldName.Text = rc("FieldName").ToString()
                ' The match is case-insensitive. For example, "NUMERIC" selects index 1, while
                ' "Unique GUID", "Text" or any unrecognised value falls to index 0.
                combType.Text = rc("DataType").ToString
                If LCase(rc("DataType").ToString) = "numeric" Then
                    combType.SelectedIndex = 1
                ElseIf LCase(rc("DataType").ToString) = "date" Then
                    combType.SelectedIndex = 2
                ElseIf LCase(rc("DataType").ToString) = "datepicker" Then
                    combType.SelectedIndex = 3
                ElseIf LCase(rc("DataType").ToString) = "note" Then
                    combType.SelectedIndex = 5
                Else
                    combType.SelectedIndex = 0
                End If
                txtDefault.Text = rc("DefaultValue").ToString()

                ' A null ShowUI is treated as No. Selecting index 1 also hides ClientSideBar
                ' through its change handler.
                If IsDBNull(rc("ShowUI")) = False Then
                    If rc("ShowUI") Then
                        combShowUI.SelectedIndex = 0
                    Else
                        combShowUI.SelectedIndex = 1
                    End If
                Else
                    combShowUI.SelectedIndex = 1
                End If
                txtDisplayName.Text = rc("DisplayName").ToString()

                ' Only the exact value "DropDownBox" selects the drop-down. Any other value
                ' selects Text Box, and that change handler clears the drop-down text boxes.
                If rc("InputBoxType") = "DropDownBox" Then
                    combControlType.SelectedIndex = 1
                Else
                    combControlType.SelectedIndex = 0
                End If

                ' Drop-down source settings are read only for drop-down fields, and each one is
                ' copied only when it is not null.
                If combControlType.SelectedIndex = 1 Then
                    If rc("DropDownSourceTable") IsNot DBNull.Value Then txtDropDownTableName.Text = rc("DropDownSourceTable")
                    If rc("DropDownTextField") IsNot DBNull.Value Then txtDropDownTextField.Text = rc("DropDownTextField")
                    If rc("DropDownValueField") IsNot DBNull.Value Then txtDropDownValueField.Text = rc("DropDownValueField")
                End If

                ' The Required column feeds the "Allow Empty" combo. cmdOK_Click writes the same
                ' combo back into Required, so a True value round-trips as index 0. A null value
                ' also maps to index 0.
                If IsDBNull(rc("Required")) = False Then
                    If rc("Required") Then
                        combAllowEmpty.SelectedIndex = 0
                    Else
                        combAllowEmpty.SelectedIndex = 1
                    End If
                Else
                    combAllowEmpty.SelectedIndex = 0
                End If

                ' A null AllowModify defaults to Yes (index 0).
                If IsDBNull(rc("AllowModify")) = False Then
                    If rc("AllowModify") Then
                        combAllowModify.SelectedIndex = 0
                    Else
                        combAllowModify.SelectedIndex = 1
                    End If
                Else
                    combAllowModify.SelectedIndex = 0
                End If

                If rc("RegexRule") IsNot DBNull.Value Then txtRegex.Text = rc("RegexRule")

            Next

        Catch ex As Exception
            ' Err.Description holds the message of the exception just caught.
            MsgBox("Error Load Field: " & Err.Description, MsgBoxStyle.Exclamation)
        End Try

    End Sub

    Private Sub combShowUI_SelectedIndexChanged(sender As Object, e As EventArgs) Handles combShowUI.SelectedIndexChanged
        ' Index 1 ("No") hides the display settings panel. Any other index, including -1 for no
        ' selection, shows it.
        If combShowUI.SelectedIndex = 1 Then
            ClientSideBar.Visible = False
        Else
            ClientSideBar.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Returns True when a matching row exists and also when the query fails, so callers abort the
    ''' save in both cases. Outside internal profiles it queries with OleDb unless LoadUI set an SQL connection.
    ''' </summary>
    Private Function IsFieldExists() As Boolean
        Try
            Dim sqlstring As String
            Dim dsf As New DataSet
            If IndexProps.IndexUsingInternalProfiles Then 'index from local settings
                If IndexProps.IndexDBType.ToLower = "sql" Then
                    sqlstring = "Select * from dbindex where IndexName=@p0 and FieldName=@p1"
                    Dim da2 As New SqlClient.SqlDataAdapter(sqlstring, ConnString)
                    ' The typed name is trimmed before the lookup, so " Amount " is checked as
                    ' "Amount".
                    AddParameters(da2.SelectCommand, {tempIndexName, Trim(txtFieldName.Text)})
                    da2.Fill(dsf)
                ElseIf IndexProps.IndexDBType.ToLower = "access" Then
                    sqlstring = "Select * from dbindex where IndexName =? and FieldName=?"
                    Dim da As New OleDb.OleDbDataAdapter(sqlstring, ConnString)
                    AddParameters(da.SelectCommand, {tempIndexName, Trim(txtFieldName.Text)})
                    da.Fill(dsf)
                End If
            ElseIf tempFieldMode <> "NEW" AndAlso (IndexProps.IndexDBType.ToLower.StartsWith("sql") Or IndexProps.IndexDBType.ToLower = "dratetro") Then
                sqlstring = "Select * from IndexProfiles where IndexName=@p0 and FieldName=@p1"
                Dim da2 As New SqlClient.SqlDataAdapter(sqlstring, ConnString)
                AddParameters(da2.SelectCommand, {tempIndexName, Trim(txtFieldName.Text)})
                da2.Fill(dsf)
            Else
                sqlstring = "Select * from dbindex where IndexName =? and FieldName=?"
                Dim da As New OleDb.OleDbDataAdapter(sqlstring, ConnString)
                AddParameters(da.SelectCommand, {tempIndexName, Trim(txtFieldName.Text)})
                da.Fill(dsf)
            End If

            ' Any matching row counts as a duplicate, including the row being edited. For that
            ' reason the edit path calls this only when the name has changed.
            If dsf.Tables(0).Rows.Count > 0 Then
                MsgBox("The Field Name '" & txtFieldName.Text & "' already exits. ", MsgBoxStyle.Exclamation)
                txtFieldName.Focus()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            MsgBox("Error:" & Err.Description, MsgBoxStyle.Exclamation)
            Return True
        End Try

    End Function


    Private Sub combControlType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles combControlType.SelectedIndexChanged
        ' The drop-down settings group is shown only when irsession.DBIndexing is set. Switching
        ' back to Text Box clears the three source fields.
        If combControlType.SelectedIndex = 1 Then
            If irsession.DBIndexing Then
                GroupDropDownSettings.Visible = True
            End If
        Else
            GroupDropDownSettings.Visible = False
            txtDropDownTableName.Text = ""
            txtDropDownTextField.Text = ""
            txtDropDownValueField.Text = ""
        End If
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Validates the input, offers to add a Documents column, then inserts or updates the field
    ''' row. The outer catch reports any error.
    ''' </summary>
    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        Try


            ' Checks run in order, and each failure exits before any database work.
            If txtFieldName.Text = "" Then
                MsgBox("Please enter Field Name")
                txtFieldName.Focus()
                Exit Sub
            End If
            ' Saving continues after spaces are removed. The edit also fires
            ' txtFieldName_TextChanged, so "Invoice No" becomes "InvoiceNo" in both the field name
            ' and the display name.
            If txtFieldName.Text.Contains(" ") Then
                MsgBox("Spaces are not recommend in Field Names.  Removing them.")
                txtFieldName.Text = txtFieldName.Text.Replace(" ", "")
                txtFieldName.Focus()
            End If
            If combType.Text = "" Then
                MsgBox("Please select a Data Type.")
                Exit Sub
            End If
            ' Only a non-empty rule is passed to ValidateRegex.
            If txtRegex.Text <> "" Then
                If Not ValidateRegex(txtRegex.Text) Then
                    MsgBox("Warning, the regular expression (Regex Rule) is not of valid context")
                    Exit Sub
                End If
            End If
            ' A default starting with % must begin with one of the listed keywords or with "%bar".
            ' For example, "%bar2" and "%DateTime" pass, "%foo" is rejected, and "42" has no % and
            ' is not checked.
            If (Strings.Left(txtDefault.Text, 1)) = "%" Then
                If ((Not ((txtDefault.Text.ToLower.StartsWith("%date")) Or (txtDefault.Text.ToLower.StartsWith("%filepath")) Or (txtDefault.Text.ToLower.StartsWith("%filesize")) Or (txtDefault.Text.ToLower.StartsWith("%time")) Or (txtDefault.Text.ToLower.StartsWith("%hour")) Or (txtDefault.Text.ToLower.StartsWith("%minute")) Or (txtDefault.Text.ToLower.StartsWith("%utctime")) Or (txtDefault.Text.ToLower.StartsWith("%page")) Or (txtDefault.Text.ToLower.StartsWith("%filetype")) Or (txtDefault.Text.ToLower.StartsWith("%filename")) Or (txtDefault.Text.ToLower.StartsWith("%userid")) Or (txtDefault.Text.ToLower.StartsWith("%domain")) Or (txtDefault.Text.ToLower.StartsWith("%numbarcodes")) Or (txtDefault.Text.ToLower.StartsWith("%company")))) And (Strings.Left(txtDefault.Text.ToLower, 4) <> "%bar")) Then
                    MsgBox("Warning, the default keyword is not supported")
                    Exit Sub
                End If
            End If
            ' The display name and the three UI combos are required only when the field is shown
            ' to the user.
            If combShowUI.SelectedIndex = 0 Then

                If txtDisplayName.Text = "" Then
                    MsgBox("Please enter the Display Name")
                    txtDisplayName.Focus()
                    Exit Sub
                ElseIf combControlType.Text = "" Then
                    MsgBox("Please select a Input Box Type.")
                    Exit Sub
                ElseIf combAllowModify.Text = "" Then
                    MsgBox("Please select 'Allow User Modify' options.")
                    Exit Sub
                ElseIf combAllowEmpty.Text = "" Then
                    MsgBox("Please select 'Allow Empty Entry' options")
                    Exit Sub
                End If


            End If


            'check if enterprise settings fields exists
            Dim mydbconString = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & IndexProps.IndexDBName & "; User Id=; Password="
            ' This connection is built from IndexProps alone, not from ConnString, and points at
            ' the database whose Documents table is checked next. Types other than the three
            ' listed keep the Jet string built from IndexDBName.
            If IndexProps.IndexDBType.ToLower = "sql" Then
                mydbconString = "Server=" & IndexProps.indexSQLServer & ";Database=" & IndexProps.indexSQLDBName & ";User ID=" & IndexProps.indexSQLLoginName & ";Password=" & IndexProps.indexSQLPassword & ";"
            ElseIf IndexProps.IndexDBType.ToLower = "dratetro" Then
                mydbconString = "Data Source=" & IndexProps.indexSQLServer & "; Initial Catalog=DRATETROServiceOrders; User id=" & IndexProps.indexSQLLoginName & "; Password=" & IndexProps.indexSQLPassword & ";"
            ElseIf IndexProps.IndexDBType.ToLower = "access" Then
                DBName = IndexProps.IndexDBName
                mydbconString = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & DBName & "; User Id=; Password="
            End If

            ' A field that has no matching Documents column either gets one added or stops the
            ' save. Answering No at the prompt exits without saving the definition.
            If DBFieldExists(txtFieldName.Text, "Documents", mydbconString) = False Then

                If MsgBox("Warning, this field does not exist in your database, would you like it added?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    Dim mydbcon = ""
                    If IndexProps.IndexDBType.ToLower = "sql" Then
                        mydbcon = "Server=" & IndexProps.indexSQLServer & ";Database=" & IndexProps.indexSQLDBName & ";User ID=" & IndexProps.indexSQLLoginName & ";Password=" & IndexProps.indexSQLPassword & ";"
                    ElseIf IndexProps.IndexDBType.ToLower = "dratetro" Then
                        mydbcon = "Data Source=" & IndexProps.indexSQLServer & "; Initial Catalog=DRATETROServiceOrders; User id=" & IndexProps.indexSQLLoginName & "; Password=" & IndexProps.indexSQLPassword & ";"
                    ElseIf IndexProps.IndexDBType.ToLower = "access" Then
                        DBName = IndexProps.IndexDBName
                        mydbcon = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & DBName & "; User Id=; Password="
                    End If

                    ' The new column is always requested as "Text", whatever data type was chosen
                    ' in combType.
                    InsertDocumentsColumn(txtFieldName.Text, mydbcon, "Text")
                Else
                    Exit Sub

                End If
            End If 'check if enterprise settings fields exists - end check


            Dim sqlStrIndex As String = ""

            Dim DisplayName As String = ""
            Dim ControlType As String = ""
            Dim DefaultValue As String = ""

            Dim StrDBfield As String = ""
            Dim strFolderField As String = ""
            Dim ShowUI As Boolean = False
            Dim AllowModify As Boolean = False
            Dim AllowEmpty As Boolean = False
            Dim DropDownSourceTable As String = ""
            Dim DropDownTextField As String = ""
            Dim DropDownValueField As String = ""
            Dim RegexRule As String = ""
            Dim SpecialChars As String = ""

            Dim Cmd As New OleDb.OleDbCommand
            Dim Conn As New OleDb.OleDbConnection

            ' The quote-doubled copies feed only tempFieldNameReturn. The database receives the
            ' raw trimmed values through parameters.
            StrDBfield = Trim(Replace(txtFieldName.Text, "'", "''"))
            ' The stored DataType is the combo text without spaces. For example, "Unique GUID"
            ' becomes "UniqueGUID", and "DatePicker" is unchanged.
            strFolderField = Replace(combType.Text, " ", "")
            DefaultValue = Trim(Replace(txtDefault.Text, "'", "''"))
            DisplayName = Trim(Replace(txtDisplayName.Text, "'", "''"))
            SpecialChars = Trim(Replace(txtSpecialChars.Text, "'", "''"))
            ' When the field is hidden, ControlType stays empty and AllowEmpty and AllowModify
            ' stay False, whatever the combos show.
            If combShowUI.SelectedIndex = 0 Then
                ShowUI = True
                DisplayName = Trim(Replace(txtDisplayName.Text, "'", "''"))
                ControlType = Replace(combControlType.Text, " ", "")
                If combAllowEmpty.SelectedIndex = 0 Then AllowEmpty = True
                If combAllowModify.SelectedIndex = 0 Then AllowModify = True
            End If

            ' Drop-down settings are taken whenever Drop Down Box is selected, even if ShowUI is
            ' No.
            If combControlType.SelectedIndex = 1 Then
                DropDownSourceTable = txtDropDownTableName.Text
                DropDownTextField = txtDropDownTextField.Text
                DropDownValueField = txtDropDownValueField.Text
            End If

            RegexRule = txtRegex.Text
            ' The fields are joined with "|||". For example, Amount, Numeric, default 0, shown as
            ' "Amount" in a Text Box with modify Yes, empty No and rule [0-9]+ gives
            ' "Amount|||Numeric|||0|||Yes|||Amount|||TextBox|||Yes|||No|||[0-9]+". If hidden, it
            ' gives "Amount|||Numeric|||0|||No|||Amount".
            tempFieldNameReturn = StrDBfield & "|||" & strFolderField & "|||" & DefaultValue

            If ShowUI Then
                tempFieldNameReturn &= "|||" & "Yes" & "|||" & DisplayName & "|||" & ControlType
                If AllowModify Then
                    tempFieldNameReturn &= "|||" & "Yes"
                Else
                    tempFieldNameReturn &= "|||" & "No"
                End If
                If AllowEmpty Then
                    tempFieldNameReturn &= "|||" & "Yes"
                Else
                    tempFieldNameReturn &= "|||" & "No"
                End If

                tempFieldNameReturn &= "|||" & RegexRule
            Else
                tempFieldNameReturn &= "|||" & "No" & "|||" & DisplayName
            End If

            'values as typed, passed to the database as parameters
            Dim FieldNameValue As String = Trim(txtFieldName.Text)
            Dim DefaultValueText As String = Trim(txtDefault.Text)
            Dim DisplayNameValue As String = Trim(txtDisplayName.Text)
            Dim SpecialCharsValue As String = Trim(txtSpecialChars.Text)

            Try
                ' A new field is rejected if its name already exists, or if the existence check
                ' itself fails.
                If tempFieldMode = "NEW" Then
                    If IsFieldExists() Then
                        Exit Sub
                    Else
                        ' The new row takes the next display order after the current highest. The
                        ' shared counter keeps the increment for later additions.
                        tempFieldMaxOrder = tempFieldMaxOrder + 1
                        ' The Access form has 15 positional markers, ending with AllowedCharacters
                        ' and RegexRule. The SQL forms below replace AllowedCharacters with a
                        ' literal 'True' for DropDownAllowAddNew, leaving 14 parameters (@p0 to
                        ' @p13).
                        sqlStrIndex = "INSERT INTO dbindex ([IndexName], [FieldName], [DataType], [DefaultValue],[ShowUI],[DisplayName],[InputBoxType], [Required], [AllowModify],[DisplayOrder],[DropDownSourceTable],[DropDownTextField],[DropDownValueField],[AllowedCharacters],[RegexRule] ) "
                        sqlStrIndex &= " VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"

                        If IndexProps.IndexDBType.ToLower = "sql" Then

                            sqlStrIndex = "INSERT INTO dbindex ([IndexName], [FieldName], [DataType], [DefaultValue],[ShowUI],[DisplayName],[InputBoxType], [Required], [AllowModify],[DisplayOrder],[DropDownSourceTable],[DropDownTextField],[DropDownValueField],[DropDownAllowAddNew],[RegexRule] ) "
                            ' @p13 is RegexRule, the 14th value in the array. Names and values
                            ' line up because AddParameters numbers them by position.
                            sqlStrIndex &= " VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, 'True', @p13)"

                            Dim cnSettings = New SqlClient.SqlConnection
                            cnSettings.ConnectionString = ConnString
                            cnSettings.Open()

                            Dim myCmd = New SqlClient.SqlCommand()
                            myCmd.Connection = cnSettings
                            myCmd.CommandText = sqlStrIndex
                            ' SqlClient receives the booleans as the strings "True"/"False"
                            ' through CStr, while the Access branch passes Boolean values.
                            ' AllowEmpty is written into the Required column.
                            AddParameters(myCmd, {tempIndexName, FieldNameValue, strFolderField, DefaultValueText, CStr(ShowUI), DisplayNameValue, ControlType, CStr(AllowEmpty), CStr(AllowModify), tempFieldMaxOrder, DropDownSourceTable, DropDownTextField, DropDownValueField, RegexRule})
                            ' Finally closes the connection whether or not the insert fails. A
                            ' failure still reaches the Catch below, which reports it.
                            Try
                                myCmd.ExecuteNonQuery()
                            Finally
                                cnSettings.Close()
                            End Try
                        ElseIf IndexProps.IndexDBType.ToLower = "dratetro" Then

                            sqlStrIndex = "INSERT INTO indexprofiles ([IndexName], [FieldName], [DataType], [DefaultValue],[ShowUI],[DisplayName],[InputBoxType], [Required], [AllowModify],[DisplayOrder],[DropDownSourceTable],[DropDownTextField],[DropDownValueField],[DropDownAllowAddNew],[RegexRule] ) "
                            sqlStrIndex &= " VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, 'True', @p13)"

                            Dim cnSettings = New SqlClient.SqlConnection
                            cnSettings.ConnectionString = ConnString
                            cnSettings.Open()

                            Dim myCmd = New SqlClient.SqlCommand()
                            myCmd.Connection = cnSettings
                            myCmd.CommandText = sqlStrIndex
                            AddParameters(myCmd, {tempIndexName, FieldNameValue, strFolderField, DefaultValueText, CStr(ShowUI), DisplayNameValue, ControlType, CStr(AllowEmpty), CStr(AllowModify), tempFieldMaxOrder, DropDownSourceTable, DropDownTextField, DropDownValueField, RegexRule})
                            Try
                                myCmd.ExecuteNonQuery()
                            Finally
                                cnSettings.Close()
                            End Try


                        ElseIf IndexProps.IndexDBType.ToLower = "access" Then
                            ' Access uses the outer Conn so the Catch below can close it if the
                            ' command throws while it is open.
                            Conn.ConnectionString = ConnString

                            Conn.Open()
                            Cmd.Connection = Conn
                            Cmd.CommandText = sqlStrIndex
                            ' SpecialCharsValue goes into AllowedCharacters, a column that only
                            ' this Access insert writes.
                            AddParameters(Cmd, {tempIndexName, FieldNameValue, strFolderField, DefaultValueText, ShowUI, DisplayNameValue, ControlType, AllowEmpty, AllowModify, tempFieldMaxOrder, DropDownSourceTable, DropDownTextField, DropDownValueField, SpecialCharsValue, RegexRule})
                            Cmd.ExecuteNonQuery()
                            Conn.Close()

                        End If

                        ' Setting DialogResult closes the modal dialog and tells the caller the
                        ' save succeeded.
                        Me.DialogResult = DialogResult.OK
                    End If

                Else
                    ' The rename check ignores case. Changing "Amount" to "AMOUNT" skips the
                    ' duplicate lookup, which would otherwise find the row being edited.
                    If LCase(Trim(txtFieldName.Text)) <> LCase(tempFieldName) Then
                        If IsFieldExists() Then
                            Exit Sub
                        End If
                    End If

                    ' There are 13 positional markers, and the last one is the row ID taken from
                    ' SelFieldId.
                    sqlStrIndex = "Update dbindex set [FieldName] = ?,[DataType]=?,[DefaultValue]=?,[ShowUI]=?, DisplayName=?, InputBoxType=?,Required=?, AllowModify =?,DropDownSourceTable=?, DropDownTextField=?, DropDownValueField=?, RegexRule=? where ID=?"

                    If IndexProps.IndexDBType.ToLower = "sql" Then
                        sqlStrIndex = "Update dbindex set [FieldName] = @p0,[DataType]=@p1,[DefaultValue]=@p2,[ShowUI]=@p3, DisplayName=@p4, InputBoxType=@p5,Required=@p6, AllowModify =@p7,DropDownSourceTable=@p8, DropDownTextField=@p9, DropDownValueField=@p10, RegexRule=@p11 Where ID=@p12"

                        Dim cnSettings = New SqlClient.SqlConnection
                        cnSettings.ConnectionString = ConnString
                        cnSettings.Open()

                        Dim myCmd = New SqlClient.SqlCommand()
                        myCmd.Connection = cnSettings
                        myCmd.CommandText = sqlStrIndex
                        ' The value order must match @p0 to @p12, with SelFieldId last for the
                        ' WHERE clause.
                        AddParameters(myCmd, {FieldNameValue, strFolderField, DefaultValueText, CStr(ShowUI), DisplayNameValue, ControlType, CStr(AllowEmpty), CStr(AllowModify), DropDownSourceTable, DropDownTextField, DropDownValueField, txtRegex.Text, SelFieldId})
                        Try
                            myCmd.ExecuteNonQuery()
                        Finally
                            cnSettings.Close()
                        End Try
                    ElseIf IndexProps.IndexDBType.ToLower = "dratetro" Then
                        sqlStrIndex = "Update indexprofiles set [FieldName] = @p0,[DataType]=@p1,[DefaultValue]=@p2,[ShowUI]=@p3, DisplayName=@p4, InputBoxType=@p5,Required=@p6, AllowModify =@p7,DropDownSourceTable=@p8, DropDownTextField=@p9, DropDownValueField=@p10, RegexRule=@p11 Where ID=@p12"

                        Dim cnSettings = New SqlClient.SqlConnection
                        cnSettings.ConnectionString = ConnString
                        cnSettings.Open()

                        Dim myCmd = New SqlClient.SqlCommand()
                        myCmd.Connection = cnSettings
                        myCmd.CommandText = sqlStrIndex
                        AddParameters(myCmd, {FieldNameValue, strFolderField, DefaultValueText, CStr(ShowUI), DisplayNameValue, ControlType, CStr(AllowEmpty), CStr(AllowModify), DropDownSourceTable, DropDownTextField, DropDownValueField, txtRegex.Text, SelFieldId})
                        Try
                            myCmd.ExecuteNonQuery()
                        Finally
                            cnSettings.Close()
                        End Try


                    ElseIf IndexProps.IndexDBType.ToLower = "access" Then

                        ' The update reuses the same outer Conn and Cmd as the Access insert path.
                        Conn.ConnectionString = ConnString
                        Conn.Open()
                        Cmd.Connection = Conn
                        Cmd.CommandText = sqlStrIndex
                        AddParameters(Cmd, {FieldNameValue, strFolderField, DefaultValueText, ShowUI, DisplayNameValue, ControlType, AllowEmpty, AllowModify, DropDownSourceTable, DropDownTextField, DropDownValueField, txtRegex.Text, SelFieldId})
                        Cmd.ExecuteNonQuery()
                        Conn.Close()

                    End If
                    Me.DialogResult = DialogResult.OK
                End If


            Catch ex As Exception
                ' The return string is cleared so the caller gets nothing on failure. DialogResult
                ' stays unset, so the dialog remains open for correction.
                tempFieldNameReturn = ""
                If Conn.State = ConnectionState.Open Then
                    Conn.Close()
                End If
                If tempFieldMode = "NEW" Then
                    MsgBox("Add Field Error:" & Err.Description, MsgBoxStyle.Exclamation)
                Else
                    MsgBox("Edit Field Error:" & Err.Description, MsgBoxStyle.Exclamation)
                End If

            End Try
        Catch ex As Exception
            ' Catches errors from validation and the Documents column step, which happen before
            ' the save's own handler.
            MsgBox("Error:" & Err.Description, MsgBoxStyle.Exclamation)
        End Try

    End Sub

    Private Sub AddParameters(cmd As Common.DbCommand, values() As Object)
        For n As Integer = 0 To values.Length - 1
            Dim prm As Common.DbParameter = cmd.CreateParameter()
            prm.ParameterName = "@p" & n
            prm.Value = If(values(n), "")
            cmd.Parameters.Add(prm)
        Next
    End Sub

    ''' <summary>
    ''' Typing a field name overwrites the display name. LoadUI sets the field name before the
    ''' display name, so a display name loaded from the database survives.
    ''' </summary>
    Private Sub txtFieldName_TextChanged(sender As Object, e As EventArgs) Handles txtFieldName.TextChanged
        txtDisplayName.Text = txtFieldName.Text
    End Sub

    ''' <summary>
    ''' These three buttons append character sets to txtSpecialChars. Repeated clicks add
    ''' duplicates, and the text is stored only by the Access insert.
    ''' </summary>
    Private Sub btnUpperCase_Click(sender As Object, e As EventArgs) Handles btnUpperCase.Click
        txtSpecialChars.Text &= "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
    End Sub
    Private Sub btnLowerCase_Click(sender As Object, e As EventArgs) Handles btnLowerCase.Click
        txtSpecialChars.Text &= "abcdefghijklmnopqrstuvwxyz"
    End Sub
    Private Sub btnFieldNumerics_Click(sender As Object, e As EventArgs) Handles btnFieldNumerics.Click
        txtSpecialChars.Text &= "0123456789"
    End Sub

    ''' <summary>
    ''' The regex buttons append tokens to the end of txtRegex. The rule is validated only when OK
    ''' is pressed.
    ''' </summary>
    Private Sub BtnRegexAny_Click(sender As Object, e As EventArgs) Handles btnRegexAny.Click
        UpdateRegexExtract(".")
    End Sub

    Private Sub BtnRegexOneorMore_Click(sender As Object, e As EventArgs) Handles btnRegexOneorMore.Click
        UpdateRegexExtract("+")
    End Sub

    Private Sub BtnRegexNumbers_Click(sender As Object, e As EventArgs) Handles btnRegexNumbers.Click
        UpdateRegexExtract("[0-9]")
    End Sub

    Private Sub BtnRegexChars_Click(sender As Object, e As EventArgs) Handles btnRegexChars.Click
        UpdateRegexExtract("[a-zA-Z]")
    End Sub

    ''' <summary>
    ''' The text is appended as typed, with no escaping, so characters with regex meaning keep that
    ''' meaning.
    ''' </summary>
    Private Sub ButtonX3_Click(sender As Object, e As EventArgs) Handles ButtonX3.Click
        If txtRegexOthers.Text <> "" Then
            UpdateRegexExtract(txtRegexOthers.Text)
        Else
            MsgBox("No Special Characters are defined. ")
        End If

    End Sub

    Private Sub BtnRegexBetween_Click(sender As Object, e As EventArgs) Handles btnRegexBetween.Click
        ' Appends a quantifier built from the two numeric boxes in the form {min,max}.
        UpdateRegexExtract("{" & NumRegexMin.Value.ToString & "," & numRegexMax.Value.ToString & "}")
    End Sub

    Private Sub BtnRegexUnl_Click(sender As Object, e As EventArgs) Handles btnRegexUnl.Click
        UpdateRegexExtract("*")
    End Sub

    Private Sub UpdateRegexExtract(inString As String)
        txtRegex.Text &= inString
    End Sub

    Private Sub cmbFieldNameScripts_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbFieldNameScripts.SelectedIndexChanged
        ' Index 0 is the clear entry and empties the default value as soon as it is chosen.
        If (sender.selectedindex = 0) Then txtDefault.Text = ""
    End Sub

    ''' <summary>
    ''' Indexes 1 to 7 map to fixed tokens. Any higher index appends "%" plus the item text, so an
    ''' item "filename" gives "%filename". Tokens accumulate, because each click appends.
    ''' </summary>
    Private Sub BtnSettingsPasteFileName_Click(sender As Object, e As EventArgs) Handles btnSettingsPasteFileName.Click
        Try
            Dim tempstr As String = ""
            Dim selvalue As Integer = cmbFieldNameScripts.SelectedIndex

            Select Case selvalue
                Case 0 'clear
                    txtDefault.Text = ""
                Case 1 '1st barcode
                    tempstr = "%bar1"
                Case 2 '2nd barcode
                    tempstr = "%bar2"
                Case 3 '3rd barcode
                    tempstr = "%bar3"

                Case 4
                    tempstr = "%date"
                Case 5
                    tempstr = "%time"

                Case 6
                    tempstr = "%page"
                Case 7
                    tempstr = "%split"
            End Select
            ' With nothing selected, SelectedIndex is -1 and Items(-1) throws. The empty Catch
            ' absorbs this, and txtDefault is left unchanged.
            If cmbFieldNameScripts.SelectedIndex <> 0 And tempstr = "" Then
                tempstr = "%" & cmbFieldNameScripts.Items(cmbFieldNameScripts.SelectedIndex).ToString
            End If

            txtDefault.Text &= tempstr

        Catch ex As Exception

        End Try

    End Sub


End Class
