#Region "Imports"

Imports System.IO
Imports System.Text.RegularExpressions
Imports QlmLicenseLib
#End Region

Partial Public Class clsWorkerThread

    ''' <summary>
    ''' Reads fields 1 to 9 from their zones and joins the results and confidences into
    ''' pipe-separated strings on page 1.
    ''' </summary>
    Private Function ReadOCRTessThreadMiningZones(ByVal inFileName As String, ByRef pagecount As Integer, ByRef inFields() As ModuleStartUp.structTextMining) As Boolean
        '#####################################
        '#####################################
        '#####################################
        'READ ZONE BASED IMAGE MINING
        '#####################################
        '#####################################
        '#####################################

        Dim x As Integer
        Dim y As Integer
        Dim PageIDX As Integer
        Dim OCRResult() As String
        Dim angleText As String
        Dim tempOCRLength() As Integer
        Dim tempOCRLengthAngle() As Integer
        Dim ClonedImageID As Integer
        Dim ClonedImageIDAngle As Integer
        Dim ClonedImageIDSharpen As Integer
        Dim ZoneLeft, ZoneTop, ZoneWidth, ZoneHeight, ZonePage As Integer

        Dim pageOCRLength, angleOCRLength, bestAngle, angleBestAngle As Integer

        Try
            WriteThreadLog("ReadPDFTextMiningZones:", 3)
            ' Sized 0 to 10. Only 1 to 9 are used.
            ReDim OCRResult(10)
            ReDim tempOCRLength(10)
            ReDim tempOCRLengthAngle(10)

            'Init Tessrat OCR 5.1.x
            InitTessOCR()

            'Default the page count to the Document PageCount
            ImageID(_ThreadId) = _gdPictureImaging(_ThreadId).CreateGdPictureImageFromFile(inFileName)
            pagecount = _gdPictureImaging(_ThreadId).GetPageCount(ImageID(_ThreadId))

            'If the pdf is paginated incorrectly and contains all pages in a single page just process the first page.
            If Not MiningProps(_ThreadId).SplitFiles And 0 Then
                'massages paginated pdfs to 1 page each
                pagecount = 1
            End If

            'Default all pages PageResults to ""
            For pageIdx = 1 To pagecount
                threadPages(pageIdx).RegexResults = ""
                threadPages(pageIdx).TesseractOCR = ""
                threadPages(pageIdx).LanmeRixOCR = ""
                threadPages(pageIdx).Confidence = ""
                threadPages(pageIdx).TesseractConfidence = ""
                threadPages(pageIdx).LanmeRixConfidence = ""
                threadPages(pageIdx).OCRText = ""
            Next

            'Go to Page One and get the Page Anchor Points
            _gdPictureImaging(_ThreadId).SelectPage(ImageID(_ThreadId), 1)
            ' Runs once, on page 1, with field 1's zone. GetZoneLocations below reads AnchorLeft
            ' and AnchorTop from the same MiningPropsArray entry, so this must come before the
            ' loop.
            GetAnchorPoint(MiningPropsArray(_ThreadId), inFields(1).zoneLocation, ImageID(_ThreadId))

            ' Fields are 1-based. inFields needs at least ten elements, or the index error is
            ' caught and the function returns False.
            For x = 1 To 9
                OCRResult(x) = ""
                tempOCRLength(x) = 0
                ' A blank zone adds nothing to Confidence or RegexResults, so the pipe positions
                ' there follow the filled zones, not the field numbers.
                If Not (inFields(x).zoneLocation = "") Then
                    'Get the zone location 
                    GetZoneLocations(inFields(x).zoneLocation, ZoneLeft, ZoneTop, ZoneWidth, ZoneHeight, ZonePage, MiningPropsArray(_ThreadId).AnchorLeft, MiningPropsArray(_ThreadId).AnchorTop)

                    'Move to the correct page
                    _gdPictureImaging(_ThreadId).SelectPage(ImageID(_ThreadId), ZonePage)

                    SetGDROIFull() 'reset image ROI for cropping sub region

                    If inFields(x).zoneLocation.Length > 3 Then
                        If ClonedImageID <> 0 Then _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(ClonedImageID)
                        ClonedImageID = _gdPictureImaging(_ThreadId).CreateClonedGdPictureImageArea(ImageID(_ThreadId), ZoneLeft, ZoneTop, ZoneWidth, ZoneHeight)
                        _gdPictureImaging(_ThreadId).GetStat()
                        'set OCR Enhancements on the zone's clip, so a page with several zones is not enhanced again for each
                        PerformOCRZoneEnhancements(ClonedImageID)

                        ' Zone clips are saved only at logging level 3 or above. A file with the
                        ' same base name overwrites earlier clips.
                        If ModCCP.IRSession.loggingLevel >= 3 Then
                            Dim _ZonePath As String = Temp_Path() & "ZoneClips\"
                            If Not Directory.Exists(_ZonePath) Then
                                Directory.CreateDirectory(_ZonePath)
                            End If
                            _gdPictureImaging(_ThreadId).SaveAsJPEG(ClonedImageID, _ZonePath & Path.GetFileNameWithoutExtension(inFileName) & "-ZONE" & x.ToString & ".jpg")
                        End If

                        SetOcrParameters(inFields(x).ocrChars)
                        OCRResult(x) = StartOCR(ClonedImageID, 1, pageOCRLength, bestAngle, inFields(x).ocrChars)

                        ' Normalized here because Length is read further down.
                        If IsNothing(OCRResult(x)) Then OCRResult(x) = ""
                        If OCRResult(x) = "" Then
                            'Try just entire area
                            OCRResult(x) = StartOCR(ClonedImageID, ZonePage, pageOCRLength, bestAngle, inFields(x).ocrChars)
                        End If

                        'Strip Spaces
                        If DocTypePropsArray(_ThreadId).enhanceProps.zoneRemoveSpaces And OCRResult(x).Length > 0 Then
                            ' Spaces are removed before the regex rule runs, so with
                            ' zoneRemoveSpaces on, rules must match text without spaces.
                            OCRResult(x) = Replace(OCRResult(x), " ", "", 1, -1)
                        End If

                        'RUN ANGLE TEST IF ENABLED
                        If bestAngle > 0 Then
                            'Try 90 degree angle
                            Select Case bestAngle
                                ' Each detected angle is paired with the rotation that completes
                                ' 360 degrees (90 with 270), applied in place to the clip before
                                ' the second OCR pass.
                                Case 90
                                    _gdPictureImaging(_ThreadId).Rotate(ClonedImageID, RotateFlipType.Rotate270FlipNone)
                                Case 180
                                    _gdPictureImaging(_ThreadId).Rotate(ClonedImageID, RotateFlipType.Rotate180FlipNone)
                                Case 270
                                    _gdPictureImaging(_ThreadId).Rotate(ClonedImageID, RotateFlipType.Rotate90FlipNone)
                            End Select
                            angleText = StartOCR(ClonedImageID, ZonePage, angleOCRLength, angleBestAngle, inFields(x).ocrChars)

                            'Set OCR Values to best result
                            'Test rotated text
                            If angleOCRLength > pageOCRLength Then
                                'Set OCR from the rotated text
                                OCRResult(x) = angleText
                                pageOCRLength = angleOCRLength
                            End If
                        End If

                        ' The stored value is that of the pass whose text was kept.
                        tempOCRLength(x) = pageOCRLength
                    End If

                    'Process Result Based on Result Type. 

                    If inFields(x).zoneLocation.Length > 3 Then
                        If Not (inFields(x).RegexRule = "") Then
                            'Apply Page Specific Regex Rule to the Text Result
                            threadPages(1).OCRText = OCRResult(x)
                            OCRResult(x) = GetRegexExpression(inFields(x).RegexRule, OCRResult(x))
                            OCRResult(x) = CleanupResults(OCRResult(x), DocTypePropsArray(ThreadId).SplitIfContains, DocTypePropsArray(ThreadId).SplitOnCOntainingString)
                        Else
                            'Not regex rule is present so we need to clean up the result
                            OCRResult(x) = CleanupResults(OCRResult(x), DocTypePropsArray(ThreadId).SplitIfContains, DocTypePropsArray(ThreadId).SplitOnCOntainingString)
                        End If

                        If IsNothing(OCRResult(x)) Then OCRResult(x) = ""
                        ' An empty result always records 0, whatever the OCR length was.
                        If (inFields(x).RegexRule <> "") And OCRResult(x).Length = 0 Then
                            tempOCRLength(x) = 0
                            threadPages(1).Confidence &= tempOCRLength(x).ToString & "|"
                        ElseIf OCRResult(x).Length = 0 Then
                            tempOCRLength(x) = 0
                            threadPages(1).Confidence &= tempOCRLength(x).ToString & "|"
                        Else
                            threadPages(1).Confidence &= tempOCRLength(x).ToString & "|"
                        End If


                        'Remove Spaces based on Property Setting
                        If DocTypePropsArray(_ThreadId).enhanceProps.zoneRemoveSpaces And OCRResult(x).Length > 0 Then
                            OCRResult(x) = Replace(OCRResult(x), " ", "", 1, -1)
                        End If

                        threadPages(1).RegexResults &= OCRResult(x) & "|"
                        ' This is overwritten per zone, so the last processed zone's angle
                        ' remains.
                        threadPages(1).RotationAngle = bestAngle

                    Else
                        OCRResult(x) = CleanupResults(OCRResult(x), DocTypePropsArray(ThreadId).SplitIfContains, DocTypePropsArray(ThreadId).SplitOnCOntainingString)
                    End If
                End If
            Next

            'Remove last pipe if present
            If Right(threadPages(1).RegexResults, 1) = "|" Then
                threadPages(1).RegexResults = Left(threadPages(1).RegexResults, threadPages(1).RegexResults.Length - 1)
            End If

            'Remove last pipe if present
            If Right(threadPages(1).Confidence, 1) = "|" Then
                threadPages(1).Confidence = Left(threadPages(1).Confidence, threadPages(1).Confidence.Length - 1)
            End If
            '*NOTIFY FINAL RESULT FOR PAGE 
            If threadPages(1).RegexResults.Length > 0 Then
                NotifyStatus("   TesserOCR Page " & 1.ToString & ":" & threadPages(1).RegexResults & ",(Confidence:" & threadPages(1).Confidence & "),(" & threadPages(1).RotationAngle.ToString & " degrees)")
            End If

            'Set the TesseracOCR and Confidence
            threadPages(1).TesseractOCR = threadPages(1).RegexResults
            threadPages(1).TesseractConfidence = threadPages(1).Confidence

            'Release the Image
            _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(ClonedImageID)
            _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(ClonedImageIDAngle)
            _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(ClonedImageIDSharpen)
            _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(ImageID(_ThreadId))

            ReadOCRTessThreadMiningZones = True
        Catch ex As Exception
            ' Any exception returns False and leaves whatever threadPages already holds.
            If ClonedImageID <> 0 Then _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(ClonedImageID)
            _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(ImageID(_ThreadId))
            ReadOCRTessThreadMiningZones = False
        End Try
    End Function

    ''' <summary>
    ''' Reads zones 1 to 3, keeps each result on threadPages at the zone number, then joins all
    ''' three on page 1.
    ''' </summary>
    Private Function ReadOCRTessThreadMiningZonesNEW(ByVal inFileName As String, ByRef pagecount As Integer, ByRef inFields() As ModuleStartUp.structTextMining) As Boolean
        '#####################################
        '#####################################
        '#####################################
        'READ ZONE BASED IMAGE MINING
        '#####################################
        '#####################################
        '#####################################

        Dim x As Integer
        Dim regexCoords As Integer
        Dim PageIDX As Integer
        Dim OCRResult() As String
        Dim angleText As String
        Dim tempOCRLength() As Integer
        Dim ClonedImageID() As Integer
        Dim ClonedImageIDAngle As Integer
        Dim ClonedImageIDSharpen As Integer
        Dim regexPart As Integer
        Dim zoneList() As String

        Dim pageOCRLength, angleOCRLength, bestAngle, angleBestAngle As Integer

        Try
            WriteThreadLog("ReadPDFTextMiningZonesNEW:", 3)
            ReDim OCRResult(10)
            ReDim zoneList(10)
            ReDim tempOCRLength(10)
            ReDim ClonedImageID(10)

            'Init Tessrat OCR 5.1.x
            InitTessOCR()

            'Default the page count to the Document PageCount
            ImageID(_ThreadId) = _gdPictureImaging(_ThreadId).CreateGdPictureImageFromFile(inFileName)
            pagecount = _gdPictureImaging(_ThreadId).GetPageCount(ImageID(_ThreadId))

            'If the pdf is paginated incorrectly and contains all pages in a single page just process the first page.
            If Not MiningProps(_ThreadId).SplitFiles And 0 Then
                'massages paginated pdfs to 1 page each
                pagecount = 1
            End If

            'Default all pages PageResults to ""
            For pageIdx = 1 To pagecount
                threadPages(pageIdx).RegexResults = ""
                threadPages(pageIdx).TesseractOCR = ""
                threadPages(pageIdx).LanmeRixOCR = ""
                threadPages(pageIdx).Confidence = ""
                threadPages(pageIdx).TesseractConfidence = ""
                threadPages(pageIdx).LanmeRixConfidence = ""
                threadPages(pageIdx).OCRText = ""
            Next

            ' Only three zones are read here. Zone x writes to threadPages(x), so slots 1 to 3
            ' hold per-zone results, and they are combined on page 1 below.
            For x = 1 To 3
                zoneList(x) = inFields(x).zoneLocation
                OCRResult(x) = ""
                tempOCRLength(x) = 0

                If zoneList(x).Length > 3 Then

                    Dim zoneItemCount As Integer = zoneList(x).Split(":").Length
                    ' Items 1 to 4 are passed as the left, top, width and height of the clipped
                    ' area.
                    Dim locZoneRightX As Integer = GetZoneItem(zoneList(x), 1)
                    Dim locZoneBottomY As Integer = GetZoneItem(zoneList(x), 2)
                    Dim locZoneWidth As Integer = GetZoneItem(zoneList(x), 3)
                    Dim locZoneHeight As Integer = GetZoneItem(zoneList(x), 4)
                    Dim locationPage As Integer

                    ' Six colon-separated items mean item 5 names the page. Otherwise the zone is
                    ' on page 1.
                    If zoneList(x).Split(":").Length = 6 Then
                        locationPage = GetZoneItem(zoneList(x), 5)
                    Else
                        locationPage = 1
                    End If
                    'Move to the correct page
                    _gdPictureImaging(_ThreadId).SelectPage(ImageID(_ThreadId), locationPage)

                    'REGEX AREA
                    Dim imageW As Integer = _gdPictureImaging(_ThreadId).GetWidth(ImageID(_ThreadId))
                    Dim imageH As Integer = _gdPictureImaging(_ThreadId).GetHeight(ImageID(_ThreadId))
                    ' The threshold changes the page image itself, not a clip, so a later zone on
                    ' the same page is cut from an already processed image. Dilation runs on the
                    ' clip only. AdvSensitivity is a percent: 35 becomes 0.35.
                    If ModCCP.OCRSettings.OCRAdaptiveThreshold Then
                        _gdPictureImaging(_ThreadId).ConvertTo1BppSauvola(ImageID(_ThreadId), DocTypePropsArray(_ThreadId).enhanceProps.AdvSensitivity / 100,
                                DocTypePropsArray(_ThreadId).enhanceProps.AdvThreshold, DocTypePropsArray(_ThreadId).enhanceProps.AdvSmoothKernel)
                    End If

                    ClonedImageID(x) = _gdPictureImaging(_ThreadId).CreateClonedGdPictureImageArea(ImageID(_ThreadId), locZoneRightX, locZoneBottomY, locZoneWidth, locZoneHeight)
                    _gdPictureImaging(_ThreadId).GetStat()
                    If ModCCP.OCRSettings.OCRThickenCharacters Then
                        _gdPictureImaging(_ThreadId).FxBitonalDilate4(ClonedImageID(x))
                    End If

                    _gdPictureImaging(_ThreadId).CopyToClipboard(ClonedImageID(x))
                    OCRResult(x) = StartOCR(ClonedImageID(x), 1, pageOCRLength, bestAngle, inFields(x).ocrChars)


                    ' In VB a Nothing string equals "", so a Nothing result also triggers the
                    ' retry. CleanupResults then turns Nothing into "" before Length is read.
                    If OCRResult(x) = "" Then
                        'Try just entire area
                        OCRResult(x) = StartOCR(ClonedImageID(x), x, pageOCRLength, bestAngle, inFields(x).ocrChars)
                    End If
                    'Process Result Based on Result Type. 
                    OCRResult(x) = CleanupResults(OCRResult(x), DocTypePropsArray(ThreadId).SplitIfContains, DocTypePropsArray(ThreadId).SplitOnCOntainingString)

                    'Strip Spaces
                    If DocTypePropsArray(_ThreadId).enhanceProps.zoneRemoveSpaces And OCRResult(x).Length > 0 Then
                        OCRResult(x) = Replace(OCRResult(x), " ", "", 1, -1)
                    End If

                    'RUN ANGLE TEST IF ENABLED
                    If bestAngle > 0 Then
                        'Try 90 degree angle
                        Select Case bestAngle
                            Case 90
                                _gdPictureImaging(_ThreadId).Rotate(ClonedImageID(x), RotateFlipType.Rotate270FlipNone)
                            Case 180
                                _gdPictureImaging(_ThreadId).Rotate(ClonedImageID(x), RotateFlipType.Rotate180FlipNone)
                            Case 270
                                _gdPictureImaging(_ThreadId).Rotate(ClonedImageID(x), RotateFlipType.Rotate90FlipNone)
                        End Select
                        angleText = StartOCR(ClonedImageID(x), x, angleOCRLength, angleBestAngle, inFields(x).ocrChars)

                        'Set OCR Values to best result
                        'Test rotated text
                        If angleOCRLength > pageOCRLength Then
                            'Set OCR from the rotated text
                            OCRResult(x) = angleText
                            pageOCRLength = angleOCRLength
                        End If
                    End If

                    tempOCRLength(x) = pageOCRLength
                End If

                If zoneList(x).Length > 3 Then
                    ''START Regex
                    If Not (inFields(x).RegexRule = "") Then
                        'Apply Page Specific Regex Rule to the Text Result
                        threadPages(x).OCRText = OCRResult(x)
                        ' Here the regex runs on text already cleaned to one line, unlike
                        ' ReadOCRTessThreadMiningZones, which applies it to the raw OCR text.
                        OCRResult(x) = GetRegexExpression(inFields(x).RegexRule, OCRResult(x))
                    End If

                    'Remove "" results for zoned regxcontains item
                    If (inFields(x).RegexRule <> "") And OCRResult(x).Length = 0 Then
                        ' -1 marks a regex miss, apart from 0 for no text. The pre-regex text kept
                        ' in OCRText above goes into the message.
                        tempOCRLength(x) = -1
                        threadPages(x).Confidence = "Failed Regex-" & threadPages(x).OCRText
                    ElseIf OCRResult(x).Length = 0 Then
                        tempOCRLength(x) = 0
                        threadPages(x).Confidence = "No Data"
                    Else
                        'Populate the Confidence
                        threadPages(x).Confidence = tempOCRLength(x).ToString
                    End If

                    'Remove Spaces based on Property Setting
                    If DocTypePropsArray(_ThreadId).enhanceProps.zoneRemoveSpaces And OCRResult(x).Length > 0 Then
                        OCRResult(x) = Replace(OCRResult(x), " ", "", 1, -1)
                    End If

                    'Set the RegexResults
                    threadPages(x).RegexResults = OCRResult(x)
                    threadPages(x).RotationAngle = bestAngle

                    ''END Regex
                End If
            Next

            'Set the TesseracOCR and Confidence
            threadPages(1).TesseractOCR = ""
            ' This is rebuilt from scratch with exactly three entries each, even for blank zones,
            ' so positions match zone numbers and a trailing pipe stays. For example, zone 1 "ABC"
            ' at 87, zone 2 blank and zone 3 failing its regex give "ABC|||" and "87|0|-1|".
            threadPages(1).TesseractConfidence = ""
            For x = 1 To 3
                threadPages(1).TesseractOCR &= OCRResult(x) & "|"
                threadPages(1).TesseractConfidence &= tempOCRLength(x) & "|"
                'Release the Image
                _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(ClonedImageID(x))
            Next
            _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(ImageID(_ThreadId))

            '*NOTIFY FINAL RESULT FOR PAGE 
            x = 1
            ' Only zone 1's result decides whether anything is reported. Values in zones 2 and 3
            ' alone are not announced.
            If threadPages(x).RegexResults.Length > 0 Then
                NotifyStatus("    Tesseract OCR Page " & x.ToString & ":" & threadPages(x).TesseractOCR & ",(Confidence:" &
                                 threadPages(x).TesseractConfidence & "),(" & threadPages(x).RotationAngle.ToString & " degrees)")
            End If

            ReadOCRTessThreadMiningZonesNEW = True
        Catch ex As Exception
            _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(ImageID(_ThreadId))
            ReadOCRTessThreadMiningZonesNEW = False
        End Try
    End Function


    ''' <summary>
    ''' Reduces OCR text to one trimmed line. With containsCheck, it returns "" unless the text
    ''' holds ContainsString.
    ''' </summary>
    Public Function CleanupResults(ByVal inString As String, ByVal containsCheck As Boolean, ByVal ContainsString As String) As String
        Try

            If IsNothing(inString) Then Return ""
            'Remove Carraige Returns followed by spaces
            Do While inString.Contains(vbCrLf & " ")
                inString = Replace(inString, vbCrLf & " ", vbCrLf)
            Loop

            If (Left(inString, 1) = "|") Then
                inString = Right(inString, inString.Length - 1)
            End If

            ' CR LF pairs become spaces, so a multi-line zone comes back as one line.
            inString = inString.Replace(vbCrLf, " ")
            If (Left(inString, 1) = vbCrLf) Then
                inString = Right(inString, inString.Length - 1)
            End If
            inString = Trim(inString)
            inString = GetFirstLine(inString)
            If Right(inString, 1) = vbCr Then
                inString = Left(inString, inString.Length - 1)
            End If
            If Right(inString, 1) = vbCrLf Then
                inString = Left(inString, inString.Length - 1)
            End If
            ' Replace does not overlap matches: four apostrophes become two, not one.
            inString = Replace(inString, "''", "'")
            ' Two passes collapse runs of up to four spaces to one: four spaces become two, then
            ' one. Five spaces end as two.
            inString = Replace(inString, "  ", " ")
            inString = Replace(inString, "  ", " ")

            If IsNothing(inString) Then inString = ""
            ' A case-insensitive contains test. A result without the string is dropped to "".
            If containsCheck Then
                If inString.ToLower.Contains(ContainsString.ToLower) Then
                    Return inString
                Else
                    Return ""
                End If
            Else
                Return inString
            End If
        Catch ex As Exception
            ' Returns the text as far as it was cleaned when the error occurred, for example when
            ' ContainsString is Nothing.
            Return inString
        End Try
    End Function

    Public Function GetFirstLine(ByVal sourceString As String) As String
        Dim strLen As Integer
        Dim position As Integer
        Dim next_position As Integer
        Dim ReturnString As String

        Try
            'No need to create a global variable for the following.
            'Just keep creating it each time, so that the two instances do
            'not interfere with each other, in the event of threading.
            strLen = System.Environment.NewLine.Length
            position = sourceString.IndexOf(System.Environment.NewLine)

            ' Greater than zero, not zero or more: text that starts with a line break is returned
            ' whole.
            If position > 0 Then
                next_position = sourceString.IndexOf(System.Environment.NewLine, position + strLen)

                ReturnString = Left(sourceString, position)
                Return ReturnString
            Else
                Return sourceString
            End If

        Catch ex As Exception
            Return sourceString
        End Try
    End Function

    ''' <summary>
    ''' Returns the first match of inRule, trying the text as is and then without spaces.
    ''' </summary>
    Public Function GetRegexExpression(ByVal inRule As String, ByVal InValue As String) As String

        'Added Code to remove spaces and perform a result match in addition to first check before spaces removed

        Try

            If IsNothing(InValue) Or IsNothing(inRule) Then Return ""
            Dim myRegexOptions As RegexOptions = ModCCP.SetRegexOptions()
            ' An invalid pattern throws and ends in "", never "NoOCRValue".
            Dim myRegex As New Regex(inRule, myRegexOptions)

            ' Only the first match counts. If it matched zero characters, its group 1 is returned
            ' instead, possibly "".
            For Each myMatch As Match In myRegex.Matches(InValue)
                If myMatch.Value <> "" Then
                    Return myMatch.Value
                Else
                    Return myMatch.Groups(1).Value
                End If
            Next

            'Check Removing Spaces
            InValue = Replace(InValue, " ", "")
            For Each myMatch As Match In myRegex.Matches(InValue)
                If myMatch.Value <> "" Then
                    Return myMatch.Value
                Else
                    Return myMatch.Groups(1).Value
                End If
            Next

            ' A miss returns "NoOCRValue" under AutoIndex. Callers then see a non-empty result,
            ' store it and record a real confidence instead of 0.
            If IndexProps.AutoIndex Then
                Return "NoOCRValue"
            Else
                Return ""
            End If

        Catch ex As Exception
            Return ""
        End Try
    End Function


End Class
