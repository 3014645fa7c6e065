Imports System.IO
Imports System.Threading
Imports System.Data.OleDb
Imports nsoftware.CloudStorage
Imports nsoftware
Imports GdPicture14


Partial Public Class clsWorkerThread
    Public Shared CloudType As String
    Private amazons31 As New Amazons3

    Dim workflowDataSet As New DataSet
    Public Shared ProcessedCount As Integer
    Dim GDImaging As New GdPictureImaging
    Dim _sleepWait As Integer = 200

    Dim _extractimages As Boolean = False
    Dim _PDFGreyscale As Boolean = False
    Dim _PDFColor As Boolean = False
    Dim _PDFMono As Boolean = False

    Dim lvInfractions As New ListView
    Dim _ocrOneColumn As Boolean
    Dim _OCRFast As Boolean
    Dim _AppendToExisting As Boolean
    Dim _autoRotate As Boolean
    Dim _OCRisNumeric As Boolean
    Dim _OCRisLower As Boolean
    Dim _OCRisUpper As Boolean
    Dim _OCRisOther As Boolean
    Dim _OCRDespeckle As Boolean
    Dim _OCRThickenCharacters As Boolean
    Dim _OCRSmooth As Boolean
    Dim _OCRAdaptiveThreshold As Boolean
    Dim _OCRRemoveGridLines As Boolean
    Dim _OCRRemUnderlines As Boolean
    Dim _OCRRemGarbage As Boolean
    Dim _OCRSpecialChars As String
    Dim _ocrEngine As String

    ''' <summary>
    ''' Arrays declared with (5) have bounds 0 to 5, giving six slots each.
    ''' </summary>
    Public IROCR(5) As Object
    Dim IRCFGObj(5) As Integer
    Dim IRImgObj(5) As Integer
    Dim IRSVRObj(5) As Integer
    Dim IRocrObj(5) As Integer
    Dim _gdPictureOcr(5) As GdPictureOCR
    Dim _gdPictureImaging(5) As GdPictureImaging
    Dim _document(5) As SolreDor.Ocr.Document
    Private threadGDPDF(5) As GdPicturePDF
    Dim ImageID(5) As Integer
    Dim ThreadImage(5) As Integer
    Dim ocrOut(5) As String
    Private _cancellationPending As Boolean = False
    ''' <summary>
    ''' Bounds 0 to 2500 give 2501 page slots.
    ''' </summary>
    Dim threadPages(2500) As ModuleStartUp.PageResults
    Dim MiningProps(25) As ModuleStartUp.MiningDef

    Dim m_CurrentImage As Integer
    Private mvarCoverPage As String


    ''' <summary>
    ''' Barcode arrays have bounds 0 to 50, giving 51 entries each.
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

    Private mvarBCType As String
    Private mvarBarcodeResult As String
    Private mvarConfidence As String

    Dim threadAPI As New SolreDor.AICloud.AICloudAPI
    Dim _ThreadId As Integer

    Dim _DocTypeCount As Integer


    ''' <summary>
    ''' Shared members are common to every worker instance, and files is the single queue all of
    ''' them draw from.
    ''' </summary>
    Public Shared ProfileName As String
    Public Shared SyncLockObj As New Object()
    Public Shared files As New List(Of BatchItems)   ' Our queue

    ''' <summary>
    ''' Holds SyncLockObj for the whole scan, including every recursive subfolder call, so the
    ''' shared files list and ProcessedCount are not touched by another caller holding the same lock
    ''' meanwhile.
    ''' </summary>
    Public Shared Sub CollectFiles(ByVal inpath As String, ByVal outpath As String, ByVal inProfile As String, ByVal docTypeIndex As Integer, Optional ByVal recursive As Boolean = False)
        SyncLock SyncLockObj
            ProcessedCount = 0
            GetProfileName(inProfile)
            CollectFiles(inpath, outpath, String.Empty, inProfile, docTypeIndex, recursive)
        End SyncLock
    End Sub


    Private Shared Function CollectFiles(ByVal inpath As String, ByVal outpath As String, ByVal relpath As String, ByVal inProfile As String, ByVal inIndex As Integer, Optional ByVal recursive As Boolean = False) As Integer
        Try
            Dim batchItem As New BatchItems


            Dim fileCount As Integer
            fileCount = 0
            batchItem.inPath = inpath
            batchItem.outPath = outpath
            WriteLog("CollectFiles:DirectryInfo on " & inpath, 2)
            Dim extensions As New List(Of String) From {".pdf", ".docx", ".tif", ".jpg", ".png", ".jpeg", ".tiff"}
            ' At the top level relpath is empty, so this resolves to inpath itself.
            Dim dirInfo As New IO.DirectoryInfo(IO.Path.Combine(inpath, relpath))
            For Each fi As IO.FileInfo In dirInfo.GetFiles("*.*")
                ' The extension is lower-cased before the lookup, so ".TIF" and ".Tif" are
                ' accepted. Both spellings of TIFF and JPEG are listed.
                If extensions.Contains(fi.Extension.ToLower) = True Then
                    fileCount = fileCount + 1
                    batchItem.infilename = IO.Path.Combine(relpath, fi.Name)
                    batchItem.sourcefile = IO.Path.Combine(inpath, relpath, fi.Name)
                    ' A fresh GUID names the temporary thumbnail and image files, so equal file
                    ' names from different folders do not collide in Temp_Path.
                    batchItem.GUIID = Guid.NewGuid.ToString
                    batchItem.ThumbFile = Temp_Path() & batchItem.GUIID & ".jpg"
                    ' The relative subfolder is kept in the output name. With relpath "a\b" and
                    ' file "x.tif", sourcefile is inpath\a\b\x.tif and outFile is a\b\x.pdf.
                    batchItem.outFile = IO.Path.Combine(relpath, IO.Path.ChangeExtension(fi.Name, "pdf"))
                    batchItem.ImageFile = Temp_Path() & batchItem.GUIID & ".tif"
                    batchItem.ProfileName = inProfile
                    batchItem.ProfileIndex = inIndex
                    batchItem.isNewFile = True
                    batchItem.ProcessCount = 0
                    batchItem.Success = False

                    files.Add(batchItem)
                End If
            Next
            If fileCount > 0 Then
                WriteThreadLog(fileCount.ToString & " Files found in Profile " & inProfile & "(" & inpath & ")", 1)
            End If

            If recursive Then
                For Each di As IO.DirectoryInfo In New IO.DirectoryInfo(IO.Path.Combine(inpath, relpath)).GetDirectories
                    CollectFiles(inpath, outpath, IO.Path.Combine(relpath, di.Name), inProfile, inIndex, recursive)
                Next
            End If
            ' Only files in this folder are counted. The recursive calls' return values are not
            ' added, so subfolder files are queued but missing from this count.
            Return fileCount


        Catch ex As Exception
            WriteThreadLog("CollectFiles: " & IO.Path.Combine(inpath, relpath) & " - " & ex.Message, 1)
            Return 0
        End Try
    End Function

    Public Shared Function CollectDITCFiles() As Integer
        Dim fileCount As Integer
        Try
            Dim batchItem As New BatchItems

            fileCount = 0
            Dim workDataSet As New DataSet


            Dim drProcessing As DataRow
            Dim records As Integer
            Dim newSSFilename As String
            Dim extension As String
            Dim rowProfileName As String
            Dim scanID As String
            Dim emailTo As String
            Dim comments As String
            Dim ImageFile As String
            Dim ThumbFile As String
            Dim redacttasks As String
            Dim PendMsg As String
            Dim ScannerSelected As String
            Dim ScannerResolution As String
            Dim ScannerColor As String
            Dim resultId As Integer
            Dim strWorkOrderFile As String = ""
            If IRSession.AuditDBType.ToLower.StartsWith("sql") Then
                strAuditConn = "Server=" & IRSession.AuditSQLServer & ";Database=" & IRSession.AuditSQLDBName & ";User ID=" & IRSession.AuditUserName & ";Password=" & IRSession.AuditUserPWD & ";"
                WriteThreadLog("CollectDITCFiles: Auditing to " & IRSession.AuditDBType & "Database=" & IRSession.AuditSQLDBName & ";User ID=" & IRSession.AuditUserName, 3)
            Else
                strAuditConn = strAuditAccessConn
                WriteThreadLog("CollectDITCFiles: Auditing to " & IRSession.AuditDBType & "DB: " & strAuditAccessConn, 3)
            End If

            Dim myQuery As String = ""
            myQuery = "SELECT TwainDirect.*,results.* FROM TwainDirect "

            ' This query replaces the previous assignment. It joins across two databases and takes
            ' only rows whose STATUS is 'Pending'.
            myQuery = "Select CDCData.[dbo].TwainDirect.* , HAIviaMobile.[dbo].results.* from  CDCData.[dbo].TwainDirect"
            myQuery = myQuery & " Inner Join HaiviaMobile.[dbo].Results on CDCData.[dbo].TwainDirect.resultid = HAIviaMobile.[dbo].Results.resultsid"
            myQuery = myQuery & " WHERE STATUS = 'Pending' "


            workDataSet = getDataSet(myQuery, ModDB.strDITCServerConn, "SQL")
            If workDataSet.Tables.Count = 0 Then
                Return 0
            End If

            records = workDataSet.Tables(0).Rows.Count
            If records = 0 Then
                Return 0
            End If
            mvarExceptionCount = 0
            ' The loop counter is 1-based and rows are 0-based, hence I - 1.
            For I As Integer = 1 To records

                drProcessing = workDataSet.Tables(0).Rows(I - 1)

                Dim ssid As Integer = CInt(drProcessing("ID"))
                ' Nullable columns fall back to defaults so that CStr/CInt never receives DBNull.
                ' Comments and the work-order file path read as an empty string when null.
                If Not IsDBNull(drProcessing("emailID")) Then
                    emailTo = CStr(drProcessing("emailid"))
                Else
                    emailTo = "scanuser@mail.example"
                End If
                If Not IsDBNull(drProcessing("cmbprofile")) Then
                    rowProfileName = CStr(drProcessing("cmbprofile"))
                Else
                    rowProfileName = "Auditor"
                End If
                If Not IsDBNull(drProcessing("resultid")) Then
                    resultId = CInt(drProcessing("resultid"))
                    strWorkOrderFile = If(IsDBNull(drProcessing("WorkOrderResultFilePath")), "", CStr(drProcessing("WorkOrderResultFilePath")))
                Else
                    resultId = 0
                End If

                If Not IsDBNull(drProcessing("scannerselected")) Then
                    ScannerSelected = CStr(drProcessing("scannerselected"))
                Else
                    ScannerSelected = ""
                End If

                If Not IsDBNull(drProcessing("cmbcolor")) Then
                    ScannerColor = CStr(drProcessing("cmbcolor"))
                Else
                    ScannerColor = "none Selected"
                End If

                If Not IsDBNull(drProcessing("cmbresolution")) Then
                    ScannerResolution = CStr(drProcessing("cmbresolution"))
                Else
                    ScannerResolution = "200"
                End If

                comments = If(IsDBNull(drProcessing("Comments")), "", CStr(drProcessing("Comments")))
                LoadProfileDBSettings(rowProfileName, ModuleStartUp.MiningProps)
                batchItem.EmailTo = Trim(emailTo)
                batchItem.ScannerSelected = ScannerSelected
                batchItem.ScannerResolution = ScannerResolution
                ' This must follow LoadProfileDBSettings, because it overrides whatever emailFile
                ' value the profile just loaded into the shared MiningProps.
                ModuleStartUp.MiningProps.emailFile = True

                scanID = Guid.NewGuid.ToString

                ' Profile names are matched case-sensitively here, except "landscaping", which
                ' matches in any case. Unmatched names fall through to the same file as Auditor.
                If rowProfileName = "Auditor" Then
                    newSSFilename = "c:\accounts\ACMEPrivacyRedaction.pdf"
                ElseIf rowProfileName = "ZoneInvoices" Then
                    newSSFilename = "c:\accounts\barcodedinvoices.pdf"
                ElseIf rowProfileName = "Barcodes" Then
                    newSSFilename = "c:\accounts\4pgbarcode.pdf"
                ElseIf rowProfileName.ToLower = "landscaping" Then
                    newSSFilename = "c:\accounts\landscaping.pdf"
                Else
                    newSSFilename = "c:\accounts\ACMEPrivacyRedaction.pdf"
                End If
                If ScannerSelected <> "" And False Then
                    newSSFilename = strWorkOrderFile
                End If
                extension = Path.GetExtension(newSSFilename)
                ImageFile = Temp_Path() & scanID & ".tif"
                ThumbFile = Temp_Path() & scanID & ".jpg"

                batchItem.inPath = Path.GetDirectoryName(newSSFilename)
                batchItem.outPath = "C:\accounts\BatchOut"
                batchItem.redacttasks = ""
                If Not IsDBNull(drProcessing("redactssn")) Then
                    redacttasks = CStr(drProcessing("redactssn"))
                Else
                    redacttasks = ""
                End If
                ' Each flag accepts only "yes", in any case. The task list is built
                ' comma-terminated, e.g. redactssn and redactemail both "yes" give "ssn,email,".
                If redacttasks.ToLower = "yes" Then
                    batchItem.redacttasks &= "ssn,"
                End If
                If Not IsDBNull(drProcessing("redactcc")) Then
                    redacttasks = CStr(drProcessing("redactcc"))
                Else
                    redacttasks = ""
                End If
                If redacttasks.ToLower = "yes" Then
                    batchItem.redacttasks &= "ccard,"
                End If
                If Not IsDBNull(drProcessing("redactemail")) Then
                    redacttasks = CStr(drProcessing("redactemail"))
                Else
                    redacttasks = ""
                End If
                If redacttasks.ToLower = "yes" Then
                    batchItem.redacttasks &= "email,"
                End If
                If Not IsDBNull(drProcessing("redactdate")) Then
                    redacttasks = CStr(drProcessing("redactdate"))
                Else
                    redacttasks = ""
                End If
                If redacttasks.ToLower = "yes" Then
                    batchItem.redacttasks &= "date,"
                End If
                If Not IsDBNull(drProcessing("redactip")) Then
                    redacttasks = CStr(drProcessing("redactip"))
                Else
                    redacttasks = ""
                End If
                If redacttasks.ToLower = "yes" Then
                    batchItem.redacttasks &= "ipaddress,"
                End If
                If Not IsDBNull(drProcessing("redactcurrency")) Then
                    redacttasks = CStr(drProcessing("redactcurrency"))
                Else
                    redacttasks = ""
                End If
                If redacttasks.ToLower = "yes" Then
                    batchItem.redacttasks &= "currency,"
                End If
                Dim extensions As New List(Of String) From {".pdf", ".docx", ".tif", ".jpg", ".png", ".jpeg", ".tiff"}
                If extensions.Contains(extension.ToLower) = True Then
                    fileCount = fileCount + 1
                    batchItem.infilename = newSSFilename
                    batchItem.sourcefile = newSSFilename
                    batchItem.GUIID = scanID
                    batchItem.ThumbFile = Temp_Path() & batchItem.GUIID & ".jpg"
                    batchItem.outFile = Temp_Path() & batchItem.GUIID & ".pdf"
                    batchItem.ImageFile = Temp_Path() & batchItem.GUIID & ".tif"
                    batchItem.ProfileName = rowProfileName
                    batchItem.ProfileIndex = 1
                    batchItem.isNewFile = True
                    batchItem.LastSteps = ""
                    batchItem.OriginalPDFFile = ""
                    batchItem.ProcessCount = 0
                    batchItem.Success = False
                    files.Add(batchItem)
                End If
                PendMsg = "Update ScanSnap set Status='Processing' WHERE id=" & ssid.ToString & ";"
                ' Each row is marked Processing after it is queued, even when its extension was
                ' rejected. A Pending row is therefore picked up only once.
                dbUpdateDITCStatus(ssid, "Processing", "Exceptions")
            Next


            Return fileCount

        Catch ex As Exception
            WriteThreadLog("CollectDITCFiles: " & ex.Message, 1)
            Return fileCount
        End Try

    End Function



    Public Shared Function CollectDBFiles() As Integer
        Try
            Dim batchItem As New BatchItems

            Dim fileCount As Integer
            fileCount = 0
            Dim workDataSet As New DataSet

            Dim drProcessing As DataRow
            Dim records As Integer

            Dim sourceFile As String
            Dim extension As String
            Dim rowProfileName As String
            Dim uniqueId As String
            Dim docType As String
            Dim ImageFile As String
            Dim ThumbFile As String

            If IRSession.AuditDBType.ToLower.StartsWith("sql") Then
                strAuditConn = "Server=" & IRSession.AuditSQLServer & ";Database=" & IRSession.AuditSQLDBName & ";User ID=" & IRSession.AuditUserName & ";Password=" & IRSession.AuditUserPWD & ";"
            Else
                strAuditConn = strAuditAccessConn
            End If

            Dim myQuery As String = "SELECT * FROM DocsProcessed WHERE STATUS='Releasing' "

            workDataSet = getDataSet(myQuery, ModDB.strDITCServerConn, IRSession.AuditDBType)
            If workDataSet.Tables.Count = 0 Then Return 0
            records = workDataSet.Tables(0).Rows.Count
            If records = 0 Then
                Return 0
            End If
            mvarExceptionCount = 0
            Dim I As Integer = 1
            For I = 1 To records Step 1
                drProcessing = workDataSet.Tables(0).Rows(I - 1)
                rowProfileName = CStr(drProcessing("ProfileName"))
                ' Profile settings load into the shared MiningProps for every row, so they reflect
                ' the last row read when the loop ends.
                LoadProfileDBSettings(rowProfileName, ModuleStartUp.MiningProps)
                sourceFile = CStr(drProcessing("SourceFile"))
                extension = LCase(Path.GetExtension(sourceFile))
                docType = CStr(drProcessing("DocType"))
                uniqueId = CStr(drProcessing("UniqueID"))
                ImageFile = Temp_Path() & uniqueId & ".tif"
                ThumbFile = Temp_Path() & uniqueId & ".jpg"
                batchItem.inPath = Path.GetDirectoryName(sourceFile)
                batchItem.outPath = Temp_Path()

                Dim extensions As New List(Of String) From {".pdf", ".docx", ".tif", ".jpg", ".png", ".jpeg", ".tiff"}
                If extensions.Contains(extension.ToLower) = True Then
                    fileCount = fileCount + 1
                    batchItem.infilename = sourceFile
                    batchItem.sourcefile = sourceFile
                    batchItem.GUIID = uniqueId
                    batchItem.ThumbFile = Temp_Path() & batchItem.GUIID & ".jpg"
                    batchItem.outFile = Temp_Path() & batchItem.GUIID & ".pdf"
                    batchItem.ImageFile = Temp_Path() & batchItem.GUIID & ".tif"
                    batchItem.ProfileName = rowProfileName
                    batchItem.ProfileIndex = 1
                    ' Rows from DocsProcessed are marked as not new, unlike items from watched
                    ' folders or the DITC queue.
                    batchItem.isNewFile = False
                    batchItem.LastSteps = ""
                    files.Add(batchItem)
                End If
            Next


            Return fileCount '  Success

        Catch ex As Exception
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' OCR engines are initialised per worker, keyed by ThreadId for progress reports.
    ''' </summary>
    Public Sub New(ByVal ThreadId As Integer)
        _ThreadId = ThreadId

        InitializeOCRThread()
        InitTessOCR()
    End Sub
    Public ReadOnly Property DOcTypeCount()
        Get
            Return _DocTypeCount
        End Get
    End Property
    Public ReadOnly Property ThreadId()
        Get
            Return _ThreadId
        End Get
    End Property

    ''' <summary>
    ''' Line breaks are removed only from the log entry. The form still receives the original text.
    ''' </summary>
    Private Sub NotifyProgress(ByVal text As String)
        Try
            Dim valueString As String = ""
            valueString = Replace(text, vbCrLf, "")
            WriteThreadLog("   Progress:" & valueString, 2)
            Dim f As frmWatchFolder = CType(Application.OpenForms("frmWatchFolder"), frmWatchFolder)
            ' When the monitoring window is not open, progress is only logged.
            If Not IsNothing(f) Then
                ' Invoke runs the update on the UI thread and blocks this worker until the form
                ' has handled it.
                f.Invoke(New UpdateUIHandler(AddressOf f.UIUpdateThreads), New Object() {_ThreadId, text})
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub NotifyPending(ByVal text As String)
        Dim f As frmWatchFolder = CType(Application.OpenForms("frmWatchFolder"), frmWatchFolder)
        If Not IsNothing(f) Then

            f.Invoke(New UpdateUIHandler(AddressOf f.UIUpdatePending), New Object() {_ThreadId, text})
        End If
    End Sub
    Private Sub NotifyProcessedcount(ByVal text As String)
        Dim f As frmWatchFolder = CType(Application.OpenForms("frmWatchFolder"), frmWatchFolder)
        If Not IsNothing(f) Then
            f.Invoke(New UpdateUIHandler(AddressOf f.UIUpdateProcessedCount), New Object() {_ThreadId, text})
        End If
    End Sub
    Private Sub NotifyInfractions(ByVal val As String)
        Dim f As frmWatchFolder = CType(Application.OpenForms("frmWatchFolder"), frmWatchFolder)
        If Not IsNothing(f) Then
            f.Invoke(New UpdateUIHandler(AddressOf f.UIUpdateInfractions), New Object() {_ThreadId, val})
        End If


    End Sub
    ''' <summary>
    ''' The status is logged before the form check, so it is recorded even without a window.
    ''' </summary>
    Private Sub NotifyStatus(ByVal text As String)
        Dim f As frmWatchFolder = CType(Application.OpenForms("frmWatchFolder"), frmWatchFolder)
        WriteThreadLog(text, 1)
        If Not IsNothing(f) Then
            f.Invoke(New UpdateUIHandler(AddressOf f.UIUpdateProcessLog), New Object() {_ThreadId, text})
        End If
    End Sub

    Private Sub NotifyError(ByVal text As String)
        WriteThreadLog("RejectFile:" & text, 2)
        Dim f As frmWatchFolder = CType(Application.OpenForms("frmWatchFolder"), frmWatchFolder)
        If Not IsNothing(f) Then
            f.Invoke(New UpdateUIHandler(AddressOf f.UIUpdateErrLog), New Object() {_ThreadId, text})
        End If
    End Sub
    Private Sub NotifyFinish()
        Dim f As frmWatchFolder = CType(Application.OpenForms("frmWatchFolder"), frmWatchFolder)
        If Not IsNothing(f) Then
            ' No text accompanies the finish notice; only the thread id identifies the worker.
            f.Invoke(New UpdateUIHandler(AddressOf f.UIUpdateFinish), New Object() {_ThreadId, Nothing})
        End If
    End Sub

    Private Sub NotifyQA(ByVal text As String)

        Dim f As frmWatchFolder = CType(Application.OpenForms("frmWatchFolder"), frmWatchFolder)
        If Not IsNothing(f) Then
            f.Invoke(New UpdateUIHandler(AddressOf f.UIUpdateQALog), New Object() {_ThreadId, text})
        End If
    End Sub
    <Obsolete>
    Public Sub StartProcessBatch()
        ' A Thread is a foreground thread by default, so the process stays alive until
        ' ProcessBatch returns.
        Dim t As New Thread(AddressOf ProcessBatch)

        t.Start()
        ' Clearing the reference does not stop or detach the running thread.
        t = Nothing
    End Sub

    ''' <summary>
    ''' Math.Round uses banker's rounding, so exactly 500 ms rounds down: 29.5 s gives 29 s, while
    ''' 29.6 s gives 30 s. A result of 60 seconds, as from 59.7 s, is carried into the next minute
    ''' by the TimeSpan constructor. Ticks below one millisecond are dropped.
    ''' </summary>
    Private Shared Function Round(time As TimeSpan) As TimeSpan
        Dim roundedTime = New TimeSpan(time.Days, time.Hours, time.Minutes, CInt(time.Seconds + Math.Round(time.Milliseconds / 1000.0)))
        Return roundedTime
    End Function


End Class
