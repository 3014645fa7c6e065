' Integration tests that drive the main window and its embedded watch screen through button
' clicks, and check the results in the audit table and in output folders. Each test runs inside
' Isolated, which gives it a new settings database and an audit store, then restores the globals
' and deletes the profile INI files whatever the outcome. Profiles are made either directly
' through DBCreateProfileSettings (MakeProfile) or through the window's own controls. Input pages
' are generated in temporary folders, and WaitFor polls until Statuses (the audit rows) and
' Released (the output file names) match. Dialog answers (AnswerNext, AnswerYes, PickFile) are
' queued before the click that raises the dialog. Each watch is stopped with a second Start press
' before its window is disposed.
Imports System.Windows.Forms
Imports SolreDor
Imports SolreDor.ModCCP
Imports SolreDor.ModDB
Imports SolreDor.ModuleStartUp

''' <summary>
''' The batch jobs, from the main window: profile save, Start watching, the manual batch,
''' profile import, profile reopen, the QA queue and the cloud source.
''' </summary>
Public Class BatchJobTests
    ''' <summary>
    ''' Runs body on the UI thread with a settings DB of its own (so only this test's profiles are
    ''' watched) and audits to MariaDB; the program's INI and the profile INIs are removed after.
    ''' </summary>
    Friend Shared Sub Isolated(profiles As String(), body As Action)
        ' a fresh settings file where the main window's load looks for it (frmMain.LoadAndLicensing), the one in use kept aside
        Dim conn As String = indexConnString, ini As String = DefaultiniFile, db As String = App_Path() & "EldaDorComposer.mdb"
        ' The database in use is renamed with a .kept suffix rather than deleted, so the Finally
        ' block can move it back; when no database exists yet, nothing is kept and nothing is
        ' restored.
        If File.Exists(db) Then File.Move(db, db & ".kept")
        ' Repointing the connection string at the now-vacated path makes every profile read or
        ' write inside body use a file of this test's own, through the Jet 4.0 OLE DB provider
        ' with empty credentials.
        indexConnString = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & db & "; User Id=; Password="
        ' Audit rows such as DocsProcessed go to MariaDB, where Statuses and the QA tests read
        ' them back through strPrivacyAuditConn.
        WorkerJobTests.UseMariaDBAudit()
        ' Profile INI files live under App_Path()\settings, and the Finally block deletes them by
        ' name; CreateDirectory does nothing when the folder already exists.
        Directory.CreateDirectory(App_Path() & "settings")
        Try
            ' An assertion that fails inside body propagates from here, but the Finally block
            ' still runs, so a failing test leaves no profiles behind for the next one.
            OnSta(body)
        Finally
            ' Both globals are put back before any file is touched, so later tests start from the
            ' values that were in place before this one.
            indexConnString = conn : DefaultiniFile = ini
            ' The delete must come before the move back, because File.Move fails when the
            ' destination exists; File.Delete does nothing when the file is absent.
            File.Delete(db)
            If File.Exists(db & ".kept") Then File.Move(db & ".kept", db)
            ' Each name passed in maps to settings\<name>.ini, so callers list every profile they
            ' create (and any extra section name an import may turn into a file).
            For Each p As String In profiles
                File.Delete(App_Path() & "settings\" & p & ".ini")
            Next
        End Try
    End Sub

    ''' <summary>
    ''' Creates a profile straight in the settings database, bypassing the window; it gives a Fields
    ''' array of 11 entries (0 to 10) to callers that left it unset, and asserts the Boolean result
    ''' so a failed write stops the test at once.
    ''' </summary>
    Friend Shared Sub MakeProfile(name As String, props As MiningDef)
        If props.Fields Is Nothing Then ReDim props.Fields(10)
        Assert.True(DBCreateProfileSettings(name, "", props))
    End Sub

    ''' <summary>
    ''' Clicking the Watching tab hosts a frmWatchFolder inside TabControlPanelWatch; Single throws
    ''' when there is none or more than one, so a screen that is missing or hosted twice fails the
    ''' test here.
    ''' </summary>
    Friend Shared Function WatchScreen(f As frmMain) As frmWatchFolder
        f.TabItemWatching.PerformClick()
        Return f.TabControlPanelWatch.Controls.OfType(Of frmWatchFolder).Single
    End Function

    ''' <summary>The statuses of a profile's DocsProcessed rows, in order.</summary>
    Friend Shared Function Statuses(profile As String) As String
        ' Many asserts also pass this string as their failure message, so a timeout shows what the
        ' worker actually recorded.
        Dim rows As DataSet = getDataSet("SELECT ProfileName, Status FROM DocsProcessed ORDER BY ID", strPrivacyAuditConn, "mySQL")
        Return String.Join(",", rows.Tables(0).Rows.Cast(Of DataRow).Where(Function(r) r(0).ToString = profile).Select(Function(r) r(1).ToString))
    End Function

    ''' <summary>
    ''' Returns an empty array when the folder does not exist yet (output folders are often created
    ''' only by the first release), so a poll can call it before anything is written.
    ''' </summary>
    Private Shared Function Released(folder As String) As String()
        If Not Directory.Exists(folder) Then Return {}
        ' Only bare file names are returned, sorted, so comparisons against expected arrays do not
        ' depend on the order in which the worker wrote the files.
        Return Directory.GetFiles(folder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray
    End Function

    ''' <summary>
    ''' A doc type made with btnCreateNew and named from its Code 128 barcode releases each file once:
    ''' the sources go, and the next poll finds nothing.
    ''' </summary>
    <Fact>
    Public Sub NewProfileWithUnsetTextsSavesEveryIniSectionAndReleasesEachFileOnceUnderItsBarcode()
        ' An eight-character GUID suffix keeps this profile's name unique, which matters because
        ' Statuses filters the shared audit table by name only.
        Dim name As String = "Save" & Guid.NewGuid.ToString("N").Substring(0, 8), root As String = WorkerJobTests.NewFolder()
        ' The output folder is deliberately not created here; it appears only when files are
        ' released into it.
        Dim inFolder As String = Directory.CreateDirectory(Path.Combine(root, "in")).FullName, outFolder As String = Path.Combine(root, "out")
        ' The second argument is the value that ends up in the output name through %bar1: this
        ' page is expected to come out as R3C0001.pdf.
        WorkerJobTests.MakePage(Path.Combine(inFolder, "one.png"), "R3C0001", "")
        WorkerJobTests.MakePage(Path.Combine(inFolder, "two.png"), "R3C0002", "")
        Isolated({name}, Sub()
                             Using f As frmMain = OpenMainWindow()
                                 ' The predicate matches only a plain Form (exact type, not a
                                 ' subclass) that holds a text box, which is the name prompt
                                 ' raised by btnCreateNew; the handler types the profile name and
                                 ' accepts it.
                                 DbJobTests.AnswerNext(Function(d) d.GetType Is GetType(Form) AndAlso d.Controls.OfType(Of TextBox).Any,
                                                       Sub(d)
                                                           d.Controls.OfType(Of TextBox).Single.Text = name
                                                           d.AcceptButton.PerformClick()
                                                       End Sub)
                                 f.btnCreateNew.PerformClick()
                                 f.txtDocTypeSourceFolder.Text = inFolder
                                 f.txtDocTypeDestFolder.Text = outFolder
                                 ' With "%bar1" as the rename string, each output is named after
                                 ' its barcode value rather than its source file, so one.png and
                                 ' two.png come out as R3C0001.pdf and R3C0002.pdf.
                                 f.txtDocTypeFileName.Text = "%bar1"
                                 f.btnSaveDocType.PerformClick()
                                 Dim watch As frmWatchFolder = WatchScreen(f)
                                 ' The tree is refreshed so that the profile just saved is listed,
                                 ' and therefore watched, before Start is pressed.
                                 watch.btnRefreshTree.PerformClick()
                                 watch.btnStart.PerformClick()
                                 ' Both conditions must hold together: two outputs alone would not
                                 ' show that the sources were taken away, and an empty source
                                 ' folder alone would not show that the files were released.
                                 Assert.True(WaitFor(Function() Released(outFolder).Length = 2 AndAlso Released(inFolder).Length = 0), Statuses(name))
                                 Assert.Equal({"R3C0001.pdf", "R3C0002.pdf"}, Released(outFolder))
                                 ' the next poll (stopped and started again) finds nothing to process
                                 watch.btnStart.PerformClick()
                                 watch.btnStart.PerformClick()
                                 ' The log line is matched by its "<name>: No Files to Process"
                                 ' ending, so entries from other profiles cannot satisfy the wait.
                                 Assert.True(WaitFor(Function() watch.lstProcessLog.Items.Cast(Of String).Any(Function(l) l.EndsWith(name & ": No Files to Process"))))
                                 ' Still exactly two rows after the second poll shows that neither
                                 ' file was processed again.
                                 Assert.Equal("Completed,Completed", Statuses(name))
                             End Using
                             ' Shown holds every message the program displayed; no message
                             ' mentioning Savesettings means the save raised no error.
                             Assert.DoesNotContain(Shown, Function(m) m.Contains("Savesettings"))
                             ' The program's INI file is read only after the window is disposed,
                             ' and must contain both the [Mining] and the [Indexing] sections.
                             Dim ini As String = File.ReadAllText(DefaultiniFile)
                             Assert.Contains("[Mining]", ini)
                             Assert.Contains("[Indexing]", ini)
                         End Sub)
    End Sub

    <Fact>
    Public Sub StartWatchingReleasesTheProfilesFilesAndASecondPressStops()
        Dim name As String = "Watch" & Guid.NewGuid.ToString("N").Substring(0, 8), root As String = WorkerJobTests.NewFolder()
        Dim inFolder As String = Directory.CreateDirectory(Path.Combine(root, "in")).FullName, outFolder As String = Path.Combine(root, "out")
        WorkerJobTests.MakePage(Path.Combine(inFolder, "code.png"), "BAT12345", "")
        WorkerJobTests.MakePage(Path.Combine(inFolder, "plain.png"), "", "Plain page")
        Isolated({name}, Sub()
                             ' "%filename" keeps each source's base name, so code.png and
                             ' plain.png are expected as code.pdf and plain.pdf, whether or not
                             ' the page has a barcode.
                             MakeProfile(name, New MiningDef With {.SourceFolder = inFolder, .DestinationFolder = outFolder, .FileRenameString = "%filename", .FolderString = "", .WorkflowName = ""})
                             Using f As frmMain = OpenMainWindow()
                                 Dim watch As frmWatchFolder = WatchScreen(f)
                                 ' The thread choice is checked before anything is pressed: a
                                 ' fresh window starts on "Single".
                                 Assert.Equal("Single", watch.cboMaxProcesses.SelectedItem)
                                 watch.btnStart.PerformClick()
                                 ' the first round comes 6 s after the press
                                 Assert.True(WaitFor(Function() Statuses(name) = "Completed,Completed"), Statuses(name))
                                 Assert.Equal({"code.pdf", "plain.pdf"}, Released(outFolder))
                                 ' the worker's finish notice re-arms the watch (and no worker runs on into the next test)
                                 Assert.True(WaitFor(Function() watch.lblStartTitle.Text = "Waiting"))
                                 ' Once the watch is back in Waiting, a second press stops it: the
                                 ' button's Tag becomes "stopped" and the polling timer is
                                 ' disabled.
                                 watch.btnStart.PerformClick()
                                 Assert.Equal("stopped", watch.btnStart.Tag)
                                 Assert.False(watch.TimerWatch.Enabled)
                             End Using
                         End Sub)
    End Sub

    ''' <summary>
    ''' A profile clicked in the list after Start (single-profile mode) leaves the other checked profile
    ''' collected under its own name: its file is recorded and released as that profile's.
    ''' </summary>
    <Fact>
    Public Sub ProfileClickedWhileWatchingLeavesTheOtherProfilesFilesUnderTheirOwnName()
        ' Both profiles share one id, with "a" and "b" suffixes, so each can be told apart in the
        ' audit table and in the tree.
        Dim id As String = Guid.NewGuid.ToString("N").Substring(0, 8), root As String = WorkerJobTests.NewFolder()
        Dim names As String() = {"Click" & id & "a", "Click" & id & "b"}
        ' Only profile a gets a page; b's source folder exists but stays empty, so every row
        ' recorded must come from a's file.
        WorkerJobTests.MakePage(Path.Combine(Directory.CreateDirectory(Path.Combine(root, "a", "in")).FullName, "plain.png"), "", "Plain page")
        Directory.CreateDirectory(Path.Combine(root, "b", "in"))
        Isolated(names, Sub()
                            For Each n As String In {"a", "b"}
                                ' The folder letter selects the profile: "a" maps to names(0) and
                                ' "b" to names(1).
                                MakeProfile(names(If(n = "a", 0, 1)), New MiningDef With {.SourceFolder = Path.Combine(root, n, "in"), .DestinationFolder = Path.Combine(root, n, "out"),
                                                                                         .FileRenameString = "%filename", .FolderString = "", .WorkflowName = ""})
                            Next
                            Using f As frmMain = OpenMainWindow()
                                Dim watch As frmWatchFolder = WatchScreen(f)
                                watch.btnStart.PerformClick()
                                ' before the first round (6 s after the press) the user clicks the other profile
                                watch.AdvTreeDocTypes.Nodes(0).Nodes.Cast(Of DevComponents.AdvTree.Node).Single(Function(n) n.Text = names(1)).PerformClick()
                                ' Waiting on a Completed row recorded under a's name, together
                                ' with a's output below, shows that the click did not relabel the
                                ' document as b's.
                                Assert.True(WaitFor(Function() Statuses(names(0)) = "Completed"), Statuses(names(0)))
                                Assert.Equal({"plain.pdf"}, Released(Path.Combine(root, "a", "out")))
                                ' the round ends (single-profile mode stops the watch) before the watch is stopped
                                Assert.True(WaitFor(Function() Not watch.CircularProgress1.Visible))
                                ' Pressing Start only after the round has finished means the press
                                ' stops the watch rather than landing mid-round.
                                watch.btnStart.PerformClick()
                                Assert.Equal("stopped", watch.btnStart.Tag)
                            End Using
                        End Sub)
    End Sub

    ''' <summary>
    ''' A settings DB with more than 21 profiles (22 here besides the default one), each with its own
    ''' source folder, shows every one of them on the watch screen, and Start stays available.
    ''' </summary>
    <Fact>
    Public Sub WatchScreenListsEveryProfileBeyondTheTwentyFirst()
        Dim id As String = Guid.NewGuid.ToString("N").Substring(0, 8), root As String = WorkerJobTests.NewFolder()
        ' The names run from Many<id>01 to Many<id>22; the two-digit number makes string order
        ' match numeric order (10 sorts after 09, not after 1), which the sorted comparison below
        ' relies on.
        Dim names As String() = Enumerable.Range(1, 22).Select(Function(n) "Many" & id & n.ToString("00")).ToArray
        Isolated(names, Sub()
                            For n As Integer = 0 To names.Length - 1
                                ' Each profile gets distinct folders under root, named by its
                                ' index; they are never created, since only the listing is under
                                ' test.
                                MakeProfile(names(n), New MiningDef With {.SourceFolder = Path.Combine(root, n.ToString, "in"), .DestinationFolder = Path.Combine(root, n.ToString, "out"),
                                                                          .FileRenameString = "%filename", .FolderString = "", .WorkflowName = ""})
                            Next
                            Using f As frmMain = OpenMainWindow()
                                Dim watch As frmWatchFolder = WatchScreen(f)
                                ' The name prefix filters out the default profile and any profile
                                ' from elsewhere; the rest, sorted, must be exactly the 22
                                ' created, none dropped past the twenty-first.
                                Assert.Equal(names, watch.AdvTreeDocTypes.Nodes(0).Nodes.Cast(Of DevComponents.AdvTree.Node).Select(Function(n) n.Text).Where(Function(n) n.StartsWith("Many" & id)).OrderBy(Function(n) n).ToArray)
                                Assert.True(watch.btnStart.Enabled)
                            End Using
                        End Sub)
    End Sub

    ''' <summary>
    ''' The manual batch runs the files of its folder under the profile of slot 0, which Start loads, into
    ''' its own destination folder (not the profile's), and ends with the button back and "Batch Complete".
    ''' </summary>
    <Fact>
    Public Sub ManualBatchProcessesEveryFileAndDualStaysTheEnterpriseEditions()
        Dim name As String = "Batch" & Guid.NewGuid.ToString("N").Substring(0, 8), root As String = WorkerJobTests.NewFolder()
        Dim inFolder As String = Directory.CreateDirectory(Path.Combine(root, "in")).FullName, outFolder As String = Directory.CreateDirectory(Path.Combine(root, "out")).FullName
        WorkerJobTests.MakePage(Path.Combine(inFolder, "one.png"), "", "One")
        WorkerJobTests.MakePage(Path.Combine(inFolder, "two.png"), "", "Two")
        Isolated({name}, Sub()
                             ' The profile's own folders ("watched" and "profileout") are never
                             ' created, so output landing in the batch's outFolder, and not in
                             ' profileout, shows the batch uses its own destination.
                             MakeProfile(name, New MiningDef With {.SourceFolder = Path.Combine(root, "watched"), .DestinationFolder = Path.Combine(root, "profileout"), .FileRenameString = "%filename", .FolderString = "", .WorkflowName = ""})
                             Using f As frmMain = OpenMainWindow()
                                 Dim watch As frmWatchFolder = WatchScreen(f)
                                 ' Start followed at once by a stop loads the profile into slot 0
                                 ' without leaving a watch running.
                                 watch.btnStart.PerformClick()
                                 watch.btnStart.PerformClick()
                                 ' more than one thread is the Enterprise edition's: behind the licence check the choice goes back to Single
                                 watch.cboMaxProcesses.SelectedItem = "Dual"
                                 Assert.Equal("Single", watch.cboMaxProcesses.SelectedItem)
                                 watch.txtSourceFolder.Text = inFolder
                                 watch.txtDestFolder.Text = outFolder
                                 watch.btnStartThreads.PerformClick()
                                 ' Right after the press the thread list holds exactly one entry,
                                 ' as the Single choice requires.
                                 Assert.Equal(1, watch.lstThreads.Items.Count)
                                 Assert.True(WaitFor(Function() Released(outFolder).Length = 2), String.Join(",", Released(outFolder)))
                                 Assert.Equal({"one.pdf", "two.pdf"}, Released(outFolder))
                                 ' Completion is detected through the displayed "Batch Complete"
                                 ' message; the button text and the empty thread list then show
                                 ' the screen is ready for another batch.
                                 Assert.True(WaitFor(Function() Shown.Any(Function(m) m.Contains("Batch Complete"))), String.Join(" / ", Shown))
                                 Assert.Equal("Start Batch", watch.btnStartThreads.Text)
                                 Assert.Empty(watch.lstThreads.Items)
                                 ' Clearing the source path and pressing again must be refused
                                 ' with a message box, which Shown records with a "message box: "
                                 ' prefix.
                                 watch.txtSourceFolder.Text = ""
                                 watch.btnStartThreads.PerformClick()
                                 Assert.Contains("message box: There must be a source path", Shown)
                             End Using
                         End Sub)
    End Sub

    <Fact>
    Public Sub IniWithTwoProfileSectionsImportsAsTwoProfilesWithTheirOwnFolders()
        Dim a As String = "ImpA" & Guid.NewGuid.ToString("N").Substring(0, 8), b As String = "ImpB" & Guid.NewGuid.ToString("N").Substring(0, 8)
        Dim root As String = WorkerJobTests.NewFolder(), ini As String = Path.Combine(root, "profiles.ini")
        ' The file has a [General] section and two profile sections with forward-slash paths and
        ' different rename strings, so the two imported profiles can be told apart field by field.
        File.WriteAllLines(ini, {"[General]", "SleepWait=200", "[" & a & "]", "SourceFolder=" & root & "/a/in", "DestFolder=" & root & "/a/out", "FileRenameString=%bar1",
                                 "[" & b & "]", "SourceFolder=" & root & "/b/in", "DestFolder=" & root & "/b/out", "FileRenameString=%filename"})
        ' "General" sits in the cleanup list beside the two profiles, so a settings\General.ini is
        ' also removed if the import writes one for that section.
        Isolated({a, b, "General"}, Sub()
                                        Using f As frmMain = OpenMainWindow()
                                            ' The file to pick is queued before the click, so the
                                            ' file choice the click asks for is answered with this
                                            ' INI.
                                            PickFile(ini)
                                            f.btnLoadDTC.PerformClick()
                                        End Using
                                        ' The import must finish without any null-reference
                                        ' message being shown.
                                        Assert.DoesNotContain(Shown, Function(m) m.Contains("Object reference"))
                                        Dim pa As New MiningDef, pb As New MiningDef
                                        ' Each profile is read back from the settings database,
                                        ' not from the window, so this checks what the import
                                        ' actually stored.
                                        Assert.True(LoadProfileDBSettings(a, pa))
                                        Assert.True(LoadProfileDBSettings(b, pb))
                                        ' Paths are expected exactly as written in the INI, with
                                        ' their forward slashes kept.
                                        Assert.Equal({root & "/a/in", root & "/a/out", "%bar1"}, {pa.SourceFolder, pa.DestinationFolder, pa.FileRenameString})
                                        ' The INI sets no barcode flag, yet the %bar1 profile must
                                        ' come back with BarcodeMining on.
                                        Assert.True(pa.BarcodeMining)
                                        Assert.Equal({root & "/b/in", root & "/b/out", "%filename"}, {pb.SourceFolder, pb.DestinationFolder, pb.FileRenameString})
                                    End Sub)
    End Sub

    ''' <summary>Clicks a profile of the doc-type tree, as the user opens it for editing.</summary>
    Private Shared Sub OpenProfile(f As frmMain, name As String)
        ' The tree is refreshed first so that it matches the database; Single then throws when the
        ' name is missing or listed twice.
        f.btnRefreshProfiles.PerformClick()
        f.AdvTreeDocTypes.Nodes(0).Nodes.Cast(Of DevComponents.AdvTree.Node).Single(Function(n) n.Text = name).PerformClick()
    End Sub

    <Fact>
    Public Sub SavedProfileReopensWithItsBackupFolder()
        Dim name As String = "Backup" & Guid.NewGuid.ToString("N").Substring(0, 8), root As String = WorkerJobTests.NewFolder()
        Isolated({name}, Sub()
                             ' The profile is created with MoveToBackup on and a backup folder,
                             ' and is then opened and saved again through the window.
                             MakeProfile(name, New MiningDef With {.SourceFolder = root & "/in", .DestinationFolder = root & "/out", .BackupFolder = root & "/backup",
                                         .MoveToBackup = True, .FileRenameString = "", .FolderString = "", .WorkflowName = ""})
                             Using f As frmMain = OpenMainWindow()
                                 OpenProfile(f, name)
                                 ' Reopening must fill the backup folder field from the stored
                                 ' profile.
                                 Assert.Equal(root & "/backup", f.txtBackupFolder.Text)
                                 f.btnSaveDocType.PerformClick()
                             End Using
                             ' Saving with the restored backup folder must raise no message about
                             ' the Backup Folder.
                             Assert.DoesNotContain(Shown, Function(m) m.Contains("Backup Folder"))
                         End Sub)
    End Sub

    <Fact>
    Public Sub ProfileWithACloudSourceIsSavedAndReopenedWithIt()
        ' The connection name is built from the profile name, so it is unique for each run as
        ' well.
        Dim name As String = "Cloud" & Guid.NewGuid.ToString("N").Substring(0, 8), cloud As String = "S3" & name
        Isolated({name}, Sub()
                             MakeProfile(name, New MiningDef With {.SourceFolder = "/tmp/" & name & "/in", .DestinationFolder = "/tmp/" & name & "/out", .FileRenameString = "", .FolderString = "", .WorkflowName = ""})
                             Using f As frmMain = OpenMainWindow()
                                 ' a source connection is added from the folders tab
                                 DbJobTests.AnswerNext(Function(d) TypeOf d Is frmCloudStorage,
                                                       Sub(d)
                                                           Dim c As frmCloudStorage = CType(d, frmCloudStorage)
                                                           c.txtCloudStorageName.Text = cloud
                                                           c.cmbCloudType.SelectedIndex = 0
                                                           c.cmbCloudIOType.SelectedIndex = 0
                                                           c.btnSave.PerformClick()
                                                       End Sub)
                                 ' The Settings ribbon tab and its Folders page are opened before
                                 ' the add button is pressed.
                                 f.RibbonTabSettings.PerformClick()
                                 f.TabControlSettings.SelectedTab = f.TabSettingsFolders
                                 f.btnCloudAdd2.PerformClick()
                                 OpenProfile(f, name)
                                 ' Ticking the cloud source and choosing the connection must
                                 ' rewrite the source folder text to "CloudService:<name>".
                                 f.chkSourceCloud.Checked = True
                                 f.cmbSourceCloud.SelectedItem = cloud
                                 Assert.Equal("CloudService:" & cloud, f.txtDocTypeSourceFolder.Text)
                                 f.btnSaveDocType.PerformClick()
                                 ' The box is unticked before reopening, so the checks below can
                                 ' only pass if the reopen restores the cloud source from the
                                 ' saved profile rather than from what was left on screen.
                                 f.chkSourceCloud.Checked = False
                                 OpenProfile(f, name)
                                 Assert.True(f.chkSourceCloud.Checked)
                                 Assert.Equal(cloud, f.cmbSourceCloud.Text)
                                 Assert.Equal("CloudService:" & cloud, f.txtDocTypeSourceFolder.Text)
                             End Using
                         End Sub)
    End Sub

    ''' <summary>
    ''' A text-mining profile whose zone finds nothing sends each document to QA: with a QA folder set
    ''' in the window and "send to QA" on, the copy lands there and the main window's QA queue lists it;
    ''' one is released and one rejected from the queue.
    ''' </summary>
    <Fact>
    Public Sub DocumentsSentToQAShowInTheQueueAndAreReleasedOrRejected()
        Dim name As String = "QA" & Guid.NewGuid.ToString("N").Substring(0, 8), root As String = WorkerJobTests.NewFolder()
        Dim inFolder As String = Directory.CreateDirectory(Path.Combine(root, "in")).FullName, outFolder As String = Path.Combine(root, "out"), qa As String = Path.Combine(root, "qa")
        WorkerJobTests.MakePage(Path.Combine(inFolder, "first.png"), "", "")
        WorkerJobTests.MakePage(Path.Combine(inFolder, "second.png"), "", "")
        Isolated({name}, Sub()
                             ' Both settings are written to the program's INI file before the
                             ' window opens.
                             SaveINISetting(DefaultiniFile, "General", "RejectToQA", "True")
                             SaveINISetting(DefaultiniFile, "OCR", "OCRMode", "Tesseract")
                             Dim props As New MiningDef With {.SourceFolder = inFolder, .DestinationFolder = outFolder, .FileRenameString = "%filename", .FolderString = "",
                                                              .WorkflowName = "", .TextMining = True, .QAConfidence = 60}
                             ' A single zone field is set at index 1 of the 11 entries; the pages
                             ' below carry no text, so the zone finds nothing.
                             ReDim props.Fields(10)
                             props.Fields(1).Name = "Word"
                             props.Fields(1).zoneLocation = "OCR:80:395:230:80"
                             MakeProfile(name, props)
                             Using f As frmMain = OpenMainWindow()
                                 OpenProfile(f, name)
                                 ' The QA folder is set only in the window and then saved; the
                                 ' profile made above has none.
                                 f.txtQAFolder.Text = qa
                                 f.btnSaveDocType.PerformClick()
                                 Dim watch As frmWatchFolder = WatchScreen(f)
                                 watch.btnStart.PerformClick()
                                 ' Controls.Find with searchAllChildren True finds the queue's
                                 ' tree by name however deeply it is nested in the form.
                                 Dim tree As DevComponents.Tree.TreeGX = f.Controls.Find("TreeGXQA", True).Cast(Of DevComponents.Tree.TreeGX).Single
                                 ' The lambda re-reads the tree on every call and keeps only the
                                 ' entries ending "(<name>)", so entries left by other profiles
                                 ' are ignored.
                                 Dim queue = Function() tree.Nodes(0).Nodes.Cast(Of DevComponents.Tree.Node).Where(Function(n) n.Text.EndsWith("(" & name & ")")).ToList
                                 Assert.True(WaitFor(Function() queue().Count = 2), Statuses(name))
                                 Assert.True(WaitFor(Function() watch.lblStartTitle.Text = "Waiting"))
                                 watch.btnStart.PerformClick()
                                 ' The QA folder holds copies of both sources under their original
                                 ' .png names.
                                 Assert.Equal({"first.png", "second.png"}, Released(qa))
                                 ' The entry starting "first" is released; once it leaves the
                                 ' queue, the other is the only one left, so Single picks it for
                                 ' the rejection.
                                 tree.SelectedNode = queue().First(Function(n) n.Text.StartsWith("first"))
                                 f.btnRelease2.PerformClick()
                                 tree.SelectedNode = queue().Single
                                 ' A yes answer is queued for the confirmation that the reject
                                 ' click asks for.
                                 AnswerYes.Add("reject")
                                 f.btnReject2.PerformClick()
                                 Assert.Empty(queue())
                                 Assert.DoesNotContain(Shown, Function(m) m.Contains("PrepareIndexData") OrElse m.Contains("Object reference"))
                             End Using
                             ' In ID order the first document is Completed and the second
                             ' Rejected, and only the released one reaches the output folder,
                             ' keeping its source name first.png.
                             Assert.Equal("Completed,Rejected", Statuses(name))
                             Assert.Equal({"first.png"}, Released(outFolder))
                         End Sub)
    End Sub

    ''' <summary>
    ''' Two documents sent to QA by a profile that saves CSV and XML into one file a day, both released
    ''' from the queue: the day's CSV has its header once and a row for each document, and the XML is whole
    ''' and holds both documents.
    ''' </summary>
    <Fact>
    Public Sub DocumentsReleasedFromQAShareOneCsvHeaderAndWriteWholeXml()
        Dim name As String = "Export" & Guid.NewGuid.ToString("N").Substring(0, 8), root As String = WorkerJobTests.NewFolder()
        Dim inFolder As String = Directory.CreateDirectory(Path.Combine(root, "in")).FullName, outFolder As String = Path.Combine(root, "out")
        WorkerJobTests.MakePage(Path.Combine(inFolder, "first.png"), "", "")
        WorkerJobTests.MakePage(Path.Combine(inFolder, "second.png"), "", "")
        Isolated({name}, Sub()
                             SaveINISetting(DefaultiniFile, "General", "RejectToQA", "True")
                             SaveINISetting(DefaultiniFile, "OCR", "OCRMode", "Tesseract")
                             ' The per-profile INI is written before MakeProfile, at the
                             ' settings\<name>.ini path that Isolated deletes afterwards.
                             SaveINISetting(App_Path() & "settings\" & name & ".ini", "Output", "SaveCSVFrequency", "2")
                             Dim props As New MiningDef With {.SourceFolder = inFolder, .DestinationFolder = outFolder, .FileRenameString = "%filename", .FolderString = "",
                                                              .WorkflowName = "", .TextMining = True, .QAConfidence = 60, .SaveCSV = True, .SaveXML = True}
                             ReDim props.Fields(10)
                             props.Fields(1).Name = "Word"
                             props.Fields(1).zoneLocation = "OCR:80:395:230:80"
                             MakeProfile(name, props)
                             Using f As frmMain = OpenMainWindow()
                                 OpenProfile(f, name)
                                 f.txtQAFolder.Text = Path.Combine(root, "qa")
                                 f.btnSaveDocType.PerformClick()
                                 Dim watch As frmWatchFolder = WatchScreen(f)
                                 watch.btnStart.PerformClick()
                                 Dim tree As DevComponents.Tree.TreeGX = f.Controls.Find("TreeGXQA", True).Cast(Of DevComponents.Tree.TreeGX).Single
                                 Dim queue = Function() tree.Nodes(0).Nodes.Cast(Of DevComponents.Tree.Node).Where(Function(n) n.Text.EndsWith("(" & name & ")")).ToList
                                 Assert.True(WaitFor(Function() queue().Count = 2), Statuses(name))
                                 Assert.True(WaitFor(Function() watch.lblStartTitle.Text = "Waiting"))
                                 watch.btnStart.PerformClick()
                                 ' Each release removes an entry, so the queue is re-read on every
                                 ' pass and the loop ends once it is empty.
                                 Do While queue().Count > 0
                                     tree.SelectedNode = queue().First
                                     f.btnRelease2.PerformClick()
                                 Loop
                             End Using
                             Assert.Equal("Completed,Completed", Statuses(name))
                         End Sub)
        ' The output files are named after today's date in yyyy-MM-dd form; they are read after
        ' Isolated returns, because the output folder lies outside its cleanup.
        Dim day As String = Now.Date.ToString("yyyy-MM-dd")
        Dim csv As String() = File.ReadAllLines(Path.Combine(outFolder, day & ".csv"))
        ' The CSV is pipe-delimited, and exactly one line, the header, must start with
        ' "FilePath|", even though the two rows were written by separate releases.
        Assert.Equal(1, csv.Count(Function(l) l.StartsWith("FilePath|")))
        ' Each data row's first field, cut just after its first pipe, must be one of the two
        ' source names; sorting removes any dependence on release order.
        Assert.Equal({"first.png|", "second.png|"}, csv.Skip(1).Select(Function(l) l.Substring(0, l.IndexOf("|") + 1)).OrderBy(Function(l) l))
        Dim xml = System.Xml.Linq.XDocument.Load(Path.Combine(outFolder, day & ".xml")).Root
        Assert.Equal("Index", xml.Name.LocalName)
        ' the day's XML holds every document released, as the CSV's rows do: each one's Zone1 entry holds its first mined value
        Assert.Equal(csv.Skip(1).Select(Function(l) l.Split("|"c)(1)), xml.Elements.Where(Function(e) e.Attribute("name").Value = "Zone1").Select(Function(e) e.Value))
    End Sub

    ''' <summary>
    ''' A profile with the "Default" privacy workflow, Audit Infractions and send-to-QC ticked in the
    ''' window saves each document (a text PDF, a PNG, a TIFF) with its SSNs blacked out and puts it into
    ''' the QA queue (FileInfractions rows with status QC), where one is released and one rejected.
    ''' </summary>
    <Fact>
    Public Sub AuditedPrivacyProfileSendsItsDocumentsToTheQAQueue()
        Dim name As String = "Audit" & Guid.NewGuid.ToString("N").Substring(0, 8), root As String = WorkerJobTests.NewFolder()
        Dim inFolder As String = Directory.CreateDirectory(Path.Combine(root, "in")).FullName, outFolder As String = Path.Combine(root, "out")
        ' a text PDF with two SSNs, a PNG and a TIFF with one each
        ComposerJobTests.MakePdf(Path.Combine(inFolder, name & "a.pdf"), "Mine 123-45-6789 and yours 987-65-4321")
        WorkerJobTests.MakePage(Path.Combine(inFolder, name & "b.png"), "", "SSN 123-45-6789")
        ' The TIFF is the PNG saved again through GDI+, so it carries the same text; disposing the
        ' Bitmap releases its hold on the PNG file before the watcher moves it.
        Using png As New System.Drawing.Bitmap(Path.Combine(inFolder, name & "b.png"))
            png.Save(Path.Combine(inFolder, name & "c.tif"), System.Drawing.Imaging.ImageFormat.Tiff)
        End Using
        Isolated({name}, Sub()
                             ' The privacy workflow is set by name on the profile, while the audit
                             ' and QC boxes are ticked in the window and saved.
                             MakeProfile(name, New MiningDef With {.SourceFolder = inFolder, .DestinationFolder = outFolder, .FileRenameString = "%filename", .FolderString = "", .WorkflowName = "Default"})
                             Using f As frmMain = OpenMainWindow()
                                 OpenProfile(f, name)
                                 f.chkAuditInfractions.Checked = True
                                 f.chkkAuditSendtoQC.Checked = True
                                 f.txtQAFolder.Text = Path.Combine(root, "qa")
                                 f.btnSaveDocType.PerformClick()
                                 Dim watch As frmWatchFolder = WatchScreen(f)
                                 watch.btnStart.PerformClick()
                                 ' Three QC rows and an empty source folder show that every
                                 ' document was taken in and queued.
                                 Assert.True(WaitFor(Function() Statuses(name) = "QC,QC,QC" AndAlso Directory.GetFiles(inFolder).Length = 0), Statuses(name))
                                 watch.btnStart.PerformClick()
                                 ' each saved with its SSNs blacked out: none left in its text
                                 Assert.Equal({name & "a.pdf", name & "b.pdf", name & "c.pdf"}, Released(outFolder))
                                 For Each out As String In Released(outFolder)
                                     ' pdftotext with "-" writes the text to standard output;
                                     ' reading it to the end before WaitForExit keeps a full pipe
                                     ' from stalling the child process.
                                     Dim p As Process = Process.Start(New ProcessStartInfo("pdftotext", """" & Path.Combine(outFolder, out) & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True})
                                     ' No ddd-dd-dddd pattern may remain in any output's text.
                                     Assert.DoesNotMatch("\d{3}-\d{2}-\d{4}", p.StandardOutput.ReadToEnd)
                                     p.WaitForExit()
                                 Next
                                 ' mtQA opens the QA queue, which then selects a document of its
                                 ' own accord.
                                 f.mtQA.PerformClick()
                                 Dim tree As DevComponents.Tree.TreeGX = f.Controls.Find("TreeGXQA", True).Cast(Of DevComponents.Tree.TreeGX).Single
                                 ' the queue names an image document after its converted PDF: ours are known by their ids
                                 Dim ids = getDataSet("SELECT ProfileName, UniqueID FROM DocsProcessed", strPrivacyAuditConn, "mySQL").Tables(0).Rows.Cast(Of DataRow).Where(Function(r) r(0).ToString = name).Select(Function(r) r(1).ToString).ToList
                                 Dim ours = tree.Nodes(0).Nodes.Cast(Of DevComponents.Tree.Node).Where(Function(n) ids.Contains(CStr(n.Tag))).ToList
                                 Assert.Equal(3, ours.Count)
                                 ' the queue opened its first document; it is released where the worker saved it, then the next one is rejected
                                 Dim first As String = CStr(tree.SelectedNode.Tag)
                                 f.btnQCRelease.PerformClick()
                                 Assert.Contains(CStr(tree.SelectedNode.Tag), ids.Where(Function(t) t <> first))
                                 AnswerYes.Add("reject")
                                 f.btnReject2.PerformClick()
                                 ' The statuses are sorted before comparing, so any order of rows
                                 ' passes: one released, one rejected and one still in QC.
                                 Assert.Equal({"Completed", "QC", "Rejected"}, Statuses(name).Split(","c).OrderBy(Function(t) t))
                                 ' The release and the rejection leave all three files in the
                                 ' output folder.
                                 Assert.Equal(3, Released(outFolder).Length)
                                 ' out of the queue again, so that later tests' windows do not open these
                                 For Each n In ours
                                     ' n.Tag is the UniqueID, so both the QC status and the
                                     ' document status of each of the three are set to Deleted.
                                     dbUpdateQCStatus(n.Tag, "Deleted", "")
                                     dbUpdateDocumentStatus(n.Tag, "Deleted", "", 0)
                                 Next
                             End Using
                         End Sub)
    End Sub
End Class
