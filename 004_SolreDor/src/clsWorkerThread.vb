Imports System.Data.OleDb
Imports System.IO
Imports SolreDor.ModCCP
Imports System.Threading
Imports GdPicture14
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.FileIO
Imports Newtonsoft.Json
Imports SautinSoft


Partial Public Class clsWorkerThread
    Private workflowDataSet As New DataSet
    Public Shared ProcessedCount As Integer
    Private GDImaging As New GdPictureImaging
    Private _sleepWait As Integer = 200
    Private _extractimages As Boolean = False
    Private _PDFGreyscale As Boolean = False
    Private _PDFColor As Boolean = False
    Private lvInfractions As New System.Windows.Forms.ListView
#Region "ThreadCrap"
    Private _ocrOneColumn As Boolean
    Private _OCRFast As Boolean
    Private _AppendToExisting As Boolean
    Private _autoRotate As Boolean
    Private _OCRisNumeric As Boolean
    Private _OCRisLower As Boolean
    Private _OCRisUpper As Boolean
    Private _OCRisOther As Boolean
    Private _OCRDespeckle As Boolean
    Private _OCRThickenCharacters As Boolean
    Private _OCRSmooth As Boolean
    Private _OCRAdaptiveThreshold As Boolean
    Private _OCRRemoveGridLines As Boolean
    Private _OCRRemUnderlines As Boolean
    Private _OCRRemGarbage As Boolean
    Private _OCRSpecialChars As String
    Private _PDFSaveIsMono As Boolean
    Private _ocrEngine As String
    ''' <summary>
    ''' VB array sizes are upper bounds, so each of these per-slot arrays has six entries, 0 to 5.
    ''' </summary>
    Public IROCR(5) As Object
    Private IRCFGObj(5) As Integer
    Private IRImgObj(5) As Integer
    Private IRSVRObj(5) As Integer
    Private IRocrObj(5) As Integer
    Private _gdPictureOcr(5) As GdPictureOCR
    Private _gdPictureImaging(5) As GdPictureImaging
    Private _document(5) As SolreDor.Ocr.Document
    Private threadGDPDF(5) As GdPicturePDF
    Private ImageID(5) As Integer
    Private ThreadImage(5) As Integer
    Private ocrOut(5) As String

    Private _cancellationPending As Boolean = False

    ''' <summary>
    ''' Each barcode array holds 51 entries, 0 to 50.
    ''' </summary>
    Dim BarList(50) As String
    Dim BarType(50) As String
    Dim BarTop(50) As Integer
    Dim BarLeft(50) As Integer
    Dim BarBottom(50) As Integer
    Dim BarRight(50) As Integer
    Dim barConfidence(50) As Integer

    Private mvarBarcodeLeft As Integer
    Private mvarBarcodeTop As Integer
    Private mvarBarcodeRight As Integer
    Private mvarBarcodeBottom As Integer
    Private mvarBarcodePosition As String
    Private mvarBarcodeCount As Integer
    Private mvarpageCount As Integer
    Private mvarBCType As String 'Barcode type found
    Private mvarBarcodeResult As String 'Barcode value found
    Private mvarConfidence As String
    Private _ThreadId As Integer

    Private _DocTypeCount As Integer

    Public ReadOnly Property DOcTypeCount
        Get
            Return _DocTypeCount
        End Get
    End Property

    Public ReadOnly Property ThreadId
        Get
            Return _ThreadId
        End Get
    End Property

#End Region

#Region "Thread Notifications"
#Region "Notifiers"
#Region "Triggers"
    ''' <summary>
    ''' CRLFs are stripped so each progress message stays on one log line. Errors are swallowed so
    ''' logging cannot stop processing.
    ''' </summary>
    Private Sub NotifyProgress(ByVal text As String)
        Try
            Dim s As String = ""
            s = Replace(text, vbCrLf, "")
            WriteThreadLog("Progress:" & s, 2)
        Catch ex As Exception

        End Try

    End Sub

    Private Sub NotifyPending(ByVal text As String)
    End Sub

    Private Sub NotifyProcessedcount(ByVal text As String)
    End Sub

    Private Sub NotifyInfractions(ByVal val As String)
    End Sub

    Private Sub NotifyStatus(ByVal text As String)
    End Sub

    Private Sub NotifyError(ByVal text As String)
    End Sub

    Private Sub NotifyFinish()
    End Sub

    Private Sub NotifyQA(ByVal text As String)
    End Sub
#End Region
#End Region

    ''' <summary>
    ''' This holds 2501 page slots, 0 to 2500.
    ''' </summary>
    Dim threadPages(2500) As SolreDor.ModuleStartUp.PageResults
    Private m_CurrentImage As Integer
    Dim mvarCoverPage As String
    Public Sub New(ThreadId As Integer)
        _ThreadId = ThreadId
        InitializeOCRThread()
        InitTessOCR()
    End Sub

#End Region


#Region "Thread Processing"
#Region "Batch Processing"
    ''' <summary>
    ''' Starts ProcessBatch on a new thread and returns at once without joining. A new Thread is a
    ''' foreground thread by default, so it keeps the process alive until it ends.
    ''' </summary>
    <Obsolete>
    Public Sub StartProcessBatch()
        Dim ts As ThreadStart = New ThreadStart(AddressOf Me.ProcessBatch)
        Dim t As Thread = New Thread(ts)

        t.Start()
    End Sub

    Private MiningProps(25) As SolreDor.ModuleStartUp.MiningDef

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
    End Structure

    ''' <summary>
    ''' This list is shared by all instances. CollectFiles adds to it under SyncLockObj, while
    ''' CollectDITCFiles and CollectDBFiles add without taking the lock.
    ''' </summary>
    Public Shared files As New List(Of BatchItems)
    Public Shared SyncLockObj As Object = New Object()
    ''' <summary>
    ''' The lock is held for the whole folder walk, including recursion. It resets ProcessedCount
    ''' before any file is added.
    ''' </summary>
    Public Shared Sub CollectFiles(inpath As String, outpath As String, inProfile As String, docTypeIndex As Integer, Optional recursive As Boolean = False)
        SyncLock SyncLockObj
            ProcessedCount = 0
            GetProfileName(inProfile)
            CollectFiles(inpath, outpath, String.Empty, inProfile, docTypeIndex, recursive)
        End SyncLock
    End Sub
    Shared Public ProfileName As String
    ''' <summary>
    ''' This returns only the count for this folder, because the recursive calls' results are
    ''' discarded. An exception returns 0, but files added before it stay in the list.
    ''' </summary>
    Private Shared Function CollectFiles(inpath As String, outpath As String, relpath As String, inProfile As String, inIndex As Integer, Optional recursive As Boolean = False) As Integer

        Try
            Dim curFile As clsWorkerThread.BatchItems

            ' BatchItems is a Structure, so files.Add stores a copy. Reusing curFile is therefore
            ' safe, but any field not set on this pass keeps the previous file's value.
            curFile = Nothing

            Dim FileCount As Integer = 0
            curFile.inPath = inpath
            curFile.outPath = outpath
            Dim allowedExts As New List(Of String)(New String() {".pdf", ".docx", ".tif", ".jpg", ".png", ".jpeg", ".tiff"})
            ' At the top level relpath is empty, so this reads inpath itself. GetFiles does not
            ' descend into subfolders; the recursion below does that.
            For Each file As FileInfo In New DirectoryInfo(System.IO.Path.Combine(inpath, relpath)).GetFiles("*.*")
                ' The extension is lowercased so ".PDF" and ".pdf" both match.
                Dim ext As String = file.Extension.ToLower

                If allowedExts.Contains(ext) Then
                    FileCount += 1
                    ' This path is relative to inpath. With relpath "a\b" and file "x.tif" this
                    ' gives "a\b\x.tif", and outFile becomes "a\b\x.pdf".
                    curFile.infilename = System.IO.Path.Combine(relpath, file.Name)
                    curFile.sourcefile = System.IO.Path.Combine(inpath, relpath, file.Name)
                    curFile.GUIID = System.Guid.NewGuid.ToString
                    ' A fresh GUID per file keeps temp thumbnail and image names apart, even for
                    ' equal file names in different folders.
                    curFile.ThumbFile = Temp_Path() & curFile.GUIID & ".jpg"
                    curFile.outFile = System.IO.Path.Combine(relpath, Path.ChangeExtension(file.Name, "pdf"))
                    curFile.ImageFile = Temp_Path() & curFile.GUIID & ".tif"
                    curFile.ProfileName = inProfile
                    curFile.ProfileIndex = inIndex
                    curFile.isNewFile = True
                    curFile.ProcessCount = 0
                    curFile.Success = False
                    files.Add(curFile)

                End If
            Next
            If FileCount > 0 Then
                WriteThreadLog(FileCount.ToString & " Files found in " & inpath, 3)
            End If

            If recursive = True Then
                For Each folder As DirectoryInfo In New DirectoryInfo(Path.Combine(inpath, relpath)).GetDirectories
                    CollectFiles(inpath, outpath, Path.Combine(relpath, folder.Name), inProfile, inIndex, recursive)
                Next
            End If
            Return FileCount
        Catch ex As Exception
            WriteThreadLog("CollectFiles: " & Path.Combine(inpath, relpath) & " - " & ex.Message, 1)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Builds items from Pending TwainDirect rows joined to Results, and returns the number added.
    ''' It returns 0 when there is no table or no rows; an exception logs and returns the count so far.
    ''' </summary>
    Public Shared Function CollectDITCFiles() As Integer
        Dim FileCount As Integer = 0
        Try
            Dim curFile As clsWorkerThread.BatchItems
            curFile = Nothing

            Dim DSET As New DataSet
            Dim row As DataRow
            Dim rowcount As Integer
            Dim strSFile, strdeskFile, Cmbprofile, pth, xx, guiid, ext As String
            Dim myID As Integer
            Dim scanFile As String = ""
            Dim redacttasks As String = ""
            WriteThreadLog("CollectDITCFiles:", 3)
            ' This sets the shared strAuditConn as a side effect; the query below uses
            ' strDITCServerConn.
            If IRSession.AuditDBType.ToLower.StartsWith("sql") Then strAuditConn = "Server=" & IRSession.AuditSQLServer & ";Database=" & IRSession.AuditSQLDBName & ";User ID=" & _
               IRSession.AuditUserName & ";Password=" & IRSession.AuditUserPWD & ";" Else strAuditConn = strAuditAccessConn
            DSET = getDataSet("Select " & "CDCData" & ".[dbo].TwainDirect.* , " & "HAIviaMobile" & ".[dbo].results.* from " &
                              " CDCData" & ".[dbo].TwainDirect" &
                              " Inner Join HaiviaMobile" & ".[dbo].Results on CDCData" & ".[dbo].TwainDirect.resultid = HAIviaMobile" & ".[dbo].Results.resultsid" &
                              " WHERE STATUS = 'Pending' ", strDITCServerConn, "SQL")
            If DSET.Tables.Count = 0 Then Return 0
            rowcount = DSET.Tables(0).Rows.Count
            If rowcount = 0 Then Return 0
            mvarExceptionCount = 0
            ' The loop is 1-based, so rows are read at i - 1.
            For i = 1 To rowcount
                row = DSET.Tables(0).Rows(i - 1)
                myID = row("ID")

                ' A null emailID falls back to a fixed recipient, and a null cmbprofile falls back
                ' to "Auditor".
                If Not IsDBNull(row("emailID")) Then
                    strSFile = row("emailid")
                Else
                    strSFile = "scanuser@mail.example"
                End If
                If Not IsDBNull(row("cmbprofile")) Then
                    Cmbprofile = row("cmbprofile")
                Else
                    Cmbprofile = "Auditor"
                End If
                ' When resultid is null, scanFile keeps the value from the previous row, because
                ' it is declared outside the loop.
                If Not IsDBNull(row("resultid")) Then
                    Dim myresultID As Integer = row("resultid")
                    scanFile = If(IsDBNull(row("WorkOrderResultFilePath")), "", row("WorkOrderResultFilePath"))
                    pth = scanFile
                    xx = 3
                End If
                Dim scannerselected As String
                If Not IsDBNull(row("scannerselected")) Then
                    scannerselected = row("scannerselected")
                Else
                    scannerselected = ""
                End If
                Dim cmbcolor As String
                If Not IsDBNull(row("cmbcolor")) Then
                    cmbcolor = row("cmbcolor")
                Else
                    cmbcolor = ""
                End If
                Dim resolution As String
                If Not IsDBNull(row("cmbresolution")) Then
                    resolution = row("cmbresolution")
                Else
                    resolution = "200"
                End If
                ' A null Comments value reads as an empty string, so the row is still queued.
                Dim comments As String = If(IsDBNull(row("Comments")), "", row("Comments"))

                LoadProfileDBSettings(Cmbprofile, ModuleStartUp.MiningProps)
                curFile.EmailTo = Trim(strSFile)
                curFile.ScannerSelected = scannerselected
                curFile.ScannerResolution = resolution

                ' This is set after LoadProfileDBSettings, so it overrides whatever the profile
                ' loaded into the shared MiningProps.
                ModuleStartUp.MiningProps.emailFile = True

                guiid = System.Guid.NewGuid.ToString

                ' The profile name picks a fixed source document. Unknown profiles get the same
                ' one as Auditor. Only the landscaping test ignores case.
                If Cmbprofile = "Auditor" Then
                    pth = "c:\accounts\ACMEPrivacyRedaction.pdf"
                ElseIf Cmbprofile = "ZoneInvoices" Then
                    pth = "c:\accounts\barcodedinvoices.pdf"
                ElseIf Cmbprofile = "Barcodes" Then
                    pth = "c:\accounts\4pgbarcode.pdf"
                ElseIf Cmbprofile.ToLower = "landscaping" Then
                    pth = "c:\accounts\landscaping.pdf"
                Else
                    pth = "c:\accounts\ACMEPrivacyRedaction.pdf"
                End If
                If scannerselected <> "" And False Then
                    pth = scanFile
                End If
                ext = Path.GetExtension(pth)
                Dim guipath As String = Temp_Path() & guiid & ".tif"
                Dim thumbpath As String = Temp_Path() & guiid & ".jpg"

                curFile.inPath = Path.GetDirectoryName(pth)
                curFile.outPath = "C:\accounts\BatchOut"
                ' This is reset for each row because curFile is reused across rows and the appends
                ' below would otherwise pile up.
                curFile.redacttasks = ""
                Dim redacttoggle As String
                If Not IsDBNull(row("redactssn")) Then
                    redacttoggle = row("redactssn")
                Else
                    redacttoggle = ""
                End If
                ' Only "yes" turns a task on, in any case. Each task adds its name with a trailing
                ' comma, so ssn plus email gives "ssn,email,".
                If redacttoggle.ToLower = "yes" Then
                    curFile.redacttasks += "ssn,"
                End If
                If Not IsDBNull(row("redactcc")) Then
                    redacttoggle = row("redactcc")
                Else
                    redacttoggle = ""
                End If
                If redacttoggle.ToLower = "yes" Then
                    curFile.redacttasks += "ccard,"
                End If
                If Not IsDBNull(row("redactemail")) Then
                    redacttoggle = row("redactemail")
                Else
                    redacttoggle = ""
                End If
                If redacttoggle.ToLower = "yes" Then
                    curFile.redacttasks += "email,"
                End If
                If Not IsDBNull(row("redactdate")) Then
                    redacttoggle = row("redactdate")
                Else
                    redacttoggle = ""
                End If
                If redacttoggle.ToLower = "yes" Then
                    curFile.redacttasks += "date,"
                End If
                If Not IsDBNull(row("redactip")) Then
                    redacttoggle = row("redactip")
                Else
                    redacttoggle = ""
                End If
                If redacttoggle.ToLower = "yes" Then
                    curFile.redacttasks += "ipaddress,"
                End If
                If Not IsDBNull(row("redactcurrency")) Then
                    redacttoggle = row("redactcurrency")
                Else
                    redacttoggle = ""
                End If
                If redacttoggle.ToLower = "yes" Then
                    curFile.redacttasks += "currency,"
                End If

                Dim allowedExts As New List(Of String)(New String() {".pdf", ".docx", ".tif", ".jpg", "png", "jpeg", "tiff"})
                If allowedExts.Contains(ext.ToLower) Then
                    FileCount += 1
                    curFile.infilename = pth
                    curFile.sourcefile = pth
                    curFile.GUIID = guiid
                    curFile.ThumbFile = Temp_Path() & curFile.GUIID & ".jpg"
                    curFile.outFile = Temp_Path() & curFile.GUIID & ".pdf"
                    curFile.ImageFile = Temp_Path() & curFile.GUIID & ".tif"
                    curFile.ProfileName = Cmbprofile
                    curFile.ProfileIndex = 1
                    curFile.isNewFile = True
                    curFile.LastSteps = ""
                    curFile.OriginalPDFFile = ""
                    curFile.ProcessCount = 0
                    curFile.Success = False
                    files.Add(curFile)
                End If

                Dim someTest As String = "Update ScanSnap set Status='Processing' WHERE id=" & myID.ToString & ";"
                ' This runs for every row, including rows whose extension was not accepted above.
                dbUpdateDITCStatus(myID, "Processing", "Exceptions")

            Next
            Return FileCount
        Catch ex As Exception
            WriteThreadLog("CollectDITCFiles: " & ex.Message, 1)
            Return FileCount
        End Try
    End Function

    ''' <summary>
    ''' Builds items from Releasing rows in DocsProcessed. These are marked isNewFile False, unlike
    ''' the folder and DITC items.
    ''' </summary>
    Public Shared Function CollectDBFiles() As Integer
        Try
            Dim curFile As clsWorkerThread.BatchItems

            curFile = Nothing

            Dim FileCount As Integer = 0
            Dim DSET As New DataSet
            Dim row As DataRow
            Dim rowcount As Integer
            Dim strSFile, strdeskFile, Cmbprofile, pth, xx, guiid, ext As String
            If IRSession.AuditDBType.ToLower.StartsWith("sql") Then strAuditConn = "Server=" & IRSession.AuditSQLServer & ";Database=" & IRSession.AuditSQLDBName & ";User ID=" & _
               IRSession.AuditUserName & ";Password=" & IRSession.AuditUserPWD & ";" Else strAuditConn = strAuditAccessConn
            DSET = getDataSet("SELECT * FROM DocsProcessed WHERE STATUS='Releasing' ", strDITCServerConn, IRSession.AuditDBType)
            If DSET.Tables.Count = 0 Then Return 0
            rowcount = DSET.Tables(0).Rows.Count
            If rowcount = 0 Then Return 0
            mvarExceptionCount = 0
            Dim i As Integer = 1
            For i = 1 To rowcount
                row = DSET.Tables(0).Rows(i - 1)
                Cmbprofile = row("ProfileName")
                LoadProfileDBSettings(Cmbprofile, ModuleStartUp.MiningProps)
                pth = row("SourceFile")
                ext = LCase$(Path.GetExtension(pth))
                strdeskFile = row("DocType")
                ' The GUID comes from the row, so the temp file names are tied to that row's
                ' UniqueID. Rows sharing a UniqueID share temp files.
                guiid = row("UniqueID")
                Dim guipath As String = Temp_Path() & guiid & ".tif"
                Dim thumbpath As String = Temp_Path() & guiid & ".jpg"

                curFile.inPath = Path.GetDirectoryName(pth)
                curFile.outPath = Temp_Path()

                Dim allowedExts As New List(Of String)(New String() {".pdf", ".docx", ".tif", ".jpg", ".png", ".jpeg", ".tiff"})
                If allowedExts.Contains(ext.ToLower) Then
                    FileCount += 1
                    curFile.infilename = pth
                    curFile.sourcefile = pth
                    curFile.GUIID = guiid
                    curFile.ThumbFile = Temp_Path() & curFile.GUIID & ".jpg"
                    curFile.outFile = Temp_Path() & curFile.GUIID & ".pdf"
                    curFile.ImageFile = Temp_Path() & curFile.GUIID & ".tif"
                    curFile.ProfileName = Cmbprofile
                    curFile.ProfileIndex = 1
                    curFile.isNewFile = False
                    curFile.LastSteps = ""
                    files.Add(curFile)
                End If

            Next
            Return FileCount
        Catch ex As Exception
            Return 0
        End Try
    End Function
#End Region
#End Region
    ''' <summary>
    ''' Rounds to the nearest whole second and drops the milliseconds. Math.Round rounds halves to
    ''' even, so 1.6 s gives 2 s but 1.5 s gives 1 s. Rounding 59.7 s gives 60 seconds, which the
    ''' TimeSpan constructor carries into the next minute.
    ''' </summary>
    Private Shared Function Round(ByVal time As TimeSpan) As TimeSpan
        Return New TimeSpan(time.Days, time.Hours, time.Minutes, CInt(time.Seconds + Math.Round(time.Milliseconds / 1000.0)))
    End Function

End Class
