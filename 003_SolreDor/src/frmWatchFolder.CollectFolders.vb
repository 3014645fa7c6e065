' Gathers the files waiting for each checked document-type profile into the shared worker file
' list. It then starts worker threads if any files were found, and otherwise starts or stops the
' watch timer and progress spinner according to the thread state. CollectFolders reads the thread
' count from the max-processes box. It either takes the cloud path in one call or walks the
' profile rows, creating destination and backup folders before calling
' clsWorkerThread.CollectFiles. The running FileCount is compared with clsWorkerThread.files.Count
' after each call to get the per-profile count. DeselectALlFolders unchecks and hides every
' profile checkbox.
Imports DevComponents.AdvTree
Imports System.Threading
Imports System.IO

Partial Public Class frmWatchFolder
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Collect all the files from the designated source and add them to the  collection of files for the thread(s)
    ''' </summary>
    <Obsolete()>
    Private Function CollectFolders() As Boolean
        ' The outer Try stops and hides the spinner and returns False on any unhandled exception;
        ' True only means the pass reached its end, not that files were found.
        Try
            Dim i, j, maxprocs, FileinFolder As Integer
            Dim maxprocArray As String()

            Dim ocrLocation As String = ""
            Dim ocrChars As String = ""
            Dim NewProfName As String = ""

            j = 1
            lstProcessLog.Items.Add("Collecting Folders")

            If (btnStartThreads.Text = "Start Batch" Or True) Then

                ResetApp()

                btnStartThreads.Text = "Stop"
                ' The watch timer is stopped while collecting; it is started again below only on
                ' paths where no files were found.
                TimerWatch.Stop()
                maxprocArray = Split(cboMaxProcesses.SelectedItem, " ")
                ' Thread count comes from the combo index: index 0 gives 1, index 1 gives 2, and
                ' index 2 gives 4 rather than 3; any other index gives index plus one, which
                ' matches none of the idle-check branches below.
                maxprocs = cboMaxProcesses.SelectedIndex + 1
                If cboMaxProcesses.SelectedIndex = 2 Then maxprocs = 4

                FileinFolder = 0
                Dim MSTsClientCount As Integer = 0
                Dim FolderNotExist As Boolean = False
                Dim majorversion As String = Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major
                Dim minorversion As String = Reflection.Assembly.GetExecutingAssembly().GetName().Version.Minor
                Dim buildversion As String = Reflection.Assembly.GetExecutingAssembly().GetName().Version.Build
                Dim revisionversion As String = Reflection.Assembly.GetExecutingAssembly().GetName().Version.Revision
                Dim vers As String = "Version: " & majorversion & "." & minorversion & "." & buildversion & "." & revisionversion

                ' Cloud path: one call fills the list, FileCount takes the whole list size,
                ' emailFile is set, and the per-profile loop is skipped.
                If ModCCP.IRSession.watchDITC = True Then
                    lstProcessLog.Items.Add("New DocsInTheClouds Watch at: " & Now.ToShortTimeString)
                    clsWorkerThread.CollectDITCFiles()
                    FileCount = clsWorkerThread.files.Count
                    lstProcessLog.Items.Add("  Found " & FileCount.ToString & " Files to Process")
                    MiningProps.emailFile = True
                Else
                    MiningProps.emailFile = False
                    UIUpdateProcessLog(0, "New Folder Watch " & ModCCP.IRSession.BatchCount.ToString & " at: " & Now.ToShortTimeString & " (" & vers & ")")
                    WriteLog("New Folder Watch " & ModCCP.IRSession.BatchCount.ToString & " at: " & Now.ToShortTimeString & " (" & vers & ")", 2)
                    ' Profile rows are capped by edition: 25 for enterprise, 12 for pro, 12 when
                    ' not authorized, and otherwise 3 with a warning popup; with 30 rows on pro,
                    ' only rows 0 to 11 are examined.
                    Dim Profilecount As Integer = ProfileDataSet.Tables(0).Rows.Count
                    Dim profileMax As Integer = 0
                    If ModCCP.IRSession.EntEdition = True Then
                        profileMax = 25
                    ElseIf ModCCP.IRSession.ProEdition = True Then
                        profileMax = 12
                    Else
                        If ModCCP.IRSession.Authorized = False Then
                            profileMax = 12
                        Else
                            popupWarning("This demo version is restricted to 3 doctypes")
                            profileMax = 3
                        End If
                    End If
                    If Profilecount > profileMax Then Profilecount = profileMax
                    ' The loop index addresses the tree node, the MiningPropsArray entry and the
                    ' dataset row alike, so both the tree and the array need at least Profilecount
                    ' entries in the same order.
                    For n As Integer = 0 To Profilecount - 1
                        FileinFolder = 0
                        j = n
                        Dim c As New Cell
                        ' The profile name shown in logs comes from the tree node text when
                        ' ProcessFolder is set, else from the profile's DocumentType.
                        If ModCCP.IRSession.ProcessFolder = True Then
                            NewProfName = AdvTreeDocTypes.Nodes(0).Nodes(n).Text
                        Else
                            NewProfName = MiningPropsArray(j).DocumentType
                        End If

                        ' Sleeps twice SleepWait milliseconds for every profile, checked or not;
                        ' 12 profiles with SleepWait 50 add about 1.2 seconds to a pass.
                        System.Threading.Thread.Sleep(ModCCP.IRSession.SleepWait * 2)
                        ' A failure in one profile is logged and recorded through DBAddException,
                        ' and the button caption is reset, then the loop moves on to the next
                        ' profile.
                        Try
                            If AdvTreeDocTypes.Nodes(0).Nodes(n).Checked = True Then
                                WriteLog("CollectFolders: Advtreedoctypes node " & n.ToString & " Is checked", 4)
                                FolderNotExist = False

                                ' Destinations beginning with "CloudService: " are not local
                                ' paths, so only the others are created when missing.
                                If Not MiningPropsArray(j).DestinationFolder.StartsWith("CloudService: ") Then
                                    WriteLog("CollectFolders: Checking dest folder existance on " & MiningPropsArray(j).DestinationFolder, 4)
                                    If Not Directory.Exists(MiningPropsArray(j).DestinationFolder) Then
                                        Directory.CreateDirectory(MiningPropsArray(j).DestinationFolder)
                                    End If
                                End If


                                WriteLog("Checking Move To Backup " & n.ToString, 4)
                                ' With MoveToBackup set but an empty BackupFolder, nothing is
                                ' created, and the backup check below fails because
                                ' Directory.Exists of an empty string is False.
                                If MiningPropsArray(j).MoveToBackup = True Then
                                    If MiningPropsArray(j).BackupFolder <> "" Then
                                        If Not Directory.Exists(MiningPropsArray(j).BackupFolder) Then
                                            Directory.CreateDirectory(MiningPropsArray(j).BackupFolder)
                                            WriteLog(" backup folder created:" & MiningPropsArray(j).BackupFolder, 4)
                                        End If
                                    Else
                                        WriteLog("CollectFolders: No Backup Folder Specified", 4)
                                    End If
                                End If

                                ' Three gates run in order (destination, backup, source); the
                                ' first one that fails writes its own error line and marks
                                ' FolderNotExist.
                                If Directory.Exists(MiningPropsArray(j).DestinationFolder) Or MiningPropsArray(j).DestinationFolder.ToLower.Contains("cloudservice:") Then
                                    If Directory.Exists(MiningPropsArray(j).BackupFolder) Or MiningPropsArray(j).MoveToBackup = False Then
                                        If Directory.Exists(MiningPropsArray(j).SourceFolder) Then
                                            WriteLog("Calling CollectFiles" & MiningPropsArray(j).SourceFolder, 4)
                                            ' CollectFiles appends to the shared list, so the
                                            ' growth since FileCount is this profile's share; for
                                            ' example, FileCount 7 and a list of 10 give
                                            ' FileinFolder 3 and a new FileCount of 10. This holds
                                            ' only if FileCount equalled the list size when the
                                            ' loop began.
                                            clsWorkerThread.CollectFiles(MiningPropsArray(j).SourceFolder, MiningPropsArray(j).DestinationFolder, NewProfName, j, False)
                                            FileinFolder = clsWorkerThread.files.Count - FileCount
                                            FileCount = clsWorkerThread.files.Count
                                            If FileinFolder > 0 Then
                                                UIUpdateProcessLog(0, NewProfName & ": " & FileinFolder.ToString & " Files to Process")
                                                ' Fields 1 through 5 are read, and only zones with
                                                ' non-empty OCR characters are logged.
                                                For idx As Integer = 1 To 5
                                                    ocrLocation = MiningPropsArray(j).Fields(idx).zoneLocation
                                                    ocrChars = MiningPropsArray(j).Fields(idx).ocrChars
                                                    If ocrChars <> "" Then
                                                        UIUpdateProcessLog(0, "   zone" & idx.ToString & " OCRChars set:" & ocrChars)
                                                    End If
                                                Next

                                            Else
                                                UIUpdateProcessLog(0, NewProfName & ": No Files to Process")
                                            End If
                                        Else
                                            UIUpdateErrLog(0, " Source Folder for " & NewProfName & " does not exist.")
                                            FolderNotExist = True
                                        End If

                                    Else
                                        UIUpdateErrLog(0, " Backup Folder for " & NewProfName & " does not exist.")
                                        FolderNotExist = True
                                    End If
                                Else
                                    UIUpdateErrLog(0, " Dest Folder for " & NewProfName & " does not exist.")
                                    FolderNotExist = True
                                End If

                            End If
                        Catch ex As System.Exception
                            Dim source As String = "Exception occurred while collecting folders for " & NewProfName & " error: " & ex.Message
                            WriteLog(source, 1)
                            DBAddException(Now.ToShortTimeString, source, "CollectFolders", ex.Message)
                            btnStartThreads.Text = "Start Batch"
                        End Try
                    Next

                    If FileCount = 0 And 0 Then
                        FileCount = clsWorkerThread.files.Count
                        If FileCount = 0 And ModCCP.IRSession.ProcessFolder Then
                            CircularProgress1.IsRunning = False
                            CircularProgress1.Visible = False

                        End If
                    End If
                End If
                ' The progress bar runs from 0 to the total file count, so each processed file can
                ' be one step.
                tsProgress.Value = 0
                tsProgress.Minimum = 0
                tsProgress.Maximum = FileCount


                If FileCount <> 0 Then
                    ' Hour and minute are joined without padding: 9:05 gives "95" and 14:30 gives
                    ' "1430", which becomes the batch number.
                    Dim BatchID As String = Now.Hour.ToString & Now.Minute.ToString
                    If IsNumeric(BatchID) Then
                        ModCCP.IRSession.BatchCount = CType(BatchID, Integer)
                    Else
                        ModCCP.IRSession.BatchCount += 1
                    End If
                    btnStartThreads.Text = "Start Batch"
                    ' Freemium forces a single worker whatever the combo box says, and shows a
                    ' popup.
                    If ModCCP.IRSession.isFreemium = True Then
                        maxprocs = 1
                        popupFreemium(" Multi threaded processing is not supported in this version.")
                    End If
                    ' NewProfName here holds the last profile examined, not necessarily one that
                    ' had files, and stays empty on the cloud path.
                    WriteLog("Found " & FileCount.ToString & " Files in profile " & NewProfName & " at " & Now.ToShortTimeString, 2)
                    For n As Integer = 1 To maxprocs
                        WriteLog("Launching Thread" & n.ToString, 2)

                        ' Each worker gets its own clsWorkerThread numbered from 1; it is listed
                        ' in lstThreads before its batch is started.
                        Dim newitem = New ThreadItem("Thread " & n & ": IDLE (Waiting for work)", New clsWorkerThread(n), Now.ToString)
                        lstThreads.Items.Add(newitem)
                        newitem.Worker.StartProcessBatch()
                    Next
                Else
                    ' With no files and one thread, btnStart's caption decides: "Start" leaves the
                    ' timer and spinner stopped, and any other caption keeps watching.
                    If maxprocs = 1 Then
                        CircularProgress1.ProgressColor = Color.White
                        If btnStart.Text = "Start" Then
                            TimerWatch.Stop()
                            CircularProgress1.IsRunning = False
                        Else
                            TimerWatch.Start()
                            CircularProgress1.IsRunning = True
                        End If


                    ElseIf maxprocs = 2 Then

                        ' Restarts the timer only when the first two thread nodes under the first
                        ' root both contain "idle", compared case-insensitively; fewer than two
                        ' nodes raises an exception that the outer Catch turns into False.
                        If TreeGXThreads.Nodes(0).Nodes(0).Text.ToLower.Contains("idle") And TreeGXThreads.Nodes(0).Nodes(1).Text.ToLower.Contains("idle") Then
                            CircularProgress1.ProgressColor = Color.White
                            TimerWatch.Start()
                            CircularProgress1.IsRunning = True
                        Else
                            CircularProgress1.IsRunning = False
                            CircularProgress1.Visible = False
                            btnStart.Enabled = True
                        End If
                    ElseIf maxprocs = 4 Then
                        ' This needs four child nodes. As with two threads, the timer restarts
                        ' only when all four are idle; otherwise the spinner stops and Start is
                        ' re-enabled.
                        If TreeGXThreads.Nodes(0).Nodes(0).Text.ToLower.Contains("idle") And TreeGXThreads.Nodes(0).Nodes(1).Text.ToLower.Contains("idle") And TreeGXThreads.Nodes(0).Nodes(2).Text.ToLower.Contains("idle") And TreeGXThreads.Nodes(0).Nodes(3).Text.ToLower.Contains("idle") Then
                            CircularProgress1.ProgressColor = Color.White
                            TimerWatch.Start()
                            CircularProgress1.IsRunning = True
                        Else
                            CircularProgress1.IsRunning = False
                            CircularProgress1.Visible = False
                            btnStart.Enabled = True
                        End If
                    End If

                End If

            Else
                btnStartThreads.Enabled = False
                btnStartThreads.Text = "Please Wait"
                SyncLock clsWorkerThread.SyncLockObj
                    clsWorkerThread.files.Clear()
                End SyncLock
            End If

            Return True
        Catch ex As System.Exception
            CircularProgress1.IsRunning = False
            CircularProgress1.Visible = False
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Unchecks and hides the checkbox of each profile node under the first root of the doc-type
    ''' tree.
    ''' </summary>
    Private Sub DeselectALlFolders()
        ' If the tree has no root node, the exception is swallowed and nothing changes.
        Try
            If AdvTreeDocTypes.Nodes(0).Nodes.Count > 0 Then
                For n As Integer = 0 To AdvTreeDocTypes.Nodes(0).Nodes.Count - 1
                    Dim oNode As Node = AdvTreeDocTypes.Nodes(0).Nodes(n)
                    oNode.Checked = False
                    oNode.CheckBoxVisible = False
                Next
            End If
        Catch ex As System.Exception
        End Try
    End Sub

End Class
