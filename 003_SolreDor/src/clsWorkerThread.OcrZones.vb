Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization
Imports GdPicture14
Imports SolreDor.ModuleStartUp
Imports RestSharp

Partial Public Class clsWorkerThread

#Region "Private Properties"

#End Region


#Region "Public Properties"
#End Region

#Region "Private Properties"


#End Region

    Public Function GetQualityofBlock(ByRef inBlock As Integer, ByVal Inword As String) As Integer
        Try
            Dim wordexists As Boolean = False
            Dim cnt As Integer = 0
            Dim qual, wordQual As Integer
            wordQual = 0
            Dim Mtch As MatchCollection
            Mtch = Regex.Matches(Inword, "\S+")
            cnt = Mtch.Count
            ' Text without a space, including an empty string, is searched as one word. An empty
            ' Inword matches the first word of every line, since every string starts with "".
            If Inword.Contains(" ") = False Then
                wordexists = True
                cnt = 0
            End If
            ' Each branch below counts the qualities it adds up, starting from 0.
            If cnt > 4000 Then cnt = 1
            Dim minWordQuality As Integer = 99
            Dim x As Integer
            Dim ocrWord As String = ""
            'RUN THROUGH BLOCK. VERIFY QUALITY BY LINE
            Dim linecnt As Integer
            linecnt = IROCR(_ThreadId).Blk_getLineCnt(inBlock)
            Dim LineStr As String = ""

            'RUN THROUGH LINE AND LOCATE WORD IN LINES AND GET ITS QUALITY
            If wordexists Then
                For x = 0 To linecnt - 1
                    Dim wordCnt As Integer
                    IROCR(_ThreadId).Blk_getLineText(inBlock, x, LineStr)
                    wordCnt = IROCR(_ThreadId).Blk_GetWordCnt(inBlock, x)
                    Dim y As Integer
                    For y = 0 To wordCnt - 1
                        IROCR(_ThreadId).Blk_getWordText(inBlock, x, y, ocrWord)
                        ' Only the first word per line that equals or starts with Inword
                        ' (case-insensitive) is counted, so a line adds at most one quality.
                        If ocrWord.ToLower = Inword.ToLower Or ocrWord.ToLower.StartsWith(Inword.ToLower) Then
                            qual = IROCR(_ThreadId).Blk_getWordQual(inBlock, x, y)
                            If qual < minWordQuality Then minWordQuality = qual
                            wordQual += qual
                            cnt = cnt + 1
                            Exit For
                        End If
                    Next
                Next
            Else
                Dim j, wordCount As Integer
                cnt = 0
                For x = 0 To linecnt - 1
                    IROCR(_ThreadId).Blk_getLineText(inBlock, x, LineStr)
                    wordCount = IROCR(_ThreadId).Blk_GetWordCnt(inBlock, x)
                    For j = 0 To wordCount - 1
                        qual = IROCR(_ThreadId).Blk_getWordQual(inBlock, x, j)
                        If qual < minWordQuality Then minWordQuality = qual
                        wordQual += qual
                        cnt = cnt + 1
                    Next
                Next
            End If
            ' The divisor is the number of qualities added up: matching lines in the single-word
            ' branch, every OCR word in the other. For word qualities 90, 80, 70 that is
            ' 240 / 3 = 80. With nothing counted the result is 0. CInt rounds half to even.
            If cnt = 0 Then cnt = 1
            wordQual = CInt(wordQual / CDbl(cnt))
            ' Averages above 101 come back as 0.
            If wordQual > 101 Then wordQual = 0
            Return wordQual
        Catch ex As Exception
            NotifyError("    getqualityblock:" & ex.Message)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Zero handles are skipped because an Integer of 0 tests False. Any failure is swallowed, so
    ''' uninitialize may not be reached.
    ''' </summary>
    Public Sub CloseOCRThread()
        Try
            WriteThreadLog("CloseOCRThread:", 3)
            NotifyProgress("    Closing OCR thread" & _ThreadId.ToString)
            Dim response As Integer
            If IRImgObj(_ThreadId) Then
                response = IROCR(_ThreadId).Img_Destroy(IRImgObj(_ThreadId))
            End If

            If IRocrObj(_ThreadId) Then
                response = IROCR(_ThreadId).ocr_Destroy(IRocrObj(_ThreadId))
            End If

            If IRCFGObj(_ThreadId) Then
                response = IROCR(_ThreadId).Cfg_Destroy(IRCFGObj(_ThreadId))
            End If
            IROCR(_ThreadId).Engine_Uninitialize()
        Catch ex As Exception

        End Try
    End Sub
    Public Sub MergePDF(ByVal strSourcePDF As String, ByVal strAppendPDF As String)
        Try
            Dim objPDF As New GdPicturePDF
            Dim MyFiles(1) As String
            MyFiles(0) = strSourcePDF
            MyFiles(1) = strAppendPDF
            ' The merged result is written over the first input's path.
            Dim mergedPDF As String = Path.GetTempFileName()
            Dim mergeStatus As GdPictureStatus = objPDF.MergeDocuments(MyFiles, mergedPDF)
            objPDF.CloseDocument()
            objPDF.Dispose()
            If mergeStatus = GdPictureStatus.OK Then
                File.Copy(mergedPDF, strSourcePDF, True)
                NotifyStatus("  Saved to " & Path.GetFileName(strSourcePDF))
            Else
                NotifyError("  MergePDF Error converting to PDF " & mergeStatus.ToString())
            End If
            File.Delete(mergedPDF)
        Catch ex As Exception
            NotifyError("  MergePDF Error converting to PDF " & Err.Description)
        End Try
    End Sub
    ''' <summary>
    ''' Callers receive the Boolean results converted to the text "True" or "False".
    ''' </summary>
    Private Function StoreOCRZoneFiles(ByVal inFile As String, ByVal pagecount As Integer, ByRef inFields() As structTextMining) As String
        Dim srcLoaded As Boolean = False
        Dim zoneLoaded As Boolean = False
        Try

            Dim strLastPage As String = ""

            Dim oLeft, oTop, oRight, oBottom As Single
            Dim z As Integer
            Dim j As Integer
            Dim zone As String
            Dim PageNum As Integer = 1
            Dim strZoneLocation As String = ""

            Dim aLeft As Integer = 0
            Dim aTop As Integer = 0

            ' Zone strings are colon-separated, as in tag:left:top:width:height with an optional
            ' page field. With fewer than five parts, indexing throws and the function returns
            ' False.
            zone = MiningProps(_ThreadId).Fields(1).zoneLocation
            Dim arr As String() = Split(zone, ":", , CompareMethod.Binary)
            oLeft = CDbl(Trim(arr(1)))
            oTop = CDbl(Trim(arr(2)))
            oRight = CDbl(Trim(arr(3)))
            oBottom = CDbl(Trim(arr(4)))

            aLeft = MiningProps(_ThreadId).AnchorLeft
            aTop = MiningProps(_ThreadId).AnchorTop

            ThreadImage(_ThreadId) = _gdPictureImaging(_ThreadId).CreateGdPictureImageFromFile(inFile)
            srcLoaded = True
            ' Without SplitFiles only the first page is cut, whatever pagecount says.
            If MiningProps(_ThreadId).SplitFiles = False Then pagecount = 1
            For PageNum = 1 To pagecount
                'Get Next 5 Fields
                For j = 1 To 5
                    ' Only fields 1 to 5 are cut, so inFields needs at least six entries. Empty
                    ' locations produce no file.
                    strZoneLocation = inFields(j).zoneLocation
                    If Not strZoneLocation.Length > 0 Then
                        Continue For
                    End If
                    ' A sixth page field in the zone string sets zonePage ("last" gives 99, taken
                    ' as the image's last page), which changes the page selected below but not
                    ' the loop counter. The Single bounds come back as whole numbers.
                    Dim zonePage As Integer = PageNum
                    GetZoneLocations(inFields(j).zoneLocation, oLeft, oTop, oRight, oBottom, zonePage, aLeft, aTop)
                    If zonePage = 99 Then zonePage = _gdPictureImaging(_ThreadId).GetPageCount(ThreadImage(_ThreadId))

                    arr = Split(strZoneLocation, ":", , CompareMethod.Binary)

                    _gdPictureImaging(_ThreadId).SelectPage(ThreadImage(_ThreadId), zonePage)
                    Dim imgWidth As Double = _gdPictureImaging(_ThreadId).GetWidth(ThreadImage(_ThreadId))
                    Dim imgHeight As Double = _gdPictureImaging(_ThreadId).GetHeight(ThreadImage(_ThreadId))

                    ' Only the left edge is checked, and the clone is still attempted after the
                    ' warning.
                    If imgWidth < oLeft Then
                        NotifyError("   Warning, OCR zone location is out of the pages boundary: Page" & PageNum.ToString & ":" & Path.GetFileName(inFile))
                    End If

                    ' GetZoneLocations fills the third and fourth values with the zone's width and
                    ' height, so the clone is taken as left, top, width, height.
                    ImageID(_ThreadId) = _gdPictureImaging(_ThreadId).CreateClonedGdPictureImageArea(ThreadImage(_ThreadId), CInt(oLeft), CInt(oTop), CInt(oRight), CInt(oBottom))
                    zoneLoaded = True
                    Dim GP_status As GdPictureStatus = GdPictureStatus.OK

                    ' For thread 0, page 2, zone 3 this gives Thread0\Page2Zone3.tif under
                    ' Temp_Path. A later run with the same numbers reuses the same name.
                    Dim OutFileName As String = "Thread" & _ThreadId.ToString & "\Page" & PageNum.ToString & "Zone" & j.ToString & ".tif"
                    _gdPictureImaging(_ThreadId).SaveAsTIFF(ImageID(_ThreadId), Temp_Path() & "\" & OutFileName, TiffCompression.TiffCompressionCCITT4)
                    _gdPictureImaging(_ThreadId).TiffCloseMultiPageFile(ImageID(_ThreadId))
                    _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(ImageID(_ThreadId))
                    zoneLoaded = False

                    z = 0 'Reset Zone Location
                Next

            Next
            ' The source image is released once, after all pages and zones.
            _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(ThreadImage(_ThreadId))
            srcLoaded = False
            Return True
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            NotifyError("   StoreOCRZoneFiles:" & st.GetFrame(0).GetFileLineNumber().ToString & ex.Message)
            If zoneLoaded Then _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(ImageID(_ThreadId))
            If srcLoaded Then _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(ThreadImage(_ThreadId))
            Return False
        End Try
    End Function

    Private Function ReadPDFTextMiningZones(ByVal inFileName As String, ByRef pagecount As Integer, ByRef inFields() As structTextMining, ByRef strOCRConfidence As String) As Boolean
        Dim Pdf As New GdPicturePDF
        Try
            WriteThreadLog("ReadPDFTextMiningZones:", 3)
            Dim zoneLeft(_ThreadId), zoneTop(_ThreadId), zoneWidth(_ThreadId), zoneHeight(_ThreadId) As Integer
            Dim aArea(5), aTop(5), aLeft(5) As Integer
            Dim strLastPage As String = ""
            Dim pgTextPDF As String
            Dim zLeft, zTop As Integer
            Dim i As Integer
            Dim PageNum As Integer


            Dim PDFStatus As GdPictureStatus
            Dim strAllowedChars As String = ""

            If _OCRisNumeric Then strAllowedChars = strAllowedChars & "0123456789"
            If _OCRisLower Then strAllowedChars = strAllowedChars & "abcdefghijklmnopqrstuvwxyz"
            If _OCRisUpper Then strAllowedChars = strAllowedChars & "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
            If _OCRisOther Then strAllowedChars = strAllowedChars & "!@#$%^&*()-_=+;:,.<>/?`~'"""
            If _OCRSpecialChars <> "" Then strAllowedChars = strAllowedChars & _OCRSpecialChars

            Pdf.LoadFromFile(inFileName, False)
            PDFStatus = Pdf.GetStat      'Gets the error status
            pagecount = Pdf.GetPageCount()

            Dim pdfScaleX As Single
            Dim pdfScaleY As Single
            ' The rendered page is used only to size the pixel-to-page scale.
            Dim imgID As Integer = Pdf.RenderPageToGdPictureImage(CSng(IRSession.RenderDPI), True, 0.0)

            Dim x1, y1, w1, h1 As Single
            Dim currentZoneLocation As String = ""

            ' Only page 1 is read, whatever pagecount returns.
            For PageNum = 1 To 1
                threadPages(PageNum).RegexResults = ""
                threadPages(PageNum).Confidence = ""
                threadPages(PageNum).TesseractConfidence = ""
                threadPages(PageNum).LanmeRixConfidence = ""
                threadPages(PageNum).TesseractOCR = ""
                threadPages(PageNum).LanmeRixOCR = ""
                threadPages(PageNum).OCRText = ""

                pgTextPDF = ""
                ' Inches per rendered pixel. An 8.5 in page rendered 1700 px wide gives 0.005, so
                ' a zone left of 340 px maps to 1.7 in.
                Pdf.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitInch)
                pdfScaleX = Pdf.GetPageWidth() / GDImaging.GetWidth(imgID)
                pdfScaleY = Pdf.GetPageHeight() / GDImaging.GetHeight(imgID)

                ' Fields 1 to 9 are read, so inFields needs ten entries. Locations of three
                ' characters or fewer are skipped and add nothing to the confidence string.
                For i = 1 To 9
                    currentZoneLocation = inFields(i).zoneLocation
                    If Not currentZoneLocation.Length > 3 Then
                        Continue For
                    End If
                    zLeft = GetZoneItem(currentZoneLocation, 1)
                    zTop = GetZoneItem(currentZoneLocation, 2)
                    zoneWidth(_ThreadId) = GetZoneItem(currentZoneLocation, 3)
                    zoneHeight(_ThreadId) = GetZoneItem(currentZoneLocation, 4)

                    x1 = zLeft * pdfScaleX
                    y1 = zTop * pdfScaleY
                    w1 = zoneWidth(_ThreadId) * pdfScaleX
                    h1 = zoneHeight(_ThreadId) * pdfScaleY

                    Pdf.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitInch)

                    pgTextPDF = Pdf.GetPageTextArea(x1, y1, w1, h1)

                    ' Each zone appends to the caller's string without clearing it. Three zones
                    ' with text, none and text give "100|0|100|".
                    If pgTextPDF.Length > 0 Then
                        strOCRConfidence &= "100|"
                        threadPages(PageNum).Confidence &= "100|"
                    Else
                        strOCRConfidence &= "0|"
                        threadPages(PageNum).Confidence &= "0|"
                    End If
                    threadPages(PageNum).RegexResults &= pgTextPDF & "|"

                Next
                NotifyStatus("   Page " & PageNum.ToString & ":" & threadPages(PageNum).RegexResults & ",(" & threadPages(PageNum).Confidence & ")")
            Next
            GDImaging.ReleaseGdPictureImage(imgID)
            Pdf.CloseDocument()
            Pdf.Dispose()

            Return True
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            NotifyError("   ReadPDFTextMiningZones:" & st.GetFrame(0).GetFileLineNumber().ToString & ex.Message)
            Pdf.CloseDocument()
            Pdf.Dispose()
            Return False
        End Try
    End Function
    Public Sub PerformOCRPageEnhancements(ByVal InID As Integer)
        Try
            ' Size is read before any filter, so the log line shows the incoming size.
            Dim w As Integer = _gdPictureImaging(_ThreadId).GetWidth(InID)
            Dim h As Integer = _gdPictureImaging(_ThreadId).GetHeight(InID)

            If DocTypePropsArray(_ThreadId).enhanceProps.PerformAdaptiveBinarization Or DocTypePropsArray(_ThreadId).enhanceProps.RemoveSpeckles Then
                ' Sensitivity is stored as a percentage: 35 becomes 0.35.
                _gdPictureImaging(_ThreadId).ConvertTo1BppSauvola(InID, DocTypePropsArray(_ThreadId).enhanceProps.AdvSensitivity / 100, DocTypePropsArray(_ThreadId).enhanceProps.AdvThreshold, DocTypePropsArray(_ThreadId).enhanceProps.AdvSmoothKernel)
            End If
            If DocTypePropsArray(_ThreadId).enhanceProps.RemoveSpeckles Then
                _gdPictureImaging(_ThreadId).FxBitonalDespeckleAdvanced(InID, DespeckleType.DespeckleDefault, DocTypeProps.enhanceProps.DespeckleStrength)
            End If


            Dim txt As String = "    PerformOCRPageEnhancments: H=" & h.ToString & ",W=" & w.ToString & " AutoCrop=" & DocTypePropsArray(_ThreadId).enhanceProps.AutoCrop.ToString
            txt &= " Straighten=" & DocTypePropsArray(_ThreadId).enhanceProps.StraightenPage.ToString
            WriteThreadLog(txt, 3)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub PerformOCRZoneEnhancements(ByVal InID As Integer)
        Try
            Dim ep As EnhancementDef = DocTypePropsArray(_ThreadId).enhanceProps
            Dim w As Integer = _gdPictureImaging(_ThreadId).GetWidth(InID)
            Dim h As Integer = _gdPictureImaging(_ThreadId).GetHeight(InID)

            ' Binarization also runs when only despeckling is asked for, because the bitonal
            ' despeckle filters below work on 1-bit images.
            If ep.PerformAdaptiveBinarization Or ep.ZoneRemoveSpeckles Then
                _gdPictureImaging(_ThreadId).ConvertTo1BppSauvola(InID, ep.AdvSensitivity / 100, ep.AdvThreshold, ep.AdvSmoothKernel)
            End If
            If ep.ZoneRemoveLines Then
                _gdPictureImaging(_ThreadId).RemoveLines(InID, LineRemoveOrientation.Horizontal Or LineRemoveOrientation.Vertical, -1, 20, 40, 9, True)
            End If
            If ep.ZoneSmoothEdges Then
                _gdPictureImaging(_ThreadId).FxMedian(InID, 1)
            End If
            If ep.ZoneRemoveSpeckles Then
                _gdPictureImaging(_ThreadId).FxBitonalDespeckleAdvanced(InID, DespeckleType.DespeckleDefault, DocTypeProps.enhanceProps.DespeckleStrength)
                _gdPictureImaging(_ThreadId).FxBitonalVigorousDespeckle(InID, True)
                _gdPictureImaging(_ThreadId).FxBitonalDespeckleMore(InID, True)
            End If
            If ep.ZoneThickenCharacters Then
                _gdPictureImaging(_ThreadId).FxBitonalDilate4(InID)
            End If
            Dim txt As String = "    PerformOCRZoneEnhancments: H=" & h.ToString & ",W=" & w.ToString & " Despeckle=" & ep.ZoneRemoveSpeckles.ToString
            txt &= " RemLines=" & ep.ZoneRemoveLines.ToString
            txt &= " Smooth=" & ep.ZoneSmoothEdges.ToString
            WriteThreadLog(txt, 3)
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' A tag starting with "aocr" shifts the zone by the anchor. Negative results are clamped to 0:
    ''' left -5 with anchor 3 gives -2, then 0.
    ''' </summary>
    Private Sub GetZoneLocations(ByVal zonestring As String, ByRef zoneLeft As Integer, ByRef zoneTop As Integer, ByRef zonewidth As Integer, ByRef zoneheight As Integer, ByRef zonePage As Integer, ByVal aLeft As Integer, ByVal aTop As Integer)
        ' Parse errors are passed on to the caller, and outputs already assigned keep their new values.
        Try
            Dim arr As String() = Split(zonestring, ":", , CompareMethod.Binary)
            zoneLeft = CDbl(Trim(arr(1)))
            zoneTop = CDbl(Trim(arr(2)))
            zonewidth = CDbl(Trim(arr(3)))
            zoneheight = CDbl(Trim(arr(4)))

            Dim tmpZonePage As String = ""
            If arr(0).ToLower.StartsWith("aocr") Then
                'Adjust the zone to anchors
                zoneTop += aTop
                zoneLeft += aLeft
            End If
            'Set Current Page For the zone being searched:
            If arr.Length = 6 Then
                tmpZonePage = Trim(arr(5))
                If tmpZonePage.ToLower.StartsWith("last") Then
                    zonePage = 99
                ElseIf IsNumeric(tmpZonePage) Then
                    zonePage = CInt(tmpZonePage)
                Else
                    zonePage = 1
                End If
            End If
            If zoneLeft < 0 Then zoneLeft = 0
            If zoneTop < 0 Then zoneTop = 0
        Catch ex As Exception
            Throw
        End Try
    End Sub
End Class
