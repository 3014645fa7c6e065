' Provides module-wide state and helpers that write to databases, maintain monthly log files and
' cut values out of delimited or fixed-position text. Each database writer opens its own
' connection from the caller's connection string, runs one statement and closes it. The dbIndex,
' Documents and record writers use SQL Server classes when the type argument is "sql" and OLE DB
' otherwise, while a separate writer goes through ODBC. The text slicers catch errors with an On
' Error handler and hand back an empty string instead of throwing.
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports Microsoft.Win32

Module mIndexFile
    ''' <summary>
    ''' Module members are shared, so these datasets, the flag and the strings below hold one value
    ''' for the whole application and keep it between calls.
    ''' </summary>
    Public IndexDataSet As DataSet
    Public FTPSiteDataSet As DataSet
    Public blnKeyboardisPassword As Boolean = False

    Public strBarcode1 As String
    Public strBarcode2 As String
    Public strBarcode3 As String
    Public strBarcode4 As String
    Public strBarcode5 As String
    Public strBarcode6 As String
    Public strBarcode7 As String
    Public strBarcode8 As String
    Public strBarcode9 As String
    Public strTitleBox As String


    ''' <summary>
    ''' Adds a nullable text column named inName to dbIndex and reports success as True or failure
    ''' as False.
    ''' </summary>
    Public Function InsertColumn(ByVal inName As String, ByVal strDBConn As String, ByVal strDBType As String) As Boolean
        Dim strSQL As String
        Dim oCmd As New OleDb.OleDbCommand
        Dim oConn As New OleDb.OleDbConnection
        Dim SqlConn As New SqlClient.SqlConnection
        Dim sqlComm As New SqlClient.SqlCommand
        Try
            ' Any type value other than "sql" goes down the OLE DB path, so the connection string
            ' must suit the branch chosen.
            If strDBType = "sql" Then
                SqlConn.ConnectionString = strDBConn
                SqlConn.Open()

                sqlComm.Connection = SqlConn
                ' Doubling "]" keeps the name one bracketed identifier, e.g. a]b becomes [a]]b].
                sqlComm.CommandText = "Alter table dbIndex ADD [" & Replace(inName, "]", "]]") & "] varchar(200) NULL"
                sqlComm.ExecuteNonQuery()
                SqlConn.Close()
                Return True
            Else
                oConn.ConnectionString = strDBConn
                oConn.Open()


                oCmd.Connection = oConn
                ' The OLE DB branch uses the Access-style Text(255) type rather than varchar(200).
                oCmd.CommandText = "Alter table dbIndex ADD [" & Replace(inName, "]", "]]") & "] Text(255) "
                oCmd.ExecuteNonQuery()
                oConn.Close()
                Return True
            End If

        Catch ex As Exception

            ' Any failure, such as an existing column of that name or a bad connection string,
            ' ends here as False.
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same steps as InsertColumn, but against the Documents table.
    ''' </summary>
    Public Function InsertDocumentsColumn(ByVal inName As String, ByVal strDBConn As String, ByVal strDBType As String) As Boolean
        Dim strSQL As String
        Dim oCmd As New OleDb.OleDbCommand
        Dim oConn As New OleDb.OleDbConnection
        Dim SqlConn As New SqlClient.SqlConnection
        Dim sqlComm As New SqlClient.SqlCommand
        Try
            If strDBType = "sql" Then
                SqlConn.ConnectionString = strDBConn
                SqlConn.Open()

                sqlComm.Connection = SqlConn
                sqlComm.CommandText = "Alter table Documents ADD [" & Replace(inName, "]", "]]") & "] varchar(200) NULL"
                sqlComm.ExecuteNonQuery()
                SqlConn.Close()
                Return True
            Else
                oConn.ConnectionString = strDBConn
                oConn.Open()


                oCmd.Connection = oConn
                oCmd.CommandText = "Alter table Documents ADD [" & Replace(inName, "]", "]]") & "] Text(255) "
                oCmd.ExecuteNonQuery()
                oConn.Close()
                Return True
            End If

        Catch ex As Exception

            ' This catch also returns True, so the function yields True on every path, including a
            ' failed ALTER.
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Runs any non-query statement given in StrSQL, not only INSERTs; on failure strResponse
    ''' carries the error text.
    ''' </summary>
    Public Function InsertRecord(ByVal StrSQL As String, ByVal strDBConn As String, strDBType As String, ByRef strResponse As String) As Boolean
        Dim oCmd As New OleDb.OleDbCommand
        Dim oConn As New OleDb.OleDbConnection
        Dim SqlConn As New SqlClient.SqlConnection
        Dim sqlComm As New SqlClient.SqlCommand
        Try
            If strDBType = "sql" Then
                SqlConn.ConnectionString = strDBConn
                SqlConn.Open()
                sqlComm.Connection = SqlConn
                sqlComm.CommandText = StrSQL
                sqlComm.ExecuteNonQuery()
                SqlConn.Close()
                Return True
            Else
                oConn.ConnectionString = strDBConn
                oConn.Open()
                oCmd.Connection = oConn
                oCmd.CommandText = StrSQL
                oCmd.ExecuteNonQuery()
                oConn.Close()
                Return True
            End If

        Catch ex As Exception
            ' Both connection objects exist from the start, so checking each State closes only the
            ' one that was actually opened.
            If Not oConn Is Nothing Then
                If oConn.State = ConnectionState.Open Then
                    oConn.Close()
                End If
            End If
            If Not SqlConn Is Nothing Then
                If SqlConn.State = ConnectionState.Open Then
                    SqlConn.Close()
                End If
            End If
            ' The message and the SQL are joined with no separator, then logged at level 1.
            strResponse = ex.Message & StrSQL
            WriteLog("Error Inserting Record" & strResponse, 1)

            Return False
        End Try

    End Function

    ''' <summary>
    ''' ODBC variant of InsertRecord: the error text goes only to the log, and there is no response
    ''' argument.
    ''' </summary>
    Public Function InsertODBCRecord(ByVal StrSQL As String, ByVal strDBConn As String, strDBType As String) As Boolean
        Dim oCmd As New System.Data.Odbc.OdbcCommand
        Dim oConn As New System.Data.Odbc.OdbcConnection
        Try
            oCmd = New System.Data.Odbc.OdbcCommand
            oConn = New System.Data.Odbc.OdbcConnection
            oConn.ConnectionString = strDBConn
            oConn.Open()
            oCmd.CommandType = CommandType.Text
            oCmd.Connection = oConn
            oCmd.CommandText = StrSQL
            oCmd.ExecuteNonQuery()
            oConn.Close()
            Return True
        Catch ex As Exception
            If Not oCmd Is Nothing Then
                If oConn.State = ConnectionState.Open Then
                    oConn.Close()
                End If
            End If
            WriteLog("Error Inserting Record" & ex.Message & StrSQL, 1)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Splits the comma lists and strips the first and last character of the first value, returning
    ''' True when that works. An empty or one-character first value makes Mid get a negative length,
    ''' which throws and returns False.
    ''' </summary>
    Public Function InsertSPRecord(ByVal strFields As String, ByVal strValues As String, ByVal strFileName As String) As Boolean
        Dim Zones() As String
        Dim ZoneValues() As String

        Try
            Zones = Split(strFields, ",")
            ZoneValues = Split(strValues, ",")
            Dim z As String = Mid(ZoneValues(0), 2, Len(ZoneValues(0)) - 2)
            Dim zoneCount As Integer = UBound(Zones)

            Return True

        Catch ex As Exception
            WriteLog("Error Inserting SharePoint Record" & Err.Description & strFields, 1)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Removes only the current month's log, whose name is built from the month abbreviation and
    ''' four-digit year.
    ''' </summary>
    Public Function DeleteLogFile() As Boolean
        Dim Path As String
        Try
            ' MyDocs_Path() is concatenated directly, so it must end with a path separator.
            Path = (MyDocs_Path() & "log\_" & Format(Now(), "MMM-yyyy") & ".log")

            If IO.File.Exists(Path) Then
                IO.File.Delete(Path)
            End If
            Return True
        Catch ex As Exception

            Return False
        End Try

    End Function
    ''' <summary>
    ''' Appends one line, with the ini name, a time stamp and the fixed type PDF, to the current
    ''' month's file under IRamplog. The folder is created first if needed.
    ''' </summary>
    Public Sub StoreButtonLog()
        Dim Path As String
        Dim sTime As String
        sTime = Format(Now(), "mm-dd-yy:hhmm")
        If Not Directory.Exists(MyDocs_Path() & "IRamplog\") Then
            Directory.CreateDirectory(MyDocs_Path() & "IRamplog\")
        End If
        Dim sFileType As String = "PDF"
        Path = MyDocs_Path() & "IRamplog\_" & Format(Now(), "MMM-yyyy") & ".log"
        Dim FileString As String = "*** [" & DefaultiniFile & "]-{" & sTime & "}," & sFileType

        ' Opening in append mode creates the file on first use. No exception handling is used
        ' here, so I/O errors reach the caller.
        Dim sw As New StreamWriter(Path, True)
        sw.WriteLine(FileString)
        sw.Close()

    End Sub

    ''' <summary>
    ''' Returns the InField-th "|"-separated field (1-based) of InString. A missing field or bad
    ''' input gives an empty string. Val of a non-numeric field number gives 0, which yields the
    ''' first field.
    ''' </summary>
    Public Function GetTextField(ByVal InString As String, ByVal inDelimiter As String, ByVal InField As String) As String
        On Error GoTo L0


        Dim TempStringW As String
        Dim counter1 As Integer
        Dim counter2 As Integer
        Dim stri As Integer
        Dim strPost As Integer
        Dim strPost2 As Integer
        Dim strPost3 As Integer
        Dim tempOutput As Integer
        Dim tempInField As Integer = Val(InField)
        ' A leading "|" is doubled, so such input gains an extra empty field ahead of the real
        ' ones.
        If Strings.Left(InString, 1) = "|" Then
            InString = "|" & InString
        End If
        ' The trailing "|" gives the last field a terminator, so every field ends at a delimiter.
        If Strings.Right(InString, 1) <> "|" Then
            InString = InString & "|"
        End If
        TempStringW = InString

        strPost = InStr(InString, "|")

        ' Example: "a|b|c" becomes "a|b|c|". For field 2, one pass trims it to "b|c|", strPost is
        ' 2, and the result is "b".
        For counter1 = 1 To tempInField - 1
            If strPost = 0 Then
                Return ""
            Else
                TempStringW = Strings.Right(TempStringW, Len(TempStringW) - strPost)
                strPost = InStr(TempStringW, "|")

            End If

        Next counter1
        ' For one field past the end, strPost is 0 here. Left with length -1 throws, and L0
        ' returns "".
        Return Strings.Left(TempStringW, strPost - 1)

L0:
        Return ""
    End Function

    ''' <summary>
    ''' Extracts characters by 1-based position from specs like "[3-5]", "(3-5)" or "7". Bad or
    ''' out-of-range specs give "".
    ''' </summary>
    Public Sub GetTextbyColumn(ByVal InString As String, ByVal inColumns As String, ByRef outString As String)
        On Error GoTo L0



        Dim i_posInter, i_posInter2 As Integer
        Dim i_posDash As Integer

        'string is \ReadItem\inString  (later will change to inString\%barcode:zone\)

        If Strings.Left(inColumns, 1) = "[" Then
            inColumns = Right(inColumns, Len(inColumns) - 1)
        End If
        If Strings.Right(inColumns, 1) = "]" Then
            inColumns = Left(inColumns, Len(inColumns) - 1)
        End If


        ' Parentheses are checked after brackets, so "[(3-5)]" is also accepted.
        If Strings.Left(inColumns, 1) = "(" Then
            inColumns = Right(inColumns, Len(inColumns) - 1)
        End If
        If Strings.Right(inColumns, 1) = ")" Then
            inColumns = Left(inColumns, Len(inColumns) - 1)
        End If
        'check if we have a range
        i_posDash = InStr(1, inColumns, "-")
        ' The text on each side of the dash is converted implicitly to Integer. Non-numeric text
        ' throws and falls to L0.
        If i_posDash > 0 Then
            i_posInter = Left(inColumns, i_posDash - 1)
            i_posInter2 = Right(inColumns, Len(inColumns) - i_posDash)
        Else
            i_posInter = inColumns
            i_posInter2 = inColumns
        End If
        ' For "3-5", Mid(InString, 3, 3) gives characters 3 through 5. A single "7" gives
        ' Mid(InString, 7, 1). A start past the end gives "".
        outString = Mid(InString, i_posInter, i_posInter2 - i_posInter + 1)

        Exit Sub
L0:
        outString = ""

    End Sub
    ''' <summary>
    ''' Same parsing and extraction as GetTextbyColumn.
    ''' </summary>
    Public Sub GetTextbyField(ByVal InString As String, ByVal inColumns As String, ByRef outString As String)
        On Error GoTo L0

        Dim i_posInter, i_posInter2 As Integer
        Dim i_posDash As Integer

        'string is \ReadItem\inString  (later will change to inString\%barcode:zone\)

        If Strings.Left(inColumns, 1) = "[" Then
            inColumns = Right(inColumns, Len(inColumns) - 1)
        End If
        If Strings.Right(inColumns, 1) = "]" Then
            inColumns = Left(inColumns, Len(inColumns) - 1)
        End If


        If Strings.Left(inColumns, 1) = "(" Then
            inColumns = Right(inColumns, Len(inColumns) - 1)
        End If
        If Strings.Right(inColumns, 1) = ")" Then
            inColumns = Left(inColumns, Len(inColumns) - 1)
        End If
        'check if we have a range
        i_posDash = InStr(1, inColumns, "-")
        If i_posDash > 0 Then
            i_posInter = Left(inColumns, i_posDash - 1)
            i_posInter2 = Right(inColumns, Len(inColumns) - i_posDash)
        Else
            i_posInter = inColumns
            i_posInter2 = inColumns
        End If
        outString = Mid(InString, i_posInter, i_posInter2 - i_posInter + 1)

        Exit Sub
L0:
        outString = ""

    End Sub
    ''' <summary>
    ''' Case-insensitive substring test: True if RenameText contains any of the four tokens below.
    ''' </summary>
    Private Function BarcodeRelatedRename(ByVal RenameText As String) As Boolean
        'Function to check if we need to create special rule to change the output file name (Renaming rule)

        Dim i_pos As Integer

        'if it is not then look for other variables
        i_pos = InStr(LCase(RenameText), "doctypeprops")
        If i_pos > 0 Then
            Return True
        End If


        i_pos = InStr(LCase(RenameText), "oafield")
        If i_pos > 0 Then
            Return True
        End If


        i_pos = InStr(LCase(RenameText), "oacolumn")
        If i_pos > 0 Then
            Return True
        End If

        i_pos = InStr(LCase(RenameText), "oambar")
        If i_pos > 0 Then
            Return True
        End If

        Return False

    End Function
    ''' <summary>
    ''' Lists the system ODBC data source names found under HKLM\Software\ODBC\ODBC.INI\ODBC Data
    ''' Sources, sorted by name. If any key along the path is missing, the list is empty.
    ''' </summary>
    Public Function GetSystemDataSourceNames() As SortedList
        Dim names As New SortedList

        ' Name of machine
        Dim sub_key1 As RegistryKey = Registry.LocalMachine.OpenSubKey("Software")
        If Not sub_key1 Is Nothing Then

            ' Look for ODBC
            Dim sub_key2 As RegistryKey = sub_key1.OpenSubKey("ODBC")
            If Not sub_key2 Is Nothing Then

                ' Look for INI.
                Dim sub_key3 As RegistryKey = sub_key2.OpenSubKey("ODBC.INI")
                ' The close below sits in its own Try because sub_key4 may be Nothing. The
                ' resulting exception is swallowed.
                If Not sub_key3 Is Nothing Then

                    ' Look for sources
                    Dim sub_key4 As RegistryKey = sub_key3.OpenSubKey(
                        "ODBC Data Sources")
                    If Not sub_key4 Is Nothing Then

                        ' Build the list.
                        For Each value_name As String In sub_key4.GetValueNames
                            ' Every entry gets the fixed value "System". Registry value names are
                            ' unique, so Add does not hit duplicate keys.
                            names.Add(value_name, "System")
                        Next
                    End If

                    ' Close the key.
                    Try : sub_key4.Close() : Catch : End Try
                End If
            End If
        End If
        Return names
    End Function

    ''' <summary>
    ''' Returns a new random GUID as a string in the default hyphenated 36-character form.
    ''' </summary>
    Public Function itemGUID() As String
        Return System.Guid.NewGuid.ToString

    End Function

End Module
