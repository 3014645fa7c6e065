Imports System.IO

Imports GdPicture14
Imports nsoftware.CloudStorage
Imports SolreDor.AICloud
Imports SolreDor.Ocr

Partial Public Class clsWorkerThread

    Public Shared CloudType As String
    Private amazons31 As New Amazons3
    Dim workflowDataSet As New DataSet
    Public Shared ProcessedCount As Integer
    Dim GDImaging As New GdPicture14.GdPictureImaging

    Private _sleepWait As Int32 = 200
    Private _extractimages As Boolean = False
    Dim _PDFGreyscale As Boolean = False
    Dim _PDFColor As Boolean = False
    Dim _PDFMono As Boolean = False
    Private lvInfractions As New ListView
    Dim _ocrOneColumn As Boolean
    Dim _OCRFast As Boolean
    Dim _AppendToExisting As Boolean
    Dim _autoRotate As Boolean
    Dim _OCRisNumeric As Boolean
    Dim _OCRisLower As Boolean
    Dim _OCRisUpper As Boolean
    Dim _OCRisOther As Boolean
    'Ocr stuff from OCRRecThread
    Dim _OCRDespeckle As Boolean
    Dim _OCRThickenCharacters As Boolean
    Dim _OCRSmooth As Boolean
    Dim _OCRAdaptiveThreshold As Boolean
    Dim _OCRRemoveGridLines As Boolean
    Dim _OCRRemUnderlines As Boolean
    Dim _OCRRemGarbage As Boolean
    Dim _OCRSpecialChars As String
    Dim _ocrEngine As String ' Excalibur, Windows2008, tesseract3, or IRAppnet

    ''' <summary>
    ''' Arrays declared with (5) hold six slots, indexes 0 to 5.
    ''' </summary>
    Public IROCR(5) As Object '3/22/2019
    Private IRCFGObj(5) As Integer '3/17/2019
    Private IRImgObj(5) As Integer
    Private IRSVRObj(5) As Integer
    Private IRocrObj(5) As Integer

    Private _gdPictureOcr(5) As GdPictureOCR
    Private _gdPictureImaging(5) As GdPictureImaging
    Private _document(5) As Document
    Private threadGDPDF(5) As GdPicture14.GdPicturePDF

    Private ImageID(5) As Integer 'thread image
    Private ThreadImage(5) As Integer 'thread image
    Private ocrOut(5) As String

    Private _cancellationPending As Boolean = False

    ''' <summary>
    ''' Holds indexes 0 to 2500.
    ''' </summary>
    Dim threadPages(2500) As PageResults '4/3/2019 increase from 1000 image max to 2500 threadPages
    Dim MiningProps(25) As MiningDef

    <Flags>
    Enum ProcFlags
        Stopped = 0
        Processing = 1
    End Enum

    <Flags>
    Enum ThreadGroups
        Group1 = 0
        Group2 = 1
        Group3 = 2
        Group4 = 3
        Group5 = 4
        Group6 = 5
        Group7 = 6
    End Enum

    ''' <summary>
    ''' Value type: an item read back from files is a copy, so changes must be written back into the
    ''' list to take effect.
    ''' </summary>
    Structure BatchItems
        Public GUIID As String
        Public infilename As String
        Public sourcefile As String
        Public outFile As String
        Public PDFFile As String
        Public OriginalPDFFile As String
        Public ImageFile As String
        Public ThumbFile As String
        Public xmlFile As String
        Public ProcessCount As Int16
        Public TotalSeconds As Decimal
        Public isNewFile As Boolean
        Public isQaFile As Boolean
        Public isUpdateFile As Boolean
        Public UpdatePDFTitle As String
        Public DocumentTitle As String
        Public Success As Boolean
        Public ProfileName As String
        Public ProfileIndex As Integer
        Public PageCount As Integer
        Public originalDocTypeIndex As Integer
        Public EmailTo As String
        Public Thread As String
        Public lvofficerow As ListViewItem 'OfficeRow
        Public docType As String
        Public prdDateTime As DateTime
        Public inPath As String
        Public outPath As String
        Public WithExtractImages As Boolean
        Public LoadError As Boolean
        Public ScannerSelected As String
        Public ScannerResolution As String
        Public redacttasks As String
        Public LoadErrorDescription As String
        Public LastSteps As String
        Public MonoFile As String
        Public MonoPDF As String
    End Structure

    Public Delegate Sub UpdateUIHandler(ThreadID As Integer, strText As String)

    Private m_CurrentImage As Integer 'array index 0-?

    Private mvarCoverPage As String 'Cover Page Name
    'find all barcodes on all pages
    Dim BarList(50) As String
    Dim BarType(50) As String
    Dim BarTop(50) As Integer
    Dim BarLeft(50) As Integer
    Dim BarBottom(50) As Integer
    Dim BarRight(50) As Integer
    Dim barConfidence(50) As Integer

    Private mvarBarcodeLeft As Integer '9/11 bar left coordinate
    Private mvarBarcodeTop As Integer '9/11 bar top coordinate
    Private mvarBarcodeRight As Integer '9/11 bar right coordinate
    Private mvarBarcodeBottom As Integer '9/11 bar bottom coordinate
    Private mvarBarcodePosition As String '9/11 bar position (tl,tc,tr,ml,mc,mr.bl,bc,br)
    Private mvarBarcodeCount As Integer ' number of barcodes found in Form
    Private mvarpageCount As Integer ' number of pages PDF File
    Private mvarBCType As String ' type of barcode
    Private mvarBarcodeResult As String
    Private mvarConfidence As String ' confidence of barcode read
    Private threadAPI As AICloudAPI = New AICloudAPI()
    Private _ThreadId As Integer
    Private _DocTypeCount As Integer
    Public Shared ProfileName As String
    Public Shared SyncLockObj As New Object
    ''' <summary>
    ''' Shared across all worker instances. List(Of T) is not thread-safe; the public CollectFiles
    ''' adds to it under SyncLockObj.
    ''' </summary>
    Public Shared files As List(Of BatchItems) = New List(Of BatchItems)()

    'Add files from collection
    Public Shared Sub CollectFiles(ByVal inpath As String, ByVal outpath As String, ByVal inProfile As String, ByVal docTypeIndex As Integer, Optional ByVal recursive As Boolean = False)

        ' The lock covers the reset of the shared ProcessedCount and the whole recursive walk, so
        ' no other worker adds to the shared files list while one folder tree is being read.
        SyncLock SyncLockObj
            ProcessedCount = 0
            GetProfileName(inProfile)
            ' relativePath starts empty, so Path.Combine(inpath, "") gives inpath itself; each
            ' recursive level appends one subfolder name.
            CollectFiles(inpath, outpath, String.Empty, inProfile, docTypeIndex, recursive)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Returns only the number of matching files in this one folder, because the counts from
    ''' subfolder calls are not added in. Any exception, such as a missing or unreadable folder,
    ''' returns 0, and items already added stay in files.
    ''' </summary>
    Private Shared Function CollectFiles(ByVal inpath As String, ByVal outpath As String, ByVal relativePath As String, ByVal inProfile As String, ByVal inIndex As Integer, Optional ByVal recursive As Boolean = False) As Integer

        Try
            Dim aBatchItem As New BatchItems
            Dim filc As Integer = 0
            aBatchItem.inPath = inpath
            aBatchItem.outPath = outpath
            WriteLog("CollectFiles:DirectryInfo on " + inpath, 2)
            ' Filling the FILE structures

            Dim extList As List(Of String) = New List(Of String)(New String() {".pdf", ".docx", ".tif", ".jpg", ".png", ".jpeg", ".tiff"})
            ' GetFiles lists every file; the extension filter below does the selection. Extension
            ' includes the leading dot and is lower-cased first, so ".TIF" matches ".tif", and a
            ' file with no extension gives "" and is skipped.
            Dim fileArray = New DirectoryInfo(Path.Combine(inpath, relativePath)).GetFiles("*.*")
            For Each i As FileInfo In fileArray
                If extList.Contains(i.Extension.ToLower) Then
                    filc += 1
                    ' Names keep the path below inpath, e.g. inpath C:\in with file C:\in\a\b.tif
                    ' gives infilename a\b.tif and outFile a\b.pdf.
                    aBatchItem.infilename = Path.Combine(relativePath, i.Name)
                    aBatchItem.sourcefile = Path.Combine(inpath, relativePath, i.Name)
                    ' A fresh GUID per file keeps temp names unique even when two subfolders hold
                    ' the same file name.
                    aBatchItem.GUIID = Guid.NewGuid().ToString()
                    ' Temp_Path() is joined by plain concatenation, so it must end with a
                    ' directory separator.
                    aBatchItem.ThumbFile = Temp_Path() + aBatchItem.GUIID + ".jpg"
                    ' ChangeExtension accepts "pdf" without the dot and still yields name.pdf.
                    aBatchItem.outFile = Path.Combine(relativePath, Path.ChangeExtension(i.Name, "pdf"))
                    aBatchItem.ImageFile = Temp_Path() + aBatchItem.GUIID + ".tif"
                    aBatchItem.ProfileName = inProfile
                    aBatchItem.ProfileIndex = inIndex
                    aBatchItem.isNewFile = True
                    aBatchItem.ProcessCount = 0
                    aBatchItem.Success = False
                    files.Add(aBatchItem)
                End If
            Next

            ' Logs only when something matched, so empty polls add nothing to the thread log.
            If filc > 0 Then WriteThreadLog(filc.ToString + " Files found in Profile " + inProfile + "(" + inpath + ")", 1)
            If recursive Then
                ' Subfolders are walked after this folder's own files, depth first.
                Dim dirArray As DirectoryInfo() = New DirectoryInfo(Path.Combine(inpath, relativePath)).GetDirectories()
                For Each i As DirectoryInfo In dirArray
                    CollectFiles(inpath, outpath, Path.Combine(relativePath, i.Name), inProfile, inIndex, recursive)
                Next
            End If

            Return filc

        Catch exj As Exception
            WriteThreadLog("CollectFiles: " & Path.Combine(inpath, relativePath) & " - " & exj.Message, 1)
            Return 0
        End Try


    End Function

    ''' <summary>
    ''' Turns each pending job row into at most one batch item and returns how many were added. It
    ''' returns 0 when the query yields no table or no rows; an exception logs and returns the
    ''' count so far.
    ''' </summary>
    Public Shared Function CollectDITCFiles() As Integer

        Dim filc As Integer = 0
        Try
            Dim aBatchItem As New BatchItems
            Dim ds As DataSet = New DataSet
            Dim resultsID As Integer
            Dim strWorkOrderFile As String = ""
            ' An audit type starting with "sql", in any case, builds a SQL Server connection
            ' string from the session; anything else uses the Access connection.
            If IRSession.AuditDBType.ToLower().StartsWith("sql") = True Then
                strAuditConn = "Server=" + IRSession.AuditSQLServer + ";Database=" + IRSession.AuditSQLDBName + ";User ID=" + IRSession.AuditUserName + ";Password=" + IRSession.AuditUserPWD + ";"
                WriteThreadLog("CollectDITCFiles: Auditing to " + IRSession.AuditDBType + "Database=" + IRSession.AuditSQLDBName + ";User ID=" +
                          IRSession.AuditUserName, 3)
            Else
                strAuditConn = strAuditAccessConn
                WriteThreadLog("CollectDITCFiles: Auditing to " + IRSession.AuditDBType + "DB: " + strAuditAccessConn, 3)
            End If
            ' Three-part names let the join span both databases over the one connection in
            ' strDITCServerConn.
            ds = getDataSet("Select CDCData.[dbo].TwainDirect.* , HAIviaMobile.[dbo].results.* from " &
                            " CDCData.[dbo].TwainDirect" &
                            " Inner Join HaiviaMobile.[dbo].Results on CDCData.[dbo].TwainDirect.resultid = HAIviaMobile.[dbo].Results.resultsid" &
                            " WHERE STATUS = 'Pending' ", strDITCServerConn, "SQL")
            If ds.Tables.Count = 0 Then
                Return 0
            End If
            Dim rowCount As Integer = ds.Tables(0).Rows.Count

            If rowCount = 0 Then Return 0
            Dim dRow As DataRow


            mvarExceptionCount = 0
            Dim j As Integer = 1
            Dim filetype As String
            Dim docProfileName As String
            Dim FilePath As String
            Dim uid As String
            Dim JobID As Integer
            Dim prioritystr As String
            Dim prioritystr2 As String
            Dim scanSetting As String
            Dim prioritystr3 As String
            Dim scannerType As String
            Dim emailaddress As String

            ' Rows are counted from 1, so the row index is j - 1.
            For j = 1 To rowCount

                dRow = ds.Tables(0).Rows(j - 1)
                JobID = CType(dRow.Item("ID"), Integer)
                ' Null columns fall back to defaults: the profile falls back to "Auditor" and the
                ' resolution to "200".
                If Not IsDBNull(dRow("emailID")) Then
                    emailaddress = CType(dRow("emailid"), String)
                Else
                    emailaddress = "scans@mailhost.example"
                End If

                If Not IsDBNull(dRow("cmbprofile")) Then
                    docProfileName = CType(dRow("cmbprofile"), String)
                Else
                    docProfileName = "Auditor"
                End If

                ' WorkOrderResultFilePath is read only when resultid is set. A null there, or a
                ' null Comments below, reads as an empty string.
                If Not IsDBNull(dRow("resultid")) Then
                    resultsID = CType(dRow("resultid"), Integer)
                    strWorkOrderFile = If(IsDBNull(dRow("WorkOrderResultFilePath")), "", CType(dRow("WorkOrderResultFilePath"), String)) '7/28/2009
                End If

                If Not IsDBNull(dRow("scannerselected")) Then
                    scannerType = CType(dRow("scannerselected"), String)
                Else
                    scannerType = ""
                End If

                If Not IsDBNull(dRow("cmbcolor")) Then
                    scanSetting = CType(dRow("cmbcolor"), String)
                End If

                If Not IsDBNull(dRow("cmbresolution")) Then
                    prioritystr3 = CType(dRow("cmbresolution"), String)
                Else
                    prioritystr3 = "200"
                End If

                prioritystr2 = If(IsDBNull(dRow("Comments")), "", CType(dRow("Comments"), String))
                ' Profile settings load into the shared ModuleStartUp.MiningProps. emailFile is
                ' set after the load, so it overrides whatever the profile held.
                LoadProfileDBSettings(docProfileName, ModuleStartUp.MiningProps)
                aBatchItem.EmailTo = Trim(emailaddress)
                aBatchItem.ScannerSelected = scannerType
                aBatchItem.ScannerResolution = prioritystr3
                ModuleStartUp.MiningProps.emailFile = True
                uid = Guid.NewGuid().ToString()
                Dim strAccount As String
                ' The profile name selects a fixed source file. Names are matched case-sensitively
                ' except landscaping, and unknown profiles get the same file as Auditor.
                If docProfileName = "Auditor" Then
                    strAccount = "c:\accounts\ACMEPrivacyRedaction.pdf"
                ElseIf docProfileName = "ZoneInvoices" Then
                    strAccount = "c:\accounts\barcodedinvoices.pdf"
                ElseIf docProfileName = "Barcodes" Then
                    strAccount = "c:\accounts\4pgbarcode.pdf"
                ElseIf docProfileName.ToLower = "landscaping" Then
                    strAccount = "c:\accounts\landscaping.pdf"
                Else
                    strAccount = "c:\accounts\ACMEPrivacyRedaction.pdf"
                End If
                If scannerType <> "" And False Then
                    strAccount = strWorkOrderFile
                End If

                ' Every mapped path ends in .pdf, so the extension check below passes for them.
                filetype = Path.GetExtension(strAccount)

                Dim imageFile = Temp_Path() + uid + ".tif"
                Dim ThumbFile = Temp_Path() + uid + ".jpg"

                aBatchItem.inPath = Path.GetDirectoryName(strAccount)
                aBatchItem.outPath = "C:\accounts\BatchOut"
                ' Builds a comma list with a trailing comma, e.g. ssn and email set to "yes" give
                ' "ssn,email,". A null or any other value adds nothing, and "YES" counts because
                ' of ToLower.
                aBatchItem.redacttasks = ""
                If Not IsDBNull(dRow("redactssn")) Then
                    prioritystr = CType(dRow("redactssn"), String)
                Else
                    prioritystr = ""
                End If
                If prioritystr.ToLower = "yes" Then aBatchItem.redacttasks += "ssn,"
                If Not IsDBNull(dRow("redactcc")) Then
                    prioritystr = CType(dRow("redactcc"), String)
                Else
                    prioritystr = ""
                End If
                If prioritystr.ToLower = "yes" Then aBatchItem.redacttasks += "ccard,"
                If Not IsDBNull(dRow("redactemail")) Then
                    prioritystr = CType(dRow("redactemail"), String)
                Else
                    prioritystr = ""
                End If
                If prioritystr.ToLower = "yes" Then aBatchItem.redacttasks += "email,"
                If Not IsDBNull(dRow("redactdate")) Then
                    prioritystr = CType(dRow("redactdate"), String)
                Else
                    prioritystr = ""
                End If
                If prioritystr.ToLower = "yes" Then aBatchItem.redacttasks += "date,"
                If Not IsDBNull(dRow("redactip")) Then
                    prioritystr = CType(dRow("redactip"), String)
                Else
                    prioritystr = ""
                End If
                If prioritystr.ToLower = "yes" Then aBatchItem.redacttasks += "ipaddress,"
                If Not IsDBNull(dRow("redactcurrency")) Then
                    prioritystr = CType(dRow("redactcurrency"), String)
                Else
                    prioritystr = ""
                End If
                If prioritystr.ToLower = "yes" Then aBatchItem.redacttasks += "currency,"

                Dim extList As List(Of String) = New List(Of String)(New String() {".pdf", ".docx", ".tif", ".jpg", ".png", ".jpeg", ".tiff"})
                If extList.Contains(filetype.ToLower) Then
                    filc += 1
                    aBatchItem.infilename = strAccount
                    aBatchItem.sourcefile = strAccount
                    aBatchItem.GUIID = uid
                    aBatchItem.ThumbFile = Temp_Path() + aBatchItem.GUIID + ".jpg"
                    ' Output goes to the temp folder under the GUID, not under the source name as
                    ' for watched folders.
                    aBatchItem.outFile = Temp_Path() + aBatchItem.GUIID + ".pdf"

                    aBatchItem.ImageFile = Temp_Path() + aBatchItem.GUIID + ".tif"
                    aBatchItem.ProfileName = docProfileName
                    aBatchItem.ProfileIndex = 1
                    aBatchItem.isNewFile = True
                    aBatchItem.LastSteps = ""
                    aBatchItem.OriginalPDFFile = ""
                    aBatchItem.ProcessCount = 0
                    aBatchItem.Success = False
                    files.Add(aBatchItem)

                End If
                Dim strLocalUpdate As String = "Update ScanSnap set Status='Processing' WHERE id=" & JobID.ToString & ";"
                ' Each row is marked Processing even when no item was added, so the next 'Pending'
                ' query does not return it again.
                dbUpdateDITCStatus(JobID, "Processing", "Exceptions")

            Next

            Return filc

        Catch exj As Exception
            WriteThreadLog("CollectDITCFiles: " & exj.Message, 1)
            Return filc
        End Try
    End Function

    ''' <summary>
    ''' Re-queues rows in 'Releasing' status. They reuse their stored UniqueID, so temp file names
    ''' match the ones derived from that ID. isNewFile is False for these rows. Returns the item
    ''' count, or 0 on no rows or any exception.
    ''' </summary>
    Public Shared Function CollectDBFiles() As Integer

        Try

            Dim aBatchItem As New BatchItems
            Dim filc As Integer = 0
            Dim ds As DataSet = New DataSet
            If IRSession.AuditDBType.ToLower().StartsWith("sql") = True Then
                strAuditConn = "Server=" + IRSession.AuditSQLServer + ";Database=" + IRSession.AuditSQLDBName + ";User ID=" + IRSession.AuditUserName + ";Password=" + IRSession.AuditUserPWD + ";"
            Else
                strAuditConn = strAuditAccessConn
            End If
            ds = getDataSet("SELECT * FROM DocsProcessed WHERE STATUS='Releasing' ", strDITCServerConn, IRSession.AuditDBType)
            If ds.Tables.Count = 0 Then
                Return 0
            End If
            Dim rowCount As Integer = ds.Tables(0).Rows.Count

            If rowCount = 0 Then Return 0
            Dim dRow As DataRow


            mvarExceptionCount = 0
            Dim j As Integer = 1
            Dim filetype As String
            Dim docProfileName As String
            Dim FilePath As String
            Dim docType As String
            Dim uid As String
            Dim scannerType As String

            For j = 1 To rowCount

                dRow = ds.Tables(0).Rows(j - 1)
                ' ProfileName, SourceFile, DocType and UniqueID are cast without null checks; a
                ' null makes the call return 0.
                docProfileName = CType(dRow("ProfileName"), String)
                LoadProfileDBSettings(docProfileName, ModuleStartUp.MiningProps)
                FilePath = CType(dRow("SourceFile"), String)
                filetype = LCase(Path.GetExtension(FilePath))
                docType = CType(dRow("DocType"), String)
                uid = CType(dRow("UniqueID"), String)
                Dim imageFile = Temp_Path() + uid + ".tif"
                Dim ThumbFile = Temp_Path() + uid + ".jpg"

                aBatchItem.inPath = Path.GetDirectoryName(FilePath)
                aBatchItem.outPath = Temp_Path()
                Dim extList As List(Of String) = New List(Of String)(New String() {".pdf", ".docx", ".tif", ".jpg", ".png", ".jpeg", ".tiff"})
                If extList.Contains(filetype.ToLower) Then
                    filc += 1
                    aBatchItem.infilename = FilePath
                    aBatchItem.sourcefile = FilePath
                    aBatchItem.GUIID = uid
                    aBatchItem.ThumbFile = Temp_Path() + aBatchItem.GUIID + ".jpg"
                    aBatchItem.outFile = Temp_Path() + aBatchItem.GUIID + ".pdf"

                    aBatchItem.ImageFile = Temp_Path() + aBatchItem.GUIID + ".tif"
                    aBatchItem.ProfileName = docProfileName
                    aBatchItem.ProfileIndex = 1
                    aBatchItem.isNewFile = False
                    aBatchItem.LastSteps = ""
                    files.Add(aBatchItem)

                End If
            Next

            Return filc

        Catch exj As Exception
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' ThreadId is the key passed with every UI notification, and the OCR engines are set up per
    ''' instance.
    ''' </summary>
    Public Sub New(ByVal ThreadId As Integer)
        _ThreadId = ThreadId
        InitializeOCRThread()
        InitTessOCR()
    End Sub

    Public ReadOnly Property DocTypeCount
        Get
            Return _DocTypeCount
        End Get
    End Property

    Public ReadOnly Property ThreadId
        Get
            Return _ThreadId
        End Get
    End Property

    ''' <summary>
    ''' Line breaks are stripped only for the log line; the form gets the original text. Failures
    ''' here are ignored, unlike in the other Notify methods.
    ''' </summary>
    Private Sub NotifyProgress(ByVal text As String)

        Try

            Dim aText As String = ""

            aText = Replace(text, vbCrLf, "")

            WriteThreadLog("   Progress:" + aText, 2)

            ' When the monitor window is not open the update is skipped. Invoke runs the handler
            ' on the UI thread and blocks this worker until it returns.
            Dim form As frmWatchFolder = CType(Application.OpenForms("frmWatchFolder"), frmWatchFolder)
            If Not IsNothing(form) Then
                Dim myARGS2 As Object() = New Object() {_ThreadId, text}
                form.Invoke(New UpdateUIHandler(AddressOf form.UIUpdateThreads), myARGS2)
            End If

        Catch ex As Exception

        End Try

    End Sub
    Private Sub NotifyPending(ByVal text As String)

        Dim form As frmWatchFolder = CType(Application.OpenForms("frmWatchFolder"), frmWatchFolder)
        If Not IsNothing(form) Then
            Dim myARGS1 As Object() = New Object() {_ThreadId, text}
            form.Invoke(New UpdateUIHandler(AddressOf form.UIUpdatePending), myARGS1)
        End If

    End Sub

    Private Sub NotifyProcessedcount(ByVal text As String)

        Dim form As frmWatchFolder = CType(Application.OpenForms("frmWatchFolder"), frmWatchFolder)
        If Not IsNothing(form) Then
            Dim myARGS1 As Object() = New Object() {_ThreadId, text}
            form.Invoke(New UpdateUIHandler(AddressOf form.UIUpdateProcessedCount), myARGS1)
        End If

    End Sub

    Private Sub NotifyInfractions(ByVal val As String)

        Dim form As frmWatchFolder = CType(Application.OpenForms("frmWatchFolder"), frmWatchFolder)
        If Not IsNothing(form) Then
            Dim myARGS2 As Object() = New Object() {_ThreadId, val}
            form.Invoke(New UpdateUIHandler(AddressOf form.UIUpdateInfractions), myARGS2)
        End If

    End Sub

    Private Sub NotifyStatus(ByVal text As String)
        Dim form As frmWatchFolder = CType(Application.OpenForms("frmWatchFolder"), frmWatchFolder)
        ' The status is logged even when no window is open.
        WriteThreadLog(text, 1)
        If Not IsNothing(form) Then
            Dim myARGS3 As Object() = New Object() {_ThreadId, text}
            form.Invoke(New UpdateUIHandler(AddressOf form.UIUpdateProcessLog), myARGS3)
        End If
    End Sub

    Private Sub NotifyError(ByVal text As String)

        WriteThreadLog("RejectFile:" + text, 2)
        Dim form As frmWatchFolder = CType(Application.OpenForms("frmWatchFolder"), frmWatchFolder)
        If Not IsNothing(form) Then
            Dim myARGS3 As Object() = New Object() {_ThreadId, text}
            form.Invoke(New UpdateUIHandler(AddressOf form.UIUpdateErrLog), myARGS3)
        End If

    End Sub

    Private Sub NotifyFinish()
        Dim form As frmWatchFolder = CType(Application.OpenForms("frmWatchFolder"), frmWatchFolder)
        If Not IsNothing(form) Then
            ' Finish carries no text, only the thread id.
            Dim myARGS3 As Object() = New Object() {_ThreadId, Nothing}
            form.Invoke(New UpdateUIHandler(AddressOf form.UIUpdateFinish), myARGS3)
        End If
    End Sub

    Private Sub NotifyQA(ByVal text As String)
        Dim form As frmWatchFolder = CType(Application.OpenForms("frmWatchFolder"), frmWatchFolder)
        If Not IsNothing(form) Then
            Dim myARGS3 As Object() = New Object() {_ThreadId, text}
            form.Invoke(New UpdateUIHandler(AddressOf form.UIUpdateQALog), myARGS3)
        End If
    End Sub

    <Obsolete>
    Public Sub StartProcessBatch()
        ' A new Thread is foreground by default, so the process stays alive until ProcessBatch
        ' returns.
        Dim jobServer = New System.Threading.Thread(AddressOf ProcessBatch)
        jobServer.Start()
    End Sub

    Private Shared Function Round(ByVal time As System.TimeSpan) As System.TimeSpan
        ' Rounds to whole seconds, e.g. 12.6 s becomes 13 s. Math.Round rounds halves to even, so
        ' exactly 12.5 s gives 12 s. A carry from 59 s rolls into the minutes.
        Return New System.TimeSpan(time.Days, time.Hours, time.Minutes, time.Seconds + Math.Round(time.Milliseconds / 1000))
    End Function

End Class
