' Gathers the program's database reads and writes behind two private helpers. QueryDS fills a
' DataSet and ExecSql runs a statement; each opens its own connection through OpenDB, binds its
' values as @p0, @p1 ... through NewCommand, and logs a failure instead of throwing it. DBKind
' picks the engine, from the type string when one is given and otherwise from hints in the
' connection string. Settings tables are addressed with the literal type "access" through
' SettingsConn. Audit tables follow AuditConn and AuditType, and index tables follow IndexConn,
' IndexType and IndexTable, which read the current IndexProps. Rows are read through FirstRow,
' Txt, Num and Bool, so a missing table, row, column or DBNull becomes "", 0 or False, and callers
' test Tables.Count = 0 to tell a failed query from an empty one.
Imports System.Data.Common
Imports System.IO

''' <summary>
''' All database access of the program. The settings/profile DB (DocType, DocTypeZones, PrivacyScripts,
''' CloudStorage, dbindex, Connections, SearchFilters, dbLanguage) is the Jet file of indexConnString or
''' SettingDatabaseFile; the audit DB (DocsProcessed, FileInfractions, DetailedINfractions) is the one of
''' IRSession.AuditDBType. The type picks the engine: "sql" (and the other server names) SqlClient, "mySQL"
''' MySqlConnector, "odbc" Odbc, "access"/"xls" the Access provider that App.config names.
''' </summary>
Module ModDB
    ''' <summary>
    ''' The audit file sits under App_Path, which is joined to the file name with no separator
    ''' added. AuditConn returns this string whenever the audit type is "access", and that includes
    ''' the case where IRSession.AuditDBType is empty.
    ''' </summary>
    Public strAuditAccessConn As String = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & ModCCP.App_Path & "EldaDorAudit.mdb; User Id=; Password="
    ''' <summary>
    ''' ConfigConn gives "" for a connectionStrings entry that is absent. The connection built from
    ''' that string then fails to open, and QueryDS or ExecSql logs the failure rather than throwing
    ''' it.
    ''' </summary>
    Public strAuditConn As String = ConfigConn("AuditDB")
    ''' <summary>
    ''' This copies the string that strAuditConn holds at module initialisation. Assigning a new
    ''' value to strAuditConn later does not change this field, and this field is the one AuditConn
    ''' returns for non-Access audit databases.
    ''' </summary>
    Public strPrivacyAuditConn As String = strAuditConn
    ''' <summary>
    ''' This is the SQL Server connection that dbUpdateDITCStatus uses. Like the two fields after
    ''' it, it is read once from connectionStrings and is "" when its entry is missing.
    ''' </summary>
    Public strDITCServerConn As String = ConfigConn("DITCServer")
    Public strAuditDocsITCloudConn As String = ConfigConn("DocsITCloud")
    Public strAuditSelriTiaConn As String = ConfigConn("SelriTia")

    ''' <summary>
    ''' Holds the mail settings of the session in IREmail. Nothing in this module fills or reads
    ''' them.
    ''' </summary>
    Public Structure EmailDef
        Dim SMTPServer As String
        Dim From As String
        Dim Login As String
        Dim Password As String
        Dim SupportEmail As String
    End Structure
    Public IREmail As EmailDef

    ''' <summary>
    ''' The NicomSoft OCR engine (an NSOCRLib.NSOCR, late bound) and its handles, shared by the worker threads.
    ''' </summary>
    Public NsOCR As Object
    Public CfgObj As Integer
    Public ImgObj As Integer
    Public OcrObj As Integer
    Public SvrObj As Integer

    ''' <summary>
    ''' The audit DB connection that the privacy auditor passes along.
    ''' </summary>
    Public ReadOnly Property IRampAuditDB As String
        Get
            ' AuditConn is evaluated again on every read, so the property follows any later change
            ' to IRSession.AuditDBType.
            Return AuditConn()
        End Get
    End Property

    ' The ADO.NET provider of Access (.mdb) connections: the providerName of connectionStrings/Access
    ' (the Jet stand-in here), else the OleDb provider.
    Private ReadOnly AccessProvider As String = ConfigProvider("Access", "System.Data.OleDb")

    ''' <summary>
    ''' The "Access" entry's providerName decides which ADO.NET factory creates Access connections
    ''' and adapters. With no entry, or an entry with an empty providerName, the result is
    ''' inDefault, here "System.Data.OleDb".
    ''' </summary>
    Private Function ConfigProvider(ByVal inName As String, ByVal inDefault As String) As String
        Dim cs = System.Configuration.ConfigurationManager.ConnectionStrings(inName)
        If cs Is Nothing OrElse cs.ProviderName = "" Then Return inDefault
        Return cs.ProviderName
    End Function

    ''' <summary>
    ''' Returns "" rather than Nothing for a missing entry, so the string fields above can be
    ''' concatenated and compared without null checks.
    ''' </summary>
    Private Function ConfigConn(ByVal inName As String) As String
        Dim cs = System.Configuration.ConfigurationManager.ConnectionStrings(inName)
        If cs Is Nothing Then Return ""
        Return cs.ConnectionString
    End Function

#Region "Engine"
    ''' <summary>
    ''' An explicit type wins: it is trimmed and lower-cased first, and Nothing becomes "" through
    ''' the concatenation. Any non-empty name not listed, such as "SQL" or "ditc", means SqlClient.
    ''' Only an empty type falls through Exit Select to inspect the connection string. For example,
    ''' DBType "" with "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=x.mdb" gives "access",
    ''' "host=srv;Database=d" gives "mysql", and "Server=srv;Database=d" gives "sql".
    ''' </summary>
    Private Function DBKind(ByVal ConnString As String, ByVal DBType As String) As String
        Dim t As String = LCase(Trim(DBType & ""))
        Select Case t
            Case "mysql", "sp" : Return "mysql"
            Case "access", "xls" : Return "access"
            Case "odbc" : Return "odbc"
            Case "" : Exit Select
            Case Else : Return "sql"
        End Select
        Dim c As String = LCase(ConnString & "")
        If c.Contains("provider=") Then Return "access"
        If c.Contains("host=") Then Return "mysql"
        Return "sql"
    End Function

    ''' <summary>
    ''' Returns an opened connection that the caller owns and must dispose, as the Using blocks in
    ''' QueryDS and ExecSql do. An error from Open propagates to their Catch blocks. Access
    ''' connections come from the configured factory, so the providerName in App.config decides the
    ''' concrete class.
    ''' </summary>
    Private Function OpenDB(ByVal ConnString As String, ByVal DBType As String) As DbConnection
        Dim cn As DbConnection
        Select Case DBKind(ConnString, DBType)
            Case "access" : cn = DbProviderFactories.GetFactory(AccessProvider).CreateConnection()
            Case "mysql" : cn = New MySqlConnector.MySqlConnection()
            Case "odbc" : cn = New Odbc.OdbcConnection()
            Case Else : cn = New SqlClient.SqlConnection()
        End Select
        cn.ConnectionString = ConnString
        cn.Open()
        Return cn
    End Function

    Private Function NewCommand(ByVal cn As DbConnection, ByVal strSql As String, ByVal values() As Object) As DbCommand
        Dim cmd As DbCommand = cn.CreateCommand()
        cmd.CommandText = strSql
        If values IsNot Nothing Then
            For i As Integer = 0 To values.Length - 1
                Dim p As DbParameter = cmd.CreateParameter()
                p.ParameterName = "@p" & i.ToString
                ' A Nothing value is sent as DBNull so that it stores NULL; without this, adding
                ' the parameter would fail.
                p.Value = If(values(i) Is Nothing, DBNull.Value, values(i))
                cmd.Parameters.Add(p)
            Next
        End If
        Return cmd
    End Function

    ''' <summary>
    ''' The adapter type must match the connection's provider for Fill to run. Any connection that
    ''' is not SqlClient, MySqlConnector or Odbc is taken to be the configured Access provider.
    ''' </summary>
    Private Function NewAdapter(ByVal cn As DbConnection) As DbDataAdapter
        If TypeOf cn Is SqlClient.SqlConnection Then Return New SqlClient.SqlDataAdapter
        If TypeOf cn Is MySqlConnector.MySqlConnection Then Return New MySqlConnector.MySqlDataAdapter
        If TypeOf cn Is Odbc.OdbcConnection Then Return New Odbc.OdbcDataAdapter
        Return DbProviderFactories.GetFactory(AccessProvider).CreateDataAdapter()
    End Function

    ''' <summary>
    ''' Runs a SELECT with its values as parameters @p0, @p1 ... A failure is logged and gives a
    ''' DataSet without tables, which the callers take as a failed connection.
    ''' </summary>
    Private Function QueryDS(ByVal ConnString As String, ByVal DBType As String, ByVal strSql As String, ByVal ParamArray values() As Object) As DataSet
        ' The function's return variable is filled directly, so whatever Fill loads is what the
        ' caller receives.
        QueryDS = New DataSet
        Try
            Using cn As DbConnection = OpenDB(ConnString, DBType)
                Dim da As DbDataAdapter = NewAdapter(cn)
                da.SelectCommand = NewCommand(cn, strSql, values)
                ' The connection is already open, so Fill leaves it open. The Using block then
                ' closes and disposes it.
                da.Fill(QueryDS)
            End Using
        Catch ex As Exception
            WriteLog("DB query failed: " & ex.Message & " (" & strSql & ")", 1)
            ' A fresh DataSet replaces one that Fill may have partly loaded before it failed. A
            ' failure therefore always reaches the caller with zero tables.
            QueryDS = New DataSet
        End Try
    End Function

    ''' <summary>
    ''' Runs a statement with parameters and returns the rows affected, or -1 on failure.
    ''' </summary>
    Private Function ExecSql(ByVal ConnString As String, ByVal DBType As String, ByVal strSql As String, ByVal ParamArray values() As Object) As Integer
        ' Returning from inside Using still disposes the connection after ExecuteNonQuery. Callers
        ' compare the result with > 0, so "no row matched" (0) and "failed" (-1) both read as
        ' False.
        Try
            Using cn As DbConnection = OpenDB(ConnString, DBType)
                Return NewCommand(cn, strSql, values).ExecuteNonQuery()
            End Using
        Catch ex As Exception
            WriteLog("DB update failed: " & ex.Message & " (" & strSql & ")", 1)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Gives Nothing both when the query failed (no table) and when it found nothing (no rows).
    ''' Txt, Num and Bool accept that Nothing, so callers can chain FirstRow straight into them.
    ''' </summary>
    Private Function FirstRow(ByVal ds As DataSet) As DataRow
        If ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then Return Nothing
        Return ds.Tables(0).Rows(0)
    End Function

    ''' <summary>
    ''' Gives "" for a Nothing row, an absent column or DBNull, so one missing column in an older
    ''' database does not stop a whole read.
    ''' </summary>
    Private Function Txt(ByVal inRow As DataRow, ByVal inCol As String) As String
        If inRow Is Nothing OrElse Not inRow.Table.Columns.Contains(inCol) OrElse IsDBNull(inRow(inCol)) Then Return ""
        Return inRow(inCol).ToString
    End Function

    ''' <summary>
    ''' Text that is not numeric, such as "" or "abc", gives 0. Otherwise CInt rounds, so "12.7"
    ''' becomes 13.
    ''' </summary>
    Private Function Num(ByVal inRow As DataRow, ByVal inCol As String) As Integer
        Dim s As String = Txt(inRow, inCol)
        If IsNumeric(s) Then Return CInt(s)
        Return 0
    End Function

    ''' <summary>
    ''' Access Yes/No values arrive as "True"/"False" text or as -1/0, and bit columns as numbers,
    ''' so both forms are accepted. For example, "-1" and "True" give True, while "0", "" and "no"
    ''' give False.
    ''' </summary>
    Private Function Bool(ByVal inRow As DataRow, ByVal inCol As String) As Boolean
        Dim s As String = Txt(inRow, inCol)
        If IsNumeric(s) Then Return CDbl(s) <> 0
        Return s.ToLower = "true"
    End Function

    ''' <summary>
    ''' Fills any DataSet query of the program: strSql is used as the caller built it.
    ''' </summary>
    Public Function getDataSet(ByVal strSql As String, ByVal ConnString As String, ByVal DBType As String) As DataSet
        ' The argument order differs from QueryDS. No parameters are bound here, so strSql must
        ' already contain its values as literal SQL text.
        Return QueryDS(ConnString, DBType, strSql)
    End Function

    ''' <summary>
    ''' Settings tables live in the database of indexConnString. Every settings call here uses the
    ''' type "access", so this string has to name an Access-provider database.
    ''' </summary>
    Private Function SettingsConn() As String
        Return indexConnString
    End Function

    ''' <summary>
    ''' An empty or Nothing audit type means the local Access audit file.
    ''' </summary>
    Private Function AuditType() As String
        If String.IsNullOrEmpty(IRSession.AuditDBType) Then Return "access"
        Return IRSession.AuditDBType
    End Function

    Private Function AuditConn() As String
        ' The comparison ignores case, so "Access" also selects the local file. Any other type
        ' uses the audit connection from the config.
        If AuditType.ToLower = "access" Then Return strAuditAccessConn
        Return strPrivacyAuditConn
    End Function

    ''' <summary>
    ''' The index DB of the current profile, chosen as LoadSearchFilters does.
    ''' </summary>
    Private Function IndexConn() As String
        ' Each index type gets a connection string in the form its engine expects. "sql" uses
        ' Server=, "ditc" uses Data Source=/Initial Catalog= (both are opened by SqlClient through
        ' IndexType), and "sp"/"mysql" use host=. Any other value, including "access", "odbc" or
        ' "", falls through to a Jet connection whose Data Source is IndexProps.IndexDBName.
        Select Case LCase(IndexProps.IndexDBType)
            Case "sql" : Return "Server=" & IndexProps.indexSQLServer & ";Database=" & IndexProps.indexSQLDBName & ";User ID=" & IndexProps.indexSQLLoginName & ";Password=" & IndexProps.indexSQLPassword & ";"
            Case "ditc" : Return "Data Source=" & IndexProps.indexSQLServer & "; Initial Catalog=" & IndexProps.indexSQLDBName & "; User id=" & IndexProps.indexSQLLoginName & "; Password=" & IndexProps.indexSQLPassword & ";"
            Case "sp", "mysql" : Return "host=" & IndexProps.indexSQLServer & ";Database=" & IndexProps.indexSQLDBName & ";User ID=" & IndexProps.indexSQLLoginName & ";Password=" & IndexProps.indexSQLPassword & ";"
        End Select
        Return "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & IndexProps.IndexDBName & "; User Id=; Password="
    End Function

    ''' <summary>
    ''' Matches the choice made in IndexConn, so each connection string is opened by the engine its
    ''' format was built for. A type IndexConn does not recognise becomes "access" here too.
    ''' </summary>
    Private Function IndexType() As String
        If LCase(IndexProps.IndexDBType) = "sql" OrElse LCase(IndexProps.IndexDBType) = "ditc" Then Return "sql"
        If LCase(IndexProps.IndexDBType) = "sp" OrElse LCase(IndexProps.IndexDBType) = "mysql" Then Return "mysql"
        Return "access"
    End Function

    ''' <summary>
    ''' A non-Access profile with a table name set uses that table. Access, or a blank table name,
    ''' uses "Documents". The name goes into the SQL text unquoted, because identifiers cannot be
    ''' bound as parameters.
    ''' </summary>
    Private Function IndexTable() As String
        If LCase(IndexProps.IndexDBType) <> "access" AndAlso IndexProps.indexTableName <> "" Then Return IndexProps.indexTableName
        Return "Documents"
    End Function
#End Region

#Region "Audit DB: processed documents"
    ''' <summary>
    ''' FileName is written to both FileName and SourceFile, so SourceFile holds the original name
    ''' until dbUpdateDocumentSourceFile changes it. CreatedDate is the local time at the insert.
    ''' UniqueID is the key that every later dbUpdateDocument* call and DBAddException use to find
    ''' this row.
    ''' </summary>
    Public Function DBAddDocumentProcessed(ByVal FileName As String, ByVal UserEmail As String, ByVal ProfileName As String, ByVal UniqueID As String,
                                           ByVal ParentID As String, ByVal PageCount As Integer, ByVal WorkFlow As String, ByVal DocType As String,
                                           ByVal LastStep As String, ByVal Status As String) As Boolean
        Return ExecSql(AuditConn, AuditType, "INSERT INTO DocsProcessed (FileName, SourceFile, UserEmail, ProfileName, UniqueID, ParentID, PagesProcessedCount, WorkFlow, DocType, LastStep, Status, CreatedDate) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11)",
                       FileName, FileName, UserEmail, ProfileName, UniqueID, ParentID, PageCount, WorkFlow, DocType, LastStep, Status, Now) > 0
    End Function

    ''' <summary>
    ''' Like the other updates below, this returns False both when no row has the GUID and when the
    ''' update fails; ExecSql has already logged any failure.
    ''' </summary>
    Public Function dbUpdateDocumentStatus(ByVal inGUID As String, ByVal Status As String, ByVal Description As String, ByVal ItemCount As Integer) As Boolean
        Return ExecSql(AuditConn, AuditType, "UPDATE DocsProcessed SET Status=@p0, Description=@p1, ItemCount=@p2 WHERE UniqueID=@p3", Status, Description, ItemCount, inGUID) > 0
    End Function

    ''' <summary>
    ''' Text mining and barcode mining (next function) write the same FileRename and FolderName
    ''' columns, so the later of the two calls decides them.
    ''' </summary>
    Public Function dbUpdateDocumentOCRMining(ByVal inGUID As String, ByVal ExtractedText As String, ByVal Confidence As String, ByVal FileRename As String, ByVal FolderName As String) As Boolean
        Return ExecSql(AuditConn, AuditType, "UPDATE DocsProcessed SET ExtractedText=@p0, OCRConfidence=@p1, FileRename=@p2, FolderName=@p3 WHERE UniqueID=@p4", ExtractedText, Confidence, FileRename, FolderName, inGUID) > 0
    End Function

    Public Function dbUpdateDocumentBarMining(ByVal inGUID As String, ByVal Barcodes As String, ByVal Confidence As String, ByVal FileRename As String, ByVal FolderName As String) As Boolean
        Return ExecSql(AuditConn, AuditType, "UPDATE DocsProcessed SET ExtractedBarcodes=@p0, BarcodeConfidence=@p1, FileRename=@p2, FolderName=@p3 WHERE UniqueID=@p4", Barcodes, Confidence, FileRename, FolderName, inGUID) > 0
    End Function

    Public Function dbUpdateDocumentType(ByVal inGUID As String, ByVal DocType As String, ByVal PageCount As Integer) As Boolean
        Return ExecSql(AuditConn, AuditType, "UPDATE DocsProcessed SET DocType=@p0, PagesProcessedCount=@p1 WHERE UniqueID=@p2", DocType, PageCount, inGUID) > 0
    End Function

    Public Function dbUpdateDocumentLastStep(ByVal inGUID As String, ByVal LastStep As String) As Boolean
        Return ExecSql(AuditConn, AuditType, "UPDATE DocsProcessed SET LastStep=@p0 WHERE UniqueID=@p1", LastStep, inGUID) > 0
    End Function

    Public Function dbUpdateDocumentDescription(ByVal inGUID As String, ByVal Description As String) As Boolean
        Return ExecSql(AuditConn, AuditType, "UPDATE DocsProcessed SET Description=@p0 WHERE UniqueID=@p1", Description, inGUID) > 0
    End Function

    ''' <summary>
    ''' Replaces the SourceFile that DBAddDocumentProcessed first set to the file name, together
    ''' with the status and item count.
    ''' </summary>
    Public Function dbUpdateDocumentSourceFile(ByVal inGUID As String, ByVal Status As String, ByVal SourceFile As String, ByVal ItemCount As Integer) As Boolean
        Return ExecSql(AuditConn, AuditType, "UPDATE DocsProcessed SET Status=@p0, SourceFile=@p1, ItemCount=@p2 WHERE UniqueID=@p3", Status, SourceFile, ItemCount, inGUID) > 0
    End Function

    ''' <summary>
    ''' Logs the exception and marks the document's row as an Exception, with the step in LastStep.
    ''' </summary>
    Public Sub DBAddException(ByVal inGUID As String, ByVal ExceptionType As String, ByVal ModuleName As String, ByVal Message As String)
        ' The message is logged before the database write, so it is kept even when the audit
        ' database cannot be reached; the ExecSql result is not checked. Description gets "type:
        ' message", for example "IOException: file locked".
        WriteLog("Exception " & ExceptionType & " in " & ModuleName & ": " & Message, 1)
        ExecSql(AuditConn, AuditType, "UPDATE DocsProcessed SET Status='Exception', LastStep=@p0, Description=@p1 WHERE UniqueID=@p2", ModuleName, ExceptionType & ": " & Message, inGUID)
    End Sub

    Public Function dbGetDocStatusCount(ByVal Status As String) As Integer
        ' A failed query and a status with no documents both reach Num as a Nothing row, so both
        ' give 0.
        Return Num(FirstRow(QueryDS(AuditConn, AuditType, "SELECT count(ID) AS SearchCount FROM DocsProcessed WHERE Status=@p0", Status)), "SearchCount")
    End Function

    ''' <summary>
    ''' Reads the stored results of a document in QA: file, profile, OCR text and confidence,
    ''' barcodes and their confidence; the description is the QA message.
    ''' </summary>
    Public Function dbGetQAFileResults(ByVal inGUID As String, ByRef SourceFile As String, ByRef ProfileName As String, ByRef ExtractedText As String,
                                       ByRef OCRConfidence As String, ByRef Barcodes As String, ByRef BarcodeConfidence As String,
                                       ByRef BarcodePositions As String, ByRef Message As String, ByVal QAConfidence As Integer) As Boolean
        ' A missing row returns False and leaves every ByRef argument as the caller passed it.
        ' BarcodePositions is always returned as "".
        Dim r As DataRow = FirstRow(QueryDS(AuditConn, AuditType, "SELECT * FROM DocsProcessed WHERE UniqueID=@p0", inGUID))
        If r Is Nothing Then Return False
        SourceFile = Txt(r, "SourceFile")
        ProfileName = Txt(r, "ProfileName")
        ExtractedText = Txt(r, "ExtractedText")
        OCRConfidence = Txt(r, "OCRConfidence")
        Barcodes = Txt(r, "ExtractedBarcodes")
        BarcodeConfidence = Txt(r, "BarcodeConfidence")
        BarcodePositions = ""
        Message = Txt(r, "Description")
        Return True
    End Function

    ''' <summary>
    ''' Lists the documents in QA under the tree's first node (Tag = document GUID) and returns
    ''' their count.
    ''' </summary>
    Public Function DBFillTreeWithQA(ByVal inTree As Object) As Integer
        ' The first node's children are cleared before the result is checked, so a failed query
        ' shows an empty list and returns 0. Each node reads "file (profile)"; for example,
        ' SourceFile "C:\in\a.pdf" with profile "Invoices" shows "a.pdf (Invoices)". inTree is
        ' late bound and is used through Nodes(0).Nodes.
        Dim ds As DataSet = QueryDS(AuditConn, AuditType, "SELECT UniqueID, SourceFile, ProfileName FROM DocsProcessed WHERE Status='QC' ORDER BY ID")
        inTree.Nodes(0).Nodes.Clear()
        If ds.Tables.Count = 0 Then Return 0
        For Each r As DataRow In ds.Tables(0).Rows
            Dim nd As New DevComponents.Tree.Node
            nd.Text = Path.GetFileName(Txt(r, "SourceFile")) & " (" & Txt(r, "ProfileName") & ")"
            nd.Tag = Txt(r, "UniqueID")
            inTree.Nodes(0).Nodes.Add(nd)
        Next
        Return ds.Tables(0).Rows.Count
    End Function

    ''' <summary>
    ''' QC documents in DocsProcessed are kept with the status 'Deleted', whereas their
    ''' FileInfractions rows, in QC or Releasing, are removed. Both statements run even when the
    ''' first one fails. An affected-row count of 0 is a success, not a failure.
    ''' </summary>
    Public Sub dbClearQCFiles()
        Dim docs As Integer = ExecSql(AuditConn, AuditType, "UPDATE DocsProcessed SET Status='Deleted' WHERE Status='QC'")
        Dim infractions As Integer = ExecSql(AuditConn, AuditType, "DELETE FROM FileInfractions WHERE Status='QC' OR Status='Releasing'")
        ' ExecSql logs a failure and returns -1; it is raised so the QC screen shows it and keeps its tree.
        If docs < 0 OrElse infractions < 0 Then Throw New Exception("The quality control files could not be cleared in the database.")
    End Sub

    ''' <summary>
    ''' Fills the QC index panel's text boxes (Tag = field name) from the stored "name=value|..." or
    ''' "|"-separated results, and colours a box whose confidence is below the QA threshold.
    ''' </summary>
    Public Sub DBDisplayQAResults(ByVal Results As String, ByVal Confidences As String, ByVal QAConfidence As Integer, ByVal inPanel As Control)
        ' The Nth TextBox, in the panel's Controls order, gets the Nth "|" item as it stands,
        ' including any "name=" part. Boxes beyond the values keep their text, and values beyond
        ' the boxes are ignored. For example, Results "A|B", Confidences "90|40" and QAConfidence
        ' 50 turn the second box MistyRose and leave the first box's colour alone. A confidence
        ' that is not numeric never changes the colour.
        Dim vals() As String = (Results & "").Split("|"c)
        Dim conf() As String = (Confidences & "").Split("|"c)
        Dim i As Integer = 0
        For Each c As Control In inPanel.Controls
            If TypeOf c Is TextBox Then
                If i < vals.Length Then c.Text = vals(i)
                If i < conf.Length AndAlso IsNumeric(conf(i)) AndAlso CInt(conf(i)) < QAConfidence Then c.BackColor = Color.MistyRose
                i += 1
            End If
        Next
    End Sub
#End Region

#Region "Audit DB: privacy"
    ''' <summary>
    ''' The default status 'Completed' keeps a file out of DBFillTreeWithQC, which lists only rows
    ''' in 'QC' or 'Releasing'. Passing one of those two statuses queues the file for review.
    ''' </summary>
    Public Function DBAddPrivacyInfraction(ByVal SourcePath As String, ByVal DestPath As String, ByVal UserEmail As String, ByVal InfractionCount As Integer,
                                           ByVal InfractionTypes As String, ByVal inGUID As String, Optional ByVal Status As String = "Completed") As Boolean
        Return ExecSql(AuditConn, AuditType, "INSERT INTO FileInfractions (SourcePath, DestPath, UserEmail, InfractionCount, InfractionTypes, UniqueID, Status, CreatedDate) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
                       SourcePath, DestPath, UserEmail, InfractionCount, InfractionTypes, inGUID, Status, Now) > 0
    End Function

    Public Function DBAddPrivacyDetails(ByVal ConnString As String, ByVal UserEmail As String, ByVal PrivScript As String, ByVal InfractionText As String,
                                        ByVal PageNumber As Integer, ByVal ItemCount As Integer, ByVal Location As String, ByVal FilePath As String, ByVal inGUID As String) As Boolean
        ' The caller supplies the connection string, but the engine comes from AuditType, so the
        ' string must be of the kind that the audit type names.
        Return ExecSql(ConnString, AuditType, "INSERT INTO DetailedINfractions (UserEmail, PrivScript, InfractionText, PageNumber, ItemCount, Location, FilePath, UniqueID, InspectionDate) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)",
                       UserEmail, PrivScript, InfractionText, PageNumber, ItemCount, Location, FilePath, inGUID, Now) > 0
    End Function

    ''' <summary>
    ''' One node per file with infractions since inDate whose user or path contains the search text:
    ''' Tag "User|email", DataKeyString "guid|path"; a child "Doc|email|path|guid" opens the file.
    ''' </summary>
    Public Sub FillNodeWithPrivacyInfractions(ByVal inTree As Object, ByVal ConnString As String, ByVal SearchText As String, ByVal inDate As Date)
        ' inDate.Date drops the time, so every infraction from midnight of that day onward is
        ' included. The search text is wrapped in % on both sides, so an empty search text gives
        ' "%%" and does not narrow the list.
        Dim ds As DataSet = QueryDS(ConnString, AuditType, "SELECT * FROM FileInfractions WHERE CreatedDate >= @p0 AND (UserEmail LIKE @p1 OR SourcePath LIKE @p1) ORDER BY CreatedDate DESC",
                                    inDate.Date, "%" & SearchText & "%")
        ' The tree's root collection itself is cleared, not the children of a first node as in the
        ' QC trees. A failed query therefore leaves the tree empty.
        inTree.Nodes.Clear()
        If ds.Tables.Count = 0 Then Exit Sub
        For Each r As DataRow In ds.Tables(0).Rows
            Dim nd As New DevComponents.AdvTree.Node
            nd.Text = Path.GetFileName(Txt(r, "SourcePath")) & " (" & Txt(r, "InfractionCount") & ")"
            nd.Tag = "User|" & Txt(r, "UserEmail")
            nd.DataKeyString = Txt(r, "UniqueID") & "|" & Txt(r, "SourcePath")
            Dim doc As New DevComponents.AdvTree.Node
            doc.Text = Txt(r, "InfractionTypes")
            doc.Tag = "Doc|" & Txt(r, "UserEmail") & "|" & Txt(r, "DestPath") & "|" & Txt(r, "UniqueID")
            nd.Nodes.Add(doc)
            inTree.Nodes.Add(nd)
        Next
    End Sub

    ''' <summary>
    ''' Lists a document's detailed infractions; "All" or a tile's type (its pattern name part).
    ''' </summary>
    Public Sub FillRTBWithDetailInfractions(ByVal inList As ListView, ByVal ConnString As String, ByVal inGUID As String, ByVal InfractionType As String)
        ' The comparison with "All" ignores case. Any other type narrows the list by substring;
        ' for example, "SSN" matches every PrivScript containing "SSN". Each item reads text,
        ' pattern, page, and its Tag holds the stored Location.
        Dim sql As String = "SELECT PrivScript, InfractionText, PageNumber, Location FROM DetailedINfractions WHERE UniqueID=@p0"
        If LCase(InfractionType) <> "all" Then sql &= " AND PrivScript LIKE @p1"
        Dim ds As DataSet = QueryDS(ConnString, AuditType, sql & " ORDER BY PageNumber", inGUID, "%" & InfractionType & "%")
        inList.Items.Clear()
        If ds.Tables.Count = 0 Then Exit Sub
        For Each r As DataRow In ds.Tables(0).Rows
            Dim itm As New ListViewItem(Txt(r, "InfractionText"))
            itm.SubItems.Add(Txt(r, "PrivScript"))
            itm.SubItems.Add(Txt(r, "PageNumber"))
            itm.Tag = Txt(r, "Location")
            inList.Items.Add(itm)
        Next
    End Sub

    ''' <summary>
    ''' Counts a document's infractions by kind, from the pattern names: SSN, card, e-mail,
    ''' domain/URL, and the rest.
    ''' </summary>
    Public Sub dbGetPrivacyDetails(ByVal ConnString As String, ByVal inGUID As String, ByRef numSSNs As Integer, ByRef numCards As Integer,
                                   ByRef numEmails As Integer, ByRef numDomains As Integer, ByRef numOthers As Integer)
        ' All five counts are reset first, so a failed query returns zeros rather than the
        ' caller's old values. Each row counts once, under the first test it passes, so the order
        ' of tests decides. For example, "Zip code" contains "ip" and counts as a domain, and a
        ' name containing both "card" and "mail" counts as a card.
        numSSNs = 0 : numCards = 0 : numEmails = 0 : numDomains = 0 : numOthers = 0
        Dim ds As DataSet = QueryDS(ConnString, AuditType, "SELECT PrivScript FROM DetailedINfractions WHERE UniqueID=@p0", inGUID)
        If ds.Tables.Count = 0 Then Exit Sub
        For Each r As DataRow In ds.Tables(0).Rows
            Dim s As String = Txt(r, "PrivScript").ToLower
            If s.Contains("ssn") OrElse s.Contains("social") Then
                numSSNs += 1
            ElseIf s.Contains("card") OrElse s.Contains("ccard") Then
                numCards += 1
            ElseIf s.Contains("mail") Then
                numEmails += 1
            ElseIf s.Contains("url") OrElse s.Contains("domain") OrElse s.Contains("ip") Then
                numDomains += 1
            Else
                numOthers += 1
            End If
        Next
    End Sub

    Public Sub dbGetPrivacyStringsByGUID(ByVal ConnString As String, ByVal inGUID As String, ByRef PageCount As Integer)
        ' With no rows, max() returns NULL, Txt reads it as "" and Num as 0, so PageCount is 0.
        PageCount = Num(FirstRow(QueryDS(ConnString, AuditType, "SELECT max(PageNumber) AS Pages FROM DetailedINfractions WHERE UniqueID=@p0", inGUID)), "Pages")
    End Sub

    ''' <summary>
    ''' Lists the files waiting for QC and for release under the tree's first node and returns the
    ''' total; QCCount and ReleasingCount return the two counts.
    ''' </summary>
    Public Function DBFillTreeWithQC(ByVal inTree As Object, ByRef QCCount As Integer, ByRef ReleasingCount As Integer) As Integer
        ' The counts are reset before the query, so a failed query returns 0 for both. Any row
        ' whose status is not exactly "QC" is counted as releasing; the query returns only QC and
        ' Releasing rows.
        QCCount = 0 : ReleasingCount = 0
        Dim ds As DataSet = QueryDS(AuditConn, AuditType, "SELECT UniqueID, SourcePath, DestPath, Status FROM FileInfractions WHERE Status='QC' OR Status='Releasing' ORDER BY ID")
        inTree.Nodes(0).Nodes.Clear()
        If ds.Tables.Count = 0 Then Return 0
        For Each r As DataRow In ds.Tables(0).Rows
            If Txt(r, "Status") = "QC" Then QCCount += 1 Else ReleasingCount += 1
            Dim nd As New DevComponents.Tree.Node
            nd.Text = Path.GetFileName(Txt(r, "SourcePath"))
            nd.Tag = Txt(r, "UniqueID")
            inTree.Nodes(0).Nodes.Add(nd)
        Next
        Return QCCount + ReleasingCount
    End Function

    Public Function dbUpdateQCStatus(ByVal inGUID As String, ByVal Status As String, ByVal QCUser As String) As Boolean
        ' QCDate is stamped with the local time of the status change. Only FileInfractions rows
        ' change; DocsProcessed is not touched.
        Return ExecSql(AuditConn, AuditType, "UPDATE FileInfractions SET Status=@p0, QCDate=@p1 WHERE UniqueID=@p2", Status, Now, inGUID) > 0
    End Function

    Public Function DBUpdateQCDest(ByVal inGUID As String, ByVal DestPath As String) As Boolean
        Return ExecSql(AuditConn, AuditType, "UPDATE FileInfractions SET DestPath=@p0 WHERE UniqueID=@p1", DestPath, inGUID) > 0
    End Function

    ''' <summary>
    ''' The file to review (the saved, redacted copy when there is one) and its infraction types.
    ''' </summary>
    Public Function dbGetFileInfractions(ByVal inGUID As String, ByRef FilePath As String, ByRef Message As String) As Boolean
        Dim r As DataRow = FirstRow(QueryDS(AuditConn, AuditType, "SELECT * FROM FileInfractions WHERE UniqueID=@p0", inGUID))
        If r Is Nothing Then Return False
        ' An empty DestPath falls back to SourcePath, so a file that has not yet been copied is
        ' reviewed at its source.
        FilePath = If(Txt(r, "DestPath") <> "", Txt(r, "DestPath"), Txt(r, "SourcePath"))
        Message = Txt(r, "InfractionTypes")
        Return True
    End Function
#End Region

#Region "Settings DB: privacy patterns and workflows"
    Public Function DBAddPrivacyScript(ByVal PatternName As String, ByVal WorkflowName As String, ByVal Description As String, ByVal RedactionScript As String,
                                       ByVal Active As Boolean, ByVal Visible As Boolean, ByVal Masking As String) As Boolean
        ' Active and Visible are bound as Boolean parameters, which Access stores in its Yes/No
        ' columns.
        Return ExecSql(SettingsConn, "access", "INSERT INTO PrivacyScripts (PatternName, WorkflowName, Description, RedactionScript, Active, Visible, Masking) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                       PatternName, WorkflowName, Description, RedactionScript, Active, Visible, Masking) > 0
    End Function

    Public Function DBUpdatePrivacyScript(ByVal OldName As String, ByVal PatternName As String, ByVal Description As String, ByVal RedactionScript As String,
                                          ByVal Active As Boolean, ByVal Visible As Boolean, ByVal Masking As String) As Boolean
        ' The row is found by its old name, so the pattern can be renamed here; its WorkflowName
        ' is kept. PatternName is the key that the deletes, reads and Active updates of this
        ' region use, so two patterns with the same name are changed together.
        Return ExecSql(SettingsConn, "access", "UPDATE PrivacyScripts SET PatternName=@p0, Description=@p1, RedactionScript=@p2, Active=@p3, Visible=@p4, Masking=@p5 WHERE PatternName=@p6",
                       PatternName, Description, RedactionScript, Active, Visible, Masking, OldName) > 0
    End Function

    Public Function oadbDeleteScript(ByVal PatternName As String) As Boolean
        Return ExecSql(SettingsConn, "access", "DELETE FROM PrivacyScripts WHERE PatternName=@p0", PatternName) > 0
    End Function

    Public Function dbGetPrivacyData(ByVal PatternName As String, ByRef outName As String, ByRef Description As String, ByRef Masking As String,
                                     ByRef RedactionScript As String, ByVal chkActive As Object, ByVal chkVisible As Object) As Boolean
        ' chkActive and chkVisible are late bound; any objects with a Boolean Checked property
        ' work. A missing pattern returns False and leaves them unchanged.
        Dim r As DataRow = FirstRow(QueryDS(SettingsConn, "access", "SELECT * FROM PrivacyScripts WHERE PatternName=@p0", PatternName))
        If r Is Nothing Then Return False
        outName = Txt(r, "PatternName")
        Description = Txt(r, "Description")
        Masking = Txt(r, "Masking")
        RedactionScript = Txt(r, "RedactionScript")
        chkActive.Checked = Bool(r, "Active")
        chkVisible.Checked = Bool(r, "Visible")
        Return True
    End Function

    ''' <summary>
    ''' Binds the combo to the workflow's patterns: it shows each pattern name, and its SelectedValue
    ''' is the pattern's regex.
    ''' </summary>
    Public Sub dbGetPrivacyStrings(ByVal inCombo As Object, ByVal WorkflowName As String)
        Dim ds As DataSet = QueryDS(SettingsConn, "access", "SELECT PatternName, RedactionScript FROM PrivacyScripts WHERE WorkflowName=@p0 ORDER BY PatternName", WorkflowName)
        ' A combo bound to a DataSource refuses Items.Clear, so the binding is removed first.
        ' DisplayMember and ValueMember are set before DataSource so that the binding uses them
        ' from the start. A failed query leaves the combo unbound and empty.
        inCombo.DataSource = Nothing
        inCombo.Items.Clear()
        If ds.Tables.Count = 0 Then Exit Sub
        inCombo.DisplayMember = "PatternName"
        inCombo.ValueMember = "RedactionScript"
        inCombo.DataSource = ds.Tables(0)
    End Sub

    Public Sub dbGetPrivacyTypes(ByVal inCombo As Object)
        ' Builds the workflow list from the distinct WorkflowName values of the patterns
        ' themselves, each name once, in sorted order.
        Dim ds As DataSet = QueryDS(SettingsConn, "access", "SELECT DISTINCT WorkflowName FROM PrivacyScripts ORDER BY WorkflowName")
        inCombo.Items.Clear()
        If ds.Tables.Count = 0 Then Exit Sub
        For Each r As DataRow In ds.Tables(0).Rows
            inCombo.Items.Add(Txt(r, "WorkflowName"))
        Next
    End Sub

    ''' <summary>
    ''' Replaces the group's controls with one check box per visible pattern of the workflow, as the
    ''' inspection reads them: Text and AccessibleDescription the pattern name, Tag its regex,
    ''' Checked whether it is active.
    ''' </summary>
    Public Sub dbBuildPrivacyUI(ByVal inGroup As Control, ByVal WorkflowName As String)
        ' On a failed query the group keeps its old controls. A successful query with no visible
        ' patterns clears the group. Boxes are placed 24 px apart from y = 20, so the third box is
        ' at y = 68. Visible<>0 accepts Access -1 as well as a bit value of 1.
        Dim ds As DataSet = QueryDS(SettingsConn, "access", "SELECT PatternName, RedactionScript, Active FROM PrivacyScripts WHERE WorkflowName=@p0 AND Visible<>0 ORDER BY PatternName", WorkflowName)
        If ds.Tables.Count = 0 Then Exit Sub
        inGroup.Controls.Clear()
        Dim i As Integer = 0
        For Each r As DataRow In ds.Tables(0).Rows
            Dim chk As New DevComponents.DotNetBar.Controls.CheckBoxX
            chk.Text = Txt(r, "PatternName")
            chk.AccessibleDescription = Txt(r, "PatternName")
            chk.Tag = Txt(r, "RedactionScript")
            chk.Checked = Bool(r, "Active")
            chk.Width = 200
            chk.Location = New Point(6, 20 + i * 24)
            inGroup.Controls.Add(chk)
            i += 1
        Next
    End Sub

    ''' <summary>
    ''' Stores whether each pattern check box of the group is ticked as the pattern's Active flag.
    ''' </summary>
    Public Sub dbSavePrivacySettings(ByVal inGroup As Control)
        ' Only CheckBoxX controls with an AccessibleDescription are saved, which matches the boxes
        ' that dbBuildPrivacyUI creates. The pattern is found by AccessibleDescription, not by
        ' Text, so changing a box's caption does not change the row it saves to. Each box is its
        ' own statement, so one failure is logged and the loop goes on.
        For Each c As Control In inGroup.Controls
            If TypeOf c Is DevComponents.DotNetBar.Controls.CheckBoxX AndAlso c.AccessibleDescription <> "" Then
                ExecSql(SettingsConn, "access", "UPDATE PrivacyScripts SET Active=@p0 WHERE PatternName=@p1", CType(c, DevComponents.DotNetBar.Controls.CheckBoxX).Checked, c.AccessibleDescription)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Stores the program-wide audit switches as given (-1 ticked, 0 not) and the privacy control
    ''' method in the one AuditSettings row, and applies them to the session.
    ''' </summary>
    Public Sub dbSaveGlobalAuditSettings(ByVal AuditInfractions As Integer, ByVal AuditDetails As Integer, ByVal PrivacyMethod As Integer)
        ' The session takes the new values before the write, so they apply for this run even if
        ' the database write fails.
        IRSession.AuditInfractions = AuditInfractions <> 0
        IRSession.AuditDetails = AuditDetails <> 0
        IRSession.PrivacyMethod = PrivacyMethod
        ' The UPDATE has no WHERE clause and sets every row. It reports 0 only when the table is
        ' empty, and only then is the single row inserted. A failed update (-1) inserts nothing.
        If ExecSql(SettingsConn, "access", "UPDATE AuditSettings SET AuditInfractions=@p0, AuditDetails=@p1, PrivacyMethod=@p2", AuditInfractions, AuditDetails, PrivacyMethod) = 0 Then
            ExecSql(SettingsConn, "access", "INSERT INTO AuditSettings (AuditInfractions, AuditDetails, PrivacyMethod) VALUES (@p0, @p1, @p2)", AuditInfractions, AuditDetails, PrivacyMethod)
        End If
    End Sub

    ' A workflow's tasks as both readers name their columns: the worker (PatternName, Masking,
    ' RedactionScript, Replacement) and the watch form (TaskName, Tasktype, RedactionMethod, TaskParams).
    Private Const WorkflowSelect As String = "SELECT ID, PatternName, WorkflowName, Masking, RedactionScript, Replacement, PatternName AS TaskName, Tasktype, Masking AS RedactionMethod, RedactionScript AS TaskParams FROM PrivacyScripts"

    ''' <summary>
    ''' The active patterns of a workflow (PatternName, Masking, RedactionScript, Replacement).
    ''' </summary>
    Public Function DBLoadWorkFlowTaskstoDataSet(ByVal WorkflowName As String) As DataSet
        ' Only active patterns are returned, ordered by ID so that tasks run in the order they
        ' were entered. Each row carries both column sets of WorkflowSelect.
        Return QueryDS(SettingsConn, "access", WorkflowSelect & " WHERE WorkflowName=@p0 AND Active<>0 ORDER BY ID", WorkflowName)
    End Function

    ''' <summary>
    ''' The patterns named in a comma-separated task list (such as "ssn,ccard,email"), whatever
    ''' their workflow.
    ''' </summary>
    Public Function DBCreateWorkFlowDataset(ByVal RedactTasks As String) As DataSet
        ' Every pattern is loaded and the unnamed ones are removed on the client. Select() returns
        ' a copy of the rows, so deleting while iterating is allowed, and AcceptChanges then drops
        ' the deleted rows for good. Names match whole, trimmed and case-insensitively; for
        ' example, "SSN, email" keeps patterns named "ssn" or "Email", but not "ccard" or "ssn2".
        ' Patterns with the same name in different workflows are all kept.
        Dim ds As DataSet = QueryDS(SettingsConn, "access", WorkflowSelect & " ORDER BY ID")
        If ds.Tables.Count = 0 Then Return ds
        Dim tasks As New List(Of String)
        For Each t As String In (RedactTasks & "").ToLower.Split(","c)
            If t.Trim <> "" Then tasks.Add(t.Trim)
        Next
        For Each r As DataRow In ds.Tables(0).Select()
            If Not tasks.Contains(Txt(r, "PatternName").ToLower) Then r.Delete()
        Next
        ds.AcceptChanges()
        Return ds
    End Function
#End Region

#Region "Settings DB: document types"
    ''' <summary>
    ''' Loads every document type into ProfileDataSet.
    ''' </summary>
    Public Sub LoadProfileSettings()
        ProfileDataSet = QueryDS(SettingsConn, "access", "SELECT * FROM DocType ORDER BY DocClassName")
        ' On a failure an empty table is added, so callers that read ProfileDataSet.Tables(0) get
        ' no rows instead of an exception.
        If ProfileDataSet.Tables.Count = 0 Then ProfileDataSet.Tables.Add(New DataTable)
    End Sub

    ''' <summary>
    ''' Reads one document type and its zones into inProps; False when there is no such type.
    ''' </summary>
    Public Function LoadProfileDBSettings(ByVal ProfileName As String, ByRef inProps As MiningDef) As Boolean
        ' A missing type returns False before inProps is touched, so the caller's previous values
        ' remain.
        Dim r As DataRow = FirstRow(QueryDS(SettingsConn, "access", "SELECT * FROM DocType WHERE DocClassName=@p0", ProfileName))
        If r Is Nothing Then Return False
        With inProps
            .DocumentType = Txt(r, "DocClassName")
            .SampleFile = Txt(r, "SampleFile")
            .SourceFolder = Txt(r, "SourceFolder")
            .DestinationFolder = Txt(r, "DestinationFolder")
            .BackupFolder = Txt(r, "BackupFolder")
            .FileRenameString = Txt(r, "FileRenameString")
            .FolderString = Txt(r, "FolderString")
            .WorkflowName = Txt(r, "WorkflowName")
            .BarcodeMining = Bool(r, "MineBarcodes")
            .TextMining = Bool(r, "MineText")
            .SearchablePDF = Bool(r, "SearchablePDF")
            .SplitFiles = Bool(r, "SplitFiles")
            .SaveXML = Bool(r, "SaveXML")
            .SaveCSV = Bool(r, "SaveCSV")
            .MoveToBackup = Bool(r, "MoveToBackup")
            .RejectOnQAIssues = Bool(r, "RejectOnQAIssues")
            .SaveToDITClouds = Bool(r, "SaveToDITClouds")
            .WatchDITC = Bool(r, "WatchDITC")
            .emailFile = Bool(r, "EmailFile")
            .QAConfidence = Num(r, "QAConfidence")
            .SplitCount = Num(r, "SplitCount")
            .AnchorString = Txt(r, "AnchorString")
            ' HasAnchorString follows from the text: any non-empty anchor string turns it on.
            .HasAnchorString = .AnchorString <> ""
            .AnchorLeft = Num(r, "AnchorLeft")
            .AnchorTop = Num(r, "AnchorTop")
            .AnchorROI = New Rectangle(Num(r, "AnchorX"), Num(r, "AnchorY"), Num(r, "AnchorWidth"), Num(r, "AnchorHeight"))
        End With
        ' Zones use indexes 1 to 5 of Fields. A shorter or Nothing array is resized to 11 elements
        ' (0..10), and Preserve keeps the entries it already had.
        If inProps.Fields Is Nothing OrElse inProps.Fields.Length < 6 Then ReDim Preserve inProps.Fields(10)
        ' Zones 1 to 5 are reset before they are read, so a zone that the new profile lacks does
        ' not keep the previous profile's settings.
        For i As Integer = 1 To 5
            inProps.Fields(i) = New structTextMining
        Next
        Dim zs As DataSet = QueryDS(SettingsConn, "access", "SELECT * FROM DocTypeZones WHERE DocClassName=@p0", ProfileName)
        If zs.Tables.Count > 0 Then
            For Each z As DataRow In zs.Tables(0).Rows
                Dim n As Integer = Num(z, "ZoneNumber")
                ' Zone numbers outside 1 to 5 are ignored. If two rows have the same number, the
                ' later row read wins.
                If n >= 1 AndAlso n <= 5 Then
                    inProps.Fields(n).Name = Txt(z, "FieldName")
                    inProps.Fields(n).zoneLocation = Txt(z, "ZoneLocation")
                    inProps.Fields(n).RegexRule = Txt(z, "RegexRule")
                    inProps.Fields(n).ocrChars = Txt(z, "OCRChars")
                    inProps.Fields(n).OCRRegion = Txt(z, "OCRRegion")
                    inProps.Fields(n).Page = Num(z, "Page")
                End If
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' The backup folder of a profile, for the worker's log; "" for an unknown profile.
    ''' </summary>
    Public Function LoadProfileDBSettingsWriteThredLog(ByVal ProfileName As String) As String
        Dim r As DataRow = FirstRow(QueryDS(SettingsConn, "access", "SELECT BackupFolder FROM DocType WHERE DocClassName=@p0", ProfileName))
        ' An unknown profile is logged to the worker's log, and Txt on the Nothing row then
        ' returns "".
        If r Is Nothing Then clsWorkerThread.WriteThreadLog("Profile " & ProfileName & " not found", 1)
        Return Txt(r, "BackupFolder")
    End Function

    ''' <summary>
    ''' Creates a document type with its settings and zones; False when it exists or the insert fails.
    ''' </summary>
    Public Function DBCreateProfileSettings(ByVal ProfileName As String, ByVal SampleFile As String, ByVal inProps As MiningDef) As Boolean
        ' The existence check comes first, so an existing type returns False without writing. Only
        ' the name is inserted here; DBUpdateProfileSettings fills the rest. If that update fails,
        ' the name-only row remains and the result is False.
        If FirstRow(QueryDS(SettingsConn, "access", "SELECT ID FROM DocType WHERE DocClassName=@p0", ProfileName)) IsNot Nothing Then Return False
        If ExecSql(SettingsConn, "access", "INSERT INTO DocType (DocClassName) VALUES (@p0)", ProfileName) <= 0 Then Return False
        Return DBUpdateProfileSettings(ProfileName, SampleFile, inProps)
    End Function

    Public Function DBUpdateProfileSettings(ByVal ProfileName As String, ByVal SampleFile As String, ByVal inProps As MiningDef) As Boolean
        With inProps
            ' The 28 values bind @p0 to @p27 in the order written, so any new column must go into
            ' the SQL text and the value list at the same position. SampleFile & "" turns Nothing
            ' into "". No matching row (0) returns False before the zones are touched.
            If ExecSql(SettingsConn, "access", "UPDATE DocType SET SampleFile=@p0, SourceFolder=@p1, DestinationFolder=@p2, BackupFolder=@p3, FileRenameString=@p4, FolderString=@p5, WorkflowName=@p6, " &
                       "MineBarcodes=@p7, MineText=@p8, SearchablePDF=@p9, SplitFiles=@p10, SaveXML=@p11, SaveCSV=@p12, MoveToBackup=@p13, RejectOnQAIssues=@p14, SaveToDITClouds=@p15, WatchDITC=@p16, " &
                       "EmailFile=@p17, QAConfidence=@p18, SplitCount=@p19, AnchorString=@p20, AnchorLeft=@p21, AnchorTop=@p22, AnchorX=@p23, AnchorY=@p24, AnchorWidth=@p25, AnchorHeight=@p26 WHERE DocClassName=@p27",
                       SampleFile & "", .SourceFolder, .DestinationFolder, .BackupFolder, .FileRenameString, .FolderString, .WorkflowName, .BarcodeMining, .TextMining, .SearchablePDF,
                       .SplitFiles, .SaveXML, .SaveCSV, .MoveToBackup, .RejectOnQAIssues, .SaveToDITClouds, .WatchDITC, .emailFile, .QAConfidence, .SplitCount, .AnchorString,
                       .AnchorLeft, .AnchorTop, .AnchorROI.X, .AnchorROI.Y, .AnchorROI.Width, .AnchorROI.Height, ProfileName) <= 0 Then Return False
        End With
        ' Zones are replaced as a whole: every row of the type is deleted and then rewritten from
        ' Fields. For example, an 11-element Fields writes zones 1 to 5, even the empty ones,
        ' while a 3-element Fields writes only zones 1 and 2. Failures of single inserts are
        ' logged and do not change the result.
        ExecSql(SettingsConn, "access", "DELETE FROM DocTypeZones WHERE DocClassName=@p0", ProfileName)
        If inProps.Fields IsNot Nothing Then
            For i As Integer = 1 To Math.Min(5, inProps.Fields.Length - 1)
                With inProps.Fields(i)
                    ExecSql(SettingsConn, "access", "INSERT INTO DocTypeZones (DocClassName, ZoneNumber, FieldName, ZoneLocation, RegexRule, OCRChars, OCRRegion, Page) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
                            ProfileName, i, .Name, .zoneLocation, .RegexRule, .ocrChars, .OCRRegion, .Page)
                End With
            Next
        End If
        Return True
    End Function

    Public Function DBDeleteProfileSetting(ByVal ProfileName As String) As Boolean
        ' Zones go first so that none are left without their type. The result reflects only the
        ' DocType delete.
        ExecSql(SettingsConn, "access", "DELETE FROM DocTypeZones WHERE DocClassName=@p0", ProfileName)
        Return ExecSql(SettingsConn, "access", "DELETE FROM DocType WHERE DocClassName=@p0", ProfileName) > 0
    End Function

    ''' <summary>
    ''' Stores one zone's OCR characters, field name and regex rule (zone 1 to 5).
    ''' </summary>
    Public Function DBUpdateZoneSettings(ByVal ProfileName As String, ByVal ZoneNumber As Integer, ByVal OCRChars As String, ByVal FieldName As String, ByVal RegexRule As String) As Boolean
        ' An existing zone is updated; otherwise one is inserted without ZoneLocation, OCRRegion
        ' or Page, which then stay empty until DBUpdateProfileSettings rewrites the zones.
        If ExecSql(SettingsConn, "access", "UPDATE DocTypeZones SET OCRChars=@p0, FieldName=@p1, RegexRule=@p2 WHERE DocClassName=@p3 AND ZoneNumber=@p4", OCRChars, FieldName, RegexRule, ProfileName, ZoneNumber) > 0 Then Return True
        Return ExecSql(SettingsConn, "access", "INSERT INTO DocTypeZones (DocClassName, ZoneNumber, FieldName, RegexRule, OCRChars) VALUES (@p0, @p1, @p2, @p3, @p4)", ProfileName, ZoneNumber, FieldName, RegexRule, OCRChars) > 0
    End Function

    ''' <summary>
    ''' Stores a profile's mining settings (creating the type when new); the barcode settings live in
    ''' the profile's INI file.
    ''' </summary>
    Public Function DBUpdateDocTypeProps(ByVal ProfileName As String, ByVal inProps As MiningDef, ByVal inBarProps As structBarcode) As Boolean
        ' DBCreateProfileSettings returns False both for an existing type and for a failed insert,
        ' and either case falls through to the update. A new type has already been fully written
        ' by the update inside the create.
        If DBCreateProfileSettings(ProfileName, inProps.SampleFile, inProps) Then Return True
        Return DBUpdateProfileSettings(ProfileName, inProps.SampleFile, inProps)
    End Function
#End Region

#Region "Settings DB: cloud storage"
    Public Function DBAddCloudStorage(ByVal CloudName As String, ByVal CloudType As String, ByVal IOType As String, ByVal Field1 As String, ByVal Field2 As String, ByVal Field3 As String, ByVal Field4 As String) As Boolean
        ' Field1 to Field4 are stored without interpretation; what they mean depends on CloudType.
        Return ExecSql(SettingsConn, "access", "INSERT INTO CloudStorage (CloudName, CloudType, IOType, Field1, Field2, Field3, Field4) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                       CloudName, CloudType, IOType, Field1, Field2, Field3, Field4) > 0
    End Function

    Public Function DBUpdateCloudStorage(ByVal CloudID As Object, ByVal CloudName As String, ByVal CloudType As String, ByVal IOType As String, ByVal Field1 As String, ByVal Field2 As String, ByVal Field3 As String, ByVal Field4 As String) As Boolean
        ' CInt(CloudID) runs while the arguments are evaluated, outside ExecSql's Try, so a
        ' non-numeric ID such as "" throws to the caller instead of being logged. "7" becomes 7.
        Return ExecSql(SettingsConn, "access", "UPDATE CloudStorage SET CloudName=@p0, CloudType=@p1, IOType=@p2, Field1=@p3, Field2=@p4, Field3=@p5, Field4=@p6 WHERE ID=@p7",
                       CloudName, CloudType, IOType, Field1, Field2, Field3, Field4, CInt(CloudID)) > 0
    End Function

    Public Function DBDeleteCloudStorageByIndex(ByVal CloudID As Object) As Boolean
        Return ExecSql(SettingsConn, "access", "DELETE FROM CloudStorage WHERE ID=@p0", CInt(CloudID)) > 0
    End Function

    ''' <summary>
    ''' One row per connection: its ID, then name, type and I/O type (source/destination); Tag = ID.
    ''' </summary>
    Public Sub dbFillLVwithCloudStorage(ByVal inList As ListView, ByVal ConnString As String)
        ' The caller's connection string is opened as Access. The ID appears both as the first
        ' column and as the Tag, and dbGetCloudStorageData and the delete and update calls take
        ' that ID.
        Dim ds As DataSet = QueryDS(ConnString, "access", "SELECT * FROM CloudStorage ORDER BY CloudName")
        inList.Items.Clear()
        If ds.Tables.Count = 0 Then Exit Sub
        For Each r As DataRow In ds.Tables(0).Rows
            Dim itm As New ListViewItem(Txt(r, "ID"))
            itm.SubItems.Add(Txt(r, "CloudName"))
            itm.SubItems.Add(Txt(r, "CloudType"))
            itm.SubItems.Add(Txt(r, "IOType"))
            itm.Tag = Txt(r, "ID")
            inList.Items.Add(itm)
        Next
    End Sub

    Public Function dbGetCloudStorageData(ByVal CloudID As Object, ByRef CloudType As String, ByRef Field1 As String, ByRef Field2 As String, ByRef Field3 As String, ByRef Field4 As String) As Boolean
        ' A missing ID returns False and leaves the ByRef values unchanged.
        Dim r As DataRow = FirstRow(QueryDS(SettingsConn, "access", "SELECT * FROM CloudStorage WHERE ID=@p0", CInt(CloudID)))
        If r Is Nothing Then Return False
        CloudType = Txt(r, "CloudType") : Field1 = Txt(r, "Field1") : Field2 = Txt(r, "Field2") : Field3 = Txt(r, "Field3") : Field4 = Txt(r, "Field4")
        Return True
    End Function

    ''' <summary>
    ''' Lists the names of the cloud connections of one I/O type ("Source" or "Destination").
    ''' </summary>
    Public Sub DBLoadCloudSourcestoComboBox(ByVal inCombo As Object, ByVal IOType As String)
        ' IOType is compared as stored, for example "Source" or "Destination", so a list for one
        ' direction never shows connections of the other.
        Dim ds As DataSet = QueryDS(SettingsConn, "access", "SELECT CloudName FROM CloudStorage WHERE IOType=@p0 ORDER BY CloudName", IOType)
        inCombo.Items.Clear()
        If ds.Tables.Count = 0 Then Exit Sub
        For Each r As DataRow In ds.Tables(0).Rows
            inCombo.Items.Add(Txt(r, "CloudName"))
        Next
    End Sub

    Public Function dbGetCloudStorageDatabyName(ByVal CloudName As String, ByRef CloudType As String, ByRef Field1 As String, ByRef Field2 As String, ByRef Field3 As String, ByRef Field4 As String) As Boolean
        ' When names repeat, FirstRow returns the first row the database gives.
        Dim r As DataRow = FirstRow(QueryDS(SettingsConn, "access", "SELECT * FROM CloudStorage WHERE CloudName=@p0", CloudName))
        If r Is Nothing Then Return False
        CloudType = Txt(r, "CloudType") : Field1 = Txt(r, "Field1") : Field2 = Txt(r, "Field2") : Field3 = Txt(r, "Field3") : Field4 = Txt(r, "Field4")
        Return True
    End Function
#End Region

#Region "Index profiles, index DB and search filters"
    ''' <summary>
    ''' Reads the named index profile (Connections row of the settings file) into inProps.
    ''' </summary>
    Public Function LoadIndexProfileConnection(ByVal ProfileName As String, ByRef inProps As IndexingDef) As Boolean
        ' This opens SettingDatabaseFile directly rather than going through SettingsConn.
        ' IndexConn, IndexType and IndexTable later read the same fields from IndexProps, so
        ' DBType, server, database and table name decide where indexed documents are written.
        Dim r As DataRow = FirstRow(QueryDS("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & SettingDatabaseFile & "; User Id=; Password=;", "access",
                                            "SELECT * FROM Connections WHERE ConnectionName=@p0", ProfileName))
        If r Is Nothing Then Return False
        inProps.IndexProfileName = ProfileName
        inProps.IndexDBType = Txt(r, "DBType")
        inProps.indexSQLServer = Txt(r, "ServerName")
        inProps.indexSQLDBName = Txt(r, "DatabaseName")
        inProps.indexSQLLoginName = Txt(r, "LoginName")
        inProps.indexSQLPassword = Txt(r, "LoginPassword")
        inProps.indexDSNName = Txt(r, "DSNName")
        inProps.indexTableName = Txt(r, "TableName")
        inProps.IndexDBName = Txt(r, "AccessDB")
        inProps.IndexUsingInternalProfiles = Bool(r, "InternalProfiles")
        Return True
    End Function

    ''' <summary>
    ''' Loads the fields of the current index profile into IndexDataSet, in display order; False
    ''' when the profile has none.
    ''' </summary>
    Public Function LoadIndexSettings() As Boolean
        ' The fields are selected by IndexProps.IndexProfileName, so that name must already be
        ' set, as LoadIndexProfileConnection does for the props it fills. A failed query and a
        ' profile without fields both return False.
        IndexDataSet = QueryDS("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & SettingDatabaseFile & "; User Id=; Password=;", "access",
                               "SELECT * FROM dbindex WHERE IndexName=@p0 ORDER BY DisplayOrder", IndexProps.IndexProfileName)
        Return IndexDataSet.Tables.Count > 0 AndAlso IndexDataSet.Tables(0).Rows.Count > 0
    End Function

    ''' <summary>
    ''' The drop-down fields of the profile are the navigation fields.
    ''' </summary>
    Public Sub loadIndexDropDownFields(ByVal inCombo As Object)
        inCombo.Items.Clear()
        If IndexDataSet Is Nothing OrElse IndexDataSet.Tables.Count = 0 Then Exit Sub
        For Each r As DataRow In IndexDataSet.Tables(0).Rows
            ' InputBoxType is matched by prefix, ignoring case, so "DropDown" and "dropdownlist"
            ' both count. The first field found is preselected.
            If LCase(Txt(r, "InputBoxType")).StartsWith("dropdown") Then inCombo.Items.Add(Txt(r, "FieldName"))
        Next
        If inCombo.Items.Count > 0 Then inCombo.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' The shown text fields of the profile as "a|b|c".
    ''' </summary>
    Public Function loadIndexTextFields() As String
        Dim names As New List(Of String)
        If IndexDataSet IsNot Nothing AndAlso IndexDataSet.Tables.Count > 0 Then
            For Each r As DataRow In IndexDataSet.Tables(0).Rows
                ' A field is listed when ShowUI is true and it is not a drop-down. For example,
                ' Name (shown), Date (shown) and Region (drop-down) give "Name|Date". Before
                ' LoadIndexSettings has run, the result is "".
                If Bool(r, "ShowUI") AndAlso Not LCase(Txt(r, "InputBoxType")).StartsWith("dropdown") Then names.Add(Txt(r, "FieldName"))
            Next
        End If
        Return String.Join("|", names)
    End Function

    ''' <summary>
    ''' Fills the combo with the distinct field names stored in dbindex, up to MaxItems.
    ''' </summary>
    Public Sub LoadFieldListforIndexing(ByVal ConnString As String, ByVal inCombo As Object, ByVal MaxItems As Integer)
        ' The empty type lets DBKind choose the engine from the connection string. MaxItems 0 or
        ' less leaves the combo empty.
        Dim ds As DataSet = QueryDS(ConnString, "", "SELECT DISTINCT FieldName FROM dbindex ORDER BY FieldName")
        inCombo.Items.Clear()
        If ds.Tables.Count = 0 Then Exit Sub
        For Each r As DataRow In ds.Tables(0).Rows
            If inCombo.Items.Count >= MaxItems Then Exit For
            inCombo.Items.Add(Txt(r, "FieldName"))
        Next
    End Sub

    Public Function DBFieldExists(ByVal FieldName As String, ByVal TableName As String, ByVal ConnString As String) As Boolean
        ' WHERE 1=0 returns the table's columns with no rows, so the check reads only the schema.
        ' A table that does not exist fails the query and gives False.
        Dim ds As DataSet = QueryDS(ConnString, "", "SELECT * FROM " & TableName & " WHERE 1=0")
        Return ds.Tables.Count > 0 AndAlso ds.Tables(0).Columns.Contains(FieldName)
    End Function

    ''' <summary>
    ''' Adds the indexed document to the profile's table: the prepared fields plus FilePath and
    ''' UniqueID. PrepareIndexData doubles the values' quotes for SQL text; as parameters they are single again,
    ''' and its SQL time functions for a [date/time] default become the time.
    ''' </summary>
    Public Function IndexToDB(ByVal FieldNames() As String, ByVal FieldValues() As String, ByVal FieldCount As Integer, ByVal FileName As String, ByVal UniqueID As String) As Boolean
        ' FilePath and UniqueID always come first, as @p0 and @p1. The loop runs from 0 to
        ' FieldCount inclusive, capped at the last index of FieldNames, so FieldCount works as the
        ' last index, not as a count. Names already present, compared without case, are skipped,
        ' so a field named "filepath" cannot replace the path. For example, names
        ' {"Client","Date"} with FieldCount 1 insert FilePath, UniqueID, Client, Date as @p0 to
        ' @p3.
        Dim cols As New List(Of String) From {"FilePath", "UniqueID"}
        Dim vals As New List(Of Object) From {FileName, UniqueID}
        For i As Integer = 0 To Math.Min(FieldCount, FieldNames.Length - 1)
            If FieldNames(i) <> "" AndAlso Not cols.Contains(FieldNames(i), StringComparer.OrdinalIgnoreCase) Then
                cols.Add(FieldNames(i)) : vals.Add(IndexParam(FieldValues(i)))
            End If
        Next
        Dim marks As New List(Of String)
        For i As Integer = 0 To cols.Count - 1
            marks.Add("@p" & i.ToString)
        Next
        ' Column and table names go into the SQL text; only the values are parameters.
        Return ExecSql(IndexConn, IndexType, "INSERT INTO " & IndexTable() & " (" & String.Join(", ", cols) & ") VALUES (" & String.Join(", ", marks) & ")", vals.ToArray) > 0
    End Function

    ''' <summary>A value of PrepareIndexData as a parameter (see IndexToDB).</summary>
    Private Function IndexParam(ByVal Value As String) As Object
        ' Only the exact texts "Now()" and "GETDATE()" become the current local time. Any other
        ' value has its doubled quotes collapsed, so "O''Brien" becomes "O'Brien".
        If Value = "Now()" OrElse Value = "GETDATE()" Then Return Now
        Return Replace(Value, "''", "'")
    End Function

    ''' <summary>
    ''' Writes new index values to an indexed document (by ID); the values come from PrepareIndexData, as for IndexToDB.
    ''' </summary>
    Public Function UpdateDocProperties(ByVal FieldNames() As String, ByVal FieldValues() As String, ByVal FieldCount As Integer, ByVal IDs As String, ByVal DocID As String) As Boolean
        ' Placeholder numbers follow vals.Count, so a blank name leaves no gap and the ID is
        ' always the last parameter. For example, names {"A","","B"} with FieldCount 2 give
        ' "A=@p0, B=@p1 WHERE ID=@p2". With no usable name it returns False without writing. A
        ' non-numeric DocID throws from CInt.
        Dim sets As New List(Of String)
        Dim vals As New List(Of Object)
        For i As Integer = 0 To Math.Min(FieldCount, FieldNames.Length - 1)
            If FieldNames(i) <> "" Then sets.Add(FieldNames(i) & "=@p" & vals.Count.ToString) : vals.Add(IndexParam(FieldValues(i)))
        Next
        If sets.Count = 0 Then Return False
        vals.Add(CInt(DocID))
        Return ExecSql(IndexConn, IndexType, "UPDATE " & IndexTable() & " SET " & String.Join(", ", sets) & " WHERE ID=@p" & (vals.Count - 1).ToString, vals.ToArray) > 0
    End Function

    ''' <summary>
    ''' First navigation level: one node per distinct value of the first field in dbKey ("a|b|"),
    ''' Tag "1|field", DataKeyString dbKey. False when the index table cannot be read.
    ''' </summary>
    Public Function dbFillTreeWithNavField(ByVal inTree As Object, ByVal dbKey As String) As Boolean
        ' The field is the first item of dbKey; for example, "Customer|Year|" gives Customer. The
        ' old nodes are cleared only after the query succeeds, so a failed read keeps them and
        ' returns False. Tag "1|field" marks the first level, and the whole key travels on in
        ' DataKeyString.
        Dim fld As String = GetDataKey(dbKey, 0, "|")
        Dim ds As DataSet = QueryDS(IndexConn, IndexType, "SELECT DISTINCT " & fld & " FROM " & IndexTable() & " ORDER BY " & fld)
        If ds.Tables.Count = 0 Then Return False
        inTree.Nodes(0).Nodes.Clear()
        For Each r As DataRow In ds.Tables(0).Rows
            Dim nd As New DevComponents.AdvTree.Node
            nd.Text = Txt(r, fld)
            nd.Tag = "1|" & fld
            nd.DataKeyString = dbKey
            inTree.Nodes(0).Nodes.Add(nd)
        Next
        Return True
    End Function

    Public Sub dbFillTreeWithSecondNavField(ByVal inNode As Object, ByVal Field1 As String, ByVal Value1 As String, ByVal Field2 As String)
        ' Value1 is bound as a parameter, but both field names go into the SQL text. The node's
        ' children are cleared before the result is checked, so a failed query leaves the node
        ' empty.
        Dim ds As DataSet = QueryDS(IndexConn, IndexType, "SELECT DISTINCT " & Field2 & " FROM " & IndexTable() & " WHERE " & Field1 & "=@p0 ORDER BY " & Field2, Value1)
        inNode.Nodes.Clear()
        If ds.Tables.Count = 0 Then Exit Sub
        For Each r As DataRow In ds.Tables(0).Rows
            Dim nd As New DevComponents.AdvTree.Node
            nd.Text = Txt(r, Field2)
            nd.Tag = "2|" & Field2
            nd.DataKeyString = Field1 & "|" & Field2 & "|"
            inNode.Nodes.Add(nd)
        Next
    End Sub

    ''' <summary>
    ''' The documents under a navigation node: Field1 = Value1 (and Field2 = Value2 when given);
    ''' Tag "Doc|id", DataKeyString the file, one cell per text field.
    ''' </summary>
    Public Sub dbFillNodeWithDocs(ByVal inNode As Object, ByVal Field1 As String, ByVal Value1 As String, ByVal Field2 As String, ByVal Value2 As String, ByVal TextFields As String)
        Dim sql As String = "SELECT * FROM " & IndexTable() & " WHERE " & Field1 & "=@p0"
        ' The second filter applies only when both the field and its value are non-empty, so an
        ' empty Value2 lists every document under Field1.
        If Field2 <> "" AndAlso Value2 <> "" Then sql &= " AND " & Field2 & "=@p1"
        Dim ds As DataSet = QueryDS(IndexConn, IndexType, sql, Value1, Value2)
        inNode.Nodes.Clear()
        If ds.Tables.Count = 0 Then Exit Sub
        For Each r As DataRow In ds.Tables(0).Rows
            Dim nd As New DevComponents.AdvTree.Node
            nd.Text = Path.GetFileName(Txt(r, "FilePath"))
            nd.Tag = "Doc|" & Txt(r, "ID")
            nd.DataKeyString = Txt(r, "FilePath")
            ' One cell is added per non-empty name of TextFields, in the "a|b" order that
            ' loadIndexTextFields produces, so the cells line up with the columns built from the
            ' same list.
            For Each f As String In (TextFields & "").Split("|"c)
                If f <> "" Then
                    Dim cl As New DevComponents.AdvTree.Cell()
                    cl.Text = Txt(r, f)
                    nd.Cells.Add(cl)
                End If
            Next
            inNode.Nodes.Add(nd)
        Next
    End Sub

    Private Function FilterDBName(ByVal inName As String) As String
        ' For an Access index, the stored DBName is the index file's name without its extension,
        ' whatever the caller passes. For example, "C:\Data\Index.mdb" gives "Index".
        If IndexType() = "access" Then Return Path.GetFileNameWithoutExtension(IndexProps.IndexDBName)
        Return inName
    End Function

    Public Function DBInsertSearchFilter(ByVal FilterName As String, ByVal SQLString As String, ByVal DBName As String) As Boolean
        Return ExecSql(IndexConn, IndexType, "INSERT INTO SearchFilters (FilterName, SQLString, DBName) VALUES (@p0, @p1, @p2)", FilterName, SQLString, FilterDBName(DBName)) > 0
    End Function

    Public Function DBUpdateSearchFilter(ByVal FilterName As String, ByVal SQLString As String, ByVal DBName As String) As Boolean
        ' The row is found by filter name together with its database name, so only the SQL
        ' changes; a filter cannot be renamed here.
        Return ExecSql(IndexConn, IndexType, "UPDATE SearchFilters SET SQLString=@p0 WHERE FilterName=@p1 AND DBName=@p2", SQLString, FilterName, FilterDBName(DBName)) > 0
    End Function

    Public Function DBDeleteSearchFilter(ByVal FilterID As String) As Boolean
        ' A non-numeric FilterID throws from CInt before ExecSql is reached.
        Return ExecSql(IndexConn, IndexType, "DELETE FROM SearchFilters WHERE ID=@p0", CInt(FilterID)) > 0
    End Function
#End Region

#Region "DocsInTheCloud"
    ''' <summary>
    ''' Sets the status of a DocsInTheCloud scan job; the third value names the job's table.
    ''' </summary>
    Public Function dbUpdateDITCStatus(ByVal JobID As Integer, ByVal Status As String, ByVal JobTable As String) As Boolean
        ' "SQL" makes DBKind choose SqlClient. The statement always targets
        ' CDCData.[dbo].TwainDirect, and the job is found by its ID.
        Return ExecSql(strDITCServerConn, "SQL", "UPDATE CDCData.[dbo].TwainDirect SET STATUS=@p0 WHERE ID=@p1", Status, JobID) > 0
    End Function
#End Region

#Region "Helpers"
    ''' <summary>
    ''' The zero-based item of a delimited key, or "" when the key is Nothing or too short.
    ''' </summary>
    Public Function GetDataKey(ByVal inString As String, ByVal inItem As Integer, ByVal inDelimiter As String) As String
        If inString Is Nothing Then Return ""
        ' StringSplitOptions.None keeps empty items, so positions do not shift. For example, with
        ' "a||c" and "|", item 2 is "c". With "a|b|", item 2 is "" and item 3 is out of range,
        ' which also gives "".
        Dim parts() As String = inString.Split(New String() {inDelimiter}, StringSplitOptions.None)
        If inItem >= 0 AndAlso inItem < parts.Length Then Return parts(inItem)
        Return ""
    End Function

    ''' <summary>
    ''' Reads one "|" item as a number. For example, "Doc|42" with item 1 gives 42, and a missing or
    ''' non-numeric item gives 0.
    ''' </summary>
    Public Function GetDataKeyInt(ByVal inString As String, ByVal inItem As Integer) As Integer
        Dim s As String = GetDataKey(inString, inItem, "|")
        If IsNumeric(s) Then Return CInt(s)
        Return 0
    End Function

    ''' <summary>
    ''' Item n of a zone location "OCR:left:top:right:bottom[:page]" as a number; 0 when missing.
    ''' </summary>
    Public Function GetZoneItem(ByVal inZone As String, ByVal inItem As Integer) As Integer
        ' For example, "OCR:10:20:300:80" gives 10 for item 1 and 0 for item 5, because the
        ' optional page is absent.
        Dim s As String = GetDataKey(inZone, inItem, ":")
        If IsNumeric(s) Then Return CInt(s)
        Return 0
    End Function

    ''' <summary>
    ''' True while another process holds the file open.
    ''' </summary>
    Public Function FileInUseStream(ByVal inFile As String) As Boolean
        Try
            ' The file is opened for read and write with FileShare.None, which succeeds only while
            ' no other handle is open, and it is closed again at once.
            Using fs As New FileStream(inFile, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            End Using
            Return False
        Catch ex As IOException
            ' A sharing violation comes as an IOException, and so does FileNotFoundException. The
            ' File.Exists check makes a missing file read as "not in use".
            Return File.Exists(inFile)
        Catch ex As Exception
            ' Any other error, such as UnauthorizedAccessException for a read-only file, counts as
            ' "not in use".
            Return False
        End Try
    End Function

    Public Function Decrypt(ByVal encryptedString As String, ByVal key As String) As String
        ' All decryption in the program goes through Decrypt2 with the same arguments.
        Return Decrypt2(encryptedString, key)
    End Function

    ''' <summary>
    ''' Machine licence check against the vendor's registration service, which this build has not:
    ''' it always refuses.
    ''' </summary>
    Public Function ValidateLicense(ByVal inMachineName As String, ByVal LicensedMachine As String) As Boolean
        WriteLog("ValidateLicense: no licence service, " & inMachineName & " refused", 1)
        Return False
    End Function

    ''' <summary>
    ''' Registration with the vendor's service, which this build has not: the call is only logged.
    ''' </summary>
    Public Function RegisterMachine(ByVal Email As String, ByVal MachineName As String, ByVal LicenseKey As String, ByVal ProductName As String) As Boolean
        WriteLog("RegisterMachine " & MachineName & " for " & Email & " (" & ProductName & "): no registration service", 1)
        Return False
    End Function

    Public Function RegisterTrialMachine(ByVal Email As String, ByVal MachineName As String, ByVal LicenseKey As String, ByVal ProductName As String) As Boolean
        ' Like RegisterMachine, this logs the request and returns False.
        WriteLog("RegisterTrialMachine " & MachineName & " for " & Email & " (" & ProductName & "): no registration service", 1)
        Return False
    End Function
#End Region
End Module
