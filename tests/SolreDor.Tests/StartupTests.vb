Imports System.Threading
Imports System.Windows.Forms
Imports SolreDor
Imports SolreDor.ModCCP
Imports SolreDor.ModDB
Imports SolreDor.ModuleStartUp

''' <summary>
''' Runs a form test on an STA thread, as the program's UI thread runs, with a bounded wait. While it
''' runs, a user answers the licence dialog with Cancel and closes any message box; the texts of
''' message boxes, alerts and toasts are kept in Shown.
''' </summary>
Friend Module FormRun
    Friend Shown As New List(Of String)
    ''' <summary>Message boxes whose text holds one of these are answered Yes (the others are closed).</summary>
    Friend AnswerYes As New List(Of String)
    Private Before As List(Of Form)

    Friend Sub OnSta(body As Action)
        Dim err As Exception = Nothing
        Shown.Clear() : AnswerYes.Clear()
        Dim session = IRSession, mining = MiningProps, barcodes = DocTypeProps, ocr = OCRSettings, pdf = PDFSettings
        Dim auditConn As String = strPrivacyAuditConn, auditMain As String = strAuditConn, settingsDB As String = SettingDatabaseFile, settingsConn As String = indexConnString, service As Boolean = RunningAsService
        Before = Application.OpenForms.Cast(Of Form).ToList
        ' Mono's file dialog opens in the folder last used, else on the Desktop: a user's machine has one
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))
        Dim t As New Thread(Sub()
                                Dim answer As New Windows.Forms.Timer With {.Interval = 100}
                                AddHandler answer.Tick, AddressOf AnswerDialogs
                                answer.Start()
                                Try
                                    body()
                                Catch ex As Exception
                                    err = ex
                                End Try
                                answer.Dispose()
                                ' the forms of this test go with their timers (a watch screen's timers would run on in later tests)
                                For Each f As Form In Application.OpenForms.Cast(Of Form).Except(Before).ToList
                                    f.Dispose()
                                Next
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.IsBackground = True
        t.Start()
        Assert.True(t.Join(120000), "the form test did not finish; shown: " & String.Join(" / ", Shown))
        ' the window loads the settings into the program's globals: the next tests start from the state before
        IRSession = session : MiningProps = mining : DocTypeProps = barcodes : OCRSettings = ocr : PDFSettings = pdf
        strPrivacyAuditConn = auditConn : strAuditConn = auditMain : SettingDatabaseFile = settingsDB : indexConnString = settingsConn : RunningAsService = service
        If err IsNot Nothing Then Throw New Exception("on the STA thread: " & err.Message & "; shown: " & String.Join(" / ", Shown), err)
    End Sub

    Private Sub AnswerDialogs(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).Except(Before).ToList
            Dim text As String = Nothing
            If TypeOf f Is frmUserLogin Then
                CType(f, frmUserLogin).btnCancel.PerformClick()
            ElseIf f.GetType.Name = "MessageBoxForm" Then
                text = "message box: " & f.GetType.GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(f)
                Dim yes As Button = f.Controls.OfType(Of Button).FirstOrDefault(Function(b) b.Text.Replace("&", "") = "Yes")
                If yes IsNot Nothing AndAlso AnswerYes.Any(Function(a) text.Contains(a)) Then yes.PerformClick() Else f.Close()
            ElseIf TypeOf f Is DevComponents.DotNetBar.TransientMessageWindow Then
                text = String.Join(" ", f.Controls(0).Controls.OfType(Of Label).Select(Function(l) l.Text))
            End If
            If text IsNot Nothing AndAlso Not Shown.Contains(text) Then Shown.Add(text)
        Next
    End Sub

    ''' <summary>Runs the message loop until cond holds (at most 120 s).</summary>
    Friend Function WaitFor(cond As Func(Of Boolean)) As Boolean
        Dim limit As Date = Now.AddSeconds(120)
        Do Until cond()
            If Now > limit Then Return False
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Types file into Mono's file dialog d and opens it. Mono's file view makes the thumbnails of the folder's
    ''' images on a thread that holds a lock while it waits for this thread; closing the dialog takes that lock:
    ''' while it is held nothing is done and the answer is False.
    ''' </summary>
    Friend Function OpenInFileDialog(d As Form, file As String) As Boolean
        Const flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        Dim owner As Object = d.GetType.GetField("owner", flags).GetValue(d)
        Dim view As Object = GetType(FileDialog).GetField("mwfFileView", flags).GetValue(owner)
        Dim maker As Object = view.GetType.GetField("thumbCreator", flags).GetValue(view)
        Dim lock As Object = If(maker Is Nothing, New Object, maker.GetType.GetField("lockobject", flags).GetValue(maker))
        If Not Monitor.TryEnter(lock) Then Return False
        Try
            CType(GetType(FileDialog).GetField("fileNameComboBox", flags).GetValue(owner), ComboBox).Text = file
            CType(GetType(FileDialog).GetField("openSaveButton", flags).GetValue(owner), Button).PerformClick()
        Finally
            Monitor.Exit(lock)
        End Try
        Return True
    End Function

    ''' <summary>The user picks file in the next file dialog (it opens in the folder last used, which may hold images).</summary>
    Friend Sub PickFile(file As String)
        DbJobTests.AnswerNext(Function(d) d.GetType.Name = "DialogForm" AndAlso d.Visible, Sub(d) If Not OpenInFileDialog(d, file) Then PickFile(file))
    End Sub

    ''' <summary>The program's main window, shown (Form1_Load runs, the licence dialog is cancelled).</summary>
    Friend Function OpenMainWindow() As frmMain
        Dim f As New frmMain
        f.Show()
        Assert.True(WaitFor(Function() f.Visible))
        Return f
    End Function
End Module

Public Class StartupTests
    ''' <summary>
    ''' Sub main starts the main window; the licence stand-in refuses, the user cancels the licence
    ''' dialog and Form1_Load goes on to the end in restricted mode.
    ''' </summary>
    <Fact>
    Public Sub MainOpensTheMainWindowInRestrictedModeWhenTheLicenceDialogIsCancelled()
        ' main's single-instance check counts the processes of this name: another test host (the C#
        ' tests of the solution) is waited for
        Dim limit As Date = Now.AddMinutes(5)
        Do While Diagnostics.Process.GetProcessesByName(Diagnostics.Process.GetCurrentProcess.ProcessName).Length > 1 AndAlso Now < limit
            Thread.Sleep(500)
        Loop
        Dim title As String = "", user As String = "", opened, indexTab, searchTab, emailTab, privacyTab, fileTab, qcAreas, authorized, expired As Boolean
        OnSta(Sub()
                  Dim main As frmMain = MainForm
                  AddHandler main.Shown, Sub()
                                                 opened = True
                                                 authorized = IRSession.Authorized
                                                 expired = IRSession.EvaluationExpired
                                                 title = main.Text
                                                 user = main.lblDocInfoCurrentUser.Text
                                                 indexTab = main.RibbonTabIndex.Visible
                                                 searchTab = main.RibbonTabSearch.Visible
                                                 privacyTab = main.RibbonTabPrivacy.Visible
                                                 emailTab = main.TabSettingsEmail.Visible
                                                 fileTab = main.RibbonTabFileIO.Visible
                                                 qcAreas = main.RibbonControlMain.SelectedRibbonTabItem Is main.RibbonTabQuality AndAlso
                                                     main.TabControlLeft.SelectedTab Is main.TabLeftQC AndAlso main.tabMain.SelectedTab Is main.TabItemAnnotations
                                                 WaitFor(Function() Shown.Any(Function(m) m.StartsWith("This is a restricted version")))
                                                 main.BeginInvoke(New Action(AddressOf main.Close))
                                             End Sub
                  ModuleStartUp.main(New String() {})
              End Sub)
        Assert.True(opened)
        Assert.Contains(Shown, Function(m) m.StartsWith("This is a restricted version"))
        Assert.DoesNotContain(Shown, Function(m) m.StartsWith("Exception warning") OrElse m.StartsWith("message box"))
        Assert.False(authorized)
        Assert.True(expired)
        Assert.Equal("EldaDor Composer - Expired License", title)
        Assert.StartsWith("Current User:", user) ' InfoClick, at the end of Form1_Load
        ' the cancel branch turns on privacy, DB search and DB indexing: their areas show, e-mail and
        ' File do not, and the privacy edition opens on the QC areas
        Assert.True(indexTab And searchTab And privacyTab)
        Assert.False(emailTab Or fileTab)
        Assert.True(qcAreas)
    End Sub
End Class
