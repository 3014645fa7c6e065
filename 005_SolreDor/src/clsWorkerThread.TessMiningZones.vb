Imports System.Drawing
Imports System.IO
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Drawing.Printing
Imports GdPicture14
Imports SolreDor.ModuleStartUp

Partial Public Class clsWorkerThread

    ''' <summary>
    ''' Mines zones 1 to 9 on each page and stores per page a "|"-joined list of zone values and of
    ''' OCR levels. inFields needs at least 10 elements.
    ''' </summary>
    Private Function ReadOCRTessThreadMiningZones(ByVal inFileName As String, ByRef pagecount As Integer, ByRef inFields() As ModuleStartUp.structTextMining) As Boolean
        Dim GD2 As Integer
        Try
            WriteThreadLog("ReadPDFTextMiningZones:", 3)
            Dim ocrResults(10) As String
            Dim tessOCR As String
            Dim intOCRLevel(10) As Integer
            Dim intOCRAngle(10) As Integer
            Dim x1 As Integer
            Dim y1 As Integer
            Dim x2 As Integer
            Dim y2 As Integer
            Dim selPage As Integer
            Dim zonePage As Integer
            Dim stringParse() As String
            Dim zoneItems As Integer
            Dim GD1 As Integer
            Dim GD3 As Integer
            Dim attempt1Level As Integer
            Dim attempt2Level As Integer
            Dim attempt1Angle As Integer
            Dim attempt2Angle As Integer
            InitTessOCR()
            ImageID(_ThreadId) = _gdPictureImaging(_ThreadId).CreateGdPictureImageFromFile(inFileName)

            pagecount = _gdPictureImaging(_ThreadId).GetPageCount(ImageID(_ThreadId))
            ' Clears every page of the document, even when only page 1 is mined below, so no page
            ' keeps values from an earlier file.
            For I = 1 To pagecount                      'Reset the pagecount variable to the number of pages in the document
                threadPages(I).RegexResults = ""
                threadPages(I).TesseractOCR = ""
                threadPages(I).LanmeRixOCR = ""
                threadPages(I).Confidence = ""
                threadPages(I).TesseractConfidence = ""
                threadPages(I).LanmeRixConfidence = ""
                threadPages(I).OCRText = ""
            Next
            ' Without file splitting only the first page is mined, and the caller's pagecount is
            ' set to 1.
            If Not MiningProps(_ThreadId).SplitFiles Then
                pagecount = 1
            End If
            For selPage = 1 To pagecount
                threadPages(selPage).RegexResults = ""
                threadPages(selPage).TesseractOCR = ""
                threadPages(selPage).LanmeRixOCR = ""
                threadPages(selPage).Confidence = ""
                threadPages(selPage).TesseractConfidence = ""
                threadPages(selPage).LanmeRixConfidence = ""
                threadPages(selPage).OCRText = ""
                _gdPictureImaging(_ThreadId).SelectPage(ImageID(_ThreadId), selPage)
                ' Enhancements change the page image itself, once per page before its zones are
                ' cloned, so every clip inherits them.
                PerformOCRZoneEnhancements(ImageID(_ThreadId))      'Perform image enhancements configured for OCR
                For x = 1 To 9
                    ocrResults(x) = ""
                    intOCRLevel(x) = 0
                    ' Zones with an empty location, and zones whose location is 1 to 3 characters
                    ' long, add no entry to RegexResults or Confidence. Later zones then move left
                    ' in the "|" list, so a value's position there is not its zone number.
                    If inFields(x).zoneLocation = "" Then
                        Continue For
                    End If
                    GetZoneLocations(inFields(x).zoneLocation, x1, y1, x2, y2, zonePage, MiningProps(_ThreadId).AnchorLeft, MiningProps(_ThreadId).AnchorTop)
                    _gdPictureImaging(_ThreadId).SelectPage(ImageID(_ThreadId), selPage)
                    SetGDROIFull()
                    If inFields(x).zoneLocation.Length > 3 Then
                        'Scan once with the default tesseract setting.  Then, scan again if a rotation was detected
                        If GD2 <> 0 Then _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(GD2)
                        GD2 = _gdPictureImaging(_ThreadId).CreateClonedGdPictureImageArea(ImageID(_ThreadId), x1, y1, x2, y2)
                        _gdPictureImaging(_ThreadId).GetStat()
                        If ModCCP.IRSession.loggingLevel >= 3 Then
                            Dim zImagesDirectory = Temp_Path() & "ZoneClips\"
                            If Not Directory.Exists(zImagesDirectory) Then Directory.CreateDirectory(zImagesDirectory)
                            ' At logging level 3 or higher each clip is saved. For example, zone 4
                            ' on page 2 of "scan.pdf" becomes "scan-ZONE4-pg2.jpg" under
                            ' ZoneClips.
                            _gdPictureImaging(_ThreadId).SaveAsJPEG(GD2, zImagesDirectory & Path.GetFileNameWithoutExtension(inFileName) & "-ZONE" & x.ToString & "-pg" & selPage.ToString & ".jpg")
                        End If
                        SetOcrParameters(inFields(x).ocrChars)
                        ' attempt1Level and attempt1Angle are not reset between zones or pages in
                        ' this method.
                        ocrResults(x) = StartOCR(GD2, 1, attempt1Level, attempt1Angle, inFields(x).ocrChars)
                        If IsNothing(ocrResults(x)) Then 'Handle instance where startOCR in M_OCR returns -Nothing-
                            ocrResults(x) = ""
                        End If
                        ' One retry with the same arguments. A second empty read leaves the zone
                        ' empty.
                        If ocrResults(x) = "" Then      'Attempt a second time.
                            ocrResults(x) = StartOCR(GD2, 1, attempt1Level, attempt1Angle, inFields(x).ocrChars)
                        End If
                        If DocTypePropsArray(_ThreadId).enhanceProps.zoneRemoveSpaces And ocrResults(x).Length > 0 Then ocrResults(x) = Replace(ocrResults(x), " ", "")
                        ' The clip is turned back by the detected angle (90 is undone by rotating
                        ' 270, 270 by rotating 90) and read again. Any other positive angle is
                        ' read again unrotated.
                        If attempt1Angle > 0 Then 'Test the rotation performed. If Greater than 0 then test
                            Select Case attempt1Angle
                                Case 90
                                    _gdPictureImaging(_ThreadId).Rotate(GD2, RotateFlipType.Rotate270FlipNone)
                                Case 180
                                    _gdPictureImaging(_ThreadId).Rotate(GD2, RotateFlipType.Rotate180FlipNone)
                                Case 270
                                    _gdPictureImaging(_ThreadId).Rotate(GD2, RotateFlipType.Rotate90FlipNone)
                            End Select
                            tessOCR = StartOCR(GD2, zonePage, attempt2Level, attempt2Angle, inFields(x).ocrChars)
                            ' The rotated re-read wins only with a strictly higher level. On a tie
                            ' the first text stays.
                            If attempt2Level > attempt1Level Then
                                ocrResults(x) = tessOCR
                                attempt1Level = attempt2Level
                            End If
                        End If
                        ' The stored level is that of the read whose text was kept.
                        intOCRLevel(x) = attempt1Level
                    End If
                    If inFields(x).zoneLocation.Length > 3 Then
                        If inFields(x).RegexRule <> "" Then
                            threadPages(selPage).OCRText = ocrResults(x)
                            ocrResults(x) = GetRegexExpression(inFields(x).RegexRule, ocrResults(x))
                            ocrResults(x) = CleanupResults(ocrResults(x), DocTypePropsArray(ThreadId).SplitIfContains,
                                                DocTypePropsArray(ThreadId).SplitOnContainingString) 'Remove any extraneous spaces after regex
                        Else
                            ocrResults(x) = CleanupResults(ocrResults(x), DocTypePropsArray(ThreadId).SplitIfContains,
                            DocTypePropsArray(ThreadId).SplitOnContainingString)
                        End If
                        If IsNothing(ocrResults(x)) Then ocrResults(x) = ""
                        ' Every OCRed zone appends exactly one confidence entry, keeping the list
                        ' aligned with RegexResults. An empty value always records 0.
                        If inFields(x).RegexRule <> "" And ocrResults(x).Length = 0 Then
                            intOCRLevel(x) = 0
                            threadPages(selPage).Confidence &= intOCRLevel(x).ToString & "|"
                        Else
                            If (ocrResults(x).Length = 0) Then
                                intOCRLevel(x) = 0
                                threadPages(selPage).Confidence &= intOCRLevel(x).ToString & "|"
                            Else
                                threadPages(selPage).Confidence &= intOCRLevel(x).ToString & "|"
                            End If
                        End If
                        ' Spaces are removed again because the regex and cleanup ran after the
                        ' first removal.
                        If DocTypePropsArray(_ThreadId).enhanceProps.zoneRemoveSpaces And ocrResults(x).Length > 0 Then ocrResults(x) = Replace(ocrResults(x), " ", "")
                        threadPages(selPage).RegexResults &= ocrResults(x) & "|"
                        ' The page keeps only the angle of its last OCRed zone.
                        threadPages(selPage).RotationAngle = attempt1Angle
                    Else
                        ocrResults(x) = CleanupResults(ocrResults(x), DocTypePropsArray(ThreadId).SplitIfContains,
                        DocTypePropsArray(ThreadId).SplitOnContainingString)
                    End If
                Next
                ' Zone values "INV1", "", "42" with levels 80, 0, 75 build "INV1||42|" and
                ' "80|0|75|", which are trimmed here to "INV1||42" and "80|0|75".
                If Right(threadPages(selPage).RegexResults, 1) = "|" Then   'Remove trailing "|"
                    threadPages(selPage).RegexResults = Left(threadPages(selPage).RegexResults, threadPages(selPage).RegexResults.Length - 1)
                End If
                If Right(threadPages(selPage).Confidence, 1) = "|" Then   'Remove trailing "|"
                    threadPages(selPage).Confidence = Left(threadPages(selPage).Confidence, threadPages(selPage).Confidence.Length - 1)
                End If
                If threadPages(selPage).RegexResults.Length > 0 Then
                    NotifyStatus("   TesserOCR Page " & selPage.ToString & ":" & threadPages(selPage).RegexResults & ",(Confidence:" & threadPages(selPage).Confidence & "),(" & threadPages(selPage).RotationAngle.ToString & " degrees)")
                End If
                threadPages(selPage).TesseractOCR = threadPages(selPage).RegexResults
                threadPages(selPage).TesseractConfidence = threadPages(selPage).Confidence

                _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(GD2)         'B2.2 Release the GDCloned Image Stream
                GD2 = 0
                _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(GD1)         'B2.2 Release the GDCloned Image Stream
                _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(GD3)         'B2.2 Release the GDCloned Image Stream
            Next
            _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(ImageID(_ThreadId))         'B2.2 Release the Image Stream
            Return True
        Catch ex As Exception
            If GD2 <> 0 Then _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(GD2)
            _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(ImageID(_ThreadId))
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Mines only zones 1 to 3, each possibly on its own page. Results go into threadPages by zone
    ''' number, and the combined values go to page 1.
    ''' </summary>
    Private Function ReadOCRTessThreadMiningZonesNEW(ByVal inFileName As String, ByRef pagecount As Integer, ByRef inFields() As ModuleStartUp.structTextMining) As Boolean
        Try
            WriteThreadLog("ReadPDFTextMiningZonesNEW:", 3)
            Dim ocrResults(10) As String
            Dim tessOCR As String
            Dim intOCRLevel(10) As Integer
            Dim x1 As Integer
            Dim y1 As Integer
            Dim x2 As Integer
            Dim y2 As Integer
            Dim selPage As Integer
            Dim stringList(10) As String
            Dim stringParse() As String
            Dim zoneItems As Integer
            Dim selFields As Integer
            Dim newICRString As String
            Dim preventException As Boolean
            Dim GD2(10) As Integer
            Dim attempt1Level As Integer
            Dim attempt2Level As Integer
            Dim attempt1Angle As Integer
            Dim attempt2Angle As Integer
            InitTessOCR()
            ImageID(_ThreadId) = _gdPictureImaging(_ThreadId).CreateGdPictureImageFromFile(inFileName)
            pagecount = _gdPictureImaging(_ThreadId).GetPageCount(ImageID(_ThreadId))
            For selPage = 1 To pagecount                      'Reset the pagecount variable to the number of pages in the document
                threadPages(selPage).RegexResults = ""
                threadPages(selPage).TesseractOCR = ""
                threadPages(selPage).LanmeRixOCR = ""
                threadPages(selPage).Confidence = ""
                threadPages(selPage).TesseractConfidence = ""
                threadPages(selPage).LanmeRixConfidence = ""
                threadPages(selPage).OCRText = ""
            Next
            For selFields = 1 To 3   'Load the single zone to process in the String array
                stringList(selFields) = inFields(selFields).zoneLocation
                ocrResults(selFields) = ""
                intOCRLevel(selFields) = 0
                ' A Nothing zoneLocation throws here and the method returns False.
                If stringList(selFields).Length > 3 Then
                    zoneItems = stringList(selFields).Split(":").Length
                    x1 = GetZoneItem(stringList(selFields), 1)
                    y1 = GetZoneItem(stringList(selFields), 2)
                    x2 = GetZoneItem(stringList(selFields), 3)
                    y2 = GetZoneItem(stringList(selFields), 4)
                    ' A location with exactly six ":"-separated items takes its page from item 5.
                    ' Any other count uses page 1.
                    If stringList(selFields).Split(":").Length = 6 Then selPage = GetZoneItem(stringList(selFields), 5) Else selPage = 1
                    _gdPictureImaging(_ThreadId).SelectPage(ImageID(_ThreadId), selPage)
                    Dim temp1 As Integer = _gdPictureImaging(_ThreadId).GetWidth(ImageID(_ThreadId))
                    Dim temp2 As Integer = _gdPictureImaging(_ThreadId).GetHeight(ImageID(_ThreadId))
                    ' Binarization changes the page image in place, so a later zone on the same
                    ' page is converted again; dilation runs on the clip only. Sensitivity is
                    ' scaled to a fraction, e.g. 35 becomes 0.35.
                    If OCRSettings.OCRAdaptiveThreshold = True Then _gdPictureImaging(_ThreadId).ConvertTo1BppSauvola(ImageID(_ThreadId), DocTypePropsArray(_ThreadId).enhanceProps.AdvSensitivity / 100, DocTypePropsArray(_ThreadId).enhanceProps.AdvThreshold, DocTypePropsArray(_ThreadId).enhanceProps.AdvSmoothKernel)
                    GD2(selFields) = _gdPictureImaging(_ThreadId).CreateClonedGdPictureImageArea(ImageID(_ThreadId), x1, y1, x2, y2)
                    _gdPictureImaging(_ThreadId).GetStat()
                    If OCRSettings.OCRThickenCharacters = True Then _gdPictureImaging(_ThreadId).FxBitonalDilate4(GD2(selFields))
                    ' Each zone clip replaces the Windows clipboard contents.
                    _gdPictureImaging(_ThreadId).CopyToClipboard(GD2(selFields))
                    ocrResults(selFields) = StartOCR(GD2(selFields), 1, attempt1Level, attempt1Angle, inFields(selFields).ocrChars)
                    If ocrResults(selFields) = "" Then      'Attempt a second time using a different set of scan attempts.
                        ' The retry passes the zone number as the second argument instead of 1.
                        ocrResults(selFields) = StartOCR(GD2(selFields), selFields, attempt1Level, attempt1Angle, inFields(selFields).ocrChars)
                    End If
                    ocrResults(selFields) = CleanupResults(ocrResults(selFields), DocTypePropsArray(ThreadId).SplitIfContains,
                    DocTypePropsArray(ThreadId).SplitOnContainingString) 'Remove Extraneous blank lines
                    If DocTypePropsArray(_ThreadId).enhanceProps.zoneRemoveSpaces And ocrResults(selFields).Length > 0 Then ocrResults(selFields) = Replace(ocrResults(selFields), " ", "")
                    If attempt1Angle > 0 Then 'Test the rotation performed. If Greater than 0 then test
                        Select Case attempt1Angle
                            Case 90
                                _gdPictureImaging(_ThreadId).Rotate(GD2(selFields), RotateFlipType.Rotate270FlipNone)
                            Case 180
                                _gdPictureImaging(_ThreadId).Rotate(GD2(selFields), RotateFlipType.Rotate180FlipNone)
                            Case 270
                                _gdPictureImaging(_ThreadId).Rotate(GD2(selFields), RotateFlipType.Rotate90FlipNone)
                        End Select
                        tessOCR = StartOCR(GD2(selFields), selFields, attempt2Level, attempt2Angle, inFields(selFields).ocrChars)
                        If attempt2Level > attempt1Level Then
                            ocrResults(selFields) = tessOCR
                            attempt1Level = attempt2Level
                        End If
                    End If
                    intOCRLevel(selFields) = attempt1Level
                End If
                If stringList(selFields).Length > 3 Then
                    If inFields(selFields).RegexRule <> "" Then
                        threadPages(selFields).OCRText = ocrResults(selFields)
                        ocrResults(selFields) = GetRegexExpression(inFields(selFields).RegexRule, ocrResults(selFields))
                    End If
                    ' A failed regex is marked by level -1 and the Confidence text "Failed Regex-"
                    ' plus the raw OCR text. An empty read without a regex failure gives "No
                    ' Data". These go into threadPages by zone number, not page number.
                    If inFields(selFields).RegexRule <> "" And ocrResults(selFields).Length = 0 Then
                        intOCRLevel(selFields) = -1
                        threadPages(selFields).Confidence = "Failed Regex-" & threadPages(selFields).OCRText
                    Else
                        If (ocrResults(selFields).Length = 0) Then
                            intOCRLevel(selFields) = 0
                            threadPages(selFields).Confidence = "No Data"
                        Else
                            threadPages(selFields).Confidence = intOCRLevel(selFields).ToString
                        End If
                    End If
                    If DocTypePropsArray(_ThreadId).enhanceProps.zoneRemoveSpaces And ocrResults(selFields).Length > 0 Then ocrResults(selFields) = Replace(ocrResults(selFields), " ", "")
                    threadPages(selFields).RegexResults = ocrResults(selFields)
                    threadPages(selFields).RotationAngle = attempt1Angle
                End If
            Next
            ' The three zones are joined on page 1 with the trailing "|" kept. For example, values
            ' "INV1", "", "42" with levels 80, -1, 75 give "INV1||42|" and "80|-1|75|".
            ' Unconfigured zones contribute "" and 0 from the reset at the top of the zone loop.
            threadPages(1).TesseractOCR = ""
            threadPages(1).TesseractConfidence = ""
            For selFields = 1 To 3
                threadPages(1).TesseractOCR &= ocrResults(selFields) & "|"
                threadPages(1).TesseractConfidence &= intOCRLevel(selFields) & "|"
                _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(GD2(selFields))         'B2.2 Release the GDCloned Image Stream
            Next
            _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(ImageID(_ThreadId))
            selPage = 1
            ' The status line is sent only when zone 1 produced a value, since page 1's
            ' RegexResults holds zone 1's result.
            If threadPages(selPage).RegexResults.Length > 0 Then
                NotifyStatus("    Tesseract OCR Page " & selPage.ToString & ":" & threadPages(selPage).TesseractOCR & ",(Confidence:" & threadPages(selPage).TesseractConfidence & "),(" & threadPages(selPage).RotationAngle.ToString & " degrees)")
            End If

            Return True
        Catch ex As Exception
            _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(ImageID(_ThreadId))
            Return False
        End Try
    End Function
    Public Function CleanupResults(ByVal inString As String, ByVal containsCheck As Boolean, ByVal ContainsString As String) As String
        Try
            If IsNothing(inString) Then Return ""
            ' Repeats until no line break is followed by a space, so "A" & vbCrLf & "   B" becomes
            ' "A" & vbCrLf & "B" before line breaks turn into spaces.
            While inString.Contains(vbCrLf & " ")
                inString = Replace(inString, vbCrLf & " ", vbCrLf)
            End While
            If Left(inString, 1) = "|" Then inString = Right(inString, inString.Length - 1)
            inString = inString.Replace(vbCrLf, " ") 'Replaces all carriage returns with Space
            If Left(inString, 1) = vbCrLf Then inString = Right(inString, inString.Length - 1)
            inString = Trim(inString) ' Trim Leading and Trailing spaces
            inString = GetFirstLine(inString)
            If Right(inString, 1) = vbCr Then inString = Left(inString, inString.Length - 1)
            If Right(inString, 1) = vbCrLf Then inString = Left(inString, inString.Length - 1)
            inString = Replace(inString, "''", "'")
            ' Two passes shrink a run of up to four spaces to one (4 to 2 to 1). A run of 5 ends
            ' as 2.
            inString = Replace(inString, "  ", " ")
            inString = Replace(inString, "  ", " ")
            If IsNothing(inString) Then inString = ""
            ' The check is case-insensitive. A value without ContainsString becomes "".
            If containsCheck Then       'If true, we will check for existence of ContainsString and return Nothing if not in the Retrievalstring
                If inString.ToLower.Contains(ContainsString.ToLower) Then
                    Return inString
                Else
                    Return ""
                End If
            End If
            Return inString
        Catch ex As Exception
            ' On an error the partly cleaned string is returned, not the original input.
            Return inString
        End Try
    End Function
    ''' <summary>
    ''' Returns the text before the first newline, so "ABC" &amp; vbCrLf &amp; "DEF" gives "ABC".
    ''' With no newline, or one at position 0, the whole string comes back.
    ''' </summary>
    Function GetFirstLine(ByVal sourceString As String) As String
        Try
            Dim newLineLen As Integer = Environment.NewLine.Length

            Dim newLineStart As Integer = sourceString.IndexOf(Environment.NewLine)
            If newLineStart <= 0 Then Return sourceString

            Dim newLineEnd As Integer = sourceString.IndexOf(Environment.NewLine, _
                newLineStart + newLineLen)

            Return Left(sourceString, newLineStart)
        Catch ex As Exception
            Return sourceString
        End Try

    End Function
    ''' <summary>
    ''' Only the first match is returned. When that match is empty, group 1 is returned instead.
    ''' </summary>
    Public Function GetRegexExpression(ByVal inRule As String, ByVal InValue As String) As String
        Try
            If IsNothing(InValue) Or IsNothing(inRule) Then Return ""
            Dim newOptions As RegexOptions = SetRegexOptions()
            Dim myRegex As New Regex(inRule, newOptions)
            For Each item As Match In myRegex.Matches(InValue)
                If item.Value <> "" Then
                    Return item.Value
                Else
                    Return item.Groups(1).Value
                End If
            Next
            ' Second try on the text without spaces, so "12 34" can match \d{4} as "1234".
            InValue = Replace(InValue, " ", "") 'removes all spaces within the string and then retest.
            For Each item As Match In myRegex.Matches(InValue)
                If item.Value <> "" Then
                    Return item.Value
                Else
                    Return item.Groups(1).Value
                End If
            Next
            ' With AutoIndex on, a failed match returns "NoOCRValue" rather than "", so a caller's
            ' empty-length check treats it as a found value.
            If IndexProps.AutoIndex Then Return "NoOCRValue" Else Return ""
        Catch ex As Exception
            ' An invalid pattern lands here and yields "".
            Return ""
        End Try
    End Function
End Class
