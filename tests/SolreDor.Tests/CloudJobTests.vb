' Checks an Amazon S3 destination end to end against moto_server on a loopback port. The
' connection dialog authenticates and lists the buckets, two watch-folder profiles release a
' scanned TIFF to that connection, and the objects are read back with the nsoftware S3 client. The
' program reaches moto through the CloudStorageS3URL environment variable, set before the UI runs
' and cleared in Finally. The UI work runs inside BatchJobTests.Isolated under the two profile
' names, and bucket names are collected there and asserted only after it returns.
Imports System.Drawing
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Windows.Forms

' The cloud job: an Amazon S3 connection saved in frmCloudStorage, its buckets listed by Authenticate,
' and the worker releasing a processed file to "CloudService:<name>", against moto_server on 127.0.0.1.
Public Class CloudJobTests
    <Fact>
    Public Sub S3ConnectionListsBucketsAndTakesTheReleasedFile()
        ' Port 0 yields an unused port that is released at once for moto_server to bind; splitting
        ' the URL on ':' gives the port at index 2.
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim url As String = "http://127.0.0.1:" & CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Dim moto = Process.Start(New ProcessStartInfo("moto_server", "-H 127.0.0.1 -p " & url.Split(":"c)(2)) With {.UseShellExecute = False})
        Try
            Dim web As New WebClient
            ' Waits up to about 20 seconds for moto to answer; the last failure propagates and
            ' fails the test.
            For i As Integer = 1 To 100
                Try
                    web.DownloadString(url & "/")
                    Exit For
                Catch ex As WebException When i < 100
                    Thread.Sleep(200)
                End Try
            Next
            ' Two buckets exist, so the listing shows that Authenticate returns all of them and
            ' not just the one typed in.
            web.UploadString(url & "/release", "PUT", "")
            web.UploadString(url & "/archive", "PUT", "")
            Environment.SetEnvironmentVariable("CloudStorageS3URL", url)
            Dim cloudName As String = "S3-" & Guid.NewGuid.ToString("N").Substring(0, 8)

            Dim buckets As New List(Of String)
            Dim src As String = Path.Combine(Path.GetTempPath(), cloudName)
            ' two profiles whose destination is the saved connection, one with a folder string and one without, watched from the main window
            BatchJobTests.Isolated({cloudName, cloudName & "T"},
                                   Sub()
                                       ' Authenticate fills cmbAWSBuckets, which is read while the
                                       ' dialog is still open; Save must then close it with
                                       ' DialogResult.OK.
                                       Using f As New frmCloudStorage("Add", "", "", "", "", "", "", "")
                                           f.Show()
                                           f.cmbCloudType.SelectedItem = f.ComboItemAmazon
                                           f.cmbCloudIOType.SelectedItem = f.ComboItemDest
                                           f.txtCloudStorageName.Text = cloudName
                                           f.txtCloud1.Text = "AKIDEXAMPLE"
                                           f.txtCloud2.Text = "secret"
                                           f.txtCloud3.Text = "release"
                                           f.btnAuthenticateCloud.PerformClick()
                                           For Each b In f.cmbAWSBuckets.Items
                                               buckets.Add(b.ToString)
                                           Next
                                           Assert.Equal("Amazon S3 Authenticated", f.lblAuthResponse.Text)
                                           f.btnSave.PerformClick()
                                           Assert.Equal(DialogResult.OK, f.DialogResult)
                                       End Using
                                       ' src & folder makes sibling folders, such as
                                       ' /tmp/S3-ab12cd34Batch7 for profile cloudName with
                                       ' FolderString Batch7, and /tmp/S3-ab12cd34 for profile
                                       ' cloudName & "T" with no folder string.
                                       For Each folder As String In {"Batch7", ""}
                                           Directory.CreateDirectory(src & folder)
                                           Using bmp As New Bitmap(200, 100)
                                               bmp.Save(Path.Combine(src & folder, "scan.tif"), Imaging.ImageFormat.Tiff)
                                           End Using
                                           BatchJobTests.MakeProfile(cloudName & If(folder = "", "T", ""), New MiningDef With {.SourceFolder = src & folder, .DestinationFolder = "CloudService:" & cloudName, .FolderString = folder, .FileRenameString = "%filename", .WorkflowName = ""})
                                       Next
                                       Using f As frmMain = OpenMainWindow()
                                           Dim watch As frmWatchFolder = BatchJobTests.WatchScreen(f)
                                           watch.btnStart.PerformClick()
                                           ' Both statuses are concatenated so one wait covers the
                                           ' two profiles; on timeout the message shows the second
                                           ' profile's status.
                                           Assert.True(WaitFor(Function() BatchJobTests.Statuses(cloudName) & BatchJobTests.Statuses(cloudName & "T") = "CompletedCompleted"), BatchJobTests.Statuses(cloudName & "T"))
                                           Assert.True(WaitFor(Function() watch.lblStartTitle.Text = "Waiting"))
                                           ' The second click stops the watch once both jobs are
                                           ' done and the screen is back to Waiting.
                                           watch.btnStart.PerformClick()
                                       End Using
                                   End Sub)
            ' Sorted because the order in which the combo lists buckets is not part of what is
            ' checked.
            buckets.Sort()
            Assert.Equal(New String() {"archive", "release"}, buckets.ToArray)

            ' A ListObjectsV2 request on the release bucket must show the Batch7/ folder key that
            ' the folder string produced.
            Assert.Contains("<Key>Batch7/</Key>", web.DownloadString(url & "/release?list-type=2"))
            ' the released documents lie under the folder and, without one, at the bucket's top: read back through the library, they are PDFs
            Dim back As New nsoftware.CloudStorage.Amazons3 With {.AccessKey = "AKIDEXAMPLE", .SecretKey = "secret", .Bucket = "release", .LocalFile = Path.Combine(src, "back.pdf")}
            ' Each GetObject overwrites back.pdf; a %PDF header shows that the TIFF was released
            ' as a PDF, under the folder and at the bucket top.
            back.GetObject("Batch7/scan.pdf")
            Assert.StartsWith("%PDF", File.ReadAllText(back.LocalFile))
            back.GetObject("scan.pdf")
            Assert.StartsWith("%PDF", File.ReadAllText(back.LocalFile))
        Finally
            ' Cleared before moto is stopped so later tests do not reach a dead endpoint.
            Environment.SetEnvironmentVariable("CloudStorageS3URL", Nothing)
            moto.Kill()
            moto.WaitForExit()
        End Try
    End Sub
End Class
