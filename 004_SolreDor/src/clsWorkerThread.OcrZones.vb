Imports System.Threading
Imports Microsoft.SharePoint.Client
Imports System.Net.Mail
Imports System.IO
Imports System.Text.RegularExpressions
Imports SolreDor.Ocr.Document
Imports GdPicture14
Imports KellermanSoftware

Partial Public Class clsWorkerThread

    Public Function GetQualityofBlock(ByRef inBlock As Integer, ByVal Inword As String) As Integer
        Try
            Dim wordline As Integer
            Dim RowText As String
            Dim BlkRowWrdTxt As String
            Dim WordQual As Integer
            Dim wQual As Integer
            Dim rtnQual As Integer = 0
            Dim wordcnt As Integer = 0
            Dim inString As Boolean
            inString = False
            rtnQual = 0
            ' A value with no space is treated as a single word to find. A value containing a
            ' space averages every word in the block.
            If Inword.Contains(" ") = False Then
                inString = True
            End If
            If wordcnt > 4000 Then
                wordcnt = 1
            End If
            WordQual = 99 'max confidence we want to cache
            BlkRowWrdTxt = ""
            wordline = IROCR(_ThreadId).Blk_getLineCnt(inBlock)
            RowText = ""
            If inString = True Then 'match entire line to first found instance of the supplied string
                For linecnt As Integer = 0 To wordline - 1
                    IROCR(_ThreadId).Blk_getLineText(inBlock, linecnt, RowText)
                    Dim linewords As Integer = IROCR(_ThreadId).Blk_GetWordCnt(inBlock, linecnt)
                    For rowcnt As Integer = 0 To linewords - 1
                        IROCR(_ThreadId).Blk_getWordText(inBlock, linecnt, rowcnt, BlkRowWrdTxt)
                        ' The comparison is case-insensitive, and only the first match on each
                        ' line is counted.
                        If BlkRowWrdTxt.ToLower = Inword.ToLower Then
                            wQual = IROCR(_ThreadId).Blk_getWordQual(inBlock, linecnt, rowcnt)
                            If wQual < WordQual Then
                                WordQual = wQual
                            End If
                            rtnQual = rtnQual + wQual
                            wordcnt += 1 'count one matched word per line
                            Exit For 'found the word
                        End If
                    Next
                Next
            Else 'match each word of the entire block
                For linecnt As Integer = 0 To wordline - 1
                    IROCR(_ThreadId).Blk_getLineText(inBlock, linecnt, RowText)
                    For rowcnt As Integer = 0 To CInt(IROCR(_ThreadId).Blk_GetWordCnt(inBlock, linecnt)) - 1
                        wQual = IROCR(_ThreadId).Blk_getWordQual(inBlock, linecnt, rowcnt)
                        If wQual < WordQual Then
                            WordQual = wQual
                        End If
                        rtnQual = rtnQual + wQual
                        wordcnt += 1
                    Next
                Next
            End If
            'average out the confidence levels accross the block
            If wordcnt > 0 Then rtnQual = rtnQual / wordcnt
            ' A value above 101 is out of range for a confidence and is reported as 0.
            If rtnQual > 101 Then 'Confidence returned is broken!
                rtnQual = 0
            End If
            GetQualityofBlock = rtnQual
        Catch ex As Exception
            NotifyError("    getqualityblock:" + ex.Message)
            GetQualityofBlock = 0
        End Try
    End Function
    ''' <summary>
    ''' A handle of 0 means the object was never created. The image, OCR and config objects are
    ''' destroyed before the engine is uninitialized, and errors are swallowed so shutdown never
    ''' throws.
    ''' </summary>
    Public Sub CloseOCRThread()
        Try
            WriteThreadLog("CloseOCRThread:", 3)
            NotifyProgress("    Closing OCR thread" + _ThreadId.ToString)
            If IRImgObj(_ThreadId) <> 0 Then
                IROCR(_ThreadId).Img_Destroy(IRImgObj(_ThreadId))
            End If
            If IRocrObj(_ThreadId) <> 0 Then
                IROCR(_ThreadId).ocr_Destroy(IRocrObj(_ThreadId))
            End If
            If IRCFGObj(_ThreadId) <> 0 Then
                IROCR(_ThreadId).Cfg_Destroy(IRCFGObj(_ThreadId))
            End If
            IROCR(_ThreadId).Engine_Uninitialize()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub MergePDF(ByVal strSourcePDF As String, ByVal strAppendPDF As String)
        Try
            With New GdPicture14.GdPicturePDF()
                ' The merged result overwrites strSourcePDF, with the source pages first and
                ' the appended pages after them.
                Dim mergedPDF As String = System.IO.Path.GetTempFileName()
                Dim mergeStatus As GdPictureStatus = .MergeDocuments(New String() {strSourcePDF, strAppendPDF}, mergedPDF)
                .CloseDocument()
                .Dispose()
                If mergeStatus = GdPictureStatus.OK Then
                    System.IO.File.Copy(mergedPDF, strSourcePDF, True)
                    NotifyStatus("  Saved to " + System.IO.Path.GetFileName(strSourcePDF))
                Else
                    NotifyError("  MergePDF Error converting to PDF " + mergeStatus.ToString())
                End If
                System.IO.File.Delete(mergedPDF)
            End With
        Catch ex As Exception
            NotifyError("  MergePDF Error converting to PDF " + Err.Description)
        End Try
    End Sub
    ''' <summary>
    ''' The return type is String, so callers get the text "True" or "False" rather than a
    ''' Boolean.
    ''' </summary>
    Private Function StoreOCRZoneFiles(ByVal inFile As String, ByVal pagecount As Integer, ByRef inFields() As structTextMining) As String
        Dim srcLoaded, zoneLoaded As Boolean
        Try
            Dim zoneTop As Single
            Dim zoneLeft As Single
            Dim zoneWidth As Single
            Dim zoneHeight As Single

            Dim intPage As Integer = 1
            Dim zonestring As String = ""
            Dim zoneFieldMatch As Boolean
            Dim fieldinstance As Integer

            Dim zoneLeftAnchor As Integer = 0
            Dim zoneTopAnchor As Integer = 0
            Dim isString() As String
            Dim tiffFileName As String
            Dim rotatename As String

            Dim nzoneLeft, nZoneTop, nZoneWidth, nZoneHeight As Integer
            Dim nMatchcount As Integer
            Dim nPage As Integer
            Dim nFieldNum As Integer
            ' Fields(1) must hold at least five colon-separated parts, or this throws before
            ' any zone is written.
            isString = Split(MiningProps(_ThreadId).Fields(1).zoneLocation, ":")
            zoneLeft = CDbl(Trim(isString(1)))
            zoneTop = CDbl(Trim(isString(2)))
            zoneWidth = CDbl(Trim(isString(3)))
            zoneHeight = CDbl(Trim(isString(4)))
            zoneLeftAnchor = ModuleStartUp.MiningPropsArray(_ThreadId).AnchorLeft
            zoneTopAnchor = ModuleStartUp.MiningPropsArray(_ThreadId).AnchorTop
            ThreadImage(_ThreadId) = _gdPictureImaging(_ThreadId).CreateGdPictureImageFromFile(inFile)
            srcLoaded = True
            For fieldinstance = 1 To 5
                zonestring = inFields(fieldinstance).zoneLocation
                If zonestring.Length() > 0 Then
                    ' The Single zone variables pass through the ByRef Integer parameters by
                    ' copy-in/copy-out, so they come back as whole numbers and overwrite the
                    ' Fields(1) values parsed above.
                    GetZoneLocations(inFields(fieldinstance).zoneLocation, zoneLeft, zoneTop, zoneWidth, zoneHeight, intPage, zoneLeftAnchor, zoneTopAnchor)
                    Split(zonestring, ":")
                    'Now keep this as our original image reference, but get this zone out and save it.
                    _gdPictureImaging(_ThreadId).SelectPage(ThreadImage(_ThreadId), intPage)
                    Dim width As Double = _gdPictureImaging(_ThreadId).GetWidth(ThreadImage(_ThreadId))
                    Dim pageheight As Double = _gdPictureImaging(_ThreadId).GetHeight(ThreadImage(_ThreadId))
                    If width < zoneLeft Then
                        NotifyError("   Warning, OCR zone location is out of the pages boundary: Page" & intPage.ToString + ":" + System.IO.Path.GetFileName(inFile))
                    End If
                    ImageID(_ThreadId) = _gdPictureImaging(_ThreadId).CreateClonedGdPictureImageArea(ThreadImage(_ThreadId), zoneLeft, zoneTop, zoneWidth, zoneHeight)
                    zoneLoaded = True

                    ' Example: thread 2, page 1, field 3 gives Thread2\Page1Zone3.tif under
                    ' the temp path. The Thread folder must already exist, and a later run
                    ' overwrites files with the same page and zone.
                    rotatename = "Thread" + _ThreadId.ToString + "\Page" + intPage.ToString() + "Zone" + fieldinstance.ToString() + ".tif"
                    _gdPictureImaging(_ThreadId).SaveAsTIFF(ImageID(_ThreadId), ModCCP.Temp_Path() + "\" + rotatename, TiffCompression.TiffCompressionCCITT4)
                    ' Each cloned zone is closed and released on every pass, and the source
                    ' page is released once after the loop.
                    _gdPictureImaging(_ThreadId).TiffCloseMultiPageFile(ImageID(_ThreadId))
                    _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(ImageID(_ThreadId))
                    zoneLoaded = False
                End If
            Next
            _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(ThreadImage(_ThreadId))
            srcLoaded = False

            Return True
        Catch ex As Exception
            Dim errMessage As New System.Diagnostics.StackTrace(ex, True)
            ' The frame's line number is 0 when no symbol file is present.
            NotifyError("   StoreOCRZoneFiles:" + errMessage.GetFrame(0).GetFileLineNumber().ToString() + ex.Message)
            If zoneLoaded Then _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(ImageID(_ThreadId))
            If srcLoaded Then _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(ThreadImage(_ThreadId))
            Return False
        End Try

    End Function
    Private Function ReadPDFTextMiningZones(ByVal inFileName As String, ByRef pagecount As Integer, ByRef inFields() As structTextMining, ByRef strOCRConfidence As String) As Boolean
        Dim gdPicturePDF As New GdPicture14.GdPicturePDF()
        Try
            WriteThreadLog("ReadPDFTextMiningZones:", 3)

            Dim zoneTop() As Integer
            Dim zoneLeft() As Integer
            Dim zoneWidth() As Integer
            Dim zoneHeight() As Integer

            Dim intPage As Integer
            Dim zonestring As String = ""
            Dim zoneFieldMatch As Boolean
            Dim fieldinstance As Integer

            ReDim zoneTop(_ThreadId)
            ReDim zoneLeft(_ThreadId)
            ReDim zoneWidth(_ThreadId)
            ReDim zoneHeight(_ThreadId)
            Dim isString() As String
            Dim zonecount As Integer
            Dim MatchCnt() As Integer
            Dim matchloc() As Integer
            Dim matchquality() As Integer

            ReDim MatchCnt(5)
            ReDim matchloc(5)
            ReDim matchquality(5)
            Dim nzoneLeft, nZoneWidth, nZoneHeight As Integer
            Dim nMatchcount As Integer
            Dim nPage As Integer
            Dim nFieldNum As Integer
            Dim whitelist As String
            whitelist = ""
            If _OCRisNumeric = True Then
                whitelist = whitelist + "0123456789"
            End If
            If _OCRisLower = True Then
                whitelist = whitelist + "abcdefghijklmnopqrstuvwxyz"
            End If
            If _OCRisUpper = True Then
                whitelist = whitelist + "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
            End If
            If _OCRisOther = True Then
                whitelist = whitelist + "!@#$%^&*()-_=+;:,.<>/?`~'"""
            End If
            If Me._OCRSpecialChars <> "" Then
                whitelist = whitelist + Me._OCRSpecialChars
            End If
            gdPicturePDF.LoadFromFile(inFileName, False)
            gdPicturePDF.GetStat()
            pagecount = gdPicturePDF.GetPageCount()

            Dim scaleX, scaleY As Single
            Dim scaleLeft, scaleTop, scaleWidth, scaleHeight As Single
            Dim r As Double = ModCCP.IRSession.RenderDPI
            Dim TotalPageInPDF As Double
            ' Only the page current after loading is rendered, and the loop below runs for
            ' page 1 only, so zones are checked on the first page alone.
            Dim PDFImageID As Integer = gdPicturePDF.RenderPageToGdPictureImage(r, True, 0)
            Dim zone As Integer
            Dim pageCnt As Integer
            For pageCnt = 1 To 1
                threadPages(pageCnt).RegexResults = ""
                threadPages(pageCnt).Confidence = ""
                threadPages(pageCnt).TesseractConfidence = ""
                threadPages(pageCnt).LanmeRixConfidence = ""
                threadPages(pageCnt).TesseractOCR = ""
                threadPages(pageCnt).LanmeRixOCR = ""
                threadPages(pageCnt).OCRText = ""
                gdPicturePDF.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitPoint) 'Set the "MeasurementUnit" to point.
                ' Both ratios are read while the unit is Point, as the zone areas below are.
                ' Example: a 612-point-wide page rendered 1700 pixels wide gives 0.36, so
                ' a zone left of 500 pixels maps to 180 points.
                scaleX = gdPicturePDF.GetPageWidth() / GDImaging.GetWidth(PDFImageID) 'Calculate the ratio between the image dpi and Point unit : ex 96dpi (X axe) -> 72Point = 1.3
                scaleY = gdPicturePDF.GetPageHeight() / GDImaging.GetHeight(PDFImageID)

                ' inFields must have an upper bound of at least 9 here, and at least 5 in
                ' StoreOCRZoneFiles.
                For zone = 1 To 9
                    zonestring = inFields(zone).zoneLocation
                    ' Each zone string longer than 3 characters adds exactly one "100|" (text
                    ' found) or "0|" entry, in zone order 1 to 9. Entries are appended to
                    ' whatever strOCRConfidence already holds.
                    If zonestring.Length > 3 Then
                        'get the zone location starts
                        nzoneLeft = ModDB.GetZoneItem(zonestring, 1)
                        Dim nZoneTop As Integer = ModDB.GetZoneItem(zonestring, 2)
                        zoneWidth(_ThreadId) = ModDB.GetZoneItem(zonestring, 3)
                        zoneHeight(_ThreadId) = ModDB.GetZoneItem(zonestring, 4)
                        scaleLeft = nzoneLeft * scaleX 'Calculate the Left Point.
                        scaleTop = nZoneTop * scaleY 'Calculate the Top Point.
                        scaleWidth = zoneWidth(_ThreadId) * scaleX 'Calculate the Width Point.
                        scaleHeight = zoneHeight(_ThreadId) * scaleY 'Calculate the Height Point.
                        gdPicturePDF.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitPoint)
                        Dim zoneText As String = gdPicturePDF.GetPageTextArea(scaleLeft, scaleTop, scaleWidth, scaleHeight)
                        If zoneText.Length > 0 Then
                            strOCRConfidence = strOCRConfidence & "100|"
                            threadPages(pageCnt).Confidence &= "100|"
                        Else
                            strOCRConfidence = strOCRConfidence & "0|"
                            threadPages(pageCnt).Confidence &= "0|"
                        End If
                        threadPages(pageCnt).RegexResults &= zoneText & "|"
                    End If
                Next
                NotifyStatus("   Page " & pageCnt.ToString & ":" & threadPages(pageCnt).RegexResults + ",(" + threadPages(pageCnt).Confidence + ")")
            Next
            GDImaging.ReleaseGdPictureImage(PDFImageID)
            gdPicturePDF.CloseDocument()
            gdPicturePDF.Dispose()
            Return True
        Catch ex As Exception
            Dim exStackTrace As New System.Diagnostics.StackTrace(ex, True)
            NotifyError("   ReadPDFTextMiningZones:" + exStackTrace.GetFrame(0).GetFileLineNumber().ToString + ex.Message)
            gdPicturePDF.CloseDocument()
            gdPicturePDF.Dispose()
            Return False
        End Try
    End Function
    Public Sub PerformOCRPageEnhancements(ByVal InID As Integer)
        Try
            Dim h, w As Integer
            w = _gdPictureImaging(_ThreadId).GetWidth(InID) 'zone_Right
            h = _gdPictureImaging(_ThreadId).GetHeight(InID) 'zone_Height
            If DocTypePropsArray(_ThreadId).enhanceProps.PerformAdaptiveBinarization = True Or DocTypePropsArray(_ThreadId).enhanceProps.RemoveSpeckles = True Then
                ' AdvSensitivity is stored as a percentage. For example, 35 is passed as 0.35.
                _gdPictureImaging(_ThreadId).ConvertTo1BppSauvola(InID, DocTypePropsArray(_ThreadId).enhanceProps.AdvSensitivity / 100, DocTypePropsArray(_ThreadId).enhanceProps.AdvThreshold, DocTypePropsArray(_ThreadId).enhanceProps.AdvSmoothKernel)
            End If
            ' The bitonal despeckle follows the Sauvola conversion, which yields a 1-bpp
            ' image.
            If DocTypePropsArray(_ThreadId).enhanceProps.RemoveSpeckles = True Then
                _gdPictureImaging(_ThreadId).FxBitonalDespeckleAdvanced(InID, DespeckleType.DespeckleTypeSpeckle, DocTypeProps.enhanceProps.DespeckleStrength)
            End If

            WriteThreadLog("    PerformOCRPageEnhancments: " & "H=" & h.ToString & ",W=" & w.ToString & " AutoCrop=" +
           DocTypePropsArray(_ThreadId).enhanceProps.AutoCrop.ToString & " Straighten=" & DocTypePropsArray(_ThreadId).enhanceProps.StraightenPage.ToString, 3)
        Catch ex As Exception
        End Try
    End Sub
    Public Sub PerformOCRZoneEnhancements(ByVal InID As Integer)
        Try
            Dim h, w As Integer

            Dim eProps As EnhancementDef
            eProps = DocTypePropsArray(_ThreadId).enhanceProps
            w = _gdPictureImaging(_ThreadId).GetWidth(InID) 'zone_Right
            h = _gdPictureImaging(_ThreadId).GetHeight(InID) 'zone_Height
            ' Binarization is also forced when zone despeckling is on, so the bitonal
            ' despeckle calls below receive the 1-bpp output of the Sauvola step.
            If eProps.PerformAdaptiveBinarization = True Or eProps.ZoneRemoveSpeckles = True Then
                _gdPictureImaging(_ThreadId).ConvertTo1BppSauvola(InID, eProps.AdvSensitivity / 100, eProps.AdvThreshold, eProps.AdvSmoothKernel)
            End If
            If eProps.ZoneRemoveLines = True Then
                _gdPictureImaging(_ThreadId).RemoveLines(InID, LineRemoveOrientation.LineRemoveOrientationMixed, -1, 20, 40, 9, True)
            End If
            If eProps.ZoneSmoothEdges = True Then
                _gdPictureImaging(_ThreadId).FxMedian(InID, 1)
            End If
            If eProps.ZoneRemoveSpeckles = True Then
                _gdPictureImaging(_ThreadId).FxBitonalDespeckleAdvanced(InID, DespeckleType.DespeckleTypeSpeckle, DocTypeProps.enhanceProps.DespeckleStrength)
                _gdPictureImaging(_ThreadId).FxBitonalVigorousDespeckle(InID, True)
                _gdPictureImaging(_ThreadId).FxBitonalDespeckleMore(InID, True)
            End If


            ' Dilation runs after despeckling, so specks that were removed are not thickened
            ' first.
            If eProps.ZoneThickenCharacters = True Then
                _gdPictureImaging(_ThreadId).FxBitonalDilate4(InID)
            End If
            WriteThreadLog("    PerformOCRZoneEnhancments: " & "H=" & h.ToString & ",W=" & w.ToString + " Despeckle=" + eProps.ZoneRemoveSpeckles.ToString _
                           & " RemLines=" & eProps.ZoneRemoveLines.ToString & " Smooth=" & eProps.ZoneSmoothEdges.ToString, 3)
        Catch ex As Exception
        End Try
    End Sub
    Private Sub GetZoneLocations(ByVal zonestring As String, ByRef zoneLeft As Integer, ByRef zoneTop As Integer, ByRef zonewidth As Integer, ByRef zoneheight As Integer, ByRef zonePage As Integer, ByVal aLeft As Integer, ByVal aTop As Integer)
        Try
            Dim isString() As String
            isString = Split(zonestring, ":")
            ' Zone strings read as tag:left:top:width:height with an optional sixth page part.
            ' With fewer than five parts this throws, and the error is passed on to the caller
            ' unless the string is too short to be a zone (3 characters or less), which callers skip.
            zoneLeft = CDbl(Trim(isString(1)))
            zoneTop = CDbl(Trim(isString(2)))
            zonewidth = CDbl(Trim(isString(3)))
            zoneheight = CDbl(Trim(isString(4)))
            Dim strPageNum As String = ""

            'Adjust zone for Anchor offset
            If isString(0).ToLower.StartsWith("aocr") Then
                zoneTop = zoneTop + aTop
                zoneLeft = zoneLeft + aLeft
            End If

            'Get Page Number (is Provided)
            If isString.Length = 6 Then
                strPageNum = Trim(isString(5))
                If strPageNum.ToLower.StartsWith("last") Then
                    ' A page part starting with "last" maps to page 99. Any non-numeric page
                    ' part falls back to page 1.
                    zonePage = 99
                ElseIf IsNumeric(strPageNum) Then
                    zonePage = CInt(strPageNum)
                Else
                    zonePage = 1
                End If
            Else
                zonePage = 1
            End If

            ' Clamping happens after the anchor shift, so a negative configured offset cannot
            ' push the zone off the top or left edge.
            If zoneLeft < 0 Then zoneLeft = 0
            If zoneTop < 0 Then zoneTop = 0
        Catch ex As Exception
            If zonestring.Length > 3 Then Throw
        End Try
    End Sub
    Private Sub GetAnchorPoint(ByRef inMiningProp As MiningDef, ByVal zone1string As String, ByVal ImageID As Integer)
        Try
            Dim anchorleft As Integer = 0
            Dim anchortop As Integer = 0
            Dim h, w As Integer
            Dim hres As Integer
            Dim vres As Integer
            Dim sw As New Stopwatch
            ' The anchor is reset first, so a non-anchored zone or a word not found yields a
            ' zero offset in GetZoneLocations.
            inMiningProp.AnchorLeft = 0
            inMiningProp.AnchorTop = 0

            If zone1string.ToLower.StartsWith("aocr") Then
                inMiningProp.AnchorString = GetAnchorString(zone1string)
                w = _gdPictureImaging(_ThreadId).GetWidth(ImageID) 'zone_Right
                h = _gdPictureImaging(_ThreadId).GetHeight(ImageID) 'zone_Height
                hres = _gdPictureImaging(_ThreadId).GetHorizontalResolution(ImageID)
                vres = _gdPictureImaging(_ThreadId).GetVerticalResolution(ImageID)
                NotifyStatus("   OCRing for Zone Anchor Word")
                Dim whitelist As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789()-',"
                _document(_ThreadId).ImageId = ImageID
                ' The search area is fixed at 1000 pixels down, covering the left third of the
                ' width and one fifth of the height.
                inMiningProp.AnchorROI.X = 0
                inMiningProp.AnchorROI.Y = 1000
                inMiningProp.AnchorROI.Height = h / 5
                inMiningProp.AnchorROI.Width = w / 3
                SetGDROI(inMiningProp.AnchorROI)
                SetOcrParameters(whitelist)
                sw.Start()
                _document(_ThreadId).OcrResultId = _gdPictureOcr(_ThreadId).RunOCR()
                sw.Stop()

                For rowcount As Integer = 0 To _gdPictureOcr(_ThreadId).GetWordCount(_document(_ThreadId).OcrResultId) - 1
                    ' The comparison is case-insensitive, and the first matching word in OCR
                    ' order sets the anchor.
                    If _gdPictureOcr(_ThreadId).GetWordValue(_document(_ThreadId).OcrResultId, rowcount).ToLower = inMiningProp.AnchorString.ToLower Then
                        anchortop = _gdPictureOcr(_ThreadId).GetWordTop(_document(_ThreadId).OcrResultId, rowcount)
                        anchorleft = _gdPictureOcr(_ThreadId).GetWordLeft(_document(_ThreadId).OcrResultId, rowcount)
                        inMiningProp.AnchorLeft = anchorleft
                        inMiningProp.AnchorTop = anchortop
                        Exit For
                    End If
                Next
                _document(_ThreadId).DiscardOcrResult()

            End If
        Catch ex As Exception
        End Try

    End Sub
End Class
