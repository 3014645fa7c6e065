Imports SolreDor
Imports SolreDor.ModCCP
Imports SolreDor.ModDB
Imports SolreDor.ModuleStartUp
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Reflection

' The program keeps its settings, profiles and licence state in module globals: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The batch jobs through the program's own code: INI settings (ModuleStartUp), the worker's
''' conversion, barcode, OCR and audit steps (clsWorkerThread, ModDB on MariaDB) and the licence check.
''' </summary>
Public Class WorkerJobTests
    Friend Shared Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "solredor-tests", Guid.NewGuid.ToString("N"))).FullName
    End Function

    ''' <summary>A white 200 dpi page with a Code 128 barcode, or a line of printed text.</summary>
    Friend Shared Sub MakePage(file As String, barcode As String, text As String)
        Using page As New Bitmap(1700, 1100, PixelFormat.Format24bppRgb), g As Graphics = Graphics.FromImage(page)
            page.SetResolution(200, 200)
            g.Clear(Color.White)
            If barcode <> "" Then
                Dim writer As New ZXing.BarcodeWriter With {.Format = ZXing.BarcodeFormat.CODE_128,
                    .Options = New ZXing.Common.EncodingOptions With {.Width = 700, .Height = 160, .Margin = 20}}
                g.DrawImage(writer.Write(barcode), 100, 100)
            End If
            If text <> "" Then g.DrawString(text, New Font(FontFamily.GenericSansSerif, 40), Brushes.Black, 100, 400)
            page.Save(file, ImageFormat.Png)
        End Using
    End Sub

    ''' <summary>Audits to MariaDB: the "mySQL" choice in the program's default.ini, read by LoadProcessingSettings.</summary>
    Friend Shared Sub UseMariaDBAudit()
        DefaultiniFile = Path.Combine(NewFolder(), "default.ini")
        SaveINISetting(DefaultiniFile, "Audits", "DBType", "mySQL")
        strPrivacyAuditConn = strAuditConn ' as at start-up, before an "access" choice replaced it
    End Sub

    ''' <summary>Runs one profile (slot 0) over the folder's files on worker thread 1, as a watch cycle does.</summary>
    Private Shared Sub RunBatch(inFolder As String, mining As MiningDef, barcodes As structBarcode)
        If mining.Fields Is Nothing Then ReDim mining.Fields(10)
        MiningPropsArray(0) = mining
        ProcessPropsArray(0) = barcodes
        clsWorkerThread.files.Clear()
        clsWorkerThread.CollectFiles(inFolder, mining.DestinationFolder, mining.DocumentType, 0)
        Dim worker As New clsWorkerThread(1)
        worker.ProcessBatch()
    End Sub

    <Fact>
    Public Sub ProfileSettingsAreSavedToItsIniAndReadBack()
        Directory.CreateDirectory(App_Path() & "settings")
        Dim profile As String = "Ini" & Guid.NewGuid.ToString("N")
        DocTypeProps = LoadProcessingSettings(profile)
        ' no file for the profile (nor the shared 1dbarcodes.ini): every missing key keeps its default
        Assert.Equal(4, DocTypeProps.Confidencethreshold)
        Assert.Equal(5, DocTypeProps.StampYpos)
        DocTypeProps.Confidencethreshold = 3
        DocTypeProps.StampYpos = 33
        DocTypeProps.BarDelimiter = "-"
        DocTypeProps.RejectOnNoFirstPageBardcode = True
        Assert.True(SaveBarcodeSettings(profile))
        Dim loaded As structBarcode = LoadProcessingSettings(profile)
        Assert.Equal(3, loaded.Confidencethreshold)
        Assert.Equal("-", loaded.BarDelimiter)
        Assert.True(loaded.RejectOnNoFirstPageBardcode)
        ' saved as StampYpos, read as Stampypos: INI names match without regard to case
        Assert.Equal(33, loaded.StampYpos)
    End Sub

    <Fact>
    Public Sub ProfileExpectingTwoPagesIsReadBackWithIt()
        Directory.CreateDirectory(App_Path() & "settings")
        Dim profile As String = "Ini" & Guid.NewGuid.ToString("N")
        SaveINISetting(App_Path() & "settings\" & profile & ".ini", "Barcodes", "Expect2Pages", "True")
        Assert.True(LoadProcessingSettings(profile).TwoPagesExpected)
    End Sub

    <Fact>
    Public Sub WorkerNamesAPageWithTwelveBarcodesAfterItsFirstBarcode()
        Dim worker As New clsWorkerThread(1)
        Assert.Equal("B01", worker.GetThreadOutputString("%bar1", "B01|B02|B03|B04|B05|B06|B07|B08|B09|B10|B11|B12", "", "|"))
        Assert.Equal("12", worker.GetThreadOutputString("%NumBarcodes", "B01|B02|B03|B04|B05|B06|B07|B08|B09|B10|B11|B12", "", "|"))
    End Sub

    <Fact>
    Public Sub GenderPatternFindsWholeWordsOnly()
        Dim pdf As New GdPicture14.GdPicturePDF
        pdf.LoadFromFile(ComposerJobTests.MakePdf(Path.Combine(NewFolder(), "record.pdf"), "Gender: male, spouse female"))
        Dim hits As New System.Windows.Forms.ListView
        Assert.Equal(1, New clsWorkerThread(1).PDFImageGetRegexHitCount(pdf, "gender", "male", 1, hits, True, False))
        Assert.Equal("male", hits.Items(0).Text)
        pdf.CloseDocument()
    End Sub

    <Fact>
    Public Sub WorkerReleasesABarcodedPageUnderItsBarcodeAndCountsItCompleted()
        Dim root As String = NewFolder()
        Dim inFolder As String = Directory.CreateDirectory(Path.Combine(root, "in")).FullName
        MakePage(Path.Combine(inFolder, "scan.png"), "INV20417", "")
        UseMariaDBAudit()
        Dim bars As structBarcode = LoadProcessingSettings("none")
        bars.Type = 4 ' Code 128
        bars.MaxLength = 40
        Dim before As Integer = dbGetDocStatusCount("Completed")
        RunBatch(inFolder, New MiningDef With {.DocumentType = "Invoices", .SourceFolder = inFolder, .DestinationFolder = Path.Combine(root, "out"),
                 .BackupFolder = Path.Combine(root, "backup"), .FileRenameString = "%bar1", .FolderString = "", .WorkflowName = "", .BarcodeMining = True}, bars)
        Assert.True(File.Exists(Path.Combine(root, "out", "INV20417.pdf")))
        Assert.Equal(before + 1, dbGetDocStatusCount("Completed"))
    End Sub

    <Fact>
    Public Sub ProfileWithoutAMaxLengthKeepsItsBarcodesAndNamesTheFileAfterThem()
        Dim root As String = NewFolder()
        Dim inFolder As String = Directory.CreateDirectory(Path.Combine(root, "in")).FullName
        MakePage(Path.Combine(inFolder, "scan.png"), "NOMAX0042", "")
        UseMariaDBAudit()
        Dim bars As structBarcode = LoadProcessingSettings("none")
        bars.Type = 4 ' Code 128
        bars.MaxLength = 0 ' no MaxLength key in the profile's INI: no upper limit
        RunBatch(inFolder, New MiningDef With {.DocumentType = "Invoices", .SourceFolder = inFolder, .DestinationFolder = Path.Combine(root, "out"),
                 .BackupFolder = Path.Combine(root, "backup"), .FileRenameString = "%bar1", .FolderString = "", .WorkflowName = "", .BarcodeMining = True}, bars)
        Assert.True(File.Exists(Path.Combine(root, "out", "NOMAX0042.pdf")))
    End Sub

    <Fact>
    Public Sub DailyIndexFilesHoldOneHeaderAndAnEntryForEveryReleasedFile()
        Dim root As String = NewFolder()
        Dim inFolder As String = Directory.CreateDirectory(Path.Combine(root, "in")).FullName
        MakePage(Path.Combine(inFolder, "one.png"), "DAY0001", "")
        MakePage(Path.Combine(inFolder, "two.png"), "DAY0002", "")
        UseMariaDBAudit()
        Dim bars As structBarcode = LoadProcessingSettings("none")
        bars.Type = 4 ' Code 128
        bars.MaxLength = 40
        bars.SaveCSVFrequency = 2 ' one CSV and one XML a day
        Dim outFolder As String = Path.Combine(root, "out")
        RunBatch(inFolder, New MiningDef With {.DocumentType = "Invoices", .SourceFolder = inFolder, .DestinationFolder = outFolder,
                 .BackupFolder = Path.Combine(root, "backup"), .FileRenameString = "%bar1", .FolderString = "", .WorkflowName = "", .BarcodeMining = True,
                 .SaveCSV = True, .SaveXML = True}, bars)
        Assert.Equal(2, Directory.GetFiles(outFolder, "*.pdf").Length)
        Dim csv As String() = File.ReadAllLines(Directory.GetFiles(outFolder, "*.csv").Single)
        Assert.Equal(1, csv.Count(Function(l) l.StartsWith("FilePath|")))
        Assert.Equal(3, csv.Length)
        Dim xml = System.Xml.Linq.XDocument.Load(Directory.GetFiles(outFolder, "*.xml").Single)
        Assert.Equal(2, xml.Root.Elements("index1").Count)
    End Sub

    ''' <summary>A privacy-workflow document whose output cannot be saved is recorded as an exception, not left as checked.</summary>
    <Fact>
    Public Sub PrivacyWorkflowRecordsAnOutputItCouldNotSave()
        Dim root As String = NewFolder()
        Dim inFolder As String = Directory.CreateDirectory(Path.Combine(root, "in")).FullName
        MakePage(Path.Combine(inFolder, "scan.png"), "", "Nothing private here")
        UseMariaDBAudit()
        ' the destination folder is never made, so the redacted copy has nowhere to go
        RunBatch(inFolder, New MiningDef With {.DocumentType = "Invoices", .SourceFolder = inFolder, .DestinationFolder = Path.Combine(root, "out"),
                 .BackupFolder = "", .FileRenameString = "%filename", .FolderString = "", .WorkflowName = "Default"}, LoadProcessingSettings("none"))
        Dim row As DataRow = getDataSet("SELECT FileName, Status, Description FROM DocsProcessed", strPrivacyAuditConn, "mySQL").Tables(0).Rows.Cast(Of DataRow).Single(Function(r) r("FileName").ToString.StartsWith(root))
        Assert.Equal("Exception", row("Status").ToString)
        Assert.Equal("ProcessWorkflow: GenericError", row("Description").ToString)
    End Sub

    <Fact>
    Public Sub WorkerConvertsAnImageToPdfAndThePdfToTif()
        Dim root As String = NewFolder()
        Dim png As String = Path.Combine(root, "page.png"), pdf As String = Path.Combine(root, "page.pdf")
        MakePage(png, "", "Page one")
        IRSession.RenderDPI = 200 ' as LoadAppSettings sets it
        Dim worker As New clsWorkerThread(1)
        Dim pages As Integer
        Assert.True(worker.ConvertImage2PDF(png, pdf, pages))
        Assert.Equal(1, pages)
        Dim item As New clsWorkerThread.BatchItems With {.sourcefile = pdf, .ImageFile = Path.Combine(root, "page.tif")}
        Dim docType As String = "", err As String = ""
        Assert.Equal(1, worker.ConvertPDF2TIF(New GdPicture14.GdPicturePDF, item, False, Nothing, Nothing, docType, err))
        Using tif As Image = Image.FromFile(item.ImageFile)
            Assert.Equal(1, tif.GetFrameCount(FrameDimension.Page))
        End Using
        ' what cannot be read is not converted
        item.sourcefile = Path.Combine(root, "missing.pdf")
        Assert.Equal(0, worker.ConvertPDF2TIF(New GdPicture14.GdPicturePDF, item, False, Nothing, Nothing, docType, err))
        Assert.False(worker.ConvertImage2PDF(Path.Combine(root, "missing.png"), Path.Combine(root, "none.pdf"), pages))
    End Sub

    <Fact>
    Public Sub WorkerReportsAnImageItCouldNotWriteAsPdf()
        Dim root As String = NewFolder()
        Dim png As String = Path.Combine(root, "page.png")
        MakePage(png, "", "Page one")
        Dim worker As New clsWorkerThread(1)
        Dim pages As Integer
        ' the image reads, but its PDF cannot be written where there is no folder
        Assert.False(worker.ConvertImage2PDF(png, Path.Combine(root, "no such folder", "page.pdf"), pages))
    End Sub

    <Fact>
    Public Sub WorkerReportsAPdfItCouldNotWriteAsTif()
        Dim root As String = NewFolder()
        Dim png As String = Path.Combine(root, "page.png"), pdf As String = Path.Combine(root, "page.pdf")
        MakePage(png, "", "Page one")
        IRSession.RenderDPI = 200
        Dim worker As New clsWorkerThread(1)
        Dim pages As Integer
        Assert.True(worker.ConvertImage2PDF(png, pdf, pages))
        ' the PDF reads, but its TIFF cannot be written where there is no folder
        Dim item As New clsWorkerThread.BatchItems With {.sourcefile = pdf, .ImageFile = Path.Combine(root, "no such folder", "page.tif")}
        Dim docType As String = "", err As String = ""
        Assert.Equal(0, worker.ConvertPDF2TIF(New GdPicture14.GdPicturePDF, item, False, Nothing, Nothing, docType, err))
        Assert.NotEqual("", err)
    End Sub

    <Fact>
    Public Sub WorkerReadsTheTextOfAZoneAndNamesTheReleasedFileAfterIt()
        Dim root As String = NewFolder()
        Dim inFolder As String = Directory.CreateDirectory(Path.Combine(root, "in")).FullName
        MakePage(Path.Combine(inFolder, "letter.png"), "", "ZEBRA")
        OCRSettings.OCRMode = "tesseract"
        UseMariaDBAudit()
        Dim mining As New MiningDef With {.DocumentType = "Letters", .SourceFolder = inFolder, .DestinationFolder = Path.Combine(root, "out"),
            .BackupFolder = Path.Combine(root, "backup"), .FileRenameString = "%field1", .FolderString = "", .WorkflowName = "", .TextMining = True}
        ReDim mining.Fields(10)
        mining.Fields(1).Name = "Word"
        mining.Fields(1).zoneLocation = "OCR:80:395:230:80"
        RunBatch(inFolder, mining, LoadProcessingSettings("none"))
        Assert.Equal({"ZEBRA.pdf"}, Directory.GetFiles(mining.DestinationFolder).Select(Function(f) Path.GetFileName(f)).ToArray)
        ' nine zones on the page with zone thickening: the page is thickened once, so the last zone reads what the first one reads
        MakePage(Path.Combine(inFolder, "letter.png"), "", "ZEBRA")
        mining.DestinationFolder = Path.Combine(root, "out9")
        mining.FileRenameString = "%field1-%field9"
        For z As Integer = 1 To 9
            mining.Fields(z).Name = "Word" & z
            mining.Fields(z).zoneLocation = "OCR:80:395:230:80"
        Next
        Dim bars As structBarcode = LoadProcessingSettings("none")
        bars.enhanceProps.ZoneThickenCharacters = True
        bars.MandatoryZones = "1|0|0|0|0|0|0|0|0"
        RunBatch(inFolder, mining, bars)
        Dim words As String() = Path.GetFileNameWithoutExtension(Directory.GetFiles(mining.DestinationFolder).Single).Split("-"c)
        Assert.Contains("ZEBRA", words(0))
        Assert.Equal(words(0), words(1))
    End Sub

    <Fact>
    Public Sub TextMinedDocumentWhoseSplitFailsGoesToQA()
        Dim root As String = NewFolder()
        Dim inFolder As String = Directory.CreateDirectory(Path.Combine(root, "in")).FullName
        MakePage(Path.Combine(inFolder, "letter.png"), "", "ZEBRA")
        OCRSettings.OCRMode = "tesseract"
        UseMariaDBAudit()
        Dim name As String = "Split" & Guid.NewGuid.ToString("N").Substring(0, 8)
        Dim mining As New MiningDef With {.DocumentType = name, .SourceFolder = inFolder, .DestinationFolder = Path.Combine(root, "out"),
            .BackupFolder = Path.Combine(root, "backup"), .FileRenameString = "%field1", .FolderString = "", .WorkflowName = "", .TextMining = True, .SplitFiles = True}
        ReDim mining.Fields(10)
        mining.Fields(1).Name = "Word"
        mining.Fields(1).zoneLocation = "OCR:80:395:230:80"
        Dim bars As structBarcode = LoadProcessingSettings("none")
        ' page 1 must carry two values, and carries one: the split refuses the document
        bars.FindMultiple = True
        bars.ExpectedBarcodeCount = 2
        RunBatch(inFolder, mining, bars)
        Try
            Assert.Equal("QC", BatchJobTests.Statuses(name))
        Finally
            ' out of the QA queue again, so that later tests' windows do not open it
            For Each r As DataRow In getDataSet("SELECT ProfileName, UniqueID FROM DocsProcessed", strPrivacyAuditConn, "mySQL").Tables(0).Rows
                If r(0).ToString = name Then dbUpdateDocumentStatus(r(1).ToString, "Deleted", "", 0)
            Next
        End Try
    End Sub

    ''' <summary>A split of a barcode-mined document is stored with the mined values of its split, folder naming included.</summary>
    <Fact>
    Public Sub SplitDocumentIsStoredWithTheValuesMinedForIt()
        Dim root As String = NewFolder()
        Dim inFolder As String = Directory.CreateDirectory(Path.Combine(root, "in")).FullName
        MakePage(Path.Combine(inFolder, "scan.png"), "SPL20417", "")
        UseMariaDBAudit()
        Dim name As String = "Split" & Guid.NewGuid.ToString("N").Substring(0, 8)
        Dim bars As structBarcode = LoadProcessingSettings("none")
        bars.Type = 4 ' Code 128
        bars.MaxLength = 40
        RunBatch(inFolder, New MiningDef With {.DocumentType = name, .SourceFolder = inFolder, .DestinationFolder = Path.Combine(root, "out"),
                 .BackupFolder = Path.Combine(root, "backup"), .FileRenameString = "%bar1", .FolderString = "%bar1", .WorkflowName = "", .BarcodeMining = True, .SplitFiles = True}, bars)
        Dim rows As DataSet = getDataSet("SELECT ProfileName, Status, ExtractedBarcodes, FolderName FROM DocsProcessed", strPrivacyAuditConn, "mySQL")
        Dim split As DataRow = rows.Tables(0).Rows.Cast(Of DataRow).Single(Function(r) r(0).ToString = name AndAlso r(1).ToString = "Split")
        Assert.Equal("SPL20417", split("ExtractedBarcodes").ToString)
        Assert.Equal("%bar1", split("FolderName").ToString)
    End Sub

    <Fact>
    Public Sub LanmeRixZoneOfTwoWordsIsReleasedAtTheConfidenceOfItsWords()
        Dim root As String = NewFolder()
        Dim inFolder As String = Directory.CreateDirectory(Path.Combine(root, "in")).FullName
        MakePage(Path.Combine(inFolder, "letter.png"), "", "ZEBRA CROSSING")
        OCRSettings.OCRMode = "lanmerix"
        UseMariaDBAudit()
        Dim mining As New MiningDef With {.DocumentType = "Letters", .SourceFolder = inFolder, .DestinationFolder = Path.Combine(root, "out"),
            .BackupFolder = Path.Combine(root, "backup"), .FileRenameString = "%filename", .FolderString = "", .WorkflowName = "", .TextMining = True, .QAConfidence = 60}
        ReDim mining.Fields(10)
        mining.Fields(1).Name = "Words"
        mining.Fields(1).zoneLocation = "OCR:80:395:1200:80"
        Try
            ' the zone's text has a space: its quality is the average over its two words, not half of it
            RunBatch(inFolder, mining, LoadProcessingSettings("none"))
        Finally
            OCRSettings.OCRMode = "tesseract"
        End Try
        Assert.True(File.Exists(Path.Combine(mining.DestinationFolder, "letter.pdf")))
    End Sub

    <Fact>
    Public Sub PlainFileWhoseReleaseFailsKeepsItsSource()
        Dim root As String = NewFolder()
        Dim inFolder As String = Directory.CreateDirectory(Path.Combine(root, "in")).FullName
        Dim scan As String = Path.Combine(inFolder, "scan.png")
        MakePage(scan, "", "")
        UseMariaDBAudit()
        ' no cloud connection of that name: the release fails
        RunBatch(inFolder, New MiningDef With {.DocumentType = "Plain", .SourceFolder = inFolder, .DestinationFolder = "CloudService:NoSuchStore",
                 .BackupFolder = Path.Combine(root, "backup"), .FileRenameString = "", .FolderString = "", .WorkflowName = ""}, LoadProcessingSettings("none"))
        Assert.True(File.Exists(scan))
    End Sub

    <Fact>
    Public Sub LicenceCheckRefusesAndLeavesTheSessionUnauthorized()
        ' a stored key goes to the licence server, which refuses it
        File.WriteAllLines(App_Path() & "licensefile.lic", {"ABCD-EFGH-IJKL-MNOP", ""})
        IRSession.Authorized = True
        Dim main As New frmMain
        Dim check As MethodInfo = GetType(frmMain).GetMethod("CheckQLMLicense", BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {GetType(String)}, Nothing)
        Assert.False(CBool(check.Invoke(main, {Environment.MachineName})))
        Assert.False(IRSession.Authorized)
        Assert.False(CurrentUser.Authorized)
    End Sub

    ''' <summary>A file whose processing stops on an error is recorded as an exception and rejected, not left pending.</summary>
    <Fact>
    Public Sub FileWhoseProcessingFailsIsRecordedAndRejected()
        Dim root As String = NewFolder()
        Dim inFolder As String = Directory.CreateDirectory(Path.Combine(root, "in")).FullName
        Dim scan As String = Path.Combine(inFolder, "scan.png")
        MakePage(scan, "", "")
        UseMariaDBAudit()
        Dim name As String = "Fail" & Guid.NewGuid.ToString("N").Substring(0, 8)
        Dim qa As String = QCFolder, toSource As Boolean = IRSession.RejectToSource
        QCFolder = "" ' the QA folder box cleared: the worker cannot make that folder
        IRSession.RejectToSource = True
        Try
            RunBatch(inFolder, New MiningDef With {.DocumentType = name, .SourceFolder = inFolder, .DestinationFolder = Path.Combine(root, "out"),
                     .BackupFolder = Path.Combine(root, "backup"), .FileRenameString = "", .FolderString = "", .WorkflowName = ""}, LoadProcessingSettings("none"))
        Finally
            QCFolder = qa
            IRSession.RejectToSource = toSource
        End Try
        Assert.Equal("Exception", BatchJobTests.Statuses(name))
        Assert.True(File.Exists(scan & ".rejected"))
    End Sub

    ''' <summary>A page before the first separator is stored as a split of its own, not dropped.</summary>
    <Fact>
    Public Sub PagesBeforeTheFirstSeparatorAreStoredAsASplit()
        Dim root As String = NewFolder()
        Dim inFolder As String = Directory.CreateDirectory(Path.Combine(root, "in")).FullName
        ComposerJobTests.MakePdf(Path.Combine(inFolder, "scan.pdf"), "Cover letter", "")
        UseMariaDBAudit()
        IRSession.RenderDPI = 200
        Dim name As String = "Split" & Guid.NewGuid.ToString("N").Substring(0, 8)
        Dim bars As structBarcode = LoadProcessingSettings("none")
        bars.Type = 4 ' Code 128
        bars.MaxLength = 40
        RunBatch(inFolder, New MiningDef With {.DocumentType = name, .SourceFolder = inFolder, .DestinationFolder = Path.Combine(root, "out"),
                 .BackupFolder = Path.Combine(root, "backup"), .FileRenameString = "%filename", .FolderString = "", .WorkflowName = "", .BarcodeMining = True, .SplitFiles = True}, bars)
        Dim rows As DataSet = getDataSet("SELECT ProfileName, Status FROM DocsProcessed", strPrivacyAuditConn, "mySQL")
        Assert.Equal(2, rows.Tables(0).Rows.Cast(Of DataRow).Count(Function(r) r(0).ToString = name AndAlso r(1).ToString = "Split"))
    End Sub
End Class
