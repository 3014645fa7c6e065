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
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim url As String = "http://127.0.0.1:" & CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Dim moto = Process.Start(New ProcessStartInfo("moto_server", "-H 127.0.0.1 -p " & url.Split(":"c)(2)) With {.UseShellExecute = False})
        Try
            Dim web As New WebClient
            For i As Integer = 1 To 100
                Try
                    web.DownloadString(url & "/")
                    Exit For
                Catch ex As WebException When i < 100
                    Thread.Sleep(200)
                End Try
            Next
            web.UploadString(url & "/release", "PUT", "")
            web.UploadString(url & "/archive", "PUT", "")
            Environment.SetEnvironmentVariable("CloudStorageS3URL", url)
            Dim cloudName As String = "S3-" & Guid.NewGuid.ToString("N").Substring(0, 8)

            Dim buckets As New List(Of String)
            Dim authText As String = ""
            Dim saved As DialogResult
            Dim err As Exception = Nothing
            Dim sta As New Thread(Sub()
                                      Try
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
                                              authText = f.lblAuthResponse.Text
                                              f.btnSave.PerformClick()
                                              saved = f.DialogResult
                                          End Using
                                      Catch ex As Exception
                                          err = ex
                                      End Try
                                  End Sub)
            sta.SetApartmentState(ApartmentState.STA)
            sta.Start()
            sta.Join()
            If err IsNot Nothing Then Throw err
            buckets.Sort()
            Assert.Equal(New String() {"archive", "release"}, buckets.ToArray)
            Assert.Equal("Amazon S3 Authenticated", authText)
            Assert.Equal(DialogResult.OK, saved)

            ' A profile whose destination is the saved connection, as frmWatchFolder loads and collects it.
            Dim src As String = Path.Combine(Path.GetTempPath(), cloudName)
            Directory.CreateDirectory(src)
            Using bmp As New Bitmap(200, 100)
                bmp.Save(Path.Combine(src, "scan.tif"), Imaging.ImageFormat.Tiff)
            End Using
            Dim props As New MiningDef With {.SourceFolder = src, .DestinationFolder = "CloudService:" & cloudName, .FolderString = "Batch7", .FileRenameString = "%filename"}
            Assert.True(DBCreateProfileSettings(cloudName, "", props))
            ReDim MiningPropsArray(1).Fields(10)
            Assert.True(LoadProfileDBSettings(cloudName, MiningPropsArray(1)))
            ProcessPropsArray(1) = LoadProcessingSettings(cloudName)
            clsWorkerThread.CollectFiles(src, props.DestinationFolder, cloudName, 1)
#Disable Warning BC40008
            Call New clsWorkerThread(1).ProcessBatch()
#Enable Warning BC40008

            Assert.Contains("<Key>Batch7/</Key>", web.DownloadString(url & "/release?list-type=2"))
            ' the released document itself lies under the folder: read back through the library, it is a PDF
            Dim back As New nsoftware.CloudStorage.Amazons3 With {.AccessKey = "AKIDEXAMPLE", .SecretKey = "secret", .Bucket = "release", .LocalFile = Path.Combine(src, "back.pdf")}
            back.GetObject("Batch7/scan.pdf")
            Assert.StartsWith("%PDF", File.ReadAllText(back.LocalFile))
        Finally
            Environment.SetEnvironmentVariable("CloudStorageS3URL", Nothing)
            moto.Kill()
            moto.WaitForExit()
        End Try
    End Sub
End Class
