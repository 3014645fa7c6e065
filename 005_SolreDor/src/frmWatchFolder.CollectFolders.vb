' Runs one watch cycle: it resets the form, works out how many worker threads to use, then gathers
' files either through clsWorkerThread.CollectDITCFiles when IRSession.watchDITC is set, or
' profile by profile through clsWorkerThread.CollectFiles for each checked doc-type, up to an
' edition cap. Each profile's destination and backup folders are created when missing, and the
' source, destination and backup folders are checked before collecting. The shared
' clsWorkerThread.files list grows across profiles, and FileCount follows its size so each
' profile's share can be taken as a difference. If any files were found, a batch number is set and
' numThreads workers are started; otherwise TimerWatch and the progress ring are restarted or
' stopped depending on the button state and thread idle state.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Threading
Imports DevComponents.Tree
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls

Partial Public Class frmWatchFolder
    Inherits System.Windows.Forms.Form

#Region "Methods"
    <Obsolete()>
    Private Function CollectFolders() As Boolean
        Dim fileCollectWaitLoop As Integer
        Dim ProfileLoopCount As Integer
        Dim numThreads As Integer
        Dim DocTypeName As String
        Dim loopCtr As Integer
        Dim profileFileCount As Integer
        'Collect all source folders
        Try

            ProfileLoopCount = 01
            lstProcessLog.Items.Add("Collecting Folders")
            If btnStartThreads.Text = "Start Batch" Or 1 = 1 Then

                ' The form is reset and the watch timer stopped, so no new watch can fire while
                ' collection runs; the button reads "Stop" until files are found or a profile
                ' fails.
                ResetApp()
                btnStartThreads.Text = "Stop"
                TimerWatch.Stop()
                Dim services() As String = Split(cboMaxProcesses.SelectedItem, " ")
                ' The thread count comes from the combo position: index 0 gives 1 and index 1
                ' gives 2, while index 2 is raised to 4 rather than 3.
                numThreads = cboMaxProcesses.SelectedIndex + 1
                If cboMaxProcesses.SelectedIndex = 2 Then
                    numThreads = 4
                End If

                fileCollectWaitLoop = 0

                Dim versionMajor As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major
                Dim versionMinor As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Minor
                Dim versionBuild As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Build
                Dim versionRevision As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Revision
                Dim DisplayVersion As String = "Version: " & versionMajor & "." & versionMinor & "." & versionBuild & "." & versionRevision

                If IRSession.watchDITC Then
                    lstProcessLog.Items.Add("New DocsInTheClouds Watch at: " & Now.ToShortTimeString())
                    ' In this mode FileCount is taken straight from the shared list's size, and
                    ' emailFile is switched on, whereas folder mode switches it off.
                    clsWorkerThread.CollectDITCFiles()
                    FileCount = clsWorkerThread.files.Count
                    lstProcessLog.Items.Add("  Found " & CStr(FileCount) & " Files to Process")
                    MiningProps.emailFile = True
                Else
                    MiningProps.emailFile = False
                    UIUpdateProcessLog(0, "New Folder Watch " & CStr(IRSession.BatchCount) & " at: " & Now.ToShortTimeString() & " (" & DisplayVersion & ")")
                    WriteLog("New Folder Watch " & CStr(IRSession.BatchCount) & " at: " & Now.ToShortTimeString() & " (" & DisplayVersion & ")", 2)
                    Dim maxprofiles As Integer = ProfileDataSet.Tables(0).Rows.Count
                    Dim licMax As Integer = 0
                    ' The edition sets how many profile rows may be processed: 25 for Ent, 12 for
                    ' Pro or when not authorized, and 3 otherwise, with a warning popup. E.g. 30
                    ' rows under Pro gives 12 passes.
                    If IRSession.EntEdition Then
                        licMax = 25
                    ElseIf IRSession.ProEdition Then
                        licMax = 12
                    ElseIf Not (IRSession.Authorized) Then
                        licMax = 12
                    Else
                        popupWarning("This version is restricted to 3 doctypes")
                        licMax = 3
                    End If
                    If maxprofiles > licMax Then maxprofiles = licMax

                    ' The same index selects both the tree child node and the MiningPropsArray
                    ' entry, so the tree's node order must match the profile array's order.
                    For ProfileLoopCount = 0 To maxprofiles - 1
                        profileFileCount = 0
                        loopCtr = ProfileLoopCount
                        Dim profileCell As DevComponents.AdvTree.Cell
                        profileCell = New DevComponents.AdvTree.Cell
                        ' In ProcessFolder mode the name comes from the tree node text; otherwise
                        ' it comes from the profile's DocumentType.
                        If IRSession.ProcessFolder = True Then
                            DocTypeName = AdvTreeDocTypes.Nodes(0).Nodes(ProfileLoopCount).Text
                        Else
                            DocTypeName = MiningPropsArray(loopCtr).DocumentType
                        End If
                        ' Pauses twice SleepWait before each profile, e.g. a SleepWait of 50 gives
                        ' 100 ms; unchecked profiles still pay this wait.
                        Thread.Sleep(IRSession.SleepWait * 2)
                        Try
                            ' Profiles whose tree node is unchecked are skipped without any log
                            ' entry.
                            If AdvTreeDocTypes.Nodes.Item(0).Nodes(ProfileLoopCount).Checked Then
                                WriteLog("CollectFolders: Advtreedoctypes node " + ProfileLoopCount.ToString() + " Is checked", 4)
                                ' Destinations with the "CloudService:" prefix are not local
                                ' paths, so no folder is created for them.
                                If Not MiningPropsArray(loopCtr).DestinationFolder.StartsWith("CloudService:") Then
                                    WriteLog("CollectFolders: Checking dest folder existance on " + MiningPropsArray(loopCtr).DestinationFolder, 4)
                                    ' Directory.CreateDirectory also creates any missing parent
                                    ' folders of the destination.
                                    If System.IO.Directory.Exists(MiningPropsArray(loopCtr).DestinationFolder) = False Then
                                        System.IO.Directory.CreateDirectory(MiningPropsArray(loopCtr).DestinationFolder)
                                    End If
                                End If

                                WriteLog("Checking Move To Backup " & ProfileLoopCount.ToString(), 4)
                                If MiningPropsArray(loopCtr).MoveToBackup = True Then
                                    ' With MoveToBackup on and an empty BackupFolder nothing is
                                    ' created, and because Directory.Exists("") is False the
                                    ' backup check below then reports the profile's backup folder
                                    ' as missing.
                                    If MiningPropsArray(loopCtr).BackupFolder <> "" Then
                                        If System.IO.Directory.Exists(MiningPropsArray(loopCtr).BackupFolder) = False Then
                                            System.IO.Directory.CreateDirectory(MiningPropsArray(loopCtr).BackupFolder)
                                            WriteLog(" backup folder created:" & MiningPropsArray(loopCtr).BackupFolder, 4)
                                        End If
                                    Else
                                        WriteLog("CollectFolders: No Backup Folder Specified", 4)
                                    End If
                                End If

                                ' The destination passes if it exists on disk or contains
                                ' "cloudservice:" in any letter case; the backup folder is only
                                ' demanded when MoveToBackup is on.
                                If (System.IO.Directory.Exists(MiningPropsArray(loopCtr).DestinationFolder) = True) Or MiningPropsArray(loopCtr).DestinationFolder.ToLower.Contains("cloudservice:") Then
                                    If (System.IO.Directory.Exists(MiningPropsArray(loopCtr).BackupFolder)) Or (MiningPropsArray(loopCtr).MoveToBackup = False) Then
                                        If System.IO.Directory.Exists(MiningPropsArray(loopCtr).SourceFolder) Then
                                            WriteLog("Calling CollectFiles" + MiningPropsArray(loopCtr).SourceFolder, 4)
                                            clsWorkerThread.CollectFiles(MiningPropsArray(loopCtr).SourceFolder, MiningPropsArray(loopCtr).DestinationFolder, DocTypeName, loopCtr, False)

                                            ' CollectFiles adds to the shared list, so subtracting
                                            ' the previous total gives this profile's share: a
                                            ' list going from 10 to 17 gives 7, and FileCount
                                            ' becomes 17 for the next profile.
                                            profileFileCount = clsWorkerThread.files.Count - FileCount
                                            FileCount = clsWorkerThread.files.Count
                                            If (profileFileCount > 0) Then


                                                UIUpdateProcessLog(0, DocTypeName & ": " & CStr(profileFileCount) & " Files to Process")
                                                Dim OCRChars As String
                                                ' Reads zone fields 1 through 5 of the profile and
                                                ' logs each non-empty OCR character set.
                                                For fld = 1 To 5
                                                    Dim fldProps = MiningPropsArray(loopCtr).Fields(fld)
                                                    OCRChars = MiningPropsArray(loopCtr).Fields(fld).ocrChars
                                                    If Not OCRChars = "" Then UIUpdateProcessLog(0, "   zone" & fld.ToString & " OCRChars set:" & OCRChars)
                                                Next
                                            Else
                                                UIUpdateProcessLog(0, DocTypeName & ": No Files to Process")

                                            End If
                                        Else
                                            UIUpdateErrLog(0, " Source Folder for " & DocTypeName & " does not exist.")
                                        End If
                                    Else
                                        UIUpdateErrLog(0, " Backup Folder for " & DocTypeName & " does not exist.")
                                    End If
                                Else
                                    UIUpdateErrLog(0, " Dest Folder for " & DocTypeName & " does not exist.")
                                End If
                            End If
                        Catch ex As Exception
                            Dim ErrorStr As String = "Exception occurred while collecting folders for " & DocTypeName & " error: " & ex.Message
                            WriteLog(ErrorStr, 1)

                            DBAddException(Now.ToShortTimeString(), ErrorStr, "CollectFolders", ex.Message)
                            btnStartThreads.Text = "Start Batch"
                        End Try
                    Next

                    If FileCount = 0 And 1 = 0 Then
                        FileCount = clsWorkerThread.files.Count
                        If FileCount = 0 And IRSession.ProcessFolder = True Then
                            CircularProgress1.IsRunning = False
                            Me.CircularProgress1.Visible = False
                        End If

                    End If
                End If

                ' The progress bar spans every file collected over all profiles; with no files its
                ' maximum is 0.
                tsProgress.Value = 0
                tsProgress.Minimum = 0
                tsProgress.Maximum = FileCount
                If FileCount <> 0 Then
                    ' The batch number joins hour and minute digits without padding, e.g. 9:05
                    ' gives "95" and 14:30 gives 1430.
                    Dim NextBatchNum As String = Now.Hour.ToString() + Now.Minute.ToString()
                    Dim NextBatchNumInt As Integer
                    If IsNumeric(NextBatchNum) Then
                        NextBatchNumInt = CInt(NextBatchNum)
                        IRSession.BatchCount = NextBatchNumInt
                    Else
                        IRSession.BatchCount = IRSession.BatchCount + 1
                    End If

                    btnStartThreads.Text = "Start Batch"
                    ' Freemium sessions are forced down to a single worker whatever the combo
                    ' says.
                    If IRSession.isFreemium Then
                        numThreads = 1
                        popupFreemium(" Multi threaded processing is not supported in this version.")
                    End If
                    WriteLog("Found " & CStr(FileCount) & " Files in profile " & DocTypeName & " at " & Now.ToShortTimeString(), 2)
                    ' Each worker gets its 1-based index and is listed in lstThreads as IDLE
                    ' before StartProcessBatch is called on it.
                    For i = 1 To numThreads 'Start All Idle Threads
                        WriteLog("Launching Thread" & CStr(i), 2)
                        Dim item As New ThreadItem("Thread " & i & ": " & "IDLE" & " (Waiting for work)", New clsWorkerThread(i), Now.ToString())
                        lstThreads.Items.Add(item)
                        item.Worker.StartProcessBatch()
                    Next i

                Else 'No Files to process on for ProcessFolder
                    ' With no files and one thread, the button text decides the state: "Start"
                    ' means watching is off, so the timer stays stopped; any other text restarts
                    ' the timer for the next watch.
                    If numThreads = 1 Then
                        CircularProgress1.ProgressColor = Color.White
                        If btnStart.Text = "Start" Then
                            TimerWatch.Stop()
                            CircularProgress1.IsRunning = False
                        Else
                            TimerWatch.Start()
                            CircularProgress1.IsRunning = True
                        End If
                    ElseIf numThreads = 2 Then
                        ' With two threads the timer restarts only when both thread nodes read
                        ' idle; if either is busy the ring is stopped and hidden and btnStart is
                        ' enabled again.
                        If TreeGXThreads.Nodes(0).Nodes(0).Text.ToLower.Contains("idle") And TreeGXThreads.Nodes(0).Nodes(1).Text.ToLower.Contains("idle") Then
                            CircularProgress1.ProgressColor = Color.White
                            TimerWatch.Start()
                            CircularProgress1.IsRunning = True
                        Else
                            CircularProgress1.IsRunning = False
                            Me.CircularProgress1.Visible = False
                            btnStart.Enabled = True
                        End If
                    ElseIf numThreads = 4 Then
                        ' With four threads all four thread nodes must read idle before the timer
                        ' restarts; a 3-thread count never reaches here because index 2 maps to 4.
                        If TreeGXThreads.Nodes(0).Nodes(0).Text.ToLower.Contains("idle") And TreeGXThreads.Nodes(0).Nodes(1).Text.ToLower.Contains("idle") And TreeGXThreads.Nodes(0).Nodes(2).Text.ToLower.Contains("idle") And TreeGXThreads.Nodes(0).Nodes(3).Text.ToLower.Contains("idle") Then
                            CircularProgress1.ProgressColor = Color.White
                            TimerWatch.Start()
                            CircularProgress1.IsRunning = True
                        Else
                            CircularProgress1.IsRunning = False
                            Me.CircularProgress1.Visible = False
                            btnStart.Enabled = True
                        End If
                    End If
                End If
            Else
                Me.btnStartThreads.Enabled = False
                btnStartThreads.Text = "Please Wait"
                SyncLock clsWorkerThread.SyncLockObj 'Clear Shared listing
                    clsWorkerThread.files.Clear()
                End SyncLock
            End If
            ' True is returned even when some profiles failed inside the loop, because those
            ' errors are caught per profile.
            Return True
        Catch ex As Exception
            ' Any error outside the per-profile handler stops and hides the progress ring and
            ' returns False.
            CircularProgress1.IsRunning = False
            Me.CircularProgress1.Visible = False
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unchecks every doc-type node under the first root node and hides its checkbox, so none can
    ''' be picked for collection; any error, such as a missing root node, is swallowed.
    ''' </summary>
    Private Sub DeselectAllFolders()
        Try
            If Me.AdvTreeDocTypes.Nodes(0).Nodes.Count > 0 Then
                For i = 0 To Me.AdvTreeDocTypes.Nodes(0).Nodes.Count - 1
                    With Me.AdvTreeDocTypes.Nodes(0).Nodes.Item(i)
                        .Checked = False
                        .CheckBoxVisible = False
                    End With
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub



#End Region


End Class
