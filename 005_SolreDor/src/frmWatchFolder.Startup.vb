' Copies OCR options into the shared service settings, fills the profile tree and dashboard
' counters when the form loads, and starts the watch cycle. Load calls reloadCurrentDBDocTypes,
' which builds one tree node per profile row in the first table of ProfileDataSet. It disables the
' Start button when two profiles share a source folder. StartWatch loads mining and processing
' settings for each profile row into MiningPropsArray and ProcessPropsArray at the same index,
' switches the Start button to its running state and starts TimerWatch. Each tick stops the timer,
' calls CollectFolders, sets the next interval and clears temporary files, but the tick does not
' restart the timer.
Option Strict On
Imports System.IO
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Data.OleDb
Imports Microsoft.VisualBasic
Imports System.Security.Cryptography
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar.Metro
Imports Microsoft.Win32
Imports DevComponents.DotNetBar.Rendering

Partial Public Class frmWatchFolder
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Copies each OCR option one-to-one from OCRSettings onto IRServices; OCRAutoRotate maps to
    ''' AutoRotate and OCRisOthers to OCRisOther, so a new OCR setting needs its own line here.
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

    Private Sub frmWatchFolder_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try

            CircularProgress1.Visible = False
            chkWatchDB.Checked = IRSession.watchDITC
            AdvTreeDocTypes.Refresh()
            reloadCurrentDBDocTypes()
            Refresh()
            ' The dashboard counters come from document status counts, and the processed counter
            ' starts equal to the number of Completed documents.
            NumDocsProcessed = dbGetDocStatusCount("Completed")
            batchQACount = dbGetDocStatusCount("QC")
            scWatch.SplitterDistance = 270
            mvarExceptionCount = dbGetDocStatusCount("Exception")
            mvarProcessedCount = NumDocsProcessed
            mtPrivacy.Visible = IRSession.EntEdition
            sTabControlWatching.SelectedTab = tabItemStatus
            ' Tile text uses the control's HTML-like markup, so the count is shown bold in an
            ' enlarged font above a line break.
            mtQA.Text = "<b><font size=""+8""> " & batchQACount.ToString & "</font><br/></b>"
            mtExceptions.Text = "<b><font size=""+8""> " & mvarExceptionCount.ToString & "</font><br/></b>"

            lvInfractions.Items.Clear()

            ' A SleepWait of zero is treated as unset and replaced with 200.
            If IRSession.SleepWait = 0 Then
                IRSession.SleepWait = 200
            End If

            ' The audit type is compared in lower case, so "SQL" and "sql" match alike; any other
            ' value leaves strAuditConn as it was.
            If (IRSession.AuditDBType.ToLower = "access") Then
                strAuditConn = strAuditAccessConn
            ElseIf (IRSession.AuditDBType.ToLower = "sql") Then
                strAuditConn = "Server=" & IRSession.AuditSQLServer & ";Database=" & IRSession.AuditSQLDBName & ";" & "User ID=" & IRSession.AuditUserName & ";Password=" & IRSession.AuditUserPWD & ";"
            ElseIf (IRSession.AuditDBType.ToLower = "cloud") Then
                strAuditConn = strAuditDocsITCloudConn
            End If

            BuildMutliProcessList()
            txtSourceFolder.Text = ""
            txtDestFolder.Text = ""
            ' Restores the last used source and destination folders from user settings; an empty
            ' setting leaves its box blank.
            Dim fname As String = My.Settings.LastInPath
            If Not String.IsNullOrEmpty(fname) Then
                txtSourceFolder.Text = fname
            End If

            fname = My.Settings.LastOutPath
            If Not String.IsNullOrEmpty(fname) Then
                txtDestFolder.Text = fname
            End If

            DateInputWatch.Value = Today
            ' The pause and DoEvents let pending paint messages run before the tree and form are
            ' refreshed again.
            System.Threading.Thread.Sleep(500)
            System.Windows.Forms.Application.DoEvents()

            AdvTreeDocTypes.Refresh()
            Refresh()

            ' For any language other than English, each caption is looked up by key, with its
            ' current text passed in as well.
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
                AdvTreeDocTypes.Nodes.Item(0).Text = GetLanguageText("doctypes", AdvTreeDocTypes.Nodes.Item(0).Text)
            End If

            ' This overrides the value set from IRSession.watchDITC earlier in this method, so the
            ' box always ends unchecked and hidden.
            chkWatchDB.Checked = False
            chkWatchDB.Visible = False

            If IRSession.ProEdition Then
                lblEdition.Text = "  Pro Edition"
            End If

            ' The Enterprise check runs after the Pro check, so when both flags are set the label
            ' reads "Enterprise Edition" and the thread selector is shown.
            If IRSession.EntEdition Then
                lblEdition.Text = "Enterprise Edition"
                lblThreads.Visible = True
                cboMaxProcesses.Visible = True
                cboMaxProcesses.Enabled = True
            End If

        Catch ex As Exception
            ' Any exception skips the rest of the load steps and is only logged at level 1.
            WriteLog("WatchFolder frmWatchFolder_Load: " & ex.ToString, 1)
        End Try

    End Sub

    Private Sub StartWatch()
        Dim miningrow As DataRow
        Dim docType As String

        ' The timer is stopped first so that no tick can run while the profile settings are being
        ' reloaded.
        TimerWatch.Stop()
        Dim dStart As DateTime = Now
        WriteLog("******Watch Job Start: " & dStart.ToString & ",", 1)
        Thread.Sleep(200)

        ' One index serves both settings arrays, so both must already hold at least as many slots
        ' as there are profile rows.
        For l = 0 To ProfileDataSet.Tables(0).Rows.Count - 1

            miningrow = ProfileDataSet.Tables(0).Rows(l)
            ' A row with no class name is logged and skipped, and its array slots keep whatever
            ' they held before.
            If IsDBNull(miningrow("DocClassName")) Then
                WriteLog("Error loading class for profile " & l.ToString, 1)
            Else
                docType = CStr(miningrow("DocClassName"))
                ' ReDim without Preserve gives Fields eleven fresh elements (0 to 10) and drops
                ' any earlier contents.
                ReDim MiningPropsArray(l).Fields(10)
                ' A missing document type only shows a popup. Processing settings are loaded only
                ' when the profile load succeeds.
                If Not LoadProfileDBSettings(docType, MiningPropsArray(l)) Then
                    popupFreemium("The document type " & docType & " does not exist")
                Else
                    ProcessPropsArray(l) = LoadProcessingSettings(MiningPropsArray(l).DocumentType)
                End If
            End If

        Next

        ' The Tag value "running" marks the button as being in its running state.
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

        ' Collapsing the splitter to zero hides the first panel while watching.
        scWatch.SplitterDistance = 0
        checkSvcStatus()
        TimerWatch.Start()
    End Sub

    <Obsolete()>
    Private Sub TimerWatch_Tick(sender As Object, e As EventArgs) Handles TimerWatch.Tick
        Try

            ' Stopping and disabling the timer keeps a second tick from starting during DoEvents
            ' or the long CollectFolders call.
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

            System.Windows.Forms.Application.DoEvents()

            CollectFolders()

            ' The delay is in minutes and Interval is in milliseconds, so a TimerWatchDelay of 2
            ' gives 120000. The interval is only set here, and the timer stays stopped.
            TimerWatch.Interval = IRSession.TimerWatchDelay * 60000

            ' Files still in use are left in place, and a failed delete is ignored so that one
            ' locked file does not stop the sweep; a missing temp folder is created instead.
            If IO.Directory.Exists(Temp_Path) Then
                For Each fileToCheck As String In IO.Directory.GetFiles(Temp_Path, "*.*")
                    Try
                        If Not FileInUse(fileToCheck) Then
                            File.Delete(fileToCheck)
                        End If
                    Catch ex As Exception

                    End Try

                Next
            Else
                Dim fs = IO.Directory.CreateDirectory(Temp_Path)
            End If

            ' The path is built by concatenation, so Temp_Path must end with a separator. Files
            ' here are deleted without an in-use check, and any failure is ignored.
            Dim tempPath As String = Temp_Path() & "ZoneClips\"
            If Directory.Exists(tempPath) Then
                For Each fileToCheck As String In Directory.GetFiles(tempPath)
                    Try
                        File.Delete(fileToCheck)
                    Catch ex As Exception

                    End Try
                Next
            End If

        Catch ex As Exception
            WriteLog("WatchFolder TimerWatch_Tick: " & ex.ToString, 1)
        End Try
        Return

    End Sub

    Private Sub reloadCurrentDBDocTypes()

        Try

            Dim i As Integer = 0
            Dim node As DevComponents.AdvTree.Node
            Dim cellPerson As DevComponents.AdvTree.Cell
            Dim celldob As DevComponents.AdvTree.Cell
            Dim pdfnode = AdvTreeDocTypes.Nodes(0)
            pdfnode.Nodes.Clear()
            ' The profile settings are loaded only when the dataset does not exist yet, so later
            ' reloads reuse the rows already in memory.
            If IsNothing(ProfileDataSet) Then
                LoadProfileSettings()
            End If
            cellPerson = New Cell
            celldob = New Cell
            pdfnode.CellPartLayout = eCellPartLayout.Horizontal
            pdfnode.Text = "Profiles"

            i = ProfileDataSet.Tables(0).Rows.Count
            Dim PDFrow As DataRow
            ' Sized from the row count, so the duplicate-folder check has one slot per profile.
            Dim TempDir(i), TempStr(i), sampleFile As String
            Dim RSMSID As Integer
            If i > 0 Then
                For n = 0 To i - 1
                    PDFrow = ProfileDataSet.Tables(0).Rows(n)
                    RSMSID = CInt(PDFrow("ID"))
                    Dim displayName As String = If(IsDBNull(PDFrow("DocClassName")), "", CStr(PDFrow("DocClassName")))

                    Dim RSMSTempID As Integer = CInt(PDFrow("ID"))
                    ' SampleFile, SourceFolder, DestinationFolder and the three flags are
                    ' converted directly, so a null in any of them throws, leaving the tree partly
                    ' filled and the Start button unchanged.
                    sampleFile = CStr(PDFrow("SampleFile"))
                    Dim srcFolder As String = CStr(PDFrow("SourceFolder"))
                    Dim destFolder As String = CStr(PDFrow("DestinationFolder"))

                    Dim chkBar As Boolean = CBool(PDFrow("MineBarcodes"))
                    Dim chkOCR As Boolean = CBool(PDFrow("MineText"))
                    Dim chkSearchable As Boolean = CBool(PDFrow("SearchablePDF"))
                    Dim chkWorkflow As Boolean = False

                    ' The workflow icon applies only when WorkflowName is present and non-empty.
                    If Not IsDBNull(PDFrow("WorkflowName")) Then
                        If CStr(PDFrow("WorkflowName")).Length > 0 Then
                            chkWorkflow = True
                        End If
                    End If

                    TempStr(n) = displayName
                    TempDir(n) = srcFolder
                    node = New DevComponents.AdvTree.Node
                    cellPerson = New Cell
                    celldob = New Cell
                    ' Each later check overwrites the icon, so the precedence is workflow, then
                    ' OCR, then barcode, then searchable, then plain PDF; for example, a profile
                    ' mining both barcodes and text shows the OCR icon.
                    node.Image = My.Resources.PDF48
                    If chkSearchable Then node.Image = My.Resources._42SearchablePDF
                    If chkBar Then
                        node.Image = My.Resources._42barcode3
                    End If
                    If chkOCR Then
                        node.Image = My.Resources._42OCRMining2
                    End If
                    If chkWorkflow Then
                        node.Image = My.Resources._42Redaction
                    End If

                    node.Text = Path.GetFileNameWithoutExtension(displayName)
                    node.Tag = sampleFile
                    node.CellPartLayout = eCellPartLayout.Horizontal
                    node.CheckBoxVisible = False
                    ' The key packs the row ID and destination folder, for example ID 7 with
                    ' destination C:\Out gives "DocType|7|C:\Out".
                    node.DataKeyString = "DocType|" & RSMSTempID.ToString & "|" & destFolder
                    node.Checked = True
                    pdfnode.Nodes.Add(node)
                Next
            Else
                ' With no rows, the duplicate check below does nothing and Start is still enabled.
                MessageBox.Show("No template available!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

            AdvTreeDocTypes.Refresh()
            AdvTreeDocTypes.Nodes.Item(0).ExpandAll()

            ' Perform some basic validation to make sure that none of the searching directories are the same
            For n As Integer = 0 To i - 1
                For x As Integer = n + 1 To i - 1
                    ' The comparison is an exact, case-sensitive string match, so "C:\In" and
                    ' "c:\in\" count as different folders. Each pair is checked once, and the
                    ' first match stops the check with Start disabled.
                    If TempDir(n) = TempDir(x) Then
                        MessageBox.Show("Warning, Profiles " & TempStr(n) & " and " & TempStr(x) & " have the same source folder. Processing is disabled")
                        btnStart.Enabled = False
                        Exit Sub
                    End If
                Next
            Next

            ' Start is enabled only after every pair of source folders has been found to differ.
            btnStart.Enabled = True

        Catch ex As Exception
            ' An exception here leaves the Start button in whatever state it had before.
            WriteLog("WatchFolder reloadCurrentDBDocTypes: " & ex.ToString, 1)
        End Try
    End Sub

End Class
