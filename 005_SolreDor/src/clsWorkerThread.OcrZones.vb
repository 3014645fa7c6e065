Imports System.IO
Imports GdPicture14
Imports System.Threading
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports RestSharp

Partial Public Class clsWorkerThread


    Public Function GetQualityofBlock(ByRef inBlock As Integer, Inword As String) As Integer
        Try

            Dim fullBlock As Boolean = False
            Dim TotalWordCount As Integer = 0
            Dim TotalQuality As Integer = 0
            TotalWordCount = Regex.Matches(Inword, "\S+").Count
            If Not (Inword.Contains(" ")) Then
                fullBlock = True
                TotalWordCount = 0
            End If
            If TotalWordCount > 4000 Then
                TotalWordCount = 1
            End If

            Dim Quality As Integer
            Dim TopQuality As Integer = 99

            Dim Blockword As String = ""

            Dim LineCnt As Integer = IROCR(_ThreadId).Blk_getLineCnt(inBlock)
            Dim LineText As String = ""
            ' With no space in Inword, only words equal to or starting with Inword count, ignoring
            ' case. Only the first such word on each line counts, and the matches are averaged.
            If fullBlock = True Then

                For line = 0 To LineCnt - 1
                    IROCR(_ThreadId).Blk_getLineText(inBlock, line, LineText)
                    Dim WordCnt As Integer = IROCR(_ThreadId).Blk_GetWordCnt(inBlock, line)
                    For breakcnt = 0 To WordCnt - 1
                        IROCR(_ThreadId).Blk_getWordText(inBlock, line, breakcnt, Blockword)
                        'for full block search reading, search block for fullword before removing white space
                        If Blockword.ToLower = Inword.ToLower Or Blockword.ToLower.StartsWith(Inword.ToLower) Then
                            Quality = IROCR(_ThreadId).Blk_getWordQual(inBlock, line, breakcnt)

                            If Quality < TopQuality Then
                                TopQuality = Quality
                            End If
                            TotalQuality += Quality
                            TotalWordCount = TotalWordCount + 1

                            Exit For
                        End If
                    Next


                Next
            Else
                'item search mining where whitespace delimting items within a zone.If block completely read, then text within else expression is still block
                TotalWordCount = 0
                For line = 0 To LineCnt - 1
                    IROCR(_ThreadId).Blk_getLineText(inBlock, line, LineText)
                    Dim WordCnt As Integer = IROCR(_ThreadId).Blk_GetWordCnt(inBlock, line)
                    For breakcnt = 0 To WordCnt - 1
                        Quality = IROCR(_ThreadId).Blk_getWordQual(inBlock, line, breakcnt)
                        If Quality < TopQuality Then
                            TopQuality = Quality
                        End If
                        TotalQuality += Quality
                        TotalWordCount = TotalWordCount + 1

                    Next

                Next
            End If
            ' / is floating division and storing it back in an Integer rounds to nearest, half to
            ' even: 250 / 3 = 83.33 gives 83. With nothing counted the result is 0.
            If TotalWordCount = 0 Then TotalWordCount = 1
            TotalQuality = TotalQuality / TotalWordCount

            ' Averages above 101 are reported as 0, the same value the catch returns.
            If TotalQuality > 101 Then
                TotalQuality = 0

            End If
            GetQualityofBlock = TotalQuality
        Catch ex As Exception
            NotifyError("    getqualityblock:" + ex.Message)
            Return 0
        End Try
    End Function


    ''' <summary>
    ''' Releases this worker's image, recognition and config handles while the engine is still
    ''' initialised, then uninitialises it. A zero handle was never created and is skipped. Failures
    ''' are ignored, so the call always returns.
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


    ''' <summary>
    ''' The merged result is written over strSourcePDF, with strAppendPDF's pages after its own.
    ''' </summary>
    Public Sub MergePDF(ByVal strSourcePDF As String, ByVal strAppendPDF As String)

        Try
            Dim GdpObj As GdPicture14.GdPicturePDF = New GdPicture14.GdPicturePDF
            Dim strArrayPDFs(1) As String
            strArrayPDFs(0) = strSourcePDF
            strArrayPDFs(1) = strAppendPDF

            Dim mergedPDF As String = System.IO.Path.GetTempFileName()
            Dim mergeStatus As GdPicture14.GdPictureStatus = GdpObj.MergeDocuments(strArrayPDFs, mergedPDF)
            GdpObj.CloseDocument()
            GdpObj.Dispose()
            If mergeStatus = GdPicture14.GdPictureStatus.OK Then
                System.IO.File.Copy(mergedPDF, strSourcePDF, True)
                NotifyStatus("  Saved to " + System.IO.Path.GetFileName(strSourcePDF))
            Else
                NotifyError("  MergePDF Error converting to PDF " + mergeStatus.ToString())
            End If
            System.IO.File.Delete(mergedPDF)
        Catch ex As Exception
            NotifyError("  MergePDF Error converting to PDF " + Err.Description)
        End Try
    End Sub
    ''' <summary>
    ''' Cuts each non-empty zone in inFields(1) to inFields(5) out of inFile and saves it as
    ''' Temp_Path\Thread&lt;id&gt;\Page&lt;n&gt;Zone&lt;i&gt;.tif. The Boolean result reaches the
    ''' caller as the text "True" or "False".
    ''' </summary>
    Private Function StoreOCRZoneFiles(ByVal inFile As String, ByVal pagecount As Integer, ByRef inFields() As ModuleStartUp.structTextMining) As String
        Dim tiffZoneFile As String
        Dim ZoneTop, ZoneLeft, ZoneWidth, ZoneHeight As Single
        Dim PageCnt As Integer = 1
        Dim srcLoaded, zoneLoaded As Boolean
        Try

            Dim i As Integer = 1
            Dim zoneResults As String = ""
            Dim zoneArray As String()
            Dim aLeft = 0
            Dim aTop = 0
            ' These are start values only; GetZoneLocations replaces them for each zone. A
            ' location with fewer than five ':' fields throws here and the function returns
            ' "False".
            zoneArray = Split(MiningProps(_ThreadId).Fields(1).zoneLocation, ":")
            ZoneLeft = Trim(zoneArray(1))
            ZoneTop = Trim(zoneArray(2))
            ZoneWidth = Trim(zoneArray(3))
            ZoneHeight = Trim(zoneArray(4))
            aLeft = MiningProps(_ThreadId).AnchorLeft
            aTop = MiningProps(_ThreadId).AnchorTop
            ThreadImage(_ThreadId) = _gdPictureImaging(_ThreadId).CreateGdPictureImageFromFile(inFile)
            srcLoaded = True
            ' Only page 1 is cut unless SplitFiles is set.
            If Not (MiningProps(_ThreadId).SplitFiles) Then
                pagecount = 1
            End If
            For PageCnt = 1 To pagecount

                For i = 1 To 5
                    zoneResults = inFields(i).zoneLocation
                    If zoneResults.Length > 0 Then

                        ' A sixth field in the zone string sets zonePage, and with it the page
                        ' selected below but not the loop position. "last" gives 99, taken as the
                        ' image's last page, and a number gives that page.
                        Dim zonePage As Integer = PageCnt
                        GetZoneLocations(inFields(i).zoneLocation, ZoneLeft, ZoneTop, ZoneWidth, ZoneHeight, zonePage, aLeft, aTop)
                        If zonePage = 99 Then zonePage = _gdPictureImaging(_ThreadId).GetPageCount(ThreadImage(_ThreadId))


                        zoneArray = Split(zoneResults, ":")

                        _gdPictureImaging(_ThreadId).SelectPage(ThreadImage(_ThreadId), zonePage)
                        Dim w As Double = _gdPictureImaging(_ThreadId).GetWidth(ThreadImage(_ThreadId))
                        Dim h As Double = _gdPictureImaging(_ThreadId).GetHeight(ThreadImage(_ThreadId))
                        ' Only the left edge is checked, and only a warning is logged; the zone is
                        ' still cloned.
                        If w < ZoneLeft Then
                            NotifyError("   Warning, OCR zone location is out of the pages boundary: Page" + PageCnt.ToString + ":" + Path.GetFileName(inFile))
                        End If
                        ImageID(_ThreadId) = _gdPictureImaging(_ThreadId).CreateClonedGdPictureImageArea(ThreadImage(_ThreadId), ZoneLeft, ZoneTop, ZoneWidth, ZoneHeight)
                        zoneLoaded = True

                        tiffZoneFile = "Thread" + _ThreadId.ToString + "\Page" + PageCnt.ToString + "Zone" + i.ToString + ".tif"
                        ' CCITT Group 4 is a bilevel encoding.
                        _gdPictureImaging(_ThreadId).SaveAsTIFF(ImageID(_ThreadId), ModCCP.Temp_Path + "\" + tiffZoneFile, GdPicture14.TiffCompression.TiffCompressionCCITT4)
                        _gdPictureImaging(_ThreadId).TiffCloseMultiPageFile(ImageID(_ThreadId))
                        _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(ImageID(_ThreadId))
                        zoneLoaded = False
                    End If

                Next
            Next
            _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(ThreadImage(_ThreadId))
            srcLoaded = False

            StoreOCRZoneFiles = True
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            NotifyError("   StoreOCRZoneFiles:" + st.GetFrame(0).GetFileLineNumber.ToString + ex.Message)
            If zoneLoaded Then _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(ImageID(_ThreadId))
            If srcLoaded Then _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(ThreadImage(_ThreadId))
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Only the first page is checked. Each zone location longer than three characters adds "100|"
    ''' when that area holds PDF text, or "0|" when it does not. Entries are appended to whatever
    ''' strOCRConfidence already holds, and pagecount still returns the full page count.
    ''' </summary>
    Private Function ReadPDFTextMiningZones(ByVal inFileName As String, ByRef pagecount As Integer, ByRef inFields() As ModuleStartUp.structTextMining, ByRef strOCRConfidence As String) As Boolean
        Dim gdpPDF As New GdPicture14.GdPicturePDF
        Try
            WriteThreadLog("ReadPDFTextMiningZones:", 3)
            Dim x, y, PageCnt As Integer
            Dim posx(_ThreadId) As Integer
            Dim posy(_ThreadId) As Integer
            Dim width(_ThreadId) As Integer
            Dim height(_ThreadId) As Integer
            Dim tmpX(5) As Integer
            Dim tmpY(5) As Integer
            Dim tmpH(5) As Integer
            Dim CharString As String
            CharString = ""
            If _OCRisNumeric = True Then
                CharString = CharString + "0123456789"
            End If
            If _OCRisLower = True Then
                CharString = CharString + "abcdefghijklmnopqrstuvwxyz"
            End If
            If _OCRisUpper = True Then
                CharString = CharString + "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
            End If
            If _OCRisOther = True Then
                CharString = CharString + "!@#$%^&*()-_=+;:,.<>/?`~'" + ControlChars.Quote
            End If
            If _OCRSpecialChars <> "" Then
                CharString = CharString + _OCRSpecialChars
            End If

            gdpPDF.LoadFromFile(inFileName, False)
            gdpPDF.GetStat()

            pagecount = gdpPDF.GetPageCount()
            Dim xMult As Single
            Dim yMult As Single
            Dim pdfHandle As Integer
            pdfHandle = gdpPDF.RenderPageToGdPictureImage(ModCCP.IRSession.RenderDPI, True, 0)


            For PageCnt = 1 To 1
                Dim curZone As Integer
                Dim tmpx1, tmpy1, tmpx2, tmpy2 As Single
                Dim tStr As String = ""
                threadPages(PageCnt).RegexResults = ""
                threadPages(PageCnt).Confidence = ""
                threadPages(PageCnt).TesseractConfidence = ""
                threadPages(PageCnt).LanmeRixConfidence = ""
                threadPages(PageCnt).TesseractOCR = ""
                threadPages(PageCnt).LanmeRixOCR = ""
                threadPages(PageCnt).OCRText = ""
                ' Inches here, so page size over rendered pixel size gives inches per pixel, and
                ' the zone areas below are read in inches too.
                gdpPDF.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitInch)
                ' An 8.5 in wide page rendered 1700 px wide gives 0.005 in per pixel.
                xMult = gdpPDF.GetPageWidth / GDImaging.GetWidth(pdfHandle)
                yMult = gdpPDF.GetPageHeight / GDImaging.GetHeight(pdfHandle)

                For curZone = 1 To 9
                    tStr = inFields(curZone).zoneLocation
                    If tStr.Length > 3 Then
                        x = ModDB.GetZoneItem(tStr, 1)
                        y = ModDB.GetZoneItem(tStr, 2)
                        width(_ThreadId) = ModDB.GetZoneItem(tStr, 3)
                        height(_ThreadId) = ModDB.GetZoneItem(tStr, 4)
                        tmpx1 = x * xMult
                        tmpy1 = y * yMult
                        tmpx2 = width(_ThreadId) * xMult
                        tmpy2 = height(_ThreadId) * yMult
                        gdpPDF.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitInch)

                        Dim zoneText As String = gdpPDF.GetPageTextArea(tmpx1, tmpy1, tmpx2, tmpy2)
                        If zoneText.Length > 0 Then
                            strOCRConfidence = strOCRConfidence + "100|"
                            threadPages(PageCnt).Confidence &= "100|"
                        Else
                            strOCRConfidence = strOCRConfidence + "0|"
                            threadPages(PageCnt).Confidence &= "0|"
                        End If
                        threadPages(PageCnt).RegexResults &= zoneText & "|"

                    End If
                Next
                NotifyStatus("   Page " + PageCnt.ToString + ":" + threadPages(PageCnt).RegexResults + ",(" + threadPages(PageCnt).Confidence + ")")
            Next
            GDImaging.ReleaseGdPictureImage(pdfHandle)
            gdpPDF.CloseDocument()
            gdpPDF.Dispose()
            Return True
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            NotifyError("   ReadPDFTextMiningZones:" + st.GetFrame(0).GetFileLineNumber.ToString + ex.Message)
            gdpPDF.CloseDocument()
            gdpPDF.Dispose()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Page cleanup is applied in place to InID. A failure is swallowed and leaves the image as far
    ''' as it got.
    ''' </summary>
    Public Sub PerformOCRPageEnhancements(ByVal InID As Integer)
        Try

            Dim PageHeight As Integer
            Dim PageWidth As Integer

            PageWidth = _gdPictureImaging(_ThreadId).GetWidth(InID)
            PageHeight = _gdPictureImaging(_ThreadId).GetHeight(InID)

            If (DocTypePropsArray(_ThreadId).enhanceProps.PerformAdaptiveBinarization = True Or DocTypePropsArray(_ThreadId).enhanceProps.RemoveSpeckles = True) Then

                ' Sensitivity is stored as a percentage, so 35 becomes 0.35.
                _gdPictureImaging(_ThreadId).ConvertTo1BppSauvola(InID, DocTypePropsArray(_ThreadId).enhanceProps.AdvSensitivity / 100, DocTypePropsArray(_ThreadId).enhanceProps.AdvThreshold, DocTypePropsArray(_ThreadId).enhanceProps.AdvSmoothKernel)

            End If
            If (DocTypePropsArray(_ThreadId).enhanceProps.RemoveSpeckles = True) Then
                _gdPictureImaging(_ThreadId).FxBitonalDespeckleAdvanced(InID, 0, DocTypeProps.enhanceProps.DespeckleStrength)
            End If

            WriteThreadLog("    PerformOCRPageEnhancments: H=" + PageHeight.ToString + ",W=" + PageWidth.ToString + " AutoCrop=" + DocTypePropsArray(_ThreadId).enhanceProps.AutoCrop.ToString + " Straighten=" + DocTypePropsArray(_ThreadId).enhanceProps.StraightenPage.ToString, 3)
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Zone cleanup is applied in place and its order matters. It binarizes, removes lines, smooths
    ''' and despeckles before the dilation, so specks are removed before dilation can grow them.
    ''' </summary>
    Public Sub PerformOCRZoneEnhancements(ByVal InID As Integer)

        Try

            Dim inEnhancement As ModuleStartUp.EnhancementDef
            Dim PageHeight As Integer
            Dim PageWidth As Integer

            inEnhancement = DocTypePropsArray(_ThreadId).enhanceProps
            PageWidth = _gdPictureImaging(_ThreadId).GetWidth(InID)
            PageHeight = _gdPictureImaging(_ThreadId).GetHeight(InID)


            ' Speckle removal also forces binarization, because the despeckle filters below are
            ' bitonal.
            If inEnhancement.PerformAdaptiveBinarization = True Or inEnhancement.ZoneRemoveSpeckles = True Then
                _gdPictureImaging(_ThreadId).ConvertTo1BppSauvola(InID, inEnhancement.AdvSensitivity / 100, inEnhancement.AdvThreshold, inEnhancement.AdvSmoothKernel)

            End If

            If inEnhancement.ZoneRemoveLines = True Then
                _gdPictureImaging(_ThreadId).RemoveLines(InID, 3, -1, 20, 40, 9, True)

            End If


            If inEnhancement.ZoneSmoothEdges = True Then

                _gdPictureImaging(_ThreadId).FxMedian(InID, 1)
            End If


            If inEnhancement.ZoneRemoveSpeckles = True Then

                _gdPictureImaging(_ThreadId).FxBitonalDespeckleAdvanced(InID, 0, DocTypeProps.enhanceProps.DespeckleStrength)
                _gdPictureImaging(_ThreadId).FxBitonalVigorousDespeckle(InID, True)
                _gdPictureImaging(_ThreadId).FxBitonalDespeckleMore(InID, True)
            End If


            If inEnhancement.ZoneThickenCharacters = True Then


                _gdPictureImaging(_ThreadId).FxBitonalDilate4(InID)
            End If

            WriteThreadLog("    PerformOCRZoneEnhancments: H=" + PageHeight.ToString + ",W=" + PageWidth.ToString + " Despeckle=" + inEnhancement.ZoneRemoveSpeckles.ToString + " RemLines=" + inEnhancement.ZoneRemoveLines.ToString + " Smooth=" + inEnhancement.ZoneSmoothEdges.ToString, 3)
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' The zone string is "type:left:top:width:height[:page]". An "aocr" type is offset by the
    ''' anchor: "aocr:100:200:300:50:last" with anchor (40, 10) gives left 140, top 210, page 99.
    ''' </summary>
    Private Sub GetZoneLocations(ByVal zonestring As String, ByRef zoneLeft As Integer, ByRef zoneTop As Integer, ByRef zonewidth As Integer, ByRef zoneheight As Integer, ByRef zonePage As Integer, ByVal aLeft As Integer, ByVal aTop As Integer)
        ' A missing or non-numeric field throws, and the error is passed on to the caller unless
        ' the string is too short to be a zone (3 characters or less), which callers skip.
        Try
            Dim StrArray As String() = Split(zonestring, ":")
            zoneLeft = Trim(StrArray(1))
            zoneTop = Trim(StrArray(2))
            zonewidth = Trim(StrArray(3))
            zoneheight = Trim(StrArray(4))
            Dim strPage As String = ""
            If StrArray(0).ToLower.StartsWith("aocr") Then
                zoneTop = zoneTop + aTop
                zoneLeft = zoneLeft + aLeft
            End If

            ' zonePage is touched only with exactly six fields. Otherwise the caller's page stays.
            If StrArray.Length = 6 Then
                strPage = Trim(StrArray(5))
                If strPage.ToLower.StartsWith("last") Then
                    zonePage = 99
                ElseIf IsNumeric(strPage) Then
                    zonePage = CInt(strPage)
                Else
                    zonePage = 1

                End If
            End If
            ' Only left and top are clamped. Width and height pass through unchanged.
            If zoneLeft < 0 Then zoneLeft = 0
            If zoneTop < 0 Then zoneTop = 0

        Catch ex As Exception
            If zonestring.Length > 3 Then Throw
        End Try
    End Sub

    ''' <summary>
    ''' Finds the anchor word of an "aocr" zone and stores its top-left pixel position in
    ''' inMiningProp. The anchor is reset to (0, 0) first, so other zone types, a word not found or
    ''' a failure leave no offset.
    ''' </summary>
    Private Sub GetAnchorPoint(ByRef inMiningProp As ModuleStartUp.MiningDef, ByVal zone1string As String, ByVal ImageID As Integer)
        Try
            Dim AnchorLeft As Integer = 0
            Dim AnchorTop As Integer = 0
            Dim pagewidth, pageheight, HorzRes, VertRes As Integer
            Dim sw As New System.Diagnostics.Stopwatch
            inMiningProp.AnchorLeft = 0
            inMiningProp.AnchorTop = 0

            If zone1string.ToLower.StartsWith("aocr") Then
                inMiningProp.AnchorString = ModCCP.GetAnchorString(zone1string)
                pagewidth = _gdPictureImaging(_ThreadId).GetWidth(ImageID)
                pageheight = _gdPictureImaging(_ThreadId).GetHeight(ImageID)
                HorzRes = CInt(_gdPictureImaging(_ThreadId).GetHorizontalResolution(ImageID))
                VertRes = CInt(_gdPictureImaging(_ThreadId).GetVerticalResolution(ImageID))
                NotifyStatus("   OCRing for Zone Anchor Word")
                Dim charstring As String
                charstring = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789()-',"
                _document(_ThreadId).ImageId = ImageID

                ' The search region starts 1000 px down at the left edge and is a third of the
                ' page wide and a fifth high: 850 x 660 on a 2550 x 3300 page.
                inMiningProp.AnchorROI.X = 0
                inMiningProp.AnchorROI.Y = 1000
                inMiningProp.AnchorROI.Height = CInt(pageheight / 5)
                inMiningProp.AnchorROI.Width = CInt(pagewidth / 3)


                Call SetGDROI(inMiningProp.AnchorROI)
                SetOcrParameters(charstring)

                Dim ocrText As String

                sw.Start()

                _document(_ThreadId).OcrResultId = _gdPictureOcr(_ThreadId).RunOCR()
                sw.Stop()

                For breakcnt = 0 To _gdPictureOcr(_ThreadId).GetWordCount(_document(_ThreadId).OcrResultId) - 1
                    ocrText = _gdPictureOcr(_ThreadId).GetWordValue(_document(_ThreadId).OcrResultId, breakcnt)
                    ' The first exact, case-insensitive match wins. Words merely containing the
                    ' anchor are not used.
                    If ocrText.ToLower = inMiningProp.AnchorString.ToLower Then
                        AnchorTop = _gdPictureOcr(_ThreadId).GetWordTop(_document(_ThreadId).OcrResultId, breakcnt)
                        AnchorLeft = _gdPictureOcr(_ThreadId).GetWordLeft(_document(_ThreadId).OcrResultId, breakcnt)
                        inMiningProp.AnchorLeft = AnchorLeft
                        inMiningProp.AnchorTop = AnchorTop
                        Exit For
                    End If
                Next
                ' The result is discarded whether or not the anchor was found.
                _document(_ThreadId).DiscardOcrResult()

            End If

        Catch ex As Exception

        End Try

    End Sub

End Class
