' Wraps GdPicture imaging, OCR and PDF objects and the Softek barcode reader behind page-based
' calls. Barcode reads and zone OCR store their results per page in dictionaries keyed by page
' number, and callers read them back through the indexed properties. All OCR runs share one
' engine, one region of interest and one held OCR result. Each new run discards the previous
' result, so DisplayBoxes and GDOCRGetAnchorZone see only the most recent successful
' GDOcrClipboard call. Zone reads go from ReadOCRZones or ReadOCR*MiningZones to ReadMiningZones,
' then ReadZone, then GDOcrClipboard, with PerformZoneEnhancements applied first when asked.
' Redaction collects regex matches from the page text, marks each matched text with the PDF text
' search, and applies the redactions once when any were marked.
Imports System.IO
Imports System.Text.RegularExpressions
Imports GdPicture14
Imports SoftekBarcodeNet

Namespace EldaDorLib
    ''' <summary>
    ''' Document services of the main window and the watch folder: page barcodes, zone and page OCR,
    ''' regex helpers, conversions to PDF/TIFF and PDF redaction. Results are kept per page
    ''' (1-based): barcode values, types, positions ("left,top,width,height" joined by "|"),
    ''' confidences, OCR text and regex results.
    ''' </summary>
    Public Class EldaDorAPI
        ''' <summary>
        ''' One imaging engine serves every load, clone, filter and TIFF call; the images it creates
        ''' are integer ids, released with ReleaseGdPictureImage by the method that created them.
        ''' </summary>
        Private _gdImaging As New GdPictureImaging
        Private _gdOcr As New GdPictureOCR
        ''' <summary>
        ''' Binds the imaging engine and the OCR engine; its ImageId and OcrResultId are set on each
        ''' OCR run, and its result is discarded before the next one.
        ''' </summary>
        Private _document As Ocr.Document
        ''' <summary>
        ''' Region of interest for the next GDOcrClipboard call; it persists between calls, so the
        ''' whole-image and zone readers reset it to 0,0,0,0 before OCR.
        ''' </summary>
        Private _roi As Rectangle
        ''' <summary>
        ''' Id of the OCR result currently held, or empty when none is held or the last run failed;
        ''' the anchor and box methods return early when it is empty.
        ''' </summary>
        Private _lastResultId As String = ""
        ''' <summary>
        ''' Last anchor word box found by GDOCRGetAnchorZone.
        ''' </summary>
        Private _anchorZone As Rectangle
        ''' <summary>
        ''' Per-page stores keyed by 1-based page number; a page missing from a store reads back as
        ''' an empty string through GetPageValue.
        ''' </summary>
        Private _barcodes As New Dictionary(Of Integer, String)
        Private _types As New Dictionary(Of Integer, String)
        Private _positions As New Dictionary(Of Integer, String)
        Private _confidence As New Dictionary(Of Integer, String)
        Private _ocrText As New Dictionary(Of Integer, String)
        Private _storedText As New Dictionary(Of Integer, String)
        Private _regexResults As New Dictionary(Of Integer, String)

        ''' <summary>
        ''' Extra characters appended to the OCR character set after the option groups below.
        ''' </summary>
        Public OCRSpecialChars As String = ""
        Public OCRDespeckle As Boolean
        Public OCRisNumeric As Boolean
        Public OCRisUpper As Boolean
        Public OCRisLower As Boolean
        Public OCRisOther As Boolean
        Public OCRRemoveGridLines As Boolean
        Public OCRRemUnderlines As Boolean
        Public OCRThickenCharacters As Boolean
        Public OCRSmooth As Boolean
        Public OCRRemGarbage As Boolean
        ''' <summary>
        ''' Turns on the OCR engine's orientation detection; the detected orientation comes back
        ''' through GDOcrClipboard's outRotation.
        ''' </summary>
        Public AutoRotate As Boolean
        ''' <summary>
        ''' PDF-to-TIFF options: PDFSaveIsMono forces bitonal output even when colour is asked for,
        ''' and pdfGreyscale applies only when the output is not bitonal.
        ''' </summary>
        Public PDFSaveIsMono As Boolean
        Public pdfGreyscale As Boolean
        Public PDFColor As Boolean = True

        ''' <summary>
        ''' English is the only language added to the engine here; InitTessOCR then points the
        ''' engine at its resource folder.
        ''' </summary>
        Public Sub New()
            _document = New Ocr.Document(_gdImaging, _gdOcr)
            _gdOcr.AddLanguage(OCRLanguage.English)
            InitTessOCR()
        End Sub

#Region "Page results"
        ''' <summary>
        ''' TryGetValue avoids the KeyNotFoundException an indexer would throw for a page that was
        ''' never stored.
        ''' </summary>
        Private Shared Function GetPageValue(ByVal inStore As Dictionary(Of Integer, String), ByVal inPage As Integer) As String
            Dim s As String = ""
            If inStore.TryGetValue(inPage, s) Then Return s
            Return ""
        End Function

        ''' <summary>Barcode values found on a page, joined by "|".</summary>
        Default Public Property Item(ByVal inPage As Integer) As String
            Get
                ' Values are barcode texts joined by "|" in read order, matching the order of the
                ' type, position and confidence entries of the same page.
                Return GetPageValue(_barcodes, inPage)
            End Get
            Set(value As String)
                ' Assignment adds or overwrites the page's entry, so a new read replaces the old
                ' values rather than appending to them.
                _barcodes(inPage) = value
            End Set
        End Property

        ''' <summary>
        ''' Alias of Item: reads and writes the barcode store, not a separate OCR store.
        ''' </summary>
        Public Property PageBarcodeOCR(ByVal inPage As Integer) As String
            Get
                Return Item(inPage)
            End Get
            Set(value As String)
                Item(inPage) = value
            End Set
        End Property

        ''' <summary>
        ''' Also an alias of Item, so page text set here and barcode values of the same page
        ''' overwrite each other.
        ''' </summary>
        Public Property PageText(ByVal inPage As Integer) As String
            Get
                Return Item(inPage)
            End Get
            Set(value As String)
                Item(inPage) = value
            End Set
        End Property

        Public Property PageBarcodeType(ByVal inPage As Integer) As String
            Get
                Return GetPageValue(_types, inPage)
            End Get
            Set(value As String)
                _types(inPage) = value
            End Set
        End Property

        Public Property PageBarcodePositions(ByVal inPage As Integer) As String
            Get
                Return GetPageValue(_positions, inPage)
            End Get
            Set(value As String)
                _positions(inPage) = value
            End Set
        End Property

        Public Property PageConfidence(ByVal inPage As Integer) As String
            Get
                Return GetPageValue(_confidence, inPage)
            End Get
            Set(value As String)
                _confidence(inPage) = value
            End Set
        End Property

        Public Property PageOCRText(ByVal inPage As Integer) As String
            Get
                Return GetPageValue(_ocrText, inPage)
            End Get
            Set(value As String)
                _ocrText(inPage) = value
            End Set
        End Property

        Public Property StoredText(ByVal inPage As Integer) As String
            Get
                Return GetPageValue(_storedText, inPage)
            End Get
            Set(value As String)
                _storedText(inPage) = value
            End Set
        End Property

        Public Property PageRegexResults(ByVal inPage As Integer) As String
            Get
                Return GetPageValue(_regexResults, inPage)
            End Get
            Set(value As String)
                _regexResults(inPage) = value
            End Set
        End Property
#End Region

#Region "Barcodes"
        ''' <summary>
        ''' Reads the barcodes of pages inStartPage to inStartPage + inPageCount - 1 of an image file
        ''' (inPageCount 0 = to the last page), with the barcode types of the current document type
        ''' (all types when it names none). Returns the number of barcodes found.
        ''' </summary>
        Public Function ReadBarcodes(ByVal inFile As String, ByVal inStartPage As Integer, ByVal inPageCount As Integer, Optional ByVal inProgress As Object = Nothing) As Integer
            ' Running total over all pages; on an exception, the pages read so far keep their
            ' stored results and this partial total is returned.
            Dim total As Integer = 0
            Try
                Dim reader As New BarcodeReader
                ' The current document type's flags select the symbologies; 0 means none are
                ' named, and 1023 is the sum of every flag from 1 to 512, which turns on all
                ' readers.
                Dim bcType As Long = ModuleStartUp.DocTypeProps.Type
                If bcType = 0 Then bcType = 1023
                reader.LicenseKey = "YOUR-SOFTEK-LICENSE-KEY"
                ' Each flag tests one bit: bit 2 covers all four EAN/UPC readers, and bit 8
                ' selects ReadCode25 alongside bit 16 for ReadCode25ni.
                reader.ReadCode39 = (bcType And 1) <> 0
                reader.ReadEAN13 = (bcType And 2) <> 0
                reader.ReadEAN8 = (bcType And 2) <> 0
                reader.ReadUPCA = (bcType And 2) <> 0
                reader.ReadUPCE = (bcType And 2) <> 0
                reader.ReadCode128 = (bcType And 4) <> 0
                reader.ReadCode25 = (bcType And 8) <> 0
                reader.ReadCode25ni = (bcType And 16) <> 0
                reader.ReadCodabar = (bcType And 32) <> 0
                reader.ReadPatchCodes = (bcType And 64) <> 0
                reader.ReadPDF417 = (bcType And 128) <> 0
                reader.ReadDataMatrix = (bcType And 256) <> 0
                reader.ReadQRCode = (bcType And 512) <> 0
                ' MultipleRead lets one scan return every barcode on a page rather than stopping
                ' at the first.
                reader.MultipleRead = True
                reader.ScanDirection = 15
                reader.MaxLength = 999

                ' Page range: with 10 pages, inStartPage 3 and inPageCount 4, lastPage is min(10,
                ' 3+4-1) = 6 and pages 3 to 6 are read; inPageCount 0 keeps lastPage at the last
                ' page.
                Dim lastPage As Integer = GetImagePageCount(inFile)
                If inPageCount > 0 Then lastPage = Math.Min(lastPage, inStartPage + inPageCount - 1)
                ' Progress runs from 0 to lastPage and is set to each page number, so it starts
                ' partly filled when inStartPage is above 1.
                SetProgress(inProgress, 0, lastPage)
                For page As Integer = inStartPage To lastPage
                    ' Each list is built with a leading "|" per item, and Mid(x, 2) below drops
                    ' the first one, so two barcodes give "A|B" and none gives an empty entry.
                    Dim values As String = "", types As String = "", positions As String = "", conf As String = ""
                    ' PageNo picks the page that the next ScanBarCode call reads from the file.
                    reader.PageNo = page
                    Dim count As Integer = reader.ScanBarCode(inFile)
                    ' A zero or negative count skips this loop and adds nothing to the total;
                    ' items are indexed from 1.
                    For i As Integer = 1 To count
                        Dim r As Rectangle = reader.GetBarStringRect(i)
                        ' Trim("*"c) strips asterisks from both ends, such as Code 39 start/stop
                        ' characters, so "*ABC123*" is stored as "ABC123".
                        values &= "|" & Trim(reader.GetBarString(i)).Trim("*"c)
                        types &= "|" & reader.GetBarStringType(i)
                        ' The position is the barcode rectangle as left,top,width,height in the
                        ' reader's coordinates.
                        positions &= "|" & r.Left & "," & r.Top & "," & r.Width & "," & r.Height
                        conf &= "|" & reader.GetBarStringQualityScore(i)
                    Next
                    If count > 0 Then total += count
                    Item(page) = Mid(values, 2)
                    PageBarcodeType(page) = Mid(types, 2)
                    PageBarcodePositions(page) = Mid(positions, 2)
                    PageConfidence(page) = Mid(conf, 2)
                    SetProgress(inProgress, page, lastPage)
                Next
            Catch ex As Exception
                WriteLog("ReadBarcodes: " & ex.Message, 1)
            End Try
            Return total
        End Function
#End Region

#Region "OCR"
        ''' <summary>
        ''' No path separator is added, so App_Path must end with one for the engine to find its
        ''' "ocr" resource folder; OCRNicomZone passes the same folder to OcrPages.
        ''' </summary>
        Public Sub InitTessOCR()
            _gdOcr.ResourceFolder = ModCCP.App_Path & "ocr"
            _gdOcr.MaxThreadCount = 1
        End Sub

        ''' <summary>
        ''' The region is stored only; it takes effect at the next GDOcrClipboard call.
        ''' </summary>
        Public Sub GDSetOCRROI(ByVal inLeft As Integer, ByVal inTop As Integer, ByVal inWidth As Integer, ByVal inHeight As Integer)
            _roi = New Rectangle(inLeft, inTop, inWidth, inHeight)
        End Sub

        ''' <summary>Characters the OCR may return, from the OCR option properties.</summary>
        Private Function GetCharacterSet() As String
            ' Built in a fixed order: digits, lower case, upper case, punctuation, then
            ' OCRSpecialChars; with no option set it is empty.
            Dim cs As String = ""
            If OCRisNumeric Then cs &= "0123456789"
            If OCRisLower Then cs &= "abcdefghijklmnopqrstuvwxyz"
            If OCRisUpper Then cs &= "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
            If OCRisOther Then cs &= "!@#$%^&*()-_=+;:,.<>/?`~'"""
            If Not String.IsNullOrEmpty(OCRSpecialChars) Then cs &= OCRSpecialChars
            Return cs
        End Function

        ''' <summary>
        ''' OCRs an image file (inFile) or a loaded image (inImageID) inside the region set by
        ''' GDSetOCRROI (0,0,0,0 = whole image). Returns the text, its average word confidence
        ''' (0-100) and the detected orientation. The word boxes stay available for DisplayBoxes
        ''' and GDOCRGetAnchorZone until the next OCR.
        ''' </summary>
        Public Function GDOcrClipboard(ByVal inFile As String, ByVal inImageID As Integer, Optional ByRef outConfidence As Object = Nothing, Optional ByRef outRotation As Object = Nothing, Optional ByVal inChars As String = "") As String
            ' img starts as the caller's image and is replaced only when a file name is given;
            ' only a file-loaded image is released in Finally, so a caller's inImageID stays with
            ' the caller.
            Dim img As Integer = inImageID
            Dim result As String = ""
            ' Outputs are zeroed first, so a failed load or OCR leaves 0 rather than a value from
            ' an earlier call.
            outConfidence = 0
            outRotation = 0
            Try
                If inFile <> "" Then img = _gdImaging.CreateGdPictureImageFromFile(inFile)
                If img = 0 Then Return ""
                ' Only one OCR result is held at a time: the previous one is discarded before the
                ' new run replaces it.
                If _lastResultId <> "" Then _document.DiscardOcrResult()
                _document.ImageId = img
                _gdOcr.SetImage(img)
                _gdOcr.SetROI(_roi.X, _roi.Y, _roi.Width, _roi.Height)
                _gdOcr.EnableOrientationDetection = AutoRotate
                _gdOcr.EnableVigorousDespeckle = OCRDespeckle
                ' If(inChars, "") turns a Nothing character set into an empty string.
                _gdOcr.CharacterSet = If(inChars, "")
                _document.OcrResultId = _gdOcr.RunOCR()
                ' The status of RunOCR decides whether the result is kept; on failure the id is
                ' cleared, so DisplayBoxes and GDOCRGetAnchorZone report nothing.
                If _gdOcr.GetStat = GdPictureStatus.OK Then
                    _lastResultId = _document.OcrResultId
                    result = _document.OCRResult
                    ' The average word confidence of the held result, converted to an integer.
                    outConfidence = CInt(_gdOcr.GetAverageWordConfidence(_lastResultId))
                    outRotation = _gdOcr.GetOrientation
                Else
                    _lastResultId = ""
                End If
            Catch ex As Exception
                WriteLog("GDOcrClipboard: " & ex.Message, 1)
            Finally
                ' And evaluates both sides; the release runs only for an image this call loaded
                ' itself.
                If inFile <> "" And img <> 0 Then _gdImaging.ReleaseGdPictureImage(img)
            End Try
            ' Leading and trailing white space is trimmed; errors and failed runs return an empty
            ' string.
            Return Trim(result)
        End Function

        ''' <summary>OCRs a whole image file with the plain engine settings.</summary>
        Public Function OCRTesseractClipboard(ByVal inFile As String) As String
            ' Resets any region left by an earlier zone read so the whole image is read, using the
            ' character set from the option properties.
            GDSetOCRROI(0, 0, 0, 0)
            Return GDOcrClipboard(inFile, 0, Nothing, Nothing, GetCharacterSet())
        End Function

        ''' <summary>
        ''' OCRs a whole image file after the zone enhancements of the OCR option properties;
        ''' outConfidence receives the confidence (0-100).
        ''' </summary>
        Public Function OCRNicomClipboard(ByVal inFile As String, Optional ByRef outConfidence As Object = Nothing, Optional ByVal inChars As String = "") As String
            ' The image is loaded here, enhanced in place and OCRed by id; GDOcrClipboard gets no
            ' file name, so the release is left to this method's Finally.
            Dim img As Integer = 0
            Try
                img = _gdImaging.CreateGdPictureImageFromFile(inFile)
                If img = 0 Then Return ""
                PerformZoneEnhancements(img)
                GDSetOCRROI(0, 0, 0, 0)
                ' An explicit inChars overrides the character set built from the options.
                If inChars = "" Then inChars = GetCharacterSet()
                Return GDOcrClipboard("", img, outConfidence, Nothing, inChars)
            Catch ex As Exception
                WriteLog("OCRNicomClipboard: " & ex.Message, 1)
                Return ""
            Finally
                If img <> 0 Then _gdImaging.ReleaseGdPictureImage(img)
            End Try
        End Function

        ''' <summary>
        ''' Makes a searchable PDF (outPDF) of pages inPage to inPage + inPageCount - 1 of an image
        ''' file: each page is enhanced, added as a PDF page and OCRed into a text layer. inZone
        ''' "fullpage" OCRs the whole page.
        ''' </summary>
        Public Function OCRNicomZone(ByVal inZone As String, ByVal inFile As String, ByVal inPage As Integer, ByVal inPageCount As Integer, ByVal outPDF As String) As Boolean
            Dim pdf As New GdPicturePDF
            Try
                Dim img As Integer = _gdImaging.CreateGdPictureImageFromFile(inFile)
                If img = 0 Then Return False
                pdf.NewPDF()
                ' Page range: an inPageCount of 0 or below counts as 1, so inPage 2 with
                ' inPageCount 0 gives only page 2; inPage 2 with inPageCount 5 on a 4-page file
                ' stops at page 4.
                Dim lastPage As Integer = Math.Min(_gdImaging.GetPageCount(img), inPage + Math.Max(inPageCount, 1) - 1)
                For p As Integer = inPage To lastPage
                    _gdImaging.SelectPage(img, p)
                    ' Enhancements run on a clone of the selected page, leaving the loaded source
                    ' image unchanged; the clone is released once its pixels are added to the PDF.
                    Dim pageImg As Integer = _gdImaging.CreateClonedGdPictureImage(img)
                    PerformZoneEnhancements(pageImg)
                    pdf.AddImageFromGdPictureImage(pageImg, PdfAdvancedImageCompression.PdfAdvancedImageCompressionAuto)
                    _gdImaging.ReleaseGdPictureImage(pageImg)
                Next
                _gdImaging.ReleaseGdPictureImage(img)
                ' All pages ("*") are OCRed into a text layer at the render resolution, with
                ' English data from the folder InitTessOCR uses; any non-OK status returns False
                ' without saving.
                If pdf.OcrPages("*", 1, "eng", ModCCP.App_Path & "ocr", "", GetRenderDPI()) <> GdPictureStatus.OK Then Return False
                Return pdf.SaveToFile(outPDF) = GdPictureStatus.OK
            Catch ex As Exception
                WriteLog("OCRNicomZone: " & ex.Message, 1)
                Return False
            Finally
                ' Closing in Finally runs on every return path, including the early False returns.
                pdf.CloseDocument()
            End Try
        End Function

        ''' <summary>Cleans an OCR zone image as the OCR option properties ask.</summary>
        Public Sub PerformZoneEnhancements(ByVal inImageID As Integer)
            Try
                ' Any of these four options first makes the image bitonal, as the FxBitonal
                ' filters below expect; smoothing alone leaves the colour depth as it is.
                If OCRRemoveGridLines Or OCRRemUnderlines Or OCRDespeckle Or OCRThickenCharacters Then
                    If Not _gdImaging.IsBitonal(inImageID) Then _gdImaging.ConvertTo1BppAT(inImageID)
                End If
                ' Grid-line removal takes precedence: with both options set, lines of both
                ' orientations are removed, which already covers underlines.
                If OCRRemoveGridLines Then
                    _gdImaging.RemoveLines(inImageID, LineRemoveOrientation.Both)
                ElseIf OCRRemUnderlines Then
                    _gdImaging.RemoveLines(inImageID, LineRemoveOrientation.Horizontal)
                End If
                ' Steps run in this order: lines, median smoothing, despeckle, then dilation, so
                ' the dilation thickens only what the earlier steps left.
                If OCRSmooth Then _gdImaging.FxMedian(inImageID, 1)
                If OCRDespeckle Then _gdImaging.FxBitonalDespeckleMore(inImageID, True)
                If OCRThickenCharacters Then _gdImaging.FxBitonalDilate4(inImageID)
            Catch ex As Exception
                ' An error stops the remaining steps, and the image keeps whatever was applied so
                ' far.
                WriteLog("PerformZoneEnhancements: " & ex.Message, 1)
            End Try
        End Sub

        ''' <summary>The confidence of a zone read, 0 when its (regex-filtered) text is empty.</summary>
        Public Function GetOCRConfidence(ByVal inText As String, ByVal inConfidence As Integer) As Integer
            ' Called after regex filtering, so a zone whose rule matched nothing reports 0 even if
            ' the OCR itself was confident.
            If String.IsNullOrEmpty(inText) Then Return 0
            Return inConfidence
        End Function

        ''' <summary>Position and size of the anchor word (MiningProps.AnchorString) in the last OCR.</summary>
        Public Function GDOCRGetAnchorZone(ByRef outLeft As Integer, ByRef outTop As Integer, ByRef outWidth As Integer, ByRef outHeight As Integer) As Boolean
            Try
                ' Needs a held OCR result and a non-empty anchor string; on False the out
                ' parameters are left unchanged.
                If _lastResultId = "" Or String.IsNullOrEmpty(ModuleStartUp.MiningProps.AnchorString) Then Return False
                Dim boxes() As Rectangle = Ocr.Utilities.GetAnchorWordsBoundingBoxes(_lastResultId, ModuleStartUp.MiningProps.AnchorString, _gdOcr)
                If boxes Is Nothing OrElse boxes.Length = 0 Then Return False
                ' Only the first matching anchor box is used; it is kept in _anchorZone as well as
                ' returned.
                _anchorZone = boxes(0)
                outLeft = _anchorZone.Left
                outTop = _anchorZone.Top
                outWidth = _anchorZone.Width
                outHeight = _anchorZone.Height
                Return True
            Catch ex As Exception
                WriteLog("GDOCRGetAnchorZone: " & ex.Message, 1)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Draws the paragraphs, words and anchor words of the last OCR on a viewer and returns
        ''' the id of the anchor ROI region.
        ''' </summary>
        Public Function DisplayBoxes(ByVal inViewer As GdViewer, ByVal inHorizontalRes As Single, ByVal inVerticalRes As Single, ByVal inAnchor As String) As Integer
            Try
                ' Without a held OCR result nothing is drawn and 0 is returned, the same as on
                ' error.
                If _lastResultId = "" Then Return 0
                Return Ocr.Utilities.MarkRegions(inViewer, inAnchor, Ocr.Utilities.GetParagraphsBoundingBoxes(_lastResultId, _gdOcr),
                    Ocr.Utilities.GetAnchorWordsBoundingBoxes(_lastResultId, inAnchor, _gdOcr), Ocr.Utilities.GetWordsBoundingBoxes(_lastResultId, _gdOcr),
                    Nothing, inHorizontalRes, inVerticalRes)
            Catch ex As Exception
                WriteLog("DisplayBoxes: " & ex.Message, 1)
                Return 0
            End Try
        End Function

        ''' <summary>Reads one zone ("OCR:left:top:width:height[:page]", "AOCR-..." shifted by the anchor) of an image.</summary>
        Private Function ReadZone(ByVal inImageID As Integer, ByVal inZone As String, ByVal inEnhance As Boolean, ByRef outConfidence As Integer) As String
            ' Zone format: parts 1 to 4 are left, top, width and height; fields after the fifth
            ' are not read, and Val turns a non-numeric part into 0.
            outConfidence = 0
            Dim parts() As String = Split(inZone, ":")
            If parts.Length < 5 Then Return ""
            Dim zLeft As Integer = CInt(Val(parts(1))), zTop As Integer = CInt(Val(parts(2)))
            ' An AOCR zone is relative to the anchor: "AOCR:20:-10:300:40" with the anchor at
            ' (500, 800) reads from (520, 790).
            If parts(0).ToLower.StartsWith("aocr") Then
                zLeft += ModuleStartUp.MiningProps.AnchorLeft
                zTop += ModuleStartUp.MiningProps.AnchorTop
            End If
            ' Width and height are cut at the image edge: on a 2550-pixel-wide image, left 2400
            ' and width 300 give width 150; a zone entirely outside the image returns an empty
            ' string.
            Dim zWidth As Integer = Math.Min(CInt(Val(parts(3))), _gdImaging.GetWidth(inImageID) - zLeft)
            Dim zHeight As Integer = Math.Min(CInt(Val(parts(4))), _gdImaging.GetHeight(inImageID) - zTop)
            If zWidth <= 0 Or zHeight <= 0 Then Return ""
            ' Negative origins are moved to 0 for the clone.
            Dim clip As Integer = _gdImaging.CreateClonedGdPictureImageArea(inImageID, Math.Max(zLeft, 0), Math.Max(zTop, 0), zWidth, zHeight)
            Try
                If inEnhance Then PerformZoneEnhancements(clip)
                ' The clip is OCRed whole, so the region left by an earlier call is cleared first.
                GDSetOCRROI(0, 0, 0, 0)
                ' Boxed as Object because GDOcrClipboard's ByRef confidence parameter is an
                ' Object.
                Dim conf As Object = 0
                Dim text As String = GDOcrClipboard("", clip, conf, Nothing, GetCharacterSet())
                outConfidence = CInt(conf)
                Return text
            Finally
                ' The clip belongs to this method and is released even when OCR throws.
                _gdImaging.ReleaseGdPictureImage(clip)
            End Try
        End Function

        ''' <summary>
        ''' OCRs the given zones on every page of an image file. Each page's regex results are the
        ''' zone values (filtered by the zone field's regex rule) joined by "|", and its confidence
        ''' the zone confidences. Returns the number of zones read, 0 on error.
        ''' </summary>
        Private Function ReadMiningZones(ByVal inFile As String, ByVal inPageCount As Integer, ByVal inZones() As String, ByVal inEnhance As Boolean, ByVal inProgress As Object) As Integer
            Dim img As Integer = 0
            Dim zonesRead As Integer = 0
            Try
                img = _gdImaging.CreateGdPictureImageFromFile(inFile)
                If img = 0 Then Return 0
                Dim pages As Integer = _gdImaging.GetPageCount(img)
                ' inPageCount caps the pages read, always starting from page 1; 0 reads every
                ' page.
                If inPageCount > 0 Then pages = Math.Min(pages, inPageCount)
                SetProgress(inProgress, 0, pages)
                For p As Integer = 1 To pages
                    ' SelectPage is called only on multipage images.
                    If _gdImaging.GetPageCount(img) > 1 Then _gdImaging.SelectPage(img, p)
                    Dim values As String = "", confs As String = ""
                    For z As Integer = 0 To inZones.Length - 1
                        Dim value As String = "", conf As Integer = 0
                        ' An empty zone, or one of 3 characters or fewer, is not read but still
                        ' adds an empty value and confidence 0, so positions in the joined strings
                        ' match the zone order: zones A, empty, C give "a||c" and "ca|0|cc".
                        If Not String.IsNullOrEmpty(inZones(z)) AndAlso inZones(z).Length > 3 Then
                            value = ReadZone(img, inZones(z), inEnhance, conf)
                            ' Zone z belongs to field z + 1, because field 0 is not a zone (as in
                            ' ReadOCRZones); a field with no regex rule keeps the raw OCR text.
                            Dim fields() As ModuleStartUp.structTextMining = ModuleStartUp.MiningProps.Fields
                            If fields IsNot Nothing AndAlso z + 1 < fields.Length AndAlso Not String.IsNullOrEmpty(fields(z + 1).RegexRule) Then
                                value = GetRegexExpression(fields(z + 1).RegexRule, value)
                                conf = GetOCRConfidence(value, conf)
                            End If
                            ' Counts zones read across all pages, not pages, whether or not any
                            ' text was found.
                            zonesRead += 1
                        End If
                        values &= "|" & value
                        confs &= "|" & conf.ToString
                    Next
                    ' Each page's results are overwritten, not merged, on every run.
                    PageRegexResults(p) = Mid(values, 2)
                    PageConfidence(p) = Mid(confs, 2)
                    SetProgress(inProgress, p, pages)
                Next
            Catch ex As Exception
                WriteLog("ReadOCRMiningZones: " & ex.Message, 1)
                ' On an exception 0 is returned, even if some pages were already stored.
                Return 0
            Finally
                If img <> 0 Then _gdImaging.ReleaseGdPictureImage(img)
            End Try
            Return zonesRead
        End Function

        Public Function ReadOCRMiningZones(ByVal inFile As String, ByVal inPageCount As Integer, ByVal inZone1 As String, ByVal inZone2 As String, ByVal inZone3 As String, Optional ByVal inProgress As Object = Nothing) As Integer
            ' Enhanced read: PerformZoneEnhancements runs on every zone clip.
            Return ReadMiningZones(inFile, inPageCount, New String() {inZone1, inZone2, inZone3}, True, inProgress)
        End Function

        Public Function ReadOCRTessMiningZones(ByVal inFile As String, ByVal inPageCount As Integer, ByVal inZone1 As String, ByVal inZone2 As String, ByVal inZone3 As String, Optional ByVal inProgress As Object = Nothing) As Integer
            ' The same zones without enhancements; each clip is OCRed as cut from the page.
            Return ReadMiningZones(inFile, inPageCount, New String() {inZone1, inZone2, inZone3}, False, inProgress)
        End Function

        ''' <summary>OCRs every zone field of a mining profile on page 1; values and confidences joined by "|".</summary>
        Friend Function ReadOCRZones(ByVal inFile As String, ByVal inMining As ModuleStartUp.MiningDef, ByRef outResults As String, ByRef outConfidence As String) As Boolean
            outResults = ""
            outConfidence = ""
            If inMining.Fields Is Nothing Then Return False
            Dim zones As New List(Of String)
            ' Index 0 is skipped so the list lines up with ReadMiningZones, which maps zone z to
            ' field z + 1.
            For i As Integer = 1 To inMining.Fields.Length - 1
                zones.Add(inMining.Fields(i).zoneLocation)
            Next
            ' Only page 1 is read; the result is False, with the outputs left empty, when no zone
            ' was long enough to read or the read failed.
            If ReadMiningZones(inFile, 1, zones.ToArray, True, Nothing) = 0 Then Return False
            outResults = PageRegexResults(1)
            outConfidence = PageConfidence(1)
            Return True
        End Function

        ''' <summary>
        ''' Renders every page of a PDF, clips the region (pixels at the render resolution) and
        ''' saves the clips as a multipage TIFF.
        ''' </summary>
        Public Function CreateOCRClipfromPDF(ByVal inPDF As GdPicturePDF, ByVal outFile As String, ByVal inLeft As Integer, ByVal inTop As Integer, ByVal inWidth As Integer, ByVal inHeight As Integer, Optional ByVal inProgress As Object = Nothing) As Integer
            Dim tif As Integer = 0
            ' Region coordinates are pixels of the page rendered at GetRenderDPI (200 unless the
            ' session sets one), so they depend on that resolution.
            Dim pages As Integer = inPDF.GetPageCount
            Try
                SetProgress(inProgress, 0, pages)
                For p As Integer = 1 To pages
                    inPDF.SelectPage(p)
                    Dim img As Integer = inPDF.RenderPageToGdPictureImage(GetRenderDPI(), True)
                    Dim clip As Integer = _gdImaging.CreateClonedGdPictureImageArea(img, inLeft, inTop, inWidth, inHeight)
                    _gdImaging.ReleaseGdPictureImage(img)
                    ' The first clip becomes the multipage TIFF handle and is not released
                    ' separately; later clips are appended and released at once, and tif is
                    ' released after saving.
                    If p = 1 Then
                        tif = _gdImaging.TiffCreateMultiPageFromGdPictureImage(clip)
                    Else
                        _gdImaging.TiffAppendPageFromGdPictureImage(tif, clip)
                        _gdImaging.ReleaseGdPictureImage(clip)
                    End If
                    SetProgress(inProgress, p, pages)
                Next
                If tif <> 0 Then
                    _gdImaging.TiffSaveAsMultiPageFile(tif, outFile, TiffCompression.TiffCompressionAUTO)
                    _gdImaging.TiffCloseMultiPageFile(tif)
                    _gdImaging.ReleaseGdPictureImage(tif)
                End If
                ' Returns the PDF page count; a PDF with no pages saves nothing and returns 0.
                Return pages
            Catch ex As Exception
                WriteLog("CreateOCRClipfromPDF: " & ex.Message, 1)
                Return 0
            End Try
        End Function
#End Region

#Region "Regex"
        ''' <summary>The first match of inRule in InValue (group 1 when the match is empty); then tried without spaces.</summary>
        Public Function GetRegexExpression(ByVal inRule As String, ByVal InValue As String) As String
            Try
                ' A Nothing value or rule gives an empty string, and an invalid rule also returns
                ' empty through the Catch.
                If IsNothing(InValue) Or IsNothing(inRule) Then Return ""
                Dim myRegex As New Regex(inRule, ModCCP.SetRegexOptions())
                ' The retry without spaces lets OCR text split by stray spaces match: rule
                ' "AB\d{3}" fails on "AB 123" but matches "AB123".
                For Each candidate As String In New String() {InValue, Replace(InValue, " ", "")}
                    Dim m As Match = myRegex.Match(candidate)
                    ' An empty whole match falls back to group 1: rule "(?=(\d{3}))" on "x123"
                    ' matches empty and returns "123".
                    If m.Success Then Return If(m.Value <> "", m.Value, m.Groups(1).Value)
                Next
                Return ""
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Public Function RegexIsValidPattern(ByVal inPattern As String) As Boolean
            ' Compiled with default options only to test the syntax; RedactMatches escapes any
            ' pattern that fails here.
            If String.IsNullOrEmpty(inPattern) Then Return False
            Try
                Dim r As New Regex(inPattern)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function MatchRegexPattern(ByVal inPattern As String, ByVal inValue As String) As Boolean
            Try
                ' Case-insensitive; an invalid pattern or Nothing input returns False.
                Return Regex.IsMatch(inValue, inPattern, RegexOptions.IgnoreCase)
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function ReplaceSpecialCharacters(ByVal inText As String, Optional ByVal isFolder As Boolean = False) As String
            Return ModCCP.ReplaceSpecialCharacters(inText, isFolder)
        End Function
#End Region

#Region "Conversions"
        ''' <summary>
        ''' Renders every page of a PDF into a multipage TIFF. With inColor False (or PDFSaveIsMono)
        ''' pages are made bitonal (CCITT4), with pdfGreyscale grey. Returns the page count, 0 on error.
        ''' </summary>
        Public Function ConvertPDF2TIF(ByVal inPDF As String, ByVal outTIF As String, ByVal inColor As Boolean, Optional ByVal inProgress As Object = Nothing, Optional ByVal inLabel As Object = Nothing) As Integer
            Dim pdf As New GdPicturePDF
            Dim tif As Integer = 0
            Try
                If pdf.LoadFromFile(inPDF, False) <> GdPictureStatus.OK Then Return 0
                Dim pages As Integer = pdf.GetPageCount
                ' Mono wins over greyscale: inColor True with PDFSaveIsMono True still gives a
                ' bitonal CCITT4 file.
                Dim mono As Boolean = Not inColor Or PDFSaveIsMono
                Dim status As GdPictureStatus = GdPictureStatus.OK
                SetProgress(inProgress, 0, pages)
                For p As Integer = 1 To pages
                    ' inLabel is late bound, so any control with a Text property works.
                    If inLabel IsNot Nothing Then inLabel.Text = "Page " & p.ToString & " of " & pages.ToString
                    pdf.SelectPage(p)
                    Dim img As Integer = pdf.RenderPageToGdPictureImage(GetRenderDPI(), True)
                    If mono Then
                        _gdImaging.ConvertTo1BppAT(img)
                    ElseIf pdfGreyscale Then
                        _gdImaging.ConvertTo8BppGrayScale(img)
                    End If
                    ' The first page image becomes the multipage TIFF handle; later pages are
                    ' appended and their images released at once.
                    If p = 1 Then
                        tif = _gdImaging.TiffCreateMultiPageFromGdPictureImage(img)
                    Else
                        ' Once an append fails, later appends are skipped, the save is skipped and
                        ' 0 is returned.
                        If status = GdPictureStatus.OK Then status = _gdImaging.TiffAppendPageFromGdPictureImage(tif, img)
                        _gdImaging.ReleaseGdPictureImage(img)
                    End If
                    SetProgress(inProgress, p, pages)
                Next
                If tif = 0 Then Return 0
                ' CCITT4 is used only for bitonal pages; colour and grey pages use automatic
                ' compression.
                If status = GdPictureStatus.OK Then status = _gdImaging.TiffSaveAsMultiPageFile(tif, outTIF, If(mono, TiffCompression.TiffCompressionCCITT4, TiffCompression.TiffCompressionAUTO))
                _gdImaging.TiffCloseMultiPageFile(tif)
                _gdImaging.ReleaseGdPictureImage(tif)
                If status <> GdPictureStatus.OK Then Return 0
                Return pages
            Catch ex As Exception
                WriteLog("ConvertPDF2TIF: " & ex.Message, 1)
                Return 0
            Finally
                pdf.CloseDocument()
            End Try
        End Function

        ''' <summary>Saves an image file (all pages) as a PDF; outPageCount receives its page count.</summary>
        Public Function ConvertImageToPDF(ByVal inImage As String, ByVal outPDF As String, ByVal inDPI As Integer, Optional ByRef outPageCount As Integer = 0) As Boolean
            Try
                Dim img As Integer = _gdImaging.CreateGdPictureImageFromFile(inImage)
                If img = 0 Then Return False
                ' outPageCount is set as soon as the image loads, even if the save then fails.
                outPageCount = _gdImaging.GetPageCount(img)
                ' Multipage images go through the multipage TIFF path and single pages through
                ' SaveAsPDF; the file name without its extension is passed as the PDF title.
                If outPageCount > 1 Then
                    _gdImaging.PdfCreateFromMultipageTIFF(img, outPDF, False, Path.GetFileNameWithoutExtension(inImage), "", "", "", "")
                Else
                    _gdImaging.SaveAsPDF(img, outPDF, False, Path.GetFileNameWithoutExtension(inImage), "", "", "", "")
                End If
                ' Success is read from the engine status after the save call.
                Dim ok As Boolean = _gdImaging.GetStat = GdPictureStatus.OK
                _gdImaging.ReleaseGdPictureImage(img)
                Return ok
            Catch ex As Exception
                WriteLog("ConvertImageToPDF: " & ex.Message, 1)
                Return False
            End Try
        End Function

        ''' <summary>Converts an RTF or Word document to PDF.</summary>
        Public Function ConvertRTFDocxtoPDF(ByVal inFile As String, ByVal outPDF As String) As Boolean
            Try
                SautinSoft.Document.DocumentCore.Serial = "YOUR_SAUTINSOFT_SERIAL"
                Dim dc As SautinSoft.Document.DocumentCore = SautinSoft.Document.DocumentCore.Load(inFile)
                dc.Save(outPDF, New SautinSoft.Document.PdfSaveOptions())
                ' Success is judged by the output file existing after Save.
                Return File.Exists(outPDF)
            Catch ex As Exception
                WriteLog("ConvertRTFDocxtoPDF: " & ex.Message, 1)
                Return False
            End Try
        End Function

        Public Function ConvertHTMLtoPDF(ByVal inFile As String, ByVal outPDF As String) As Boolean
            Try
                SautinSoft.Document.DocumentCore.Serial = "YOUR_SAUTINSOFT_SERIAL"
                ' The input is loaded with HTML load options rather than by format detection.
                Dim dc As SautinSoft.Document.DocumentCore = SautinSoft.Document.DocumentCore.Load(inFile, New SautinSoft.Document.HtmlLoadOptions())
                dc.Save(outPDF, New SautinSoft.Document.PdfSaveOptions())
                Return File.Exists(outPDF)
            Catch ex As Exception
                WriteLog("COnvertHTMLtoPDF: " & ex.Message, 1)
                Return False
            End Try
        End Function
#End Region

#Region "PDF search and redaction"
        ''' <summary>Puts the regex matches of a page's text into outText (from index 0); returns their number.</summary>
        Public Function PDFFindinPDF(ByVal inType As String, ByVal inPattern As String, ByVal inPDF As GdPicturePDF, ByVal inPage As Integer, ByRef outText() As String) As Integer
            Try
                inPDF.SelectPage(inPage)
                ' Matching is case-insensitive against the page's extracted text.
                Dim found As MatchCollection = New Regex(inPattern, RegexOptions.IgnoreCase).Matches(inPDF.GetPageText())
                ' The array only grows: ReDim Preserve outText(n) gives n + 1 slots, and a larger
                ' array keeps older entries past the returned count, so callers must read only
                ' that many.
                If outText Is Nothing OrElse outText.Length < found.Count Then ReDim Preserve outText(found.Count)
                For i As Integer = 0 To found.Count - 1
                    outText(i) = found(i).Value
                Next
                Return found.Count
            Catch ex As Exception
                WriteLog("PDFFindinPDF: " & ex.Message, 1)
                Return 0
            End Try
        End Function

        ''' <summary>Adds a list row per regex match of one page, or of all pages; returns the match count.</summary>
        Public Function PDFImageGetRegexHitCount(ByVal inPDF As GdPicturePDF, ByVal inType As String, ByVal inPattern As String, ByVal inPage As Integer, ByRef inListView As ListView, ByVal inAllPages As Boolean, ByVal inWholeWord As Boolean) As Integer
            Dim hits As Integer = 0
            Try
                ' A type containing "gender" always forces whole-word matching.
                If inType.ToLower.Contains("gender") Then inWholeWord = True
                ' The non-capturing group bounds every alternative: "he|she" becomes
                ' "\b(?:he|she)\b", which matches "she" but nothing inside "shelter".
                Dim pattern As String = If(inWholeWord, "\b(?:" & inPattern & ")\b", inPattern)
                ' With inAllPages, pages 1 to the last are read; otherwise only inPage.
                Dim firstPage As Integer = If(inAllPages, 1, inPage)
                Dim lastPage As Integer = If(inAllPages, inPDF.GetPageCount, inPage)
                For p As Integer = firstPage To lastPage
                    inPDF.SelectPage(p)
                    For Each m As Match In New Regex(pattern, RegexOptions.IgnoreCase).Matches(inPDF.GetPageText())
                        AddListRow(inListView, m.Value, inType, p)
                        hits += 1
                    Next
                Next
            Catch ex As Exception
                WriteLog("PDFImageGetRegexHitCount: " & ex.Message, 1)
            End Try
            ' An error ends the scan, and the hits counted so far are returned.
            Return hits
        End Function

        Private Sub AddListRow(ByVal inListView As ListView, ByVal inText As String, ByVal inType As String, ByVal inPage As Integer)
            ' A Nothing list makes this a no-op, which RedactMatches relies on when called without
            ' a list.
            If inListView Is Nothing Then Exit Sub
            Dim lvItem As New ListViewItem(inText)
            lvItem.SubItems.Add(inType)
            lvItem.SubItems.Add(inPage.ToString)
            ' Columns are the matched text, the type, the page and a constant 1; Name is "Pg" &
            ' page & "-" & text, e.g. "Pg3-Smith", and Tag holds the page number.
            lvItem.SubItems.Add("1")
            lvItem.Name = "Pg" & inPage.ToString & "-" & inText
            lvItem.Tag = inPage
            inListView.Items.Add(lvItem)
        End Sub

        ''' <summary>
        ''' Redacts a region (inches from the top-left corner) of a page: "black"/"white" masks
        ''' remove the content (at once when inApply), any other mask draws a translucent highlight.
        ''' </summary>
        Public Sub PDFImageAddRedactRegion(ByVal inPDF As GdPicturePDF, ByVal inMask As String, ByVal inType As String, ByVal inPage As Integer, ByVal inOccurrence As Integer, ByVal inLeft As Single, ByVal inTop As Single, ByVal inWidth As Single, ByVal inHeight As Single, Optional ByVal inApply As Boolean = True)
            Try
                inPDF.SelectPage(inPage)
                ' Coordinates are inches from the page's top-left corner, the same units
                ' RedactText uses.
                inPDF.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitInch)
                inPDF.SetOrigin(PdfOrigin.PdfOriginTopLeft)
                ' The mask name is tested with Contains, so "white" wins when both words appear;
                ' the region is filled with that colour (0 for black, 255 for white).
                If inMask.ToLower.Contains("black") Or inMask.ToLower.Contains("white") Then
                    Dim c As Byte = If(inMask.ToLower.Contains("white"), CByte(255), CByte(0))
                    inPDF.AddRedactionRegion(inLeft, inTop, inWidth, inHeight, c, c, c)
                    ' With inApply False, the region stays queued and is applied by a later
                    ' ApplyRedaction on this PDF, such as the one RedactMatches calls.
                    If inApply Then inPDF.ApplyRedaction()
                Else
                    ' Highlight masks only draw a filled gold rectangle without a border; the
                    ' content underneath stays in the PDF.
                    inPDF.SetFillAlpha(75)
                    inPDF.SetFillColor(Color.Gold)
                    inPDF.DrawRectangle(inLeft, inTop, inWidth, inHeight, True, False)
                End If
            Catch ex As Exception
                WriteLog("PDFImageAddRedactRegion: " & ex.Message, 1)
            End Try
        End Sub

        ''' <summary>Marks every occurrence of a text on a page for black redaction; returns how many were found.</summary>
        Private Function RedactText(ByVal inPDF As GdPicturePDF, ByVal inText As String, ByVal inPage As Integer, ByVal inWholeWord As Boolean) As Integer
            Dim count As Integer = 0
            Dim hitLeft, hitTop, hitWidth, hitHeight As Single
            inPDF.SelectPage(inPage)
            inPDF.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitInch)
            inPDF.SetOrigin(PdfOrigin.PdfOriginTopLeft)
            ' Occurrence count + 1 asks for the next hit each time; the loop ends when a search
            ' fails or at 1000 hits. Regions are only queued here, and the caller applies them.
            While count < 1000 AndAlso inPDF.SearchText(inText, count + 1, False, inWholeWord, True, hitLeft, hitTop, hitWidth, hitHeight)
                inPDF.AddRedactionRegion(hitLeft, hitTop, hitWidth, hitHeight, 0, 0, 0)
                count += 1
            End While
            Return count
        End Function

        ''' <summary>
        ''' Redacts the matches of inPattern (the literal phrase when inPattern is not a valid
        ''' regex) on a page. Returns {occurrences, pattern, phrase}.
        ''' </summary>
        Public Function PDFFindAndReplaceGDPDF(ByVal inPhrase As String, ByVal inPattern As String, ByVal inPDF As GdPicturePDF, ByVal inPage As Integer) As String()
            Dim total As Integer = 0
            Try
                ' Always runs without whole-word matching and without a list.
                total = RedactMatches(inPhrase, inPattern, inPDF, inPage, False, Nothing)
            Catch ex As Exception
                WriteLog("PDFFindAndReplaceGDPDF: " & ex.Message, 1)
            End Try
            ' The count is returned as text; it is 0 after an error.
            Return New String() {total.ToString, inPattern, inPhrase}
        End Function

        ''' <summary>As PDFFindAndReplaceGDPDF, adding a list row per match; returns the number of matches.</summary>
        Public Function PDFFindAndReplaceGDPDFtoListView(ByVal inPhrase As String, ByVal inPattern As String, ByVal inPDF As GdPicturePDF, ByVal inPage As Integer, ByRef inListView As ListView, Optional ByVal inWholeWord As Boolean = False) As Integer
            Try
                Return RedactMatches(inPhrase, inPattern, inPDF, inPage, inWholeWord, inListView)
            Catch ex As Exception
                WriteLog("PDFFindAndReplaceGDPDFtoListView: " & ex.Message, 1)
                Return 0
            End Try
        End Function

        Private Function RedactMatches(ByVal inPhrase As String, ByVal inPattern As String, ByVal inPDF As GdPicturePDF, ByVal inPage As Integer, ByVal inWholeWord As Boolean, ByVal inListView As ListView) As Integer
            ' An empty pattern falls back to the phrase, and a pattern that does not compile is
            ' escaped to a literal: "Smith (Jr" becomes "Smith \(Jr".
            If String.IsNullOrEmpty(inPattern) Then inPattern = inPhrase
            If Not RegexIsValidPattern(inPattern) Then inPattern = Regex.Escape(inPattern)
            inPDF.SelectPage(inPage)
            Dim texts As New List(Of String)
            ' The regex only collects distinct non-blank texts; a text repeated exactly is kept
            ' once, so each text is searched once.
            For Each m As Match In New Regex(inPattern, RegexOptions.IgnoreCase).Matches(inPDF.GetPageText())
                If m.Value.Trim <> "" And Not texts.Contains(m.Value) Then texts.Add(m.Value)
            Next
            Dim total As Integer = 0
            For Each t As String In texts
                ' Each text is then redacted through the PDF text search, so every occurrence of
                ' it on the page is marked.
                Dim n As Integer = RedactText(inPDF, t, inPage, inWholeWord)
                For i As Integer = 1 To n
                    ' One list row is added per redacted occurrence, with inPhrase in the type
                    ' column.
                    AddListRow(inListView, t, inPhrase, inPage)
                Next
                total += n
            Next
            ' Redactions are applied once per call, and only when something was marked.
            If total > 0 Then inPDF.ApplyRedaction()
            Return total
        End Function
#End Region

#Region "Helpers"
        Private Function GetRenderDPI() As Integer
            ' Uses the session's render resolution when it is above 0; otherwise 200 DPI.
            If IRSession.RenderDPI > 0 Then Return IRSession.RenderDPI
            Return 200
        End Function

        Private Function GetImagePageCount(ByVal inFile As String) As Integer
            ' PDFs are recognised only by the .pdf extension and counted with the PDF engine; all
            ' other files are loaded as images.
            If Path.GetExtension(inFile).ToLower = ".pdf" Then
                Dim pdf As New GdPicturePDF
                pdf.LoadFromFile(inFile, False)
                Dim n As Integer = pdf.GetPageCount
                pdf.CloseDocument()
                Return n
            End If
            Dim img As Integer = _gdImaging.CreateGdPictureImageFromFile(inFile)
            If img = 0 Then Return 0
            Dim pages As Integer = _gdImaging.GetPageCount(img)
            _gdImaging.ReleaseGdPictureImage(img)
            ' A loaded image counts as at least one page; a file that fails to load gives 0, so
            ' ReadBarcodes reads no page.
            Return Math.Max(pages, 1)
        End Function

        ''' <summary>Moves a ProgressBar or ToolStripProgressBar, when one is given.</summary>
        Private Shared Sub SetProgress(ByVal inBar As Object, ByVal inValue As Integer, ByVal inMax As Integer)
            Try
                ' Or evaluates both tests; a missing bar or a non-positive maximum does nothing.
                If inBar Is Nothing Or inMax <= 0 Then Exit Sub
                inBar.Maximum = inMax
                ' Maximum is set before Value, and Value is clamped, so Value never exceeds the
                ' range; any late-binding error, such as from an object without these members, is
                ' swallowed.
                inBar.Value = Math.Min(inValue, inMax)
            Catch ex As Exception
            End Try
        End Sub
#End Region
    End Class
End Namespace
