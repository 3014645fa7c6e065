' Sets up and drives the watch-folder form. On load it fills a tree of processing profiles from
' ProfileDataSet, shows document status counts, builds the audit connection string and, for Pro or
' Enterprise editions, starts watching. StartWatch loads per-profile mining and processing
' settings into arrays indexed by profile row, then puts the start button into its stop state and
' starts TimerWatch. Each tick stops the timer, calls CollectFolders, sets the next interval and
' clears temporary files. Both the tree loader and StartWatch walk ProfileDataSet.Tables(0) rows
' in the same order.
Imports System.IO
Imports GdPicture14

Imports System.Threading
Imports DevComponents.DotNetBar
Imports DevComponents.AdvTree

Imports SolreDor.EldaDorLib

Partial Public Class frmWatchFolder
    Inherits System.Windows.Forms.Form

#Region "Declarations"

#End Region
    ''' <summary>
    ''' Copies eleven OCR options one for one from OCRSettings onto IRServices; a few names differ
    ''' between the two sides, such as OCRAutoRotate feeding AutoRotate and OCRisOthers feeding
    ''' OCRisOther.
    ''' </summary>
    Private Sub SetOCRProperties()

        IRServices.OCRSpecialChars = OCRSettings.OCRSpecialChars
        IRServices.OCRDespeckle = OCRSettings.OCRDespeckle
        IRServices.OCRisNumeric = OCRSettings.OCRisNumeric
        IRServices.OCRisUpper = OCRSettings.OCRisUpper
        IRServices.OCRisLower = OCRSettings.OCRisLower
        IRServices.AutoRotate = OCRSettings.OCRAutoRotate
        IRServices.OCRisOther = OCRSettings.OCRisOthers
        IRServices.OCRRemoveGridLines = OCRSettings.OCRRemoveGridLines
        IRServices.OCRRemUnderlines = OCRSettings.OCRRemUnderlines
        IRServices.OCRThickenCharacters = OCRSettings.OCRThickenCharacters
        IRServices.OCRSmooth = OCRSettings.OCRSmooth

    End Sub
    ''' <summary>
    ''' Runs once when the form loads. Every step sits inside one Try, so an exception part way
    ''' through skips the remaining steps, including the edition check and StartWatch, and is only
    ''' logged at level 1.
    ''' </summary>
    Private Sub frmWatchFolder_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            CircularProgress1.Visible = False

            chkWatchDB.Checked = IRSession.watchDITC

            AdvTreeDocTypes.Refresh()
            reloadCurrentDBDocTypes()
            Refresh()

            ' Tile counts come from the status counts "Completed", "QC" and "Exception". The
            ' processed total is kept in both NumDocsProcessed and mvarProcessedCount.
            NumDocsProcessed = dbGetDocStatusCount("Completed")
            batchQACount = dbGetDocStatusCount("QC")
            scWatch.SplitterDistance = 270
            mvarExceptionCount = dbGetDocStatusCount("Exception")
            mvarProcessedCount = NumDocsProcessed

            mtPrivacy.Visible = IRSession.EntEdition

            sTabControlWatching.SelectedTab = tabItemStatus
            ' Wraps the count in markup so the tile shows it as a large bold number. For example,
            ' 7 QC documents give "<b><font size="+8"> 7</font><br/></b>".
            mtQA.Text = "<b><font size=""+8""> " & batchQACount.ToString & "</font><br/></b>"
            mtExceptions.Text = "<b><font size=""+8""> " & mvarExceptionCount.ToString & "</font><br/></b>"
            lvInfractions.Items.Clear()

            ' Zero means no delay was configured, so 200 is used instead.
            If IRSession.SleepWait = 0 Then IRSession.SleepWait = 200

            ' The comparison is case-insensitive ("SQL", "Sql" and "sql" all match). Any value
            ' other than access, sql or cloud leaves strAuditConn as it was.
            If IRSession.AuditDBType.ToLower = "access" Then
                strAuditConn = strAuditAccessConn
            ElseIf IRSession.AuditDBType.ToLower = "sql" Then
                strAuditConn = "Server=" & IRSession.AuditSQLServer & ";Database=" _
                                & IRSession.AuditSQLDBName & ";User ID=" & IRSession.AuditUserName _
                                & ";Password=" & IRSession.AuditUserPWD & ";"
            ElseIf IRSession.AuditDBType.ToLower = "cloud" Then
                strAuditConn = strAuditDocsITCloudConn
            End If

            BuildMutliProcessList()

            'Fill LastInPath
            txtSourceFolder.Text = ""
            txtDestFolder.Text = ""
            ' Restores the last used source and destination folders; an empty or missing setting
            ' leaves the text box blank.
            Dim inpath As String = My.Settings.LastInPath
            If Not String.IsNullOrEmpty(inpath) Then
                txtSourceFolder.Text = inpath
            End If
            Dim outpath As String = My.Settings.LastOutPath
            If Not String.IsNullOrEmpty(outpath) Then
                txtDestFolder.Text = outpath
            End If

            DateInputWatch.Value = Today

            ' Blocks the UI thread for half a second, then processes pending window messages so
            ' the tree and tiles repaint before the final refresh.
            Thread.Sleep(500)
            Application.DoEvents()

            AdvTreeDocTypes.Refresh()

            Refresh()

            ' LCase makes the check case-insensitive. Each label is passed to GetLanguageText with
            ' a key and its current text. The root tree node is renamed here, after
            ' reloadCurrentDBDocTypes has set it to "Profiles".
            If LCase(IRSession.Language) <> "english" Then
                lblAuditTitle.Text = GetLanguageText("watchfolders", lblAuditTitle.Text)

                lblSinceDate.Text = GetLanguageText("since", lblSinceDate.Text)
                lblStartTitle.Text = GetLanguageText("pressstart", lblStartTitle.Text)

                mtProcessed.TitleText = GetLanguageText("processed", mtProcessed.TitleText)
                mtPendingTasks.TitleText = GetLanguageText("pending", mtPendingTasks.TitleText)
                mtRejects.TitleText = GetLanguageText("rejects", mtRejects.TitleText)
                mtQA.TitleText = GetLanguageText("qualitycontrol", mtQA.TitleText)
                mtPrivacy.TitleText = GetLanguageText("audits", mtPrivacy.TitleText)
                mtExceptions.TitleText = GetLanguageText("exceptions", mtExceptions.TitleText)

                AdvTreeDocTypes.Nodes(0).Text = GetLanguageText("doctypes", AdvTreeDocTypes.Nodes(0).Text)
            End If

            ' This overrides the value set from IRSession.watchDITC earlier in the method, so the
            ' checkbox always ends unchecked and hidden.
            chkWatchDB.Checked = False
            chkWatchDB.Visible = False
            If IRSession.ProEdition Then
                lblEdition.Text = "  Pro Edition"
            End If
            ' Checked after the Pro test, so a session flagged as both editions shows "Enterprise
            ' Edition". Only this edition exposes the thread count controls.
            If IRSession.EntEdition Then
                lblEdition.Text = "Enterprise Edition"
                lblThreads.Visible = True
                cboMaxProcesses.Visible = True
                cboMaxProcesses.Enabled = True
            End If

            If IRSession.EntEdition Or IRSession.ProEdition Then
                ' Any svcstop.txt in the application folder is removed before watching starts.
                If File.Exists(App_Path() & "\svcstop.txt") Then
                    File.Delete(App_Path() & "\svcstop.txt")
                End If
                ' blnIsWatching keeps StartWatch from running a second time while watching is
                ' already active.
                If Not blnIsWatching Then
                    StartWatch()
                    blnIsWatching = True
                End If
            Else
                ' Editions other than Pro and Enterprise never start watching; Exit Sub only skips
                ' the end of the Try.
                popupFreemium("Running as a background service is not supported with this license")
                Exit Sub
            End If
        Catch ex As Exception
            WriteLog("WatchFolder frmWatchFolder_Load: " & ex.ToString, 1)
        End Try
    End Sub

    ''' <summary>
    ''' Stops the timer first so no tick runs while profile settings are being reloaded.
    ''' </summary>
    Private Sub StartWatch()
        TimerWatch.Stop()
        WriteLog("******Watch Job Start: " & Now.ToString & ",", 1)
        Thread.Sleep(200)

        ' Index ip is shared by ProfileDataSet rows, MiningPropsArray and ProcessPropsArray, so
        ' the arrays line up with profile rows. A row with a null DocClassName leaves its slots
        ' unchanged.
        Dim nProfiles As Integer = ProfileDataSet.Tables(0).Rows.Count
        Dim _row As DataRow

        For ip As Integer = 0 To nProfiles - 1
            _row = ProfileDataSet.Tables(0).Rows(ip)
            If IsDBNull(_row("DocClassName")) Then
                WriteLog("Error loading class for profile " & ip.ToString, 1)
                Continue For
            End If
            Dim cls As String = CStr(_row("DocClassName"))

            ' Upper bound 10 gives each profile 11 Fields entries, reset before settings are
            ' loaded into them.
            ReDim MiningPropsArray(ip).Fields(10)

            ' If loading fails, a popup is shown, and processing settings are not loaded for
            ' this index.
            If LoadProfileDBSettings(cls, MiningPropsArray(ip)) = False Then
                popupFreemium("The document type " & cls & " does not exist")
            Else
                ProcessPropsArray(ip) = LoadProcessingSettings(MiningPropsArray(ip).DocumentType)
            End If
        Next

        ' The Tag "running" and the "Stop" caption mark the button as being in its running state.
        btnStart.Tag = "running"
        btnStart.Text = "Stop"
        RaiseEvent CollapseLeftPanel()
        btnStart.SymbolColor = Color.Red
        CircularProgress1.Visible = True

        If IRSession.ProcessFolder Then
            lblStartTitle.Text = "Processing"
        Else
            lblStartTitle.Text = "Watching"
        End If


        ' Collapses the splitter's first panel; the load sets it to 270.
        scWatch.SplitterDistance = 0

        ' Service status is checked before the timer starts, so the first tick does not run before
        ' it.
        checkSvcStatus()
        TimerWatch.Start()

    End Sub

    <Obsolete>
    Private Sub TimerWatch_Tick(sender As Object, e As EventArgs) Handles TimerWatch.Tick
        Try
            ' Stopping and disabling the timer at the start means ticks never overlap, even when
            ' CollectFolders is slow.
            TimerWatch.Stop()
            TimerWatch.Enabled = False
            WriteLog("TimerWatch.Tick at " & Now.ToShortTimeString, 5)

            PBarPage.Value = 0

            CircularProgress1.IsRunning = True
            CircularProgress1.Visible = True
            CircularProgress1.ProgressColor = Color.LightGreen

            checkSvcStatus()
            If IRSession.ProcessFolder Then
                lblStartTitle.Text = "Processing"
            Else
                lblStartTitle.Text = "Watching"
            End If
            Application.DoEvents()

            CollectFolders()
            ' TimerWatchDelay is in minutes: a delay of 2 gives 120000 ms. The new interval takes
            ' effect the next time the timer starts.
            TimerWatch.Interval = IRSession.TimerWatchDelay * 60000

            ' If the temp folder exists, its files are cleared; otherwise it is created. Files
            ' still in use are skipped, and a failed delete is ignored so that the other files are
            ' still tried.
            If Directory.Exists(Temp_Path()) Then
                Dim filePaths = Directory.GetFiles(Temp_Path(), "*.*")
                For Each fpath As String In filePaths
                    Try
                        If Not FileInUse(fpath) Then File.Delete(fpath)
                    Catch ex As Exception
                    End Try
                Next
            Else
                Directory.CreateDirectory(Temp_Path())
            End If

            ' ZoneClips files are deleted without the in-use check, and errors are ignored one
            ' file at a time.
            Dim zonePath As String = Temp_Path() & "ZoneClips\"
            If Directory.Exists(zonePath) Then
                For Each fpath As String In Directory.GetFiles(zonePath)
                    Try
                        File.Delete(fpath)
                    Catch ex As Exception
                    End Try
                Next
            End If
        Catch ex As Exception
            WriteLog("WatchFolder TimerWatch_Tick: " & ex.ToString, 1)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the children of the root tree node, with one node per profile row. It then checks
    ''' that no two profiles share a source folder, and enables or disables btnStart to match.
    ''' </summary>
    Private Sub reloadCurrentDBDocTypes()
        Try
            Dim DocTypesNode As Node = AdvTreeDocTypes.Nodes.Item(0)
            DocTypesNode.Nodes.Clear()


            ' Profile settings are loaded only on first use; after that the existing
            ' ProfileDataSet is reused.
            If IsNothing(ProfileDataSet) Then
                LoadProfileSettings()
            End If

            Dim imgCell As Cell = New Cell
            Dim textCell As Cell = New Cell
            DocTypesNode.CellPartLayout = eCellPartLayout.Horizontal
            DocTypesNode.Text = "Profiles"

            Dim nProfiles As Integer = ProfileDataSet.Tables(0).Rows.Count
            Dim _row As DataRow
            ' VB array bounds are upper indexes, so with 3 profiles each array holds indexes 0 to
            ' 20. Only the first nProfiles entries are filled and compared.
            Dim prNames(Math.Max(nProfiles, 20)) As String
            Dim sourceFolders(Math.Max(nProfiles, 20)) As String
            If nProfiles > 0 Then
                For ip As Integer = 0 To nProfiles - 1
                    _row = ProfileDataSet.Tables(0).Rows(ip)
                    Dim _id As Integer = CInt(_row("ID"))
                    ' WorkflowName and DocClassName are checked for DBNull. A null in any other
                    ' column throws here, and the Catch logs it, leaving the tree partly filled and
                    ' btnStart unchanged.
                    Dim sClass As String = If(IsDBNull(_row("DocClassName")), "", CStr(_row("DocClassName")))
                    Dim docid As Integer = CInt(_row("ID"))
                    Dim SampleFile As String = CStr(_row.Item("SampleFile"))
                    Dim srcFolder As String = CStr(_row("SourceFolder"))
                    Dim destFolder As String = CStr(_row("DestinationFolder"))

                    Dim blnMineBarcodes As Boolean = CBool(_row.Item("MineBarcodes"))
                    Dim blnMineText As Boolean = CBool(_row.Item("MineText"))
                    Dim blnSearchable As Boolean = CBool(_row.Item("SearchablePDF"))

                    Dim blnWorkFlow As Boolean = False
                    Dim WorkFlowName As String = ""

                    If Not IsDBNull(_row.Item("WorkflowName")) Then
                        WorkFlowName = CStr(_row.Item("WorkflowName"))
                        If WorkFlowName.Length > 0 Then blnWorkFlow = True
                    End If

                    prNames(ip) = sClass
                    sourceFolders(ip) = srcFolder

                    Dim NodeIM As Node = New Node
                    imgCell = New Cell
                    textCell = New Cell

                    ' Later tests override earlier ones, so the icon priority is workflow, then
                    ' text mining, then barcodes, then searchable PDF. A profile mining both
                    ' barcodes and text shows the OCR mining icon.
                    NodeIM.Image = My.Resources.PDF48
                    If blnSearchable Then NodeIM.Image = My.Resources._42SearchablePDF
                    If blnMineBarcodes Then NodeIM.Image = My.Resources._42barcode3
                    If blnMineText Then NodeIM.Image = My.Resources._42OCRMining2
                    If blnWorkFlow Then NodeIM.Image = My.Resources._42Redaction
                    NodeIM.Text = Path.GetFileNameWithoutExtension(sClass)
                    NodeIM.Tag = SampleFile

                    NodeIM.CellPartLayout = eCellPartLayout.Horizontal
                    NodeIM.CheckBoxVisible = False
                    ' Packs the profile ID and destination folder with a "DocType|" prefix, for
                    ' example "DocType|5|" followed by the folder.
                    NodeIM.DataKeyString = "DocType|" & docid.ToString & "|" & destFolder
                    NodeIM.Checked = True

                    DocTypesNode.Nodes.Add(NodeIM)


                Next
            Else
                ' With no profiles, only this message is shown. The duplicate check then has
                ' nothing to compare, and btnStart is enabled.
                MessageBox.Show("No template available!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

            AdvTreeDocTypes.Refresh()

            AdvTreeDocTypes.Nodes(0).ExpandAll()

            ' Compares each pair of profiles once, case-sensitively. The first pair with the same
            ' source folder shows a warning, disables btnStart and ends the method.
            For i As Integer = 0 To nProfiles - 1
                For j As Integer = i + 1 To nProfiles - 1
                    If sourceFolders(i) = sourceFolders(j) Then
                        MessageBox.Show("Warning, Profiles" & prNames(i) & " and " & prNames(j) & " have the same source folder. Processing is disabled")
                        btnStart.Enabled = False
                        Exit Sub
                    End If
                Next
            Next
            ' Reached only when every source folder is distinct.
            btnStart.Enabled = True
        Catch ex As Exception
            WriteLog("WatchFolder reloadCurrentDBDocTypes: " & ex.ToString, 1)
        End Try
    End Sub

End Class
