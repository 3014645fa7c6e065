' Runs the program's cloud import, save-to-cloud and AI cloud tab through its own windows, against
' moto_server and a Python server, each on a loopback port. Each test starts its server and seeds
' it: a bucket with two PDFs, or a workflow file and an indexing folder. It then points the
' program at that server through the CloudStorageS3URL environment variable or rewritten
' appSettings. The UI runs inside OnSta and only fills local lists there, which are asserted after
' OnSta returns. Modal dialogs are driven by WhenShown, which hands any exception out to be
' rethrown, and each Finally block undoes the redirection and stops the server.
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports SolreDor
Imports SolreDor.ModCCP

''' <summary>
''' Cloud import/save through frmLoadCloudFiles with an S3 connection (moto_server on 127.0.0.1), and
''' the AI cloud tab against the AI cloud stand-in (stubs/AICloud), each on a free loopback port.
''' </summary>
Public Class CloudImportTests
    ''' <summary>
    ''' Port 0 makes the system pick an unused loopback port, which is read back and released so the
    ''' server started next can bind it; the result has no trailing slash, so callers append paths
    ''' directly and take the port as the third part of a split on ':'.
    ''' </summary>
    Private Shared Function FreeUrl() As String
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim url As String = "http://127.0.0.1:" & CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return url
    End Function

    ''' <summary>
    ''' GdPicture saves to a file, so the PDF goes through a temporary file that is deleted once its
    ''' bytes are read; each page is 600 by 800.
    ''' </summary>
    Private Shared Function Pdf(pages As Integer) As Byte()
        Dim file As String = Path.GetTempFileName
        Dim doc As New GdPicture14.GdPicturePDF
        doc.NewPDF()
        For i As Integer = 1 To pages
            doc.NewPage(600, 800)
        Next
        doc.SaveToFile(file)
        doc.Dispose()
        Dim bytes As Byte() = IO.File.ReadAllBytes(file)
        IO.File.Delete(file)
        Return bytes
    End Function

    ''' <summary>Acts on the dialog T once the program shows it (its modal loop runs this timer), as a user would.</summary>
    Private Shared Sub WhenShown(Of T As Form)(act As Action(Of T), failed As Action(Of Exception))
        ' The timer must exist before the program opens its dialog; a WinForms timer ticks on the
        ' message loop, so it keeps firing inside the dialog's modal loop, polling every 100 ms
        ' for a visible form of type T.
        Dim timer As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   Dim f As T = Application.OpenForms.OfType(Of T).FirstOrDefault(Function(x) x.Visible)
                                   If f Is Nothing Then Exit Sub
                                   ' Disposing before acting makes the action run once, even
                                   ' though actions call DoEvents and would otherwise let a
                                   ' further tick re-enter.
                                   timer.Dispose()
                                   Try
                                       act(f)
                                   Catch ex As Exception
                                       ' The exception is handed to the caller to rethrow after
                                       ' OnSta, and closing the form ends the modal loop so the
                                       ' clicked button's handler can return.
                                       failed(ex)
                                       f.Close()
                                   End Try
                               End Sub
        timer.Start()
    End Sub

    ''' <summary>Picks the named connection in the dialog, as a user does.</summary>
    Private Shared Sub PickConnection(f As frmLoadCloudFiles, name As String)
        ' The connection name is in the second column; Single throws if it is missing or listed
        ' twice. DoEvents lets the handlers reacting to the selection run before the caller reads
        ' the file list.
        f.lvCloudConnections.Items.Cast(Of ListViewItem).Single(Function(i) i.SubItems(1).Text = name).Selected = True
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub ImportListsTheBucketLoadsAFileAndSaveToCloudPutsTheDocument()
        Dim url As String = FreeUrl()
        Dim moto = Process.Start(New ProcessStartInfo("moto_server", "-H 127.0.0.1 -p " & url.Split(":"c)(2)) With {.UseShellExecute = False})
        Dim saved As String = Path.Combine(Path.GetTempPath(), "saved-" & Guid.NewGuid.ToString("N").Substring(0, 8) & ".pdf")
        Try
            Dim web As New WebClient
            ' Polls the server root up to 100 times, 200 ms apart (about 20 seconds); the filter
            ' lets the hundredth failure propagate, so a server that never answers fails the test.
            For i As Integer = 1 To 100
                Try
                    web.DownloadString(url & "/")
                    Exit For
                Catch ex As WebException When i < 100
                    Thread.Sleep(200)
                End Try
            Next
            ' A PUT with an empty body on /inbox creates the bucket; one.pdf is kept in a local to
            ' compare with the bytes the program downloads.
            web.UploadString(url & "/inbox", "PUT", "")
            Dim one As Byte() = Pdf(2)
            web.UploadData(url & "/inbox/one.pdf", "PUT", one)
            web.UploadData(url & "/inbox/two.pdf", "PUT", Pdf(1))
            IO.File.WriteAllBytes(saved, Pdf(3))
            Environment.SetEnvironmentVariable("CloudStorageS3URL", url)
            ' A random suffix gives each run a connection name not saved before, so PickConnection
            ' finds exactly one entry.
            Dim cloudName As String = "Inbox-" & Guid.NewGuid.ToString("N").Substring(0, 8)

            Dim listed As New List(Of String)
            Dim loaded As Byte() = Nothing, nodes As New List(Of String)
            Dim err As Exception = Nothing
            ' Everything the UI yields goes into these locals; an exception inside a dialog action
            ' lands in err instead of breaking the program's modal loop.
            OnSta(Sub()
                      Using f As frmMain = OpenMainWindow()
                          ' the main window's load picks the settings file that the connection is saved in, as when a user opens frmCloudStorage from it
                          Using c As New frmCloudStorage("Add", "", "", "", "", "", "", "")
                              c.Show()
                              c.cmbCloudType.SelectedItem = c.ComboItemAmazon
                              c.cmbCloudIOType.SelectedItem = c.ComboItemSource
                              c.txtCloudStorageName.Text = cloudName
                              c.txtCloud1.Text = "AKIDEXAMPLE"
                              c.txtCloud2.Text = "secret"
                              c.txtCloud3.Text = "inbox"
                              c.btnSave.PerformClick()
                          End Using
                          ' Registered before btnImportCloud is clicked, because that click shows
                          ' frmLoadCloudFiles modally and only returns after the action presses
                          ' OK.
                          WhenShown(Of frmLoadCloudFiles)(Sub(d)
                                                              PickConnection(d, cloudName)
                                                              listed.AddRange(d.lvCloudFiles.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
                                                              d.lvCloudFiles.Items.Cast(Of ListViewItem).Single(Function(i) i.Text = "one.pdf").Selected = True
                                                              d.btnOK.PerformClick()
                                                              ' the folder that btnImportCloud loads into the composer
                                                              loaded = IO.File.ReadAllBytes(Path.Combine(Path.GetTempPath(), "ComposerDownloads", "one.pdf"))
                                                          End Sub, Sub(ex) err = ex)
                          f.btnImportCloud.PerformClick()
                          ' the loaded file is a document of the composer's tree
                          nodes.AddRange(CType(GetType(frmMain).GetProperty("TreeGXDocs", BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(f), DevComponents.Tree.TreeGX).Nodes(0).Nodes.Cast(Of DevComponents.Tree.Node).Select(Function(n) n.Text))

                          ' The save sends the current document's file, so the prepared three-page
                          ' PDF is named there and the name is cleared right after.
                          CurrentDoc.FileName = saved
                          WhenShown(Of frmLoadCloudFiles)(Sub(d)
                                                              PickConnection(d, cloudName)
                                                              d.btnOK.PerformClick()
                                                          End Sub, Sub(ex) err = ex)
                          f.btnSaveToCloud.PerformClick()
                          CurrentDoc.FileName = ""
                      End Using
                  End Sub)
            ' Rethrown before the asserts, so a failed dialog action reports its own error rather
            ' than a later empty list.
            If err IsNot Nothing Then Throw err
            ' The bucket listing is compared in key order, so exactly the two seeded objects are
            ' expected.
            Assert.Equal(New String() {"one.pdf", "two.pdf"}, listed.ToArray)
            Assert.Equal(one, loaded)
            Assert.Contains("one", nodes)
            ' the document is in the bucket, whole
            Assert.Matches("<Key>" & Path.GetFileName(saved) & "</Key>((?!</Contents>).)*<Size>" & New FileInfo(saved).Length & "</Size>", web.DownloadString(url & "/inbox"))
        Finally
            ' Cleared so later tests in the same process do not reach a server that is about to be
            ' stopped.
            Environment.SetEnvironmentVariable("CloudStorageS3URL", Nothing)
            IO.File.Delete(saved)
            moto.Kill()
            moto.WaitForExit()
        End Try
    End Sub

    ''' <summary>Points an appSetting of the running program at another value (Mono rebuilds AppSettings from its loaded configuration).</summary>
    Private Shared Sub SetAppSetting(key As String, value As String)
        ' Reaches ConfigurationManager's private configSystem and its private Configuration
        ' property, then edits the setting in that loaded configuration so later AppSettings reads
        ' return the new value; the key must already exist, or the indexer yields Nothing and the
        ' assignment throws.
        Dim system = GetType(System.Configuration.ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Dim config As System.Configuration.Configuration = system.GetType.GetProperty("Configuration", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(system)
        config.AppSettings.Settings(key).Value = value
    End Sub

    <Fact>
    Public Sub AICloudTabListsTheWorkflowsAndTheDocumentsWithAnUpload()
        Dim root As String = AppContext.BaseDirectory
        ' Walks up from the test binaries' folder until one holding stubs/AICloud appears; past
        ' the filesystem root, GetDirectoryName returns Nothing and the next Path.Combine throws.
        Do Until Directory.Exists(Path.Combine(root, "stubs", "AICloud"))
            root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Dim data As String = Path.Combine(Path.GetTempPath(), "aicloud-" & Guid.NewGuid.ToString("N").Substring(0, 8))
        Directory.CreateDirectory(Path.Combine(data, "961393", "indexing"))
        ' The data folder holds workflows.json, which maps 124563 to workflows 961393 and 961394,
        ' and one document, id 1, waiting in 961393's indexing folder.
        IO.File.WriteAllText(Path.Combine(data, "workflows.json"), "{""124563"": {""961393"": ""Invoices"", ""961394"": ""Claims""}}")
        IO.File.WriteAllBytes(Path.Combine(data, "961393", "indexing", "1_first.pdf"), Pdf(1))
        ' the file that btnAICloudUpload names (with MONO_IOMAP, a path below the working folder)
        Dim upload As String = "c:\accounts\redact.pdf"
        Directory.CreateDirectory(Path.GetDirectoryName(upload))
        IO.File.WriteAllBytes(upload, Pdf(3))
        ' With --port 0 the script picks its own port, which is read from the first line it writes
        ' to standard output.
        Dim server = Process.Start(New ProcessStartInfo("python3", """" & Path.Combine(root, "stubs", "AICloud", "aicloud_server.py") & """ --port 0 --data """ & data & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' The current values are kept so Finally can restore them for the other tests sharing this
        ' process.
        Dim apiUrl As String = System.Configuration.ConfigurationSettings.AppSettings("IRampAIAPIUrl")
        Dim saveUrl As String = System.Configuration.ConfigurationSettings.AppSettings("AICloudSaveFileUrl")
        Try
            ' The last space-separated word of the server's first output line is taken as its base
            ' URL.
            Dim url As String = server.StandardOutput.ReadLine.Split(" "c).Last
            SetAppSetting("IRampAIAPIUrl", url & "irampai/")
            ' The save URL names workflow 961393, the folder where the upload is later expected as
            ' 2_redact.pdf.
            SetAppSetting("AICloudSaveFileUrl", url & "irampai/Savefile?workflow_id=961393")
            Dim workflows As New List(Of String)
            Dim docs As New List(Of String)
            Dim indexingTile As String = ""
            OnSta(Sub()
                      Using f As frmMain = OpenMainWindow()
                          f.RibbonTabAICloud.PerformClick()
                          ' The upload comes before the workflow button, so the document list read
                          ' below already holds the uploaded file.
                          f.btnAICloudUpload.PerformClick()
                          f.btnAIWorkflows2.PerformClick()
                          For Each n As DevComponents.Tree.Node In f.treeGXWorkflows.Nodes(0).Nodes
                              ' Nodes with an empty Tag are skipped; the rest are recorded as
                              ' "<tag> <text>", such as "961393 Invoices".
                              If n.Tag <> "" Then workflows.Add(n.Tag & " " & n.Text)
                          Next
                          For Each i As ListViewItem In f.lvCloudDocuments.Items
                              ' All subitems of a row are joined with single spaces, so an empty
                              ' column shows as a double space in the expected rows.
                              docs.Add(String.Join(" ", i.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text)))
                          Next
                          indexingTile = f.mtitemCloudIndexing.Text
                      End Using
                  End Sub)
            Assert.Equal(New String() {"961393 Invoices", "961394 Claims"}, workflows.ToArray)
            ' the given document and the upload (id 2, its three pages), both waiting for indexing
            Assert.Equal(New String() {"1 1  indexing", "2 3  indexing"}, docs.ToArray)
            Assert.Contains(">2<", indexingTile)
            ' The server stores the upload under the next id, 2, prefixed to its file name, and
            ' the stored bytes must equal the uploaded file.
            Assert.Equal(IO.File.ReadAllBytes(upload), IO.File.ReadAllBytes(Path.Combine(data, "961393", "indexing", "2_redact.pdf")))
        Finally
            SetAppSetting("IRampAIAPIUrl", apiUrl)
            SetAppSetting("AICloudSaveFileUrl", saveUrl)
            ' Kill is followed by WaitForExit so the port and the data folder are released before
            ' the folders are deleted.
            server.Kill()
            server.WaitForExit()
            Directory.Delete(Path.GetDirectoryName(upload), True)
            Directory.Delete(data, True)
        End Try
    End Sub
End Class
