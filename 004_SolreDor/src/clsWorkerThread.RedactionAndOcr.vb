' Finds, redacts and OCRs document content for the worker thread, drawing on several imaging and
' OCR libraries. Regex hits are written into a ListView, and replaceredactionpatterns later reads
' a ListView's Tag patterns and Text replacements back to rewrite a whole document. Two OCR paths
' exist. One uses an engine kept in ModDB: InitializeNicomSoft rebuilds its config, OCR and image
' handles, and OCRNicom then loads, recognises and saves through them. The other uses per-thread
' GdPicture objects indexed by _ThreadId: InitTessOCR must create them before StartOCR runs or
' GDTessOCRPages reports progress.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports SoftekBarcodeNet
Imports System.IO
Imports System.Windows.Forms
Imports nsoftware
Imports GdPicture14
Imports SautinSoft
Imports SautinSoft.Document
Imports DevComponents.DotNetBar
Imports Microsoft.Win32
Imports DevComponents.Editors.IntegerInput

Partial Public Class clsWorkerThread

    ''' <summary>
    ''' Adds one ListView row per match of myRegex in inSearchtext and returns the number of rows
    ''' added. For example, pattern "\d" on "a1 b2" for page 3 adds rows "1" and "2", named "Pg3-1"
    ''' and "Pg3-2", each tagged 3, and returns 2. Rows hold the match text, intype, the page and a
    ''' fixed count of "1".
    ''' </summary>
    Private Function GetRegexHits(ByVal inSearchtext As String, intype As String, myRegex As String, ByRef lvListView As ListView, inPage As Integer) As Integer

        Try
            Dim strResult As String
            ' The options come from SetRegexOptions, so case and multiline behaviour are set there
            ' rather than per call.
            Dim objRegexOptions As RegexOptions = SetRegexOptions()
            Dim objRegularExpression As Regex = New Regex(myRegex, objRegexOptions)
            Dim LastMatch As Match = Nothing
            Dim intHits As Integer

            intHits = 0
            ' LastMatch is the loop variable itself, so after the loop it holds the final match,
            ' or stays Nothing when there are no matches.
            For Each LastMatch In objRegularExpression.Matches(inSearchtext)

                strResult = LastMatch.Value
                ' log hit
                Dim lvItem As New ListViewItem
                lvItem.SubItems(0).Text = strResult
                lvItem.SubItems.Add(intype)
                lvItem.SubItems.Add(inPage.ToString)
                lvItem.SubItems.Add("1")
                ' The name joins page and text, so the same text found on two pages gets two
                ' distinct names. The same text twice on one page gets one name twice.
                lvItem.Name = "Pg" & inPage.ToString & "-" & strResult
                ' The page number is kept as an Integer in Tag so that callers can read the page
                ' back without parsing the subitem text.
                lvItem.Tag = inPage
                lvListView.Items.Add(lvItem)
                ' Refreshing after every hit repaints the list as rows arrive, at the cost of one
                ' repaint per match.
                lvListView.Refresh()

                intHits = intHits + 1
            Next

            WriteThreadLog("   GetRegexHits:  (" & intHits.ToString & ")", 1)
            ' No matches leaves LastMatch as Nothing, which gives 0. Any match produced by Matches
            ' has Success set, so the other branch returns the count.
            If IsNothing(LastMatch) = True Then
                GetRegexHits = 0
            Else
                If LastMatch.Success = True Then
                    GetRegexHits = intHits
                Else
                    GetRegexHits = 0
                End If
            End If

        Catch ex As Exception
            NotifyError("    GetRegexHits: " & ex.Message)
            GetRegexHits = 0
        End Try


    End Function
    ''' <summary>
    ''' Each ListView item supplies a case-insensitive regex in its Tag and replacement text in its
    ''' Text. Items are applied in list order, so later patterns see text already replaced by
    ''' earlier ones.
    ''' </summary>
    Public Sub replaceredactionpatterns(strLoadPath As String, ByRef inlistview As ListView)
        Try

            DocumentCore.Serial = "YOUR_SAUTINSOFT_SERIAL" 'activate SDK by serial number

            ' The whole file is loaded into memory, and every replacement edits this in-memory
            ' copy.
            Dim reader As DocumentCore = DocumentCore.Load(strLoadPath)

            For x01 As Integer = 0 To inlistview.Items.Count - 1
                Dim rgx As New Regex(CStr(inlistview.Items(x01).Tag), RegexOptions.IgnoreCase)

                For Each rng As ContentRange In reader.Content.Find(rgx)
                    rng.Replace(inlistview.Items(x01).Text)
                Next
            Next

            ' The output sits beside the source with "Replaced.pdf" added to the base name, so
            ' C:\docs\a.docx becomes C:\docs\aReplaced.pdf. It is always written as PDF whatever
            ' the input format.
            Dim newFilePath As String = Path.GetDirectoryName(strLoadPath) & "\" & Path.GetFileNameWithoutExtension(strLoadPath) & "Replaced.pdf"
            reader.Save(newFilePath, New PdfSaveOptions())

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Marks a rectangle on one page, in the PDF's undefined measurement unit, measured from the
    ''' top-left corner. A mask containing "black" or "white" permanently redacts the area with that
    ''' colour. Any other mask draws a translucent gold box, which highlights the area but leaves
    ''' its content in place.
    ''' </summary>
    Public Sub PDFImageAddRedactRegion2(ByVal inPDF As GdPicturePDF, ByRef inMask As String, ByVal inPage As Integer, ByVal occurence As Integer, ByVal leftCoordinate As Single, ByVal topCoordinate As Single, ByVal regionWidth As Single, ByVal regionheight As Single, ensureVisibility As Boolean)
        Try

            ' these are for location calculations
            inPDF.SelectPage(inPage)
            inPDF.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitUndefined)
            inPDF.SetOrigin(PdfOrigin.PdfOriginTopLeft)
            ' The SelectPage method must be called before any drawing operation

            If inMask.ToLower.Contains("black") Then
                Dim Color As System.Drawing.Color = System.Drawing.Color.Black
                inPDF.SetFillColor(Color)
                inPDF.AddRedactionRegion(leftCoordinate, topCoordinate, regionWidth, regionheight, 0, 0, 0)
                NotifyStatus("    add Redaction" & leftCoordinate.ToString & " " & topCoordinate.ToString & " " & regionWidth.ToString & " " & regionheight.ToString)
                ' ApplyRedaction runs straight after each region is added, so every call commits
                ' its own redaction.
                inPDF.ApplyRedaction()
            ElseIf inMask.ToLower.Contains("white") Then
                Dim Color As System.Drawing.Color = System.Drawing.Color.White
                inPDF.SetFillColor(Color)
                inPDF.AddRedactionRegion(leftCoordinate, topCoordinate, regionWidth, regionheight, 255, 255, 255)
                inPDF.ApplyRedaction()
            Else
                Dim Color As System.Drawing.Color = System.Drawing.Color.Gold
                ' The alpha of 75 makes the gold fill translucent so the text under it stays
                ' readable. The rectangle is filled but not stroked.
                inPDF.SetFillAlpha(75)
                inPDF.SetFillColor(Color)
                inPDF.DrawRectangle(leftCoordinate, topCoordinate, regionWidth, regionheight, True, False)
            End If
        Catch ex As Exception
            NotifyError("    PDFImageAddRedactRegion2: " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Works the same as PDFImageAddRedactRegion2, except that coordinates are in inches and the
    ''' box height is first cut by 10 percent.
    ''' </summary>
    Public Sub PDFImageAddRedactRegion(ByVal inPDF As GdPicturePDF, ByRef inMask As String, ByVal inPage As Integer, ByVal occurence As Integer, ByVal leftCoordinate As Single, ByVal topCoordinate As Single, ByVal regionWidth As Single, ByVal regionheight As Single, ensureVisibility As Boolean)
        Try


            ' With the top-left origin the top edge stays put and only the bottom moves up, so a
            ' 0.5 inch region becomes 0.45 inch tall.
            regionheight = regionheight - (regionheight * 0.1)
            ' these are for location calculations
            inPDF.SelectPage(inPage)
            inPDF.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitInch)
            inPDF.SetOrigin(PdfOrigin.PdfOriginTopLeft)
            ' The SelectPage method must be called before any drawing operation

            If inMask.ToLower.Contains("black") Then
                Dim Color As System.Drawing.Color = System.Drawing.Color.Black
                inPDF.SetFillColor(Color)
                inPDF.AddRedactionRegion(leftCoordinate, topCoordinate, regionWidth, regionheight, 0, 0, 0)
                inPDF.ApplyRedaction()
            ElseIf inMask.ToLower.Contains("white") Then
                Dim Color As System.Drawing.Color = System.Drawing.Color.White
                inPDF.SetFillColor(Color)
                inPDF.AddRedactionRegion(leftCoordinate, topCoordinate, regionWidth, regionheight, 255, 255, 255)
                inPDF.ApplyRedaction()
            Else
                Dim Color As System.Drawing.Color = System.Drawing.Color.Gold
                inPDF.SetFillAlpha(75)
                inPDF.SetFillColor(Color)
                inPDF.DrawRectangle(leftCoordinate, topCoordinate, regionWidth, regionheight, True, False)
            End If
        Catch ex As Exception
            NotifyError("    PDFImageAddRedactRegion: " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' OCRs inFile with the ModDB engine and writes the result to OutputFilePath. It returns False
    ''' on any load, processing or save failure. Engine results above &amp;H70000000 count as errors
    ''' here.
    ''' </summary>
    Function OCRNicom(inFile As String, OutputFilePath As String) As Boolean
        Dim lResult As Integer

        ' Rebuilds all engine handles. If that failed, NsOCR was set to Nothing, which the next
        ' check catches.
        InitializeNicomSoft()
        If ModDB.NsOCR Is Nothing Then
            WriteThreadLog("Error creating OCR engine", 1)
            Return False
        End If

        lResult = ModDB.NsOCR.Img_LoadFile(ModDB.ImgObj, inFile)
        If lResult <> 0 Then
            WriteThreadLog("Error loading image file into OCR engine", 1)
            ' The image is unloaded on every exit path after a successful load, so the shared
            ' ImgObj is released for the next call.
            ModDB.NsOCR.Img_Unload(ModDB.ImgObj)
            Return False
        End If

        ' Remove all blocks from the image.
        ModDB.NsOCR.Img_DeleteAllBlocks(ModDB.ImgObj)

        LoadNicomOptions()

        Try
            Dim nPicCount As Integer

            nPicCount = ModDB.NsOCR.Img_GetPageCount(ModDB.ImgObj)

            ' A saver left over from an earlier run is destroyed before a new one is made against
            ' the current config.
            If ModDB.SvrObj <> 0 Then
                ModDB.NsOCR.Svr_Destroy(ModDB.SvrObj)
            End If
            lResult = ModDB.NsOCR.Svr_Create(ModDB.CfgObj, 1, ModDB.SvrObj) 'create the saver object


            ' The modal processing form runs with OCRmode 1, and its res value replaces the result
            ' of Ocr_ProcessPages as the status checked below.
            Dim frmProcessing As New frmProcessing
            frmProcessing.OCRmode = 1

            ' Recognizes text and creates saver object output.
            lResult = ModDB.NsOCR.Ocr_ProcessPages(ModDB.ImgObj, ModDB.SvrObj, 0, -1, 0, 1)


            frmProcessing.ShowDialog()

            ' A failure from Ocr_ProcessPages is only logged. Whether the method goes on is
            ' decided by the form's result.
            If lResult > &H70000000 Then
                WriteThreadLog("Img_OCR" & lResult.ToString, 1)
            End If

            ' Checks the result of the processing.
            lResult = frmProcessing.res
            frmProcessing.Dispose()

            If lResult > &H70000000 Then
                WriteThreadLog("Svr_SaveToFile" & lResult.ToString, 1)
                ModDB.NsOCR.Img_Unload(ModDB.ImgObj)
                Return False

            End If

            ModDB.NsOCR.Svr_SetDocumentInfo(ModDB.SvrObj, 4, Path.GetFileNameWithoutExtension(OutputFilePath))
            ModDB.NsOCR.Svr_SetDocumentInfo(ModDB.SvrObj, 3, "LanmeRix") 'Author
            ModDB.NsOCR.Svr_SetDocumentInfo(ModDB.SvrObj, 2, "ImageRamp Composer") 'Subject

            ' The output folder is created when missing, because the save would otherwise fail.
            If Not Directory.Exists(Path.GetDirectoryName(OutputFilePath)) Then
                Directory.CreateDirectory(Path.GetDirectoryName(OutputFilePath))
            End If

            ' In append mode with an existing output file, this page set is saved to a temp PDF
            ' first and then merged into the existing file. In every other case the saver writes
            ' OutputFilePath directly.
            If _AppendToExisting Then
                If File.Exists(OutputFilePath) = True Then

                    'combine files
                    File.Delete(Temp_Path() & "\tempPDF.pdf")
                    lResult = ModDB.NsOCR.Svr_SaveToFile(ModDB.SvrObj, Temp_Path() & "\tempPDF.pdf")
                    'merge files
                    MergePDF(OutputFilePath, Temp_Path() & "\tempPDF.pdf")
                Else
                    lResult = ModDB.NsOCR.Svr_SaveToFile(ModDB.SvrObj, OutputFilePath)
                End If
            Else
                lResult = ModDB.NsOCR.Svr_SaveToFile(ModDB.SvrObj, OutputFilePath)
            End If

            ModDB.NsOCR.Img_Unload(ModDB.ImgObj)

            If lResult > &H70000000 Then
                WriteThreadLog("LanmeRixOCR Save Pages Error " & lResult.ToString, 1)
                Return False
            End If
            Return True

        Catch ex As Exception
            ' Failures are logged to the database, and the image is unloaded so the shared handle
            ' is not left loaded.
            DBAddException("NicomOSR", "OCRProcessing", "InitializeNicomSoft", ex.Message)
            ModDB.NsOCR.Img_Unload(ModDB.ImgObj)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Tears down any existing engine and its objects in the order saver, image, OCR, config, then
    ''' creates a fresh engine with its config, OCR object and image object in ModDB. OCRNicom calls
    ''' this on every run, so each file starts with a new engine.
    ''' </summary>
    Sub InitializeNicomSoft()
        ' Create OCR Engine object
        Try
            Dim lResult As Integer


            If ModDB.NsOCR IsNot Nothing Then
                If ModDB.SvrObj <> 0 Then
                    ModDB.NsOCR.Svr_Destroy(ModDB.SvrObj)
                    ModDB.SvrObj = 0
                End If
                If ModDB.ImgObj <> 0 Then ModDB.NsOCR.Img_Destroy(ModDB.ImgObj)
                If ModDB.OcrObj <> 0 Then ModDB.NsOCR.Ocr_Destroy(ModDB.OcrObj)
                If ModDB.CfgObj <> 0 Then ModDB.NsOCR.Cfg_Destroy(ModDB.CfgObj)
                ModDB.NsOCR.Engine_Uninitialize()
            End If
            ' CfgObj is set to 0 here, so the following block always builds a new engine and
            ' config.
            ModDB.CfgObj = 0
            ModDB.ImgObj = 0
            If ModDB.CfgObj = 0 Then
                ModDB.NsOCR = New NSOCRLib.NSOCR
                ModDB.NsOCR.Engine_setlicensekey("YOUR_NSOCR_LICENSE_KEY")

                ' Initialize the OCR engine.
                ModDB.NsOCR.Engine_Initialize()

                ' Builds the configuration object.
                ModDB.NsOCR.Cfg_Create(ModDB.CfgObj)

                ' Load options from configuration file.
                lResult = ModDB.NsOCR.Cfg_LoadOptions(ModDB.CfgObj, "Config.dat")
            End If


            lResult = ModDB.NsOCR.ocr_Create(ModDB.CfgObj, ModDB.OcrObj)
            ' A failed OCR object is only logged and the method goes on to create the image
            ' object. A failed image object ends the method.
            If lResult <> 0 Then
                DBAddException("NicomOSR", "OCRObjects", "InitializeNicomSoft", "Error creating OCR Object")
            End If
            lResult = ModDB.NsOCR.Img_Create(ModDB.OcrObj, ModDB.ImgObj) 'create the image object

            If lResult <> 0 Then
                DBAddException("NicomOSR", "OCRObjects", "InitializeNicomSoft", "Error creating Image Object")
                Exit Sub
            End If
        Catch ex As Exception
            ' Clearing NsOCR is the signal that OCRNicom checks to stop without attempting
            ' recognition.
            ModDB.NsOCR = Nothing
            Dim CRLF As String = vbCrLf
            MessageBox.Show("Cannot create OCR instance. Possible reasons:" + CRLF + " OCR dll is missing." + CRLF + " -The OCR dll was not registered with Regsvr32.")
        End Try

    End Sub

    ''' <summary>
    ''' Creates this thread's imaging, OCR, document and PDF objects in the slots indexed by
    ''' _ThreadId. It must run before StartOCR or GDTessOCRPages is used on this thread.
    ''' </summary>
    Private Sub InitTessOCR()
        WriteThreadLog("InitTessOCR", 3)

        _gdPictureImaging(_ThreadId) = New GdPictureImaging
        _gdPictureOcr(_ThreadId) = New GdPictureOCR
        _document(_ThreadId) = New Ocr.Document(_gdPictureImaging(_ThreadId), _gdPictureOcr(_ThreadId))

        threadGDPDF(_ThreadId) = New GdPicturePDF
        ' Each thread's OCR engine is held to one internal thread, since the workers already run
        ' in parallel.
        _gdPictureOcr(_ThreadId).MaxThreadCount = 1

        ' The handlers are attached only to threadGDPDF, so progress and cancel prompts appear
        ' only for OCR run on that object.
        AddHandler threadGDPDF(_ThreadId).OcrPagesProgress, AddressOf OcrPagesProgress
        AddHandler threadGDPDF(_ThreadId).BeforePageOcr, AddressOf BeforePageOcr
        AddHandler threadGDPDF(_ThreadId).OcrPagesDone, AddressOf OcrPagesDone

    End Sub
    ''' <summary>
    ''' OCRs image imgid and returns cleaned text, setting ocrConfidence and ocrAngle when
    ''' recognition succeeds. On a failed status it returns "" and confidence 0, and ocrAngle keeps
    ''' its incoming value.
    ''' </summary>
    Private Function StartOCR(imgid As Integer, ByRef inpage As Integer, ByRef ocrConfidence As Single, ByRef ocrAngle As Integer, OCRChars As String) As String

        Try

            _document(_ThreadId).ImageId = imgid
            _gdPictureOcr(_ThreadId).SetROI(0, 0, 0, 0)
            SetOcrParameters(OCRChars)
            Dim stopWatch As New Stopwatch
            Dim ocrText As String = ""
            ' run OCR process
            stopWatch.Start()
            _document(_ThreadId).OcrResultId = _gdPictureOcr(_ThreadId).RunOCR()
            stopWatch.Stop()

            If _gdPictureOcr(_ThreadId).GetStat = GdPictureStatus.OK Then
                ocrText = _document(_ThreadId).OCRResult
                ocrAngle = _gdPictureOcr(_ThreadId).GetOrientation
                ocrConfidence = _gdPictureOcr(_ThreadId).GetAverageWordConfidence(_document(_ThreadId).OcrResultId)
            Else
                ocrText = ""
                ocrConfidence = 0.0
            End If


            ' Discard the OCR result to free memory
            _document(_ThreadId).DiscardOcrResult()

            ' Close the current document
            _document(_ThreadId).Close()
            If IsNothing(ocrText) = True Then
                StartOCR = ""
            Else
                ocrText = PrepareOCRString(ocrText)

                If ocrText.Length > 0 Then
                    ' The strip steps each remove one character, run in this order. For example,
                    ' "\r\nabc" loses the CR at the vbCrLf step and the LF at the vbLf step,
                    ' giving "abc". A single leading "_" and then a single "-" are removed before
                    ' that.
                    If ocrText.StartsWith("_") = True Then
                        ocrText = Microsoft.VisualBasic.Right(ocrText, ocrText.Length - 1)
                    End If
                    If ocrText.StartsWith("-") = True Then
                        ocrText = Microsoft.VisualBasic.Right(ocrText, ocrText.Length - 1)
                    End If
                    If ocrText.StartsWith(vbCrLf) = True Then
                        ocrText = Microsoft.VisualBasic.Right(ocrText, ocrText.Length - 1)
                    End If
                    If ocrText.StartsWith(vbLf) = True Then
                        ocrText = Microsoft.VisualBasic.Right(ocrText, ocrText.Length - 1)
                    End If
                    ' The VB Trim removes spaces only, so inner line breaks are kept.
                    ocrText = Trim(ocrText)
                End If
                StartOCR = ocrText
            End If

        Catch ex As Exception
            StartOCR = ""
        End Try

    End Function
    ''' <summary>
    ''' This Subroutine is used to OCR images directly in a PDF
    ''' </summary>
    Private Function GDTessOCRPages(inGDPicture As GdPicturePDF, ByRef strException As String) As Boolean

        Try

            ' OcrPages method OCRizes all the specified pages
            If ModCCP.OCRSettings.OCRMode.ToLower.Contains("tess") Or ModCCP.OCRSettings.OCRMode.ToLower.Contains("dual") Then
                NotifyStatus("   OCRing this document using Google Tesseract")
            Else
                NotifyStatus("   OCRing this document using LanmeRix OCR")
            End If
            Dim sTime As Date = Date.Now
            ' OcrPages reads its language data from the "ocr" folder under App_Path and uses the
            ' session's render DPI.
            inGDPicture.OcrPages("*", 1, "eng", ModCCP.App_Path & "ocr", "", ModCCP.IRSession.RenderDPI)

            Dim eTime As TimeSpan = Date.Now - sTime
            ' Whole minutes include the hours, so a 65 minute run reports 65 minutes.
            NotifyStatus("   OCRing completed in " & Math.Floor(eTime.TotalMinutes).ToString & " minutes, " & eTime.Seconds.ToString & " secs")
            Return True
        Catch ex As Exception
            strException = ex.Message
            Return False
        End Try


    End Function
    Private Sub BeforePageOcr(pageNo As Integer, ByRef cancel As Boolean)
        'this module is just to reserve a spot for future commands
    End Sub
    ''' <summary>
    ''' Handles progress events from threadGDPDF. The "OCRing" or "dOCRing" label follows the same
    ''' mode test used in GDTessOCRPages.
    ''' </summary>
    Private Sub OcrPagesProgress(status As GdPictureStatus, pageNo As Integer, processed As Integer, count As Integer, ByRef cancel As Boolean)
        If ModCCP.OCRSettings.OCRMode.ToLower.Contains("tess") Or ModCCP.OCRSettings.OCRMode.ToLower.Contains("dual") Then
            NotifyProgress("OCRing" & vbCrLf & "Page " & processed.ToString & " of " & count.ToString)
        Else
            NotifyProgress("dOCRing" & vbCrLf & "Page " & processed.ToString & " of " & count.ToString)
        End If

        If status <> GdPictureStatus.OK Then
            If "error".ToLower <> "cancel" Then
                ' Once the user has chosen to cancel, no further error prompts appear. Answering
                ' No lets the next failing page prompt again.
                If _cancellationPending = False Then
                    If MessageBox.Show("An error occured on page " & pageNo.ToString & ". Do you want to cancel the process?" & Environment.NewLine &
                                 "Status: " & status.ToString(), "error", MessageBoxButtons.YesNo, MessageBoxIcon.Error) = DialogResult.Yes Then
                        ' Setting cancel stops OcrPages from processing any more pages.
                        ' _cancellationPending passes the cancel on to the rest of the worker.
                        cancel = True  ' no more page will be processed
                        _cancellationPending = True
                    End If
                End If
            End If
        End If
    End Sub

End Class
