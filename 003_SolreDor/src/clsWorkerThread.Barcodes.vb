' Reads barcodes page by page from an image or PDF file and records, for each page in threadPages,
' pipe-separated lists of barcode values, symbology types, positions and confidence scores.
' ReadBarcodes builds a Softek BarcodeReader from the current thread's DocTypePropsArray entry,
' scans each page from PageNum up to pagecount, and filters the hits by regex, contained text,
' length and confidence before writing the page fields. The mvar fields carry the lists for the
' page in progress, and the BarList, BarTop, BarLeft, BarBottom, BarRight, BarType and
' barConfidence arrays hold one slot per barcode so SortBarcodes can work on them before the final
' lists are built. threadGetPageCount supplies the page count through GdPicture when the caller
' passes zero, and leaves the loaded image in m_CurrentImage after it returns.
Imports System.IO
Imports System.Text.RegularExpressions
Imports GdPicture14
Imports Newtonsoft.Json
Imports RestSharp
Imports SoftekBarcodeNet
Partial Public Class clsWorkerThread

#Region "Variables"

    'Defaults

#End Region
    ''' <summary>
    ''' Returns the total number of barcodes the reader reported over all scanned pages, or 0 if
    ''' anything outside the per-page scan throws. pagecount is ByRef, so a count looked up here or
    ''' forced by the TwoPagesExpected or single-page rules below is also written back to the
    ''' caller's variable.
    ''' </summary>
    Public Function ReadBarcodes(inFileName As String, PageNum As Integer, ByRef pagecount As Integer) As Integer
        Dim BarReader() As BarcodeReader
        Dim ScannedBbarcodeCount, i, x, ix As Integer
        Dim top, leftPos As Long
        Dim T As String
        Dim direction As Integer
        Dim BarRect As Rectangle
        Dim barWidth, barHeight As Long
        Dim qualityscore, barcodecount As Integer

        Try
            ReDim BarReader(_ThreadId)
            BarReader(_ThreadId) = New BarcodeReader
            barcodecount = 0
            ' A nonzero pagecount from the caller skips the file lookup. threadGetPageCount can
            ' return 0 or -1, and then the page loop below runs no iterations unless one of the
            ' page count rules further down replaces the value.
            If pagecount = 0 Then
                pagecount = threadGetPageCount(inFileName)
            End If

            BarReader(_ThreadId).LicenseKey = "YOUR-SOFTEK-LICENSE-KEY"

            ' Every symbology switch is cleared first, so only the bits set in the document type's
            ' Type mask below turn a reader on.
            BarReader(_ThreadId).ReadCode128 = False
            BarReader(_ThreadId).ReadCode39 = False
            BarReader(_ThreadId).ReadCode25 = False
            BarReader(_ThreadId).ReadEAN13 = False
            BarReader(_ThreadId).ReadEAN8 = False
            BarReader(_ThreadId).ReadUPCA = False
            BarReader(_ThreadId).ReadUPCE = False
            BarReader(_ThreadId).ReadCodabar = False
            BarReader(_ThreadId).ReadPDF417 = False
            BarReader(_ThreadId).ReadQRCode = False
            BarReader(_ThreadId).ReadPatchCodes = False
            BarReader(_ThreadId).Code39NeedStartStop = False
            BarReader(_ThreadId).ExtendedCode39 = False
            BarReader(_ThreadId).ReadShortCode128 = False

            ' mvarBCType holds the numeric type mask only until the page loop, which reuses it for
            ' the text list of detected barcode types.
            mvarBCType = DocTypePropsArray(_ThreadId).Type

            ' Each bit of the mask enables one group: for example a Type of 5 sets bits 1 and 4,
            ' which enables Code 39 and Code 128 and leaves EAN, UPC and the other groups off.
            If (CLng(mvarBCType) And 1) <> 0 Then BarReader(_ThreadId).ReadCode39 = True
            If (DocTypePropsArray(_ThreadId).Type And 2) <> 0 Then BarReader(_ThreadId).ExtendedCode39 = True
            If (DocTypePropsArray(_ThreadId).Type And 3) <> 0 Then BarReader(_ThreadId).Code39NeedStartStop = True

            If (CLng(mvarBCType) And 2) <> 0 Then
                BarReader(_ThreadId).ReadEAN13 = True
                BarReader(_ThreadId).ReadEAN8 = True
                BarReader(_ThreadId).ReadUPCA = True
                BarReader(_ThreadId).ReadUPCE = True
            End If
            If (CLng(mvarBCType) And 4) <> 0 Then BarReader(_ThreadId).ReadCode128 = True
            If (CLng(mvarBCType) And 8) <> 0 Then BarReader(_ThreadId).ReadCode25 = True
            If (CLng(mvarBCType) And 16) <> 0 Then BarReader(_ThreadId).ReadCode25ni = True
            If (CLng(mvarBCType) And 32) <> 0 Then BarReader(_ThreadId).ReadCodabar = True
            If (CLng(mvarBCType) And 64) <> 0 Then BarReader(_ThreadId).ReadPatchCodes = True
            If (CLng(mvarBCType) And 128) <> 0 Then BarReader(_ThreadId).ReadPDF417 = True
            If (CLng(mvarBCType) And 256) <> 0 Then BarReader(_ThreadId).ReadDataMatrix = True
            If (CLng(mvarBCType) And 512) <> 0 Then BarReader(_ThreadId).ReadQRCode = True

            BarReader(_ThreadId).MultipleRead = True
            BarReader(_ThreadId).Despeckle = False
            BarReader(_ThreadId).MedianFilter = DocTypePropsArray(_ThreadId).MedianFilter
            If BarReader(_ThreadId).ReadQRCode = 1 Then
            Else
                BarReader(_ThreadId).NoiseReduction = BarReader(_ThreadId).NoiseReduction
            End If
            BarReader(_ThreadId).QuietZoneSize = 0
            BarReader(_ThreadId).LineJump = DocTypePropsArray(_ThreadId).LineJump
            BarReader(_ThreadId).ScanDirection = 15
            BarReader(_ThreadId).SkewTolerance = DocTypePropsArray(_ThreadId).SkewTolerance
            BarReader(_ThreadId).ColorThreshold = 0
            BarReader(_ThreadId).ColorProcessingLevel = 2
            BarReader(_ThreadId).GammaCorrection = 100

            ' The reader's length limits come from the document type. A MaxLength of 0 is raised
            ' to 999 for the reader only, while the filter in the page loop reads the stored 0 as
            ' no upper limit.
            BarReader(_ThreadId).MinLength = DocTypePropsArray(_ThreadId).MinLength
            BarReader(_ThreadId).MaxLength = DocTypePropsArray(_ThreadId).MaxLength

            BarReader(_ThreadId).SkewLineJump = 1
            If BarReader(_ThreadId).MaxLength = 0 Then
                BarReader(_ThreadId).MaxLength = 999
            End If
            BarReader(_ThreadId).AllowDuplicateValues = True
            BarReader(_ThreadId).BarcodesAtTopOfPage = True
            BarReader(_ThreadId).PageNo = PageNum
            ' These two assignments run after the Type mask tests, so the document type's own
            ' ExtendedCode39 and Code39ExpectStartStop values are the ones the reader uses.
            BarReader(_ThreadId).ExtendedCode39 = DocTypePropsArray(_ThreadId).ExtendedCode39
            BarReader(_ThreadId).Code39NeedStartStop = DocTypePropsArray(_ThreadId).Code39ExpectStartStop
            BarReader(_ThreadId).DatabarOptions = 255
            BarReader(_ThreadId).DeskewMode = 2

            ' Pages scanned: exactly pages PageNum to 2 when two pages are expected. Otherwise,
            ' when the file is neither split by mining settings nor by bookmarks and no workflow
            ' name is set, only page 1 is scanned. This also turns a failed page count of 0 into
            ' 1.
            If DocTypePropsArray(_ThreadId).TwoPagesExpected = True Then
                pagecount = 2
            Else
                If MiningProps(_ThreadId).SplitFiles = False And DocTypePropsArray(_ThreadId).BookmarkSplits = False And MiningProps(_ThreadId).WorkflowName = "" Then
                    pagecount = 1
                End If
            End If

            'Iterate Page and Barcode Array to populate Page Fields
            For i = PageNum To pagecount
                ' Reports progress and pumps pending Windows messages once per page, so the
                ' calling form keeps processing messages during a long multi-page scan.
                NotifyProgress("ExtractBarcodes" & vbCrLf & " page:" & i.ToString)
                Me.threadPages(i).Barcodes = ""
                System.Windows.Forms.Application.DoEvents()
                Try
                    ' The reader scans one page per call, so its page number is set before each
                    ' ScanBarCode. A scan that throws is logged and counted as zero barcodes, and
                    ' the loop moves on to the next page.
                    BarReader(_ThreadId).PageNo = i

                    ScannedBbarcodeCount = BarReader(_ThreadId).ScanBarCode(inFileName)
                    barcodecount = barcodecount + ScannedBbarcodeCount
                Catch ex As Exception
                    WriteThreadLog("   ReadBarcodes Exception " & ScannedBbarcodeCount.ToString & ":" & ex.Message, 1)
                    ScannedBbarcodeCount = 0
                End Try

                If ScannedBbarcodeCount > 0 Then
                    mvarBarcodeResult = ""
                    mvarBCType = ""
                    mvarBarcodePosition = ""
                    mvarConfidence = ""
                Else
                    mvarBarcodeResult = ""
                    mvarBCType = ""
                    mvarBarcodePosition = ""
                    mvarConfidence = ""
                End If

                ' First pass: joins the trimmed values into a pipe-terminated string such as
                ' "ABC|123|". When SplitIfContains is on and a pattern exists, only values for
                ' which IsRegexFound returns more than 0 are added. This string is only used for
                ' the contains test and the empty check that follow.
                For x = 1 To ScannedBbarcodeCount
                    Dim barResult As String
                    barResult = Trim(BarReader(_ThreadId).GetBarString(x))
                    If DocTypePropsArray(_ThreadId).SplitIfContains = True And IsNothing(DocTypePropsArray(_ThreadId).RegexPattern) = False Then
                        If IsRegexFound(barResult, DocTypePropsArray(_ThreadId).RegexPattern, RegexOptions.IgnoreCase) > 0 Then
                            mvarBarcodeResult = mvarBarcodeResult & barResult & "|"
                        End If
                    Else
                        mvarBarcodeResult = mvarBarcodeResult & barResult & "|"
                    End If

                Next
                ' Contains test, case-insensitive. A setting with pipes, such as "inv|po", passes
                ' when any part occurs in the first-pass string. A single string passes only when
                ' it occurs, except that page 1 is never rejected in that form. A failing page is
                ' cleared and its count set to 0, so nothing is recorded for it.
                If DocTypePropsArray(_ThreadId).SplitIfContains = True And IsNothing(DocTypePropsArray(_ThreadId).SplitOnCOntainingString) = False Then

                    If DocTypePropsArray(_ThreadId).SplitOnCOntainingString.ToLower.Contains("|") Then
                        Dim tempList() As String = DocTypePropsArray(_ThreadId).SplitOnCOntainingString.ToLower.Split("|")
                        Dim containsFound As Boolean = False
                        For ix = 0 To tempList.Length - 1
                            If mvarBarcodeResult.ToLower.Contains(tempList(ix).ToLower) Then
                                containsFound = True
                            End If
                        Next
                        If containsFound = False Then
                            mvarBarcodeResult = ""
                            ScannedBbarcodeCount = 0
                        End If
                    Else

                        If mvarBarcodeResult.ToLower.Contains(DocTypePropsArray(_ThreadId).SplitOnCOntainingString.ToLower) = False And i <> 1 Then
                            mvarBarcodeResult = ""
                            ScannedBbarcodeCount = 0
                        End If
                    End If

                End If
                ' Only pages that still have a value after the filters reach the detailed
                ' extraction below.
                If mvarBarcodeResult <> "" Then
                    ' Type, rectangle and quality score are read for the first barcode the reader
                    ' returned, before any sorting.
                    mvarBCType = BarReader(_ThreadId).GetBarStringType(1)
                    direction = BarReader(_ThreadId).GetBarStringDirection(1)
                    BarRect = BarReader(_ThreadId).GetBarStringRect(1)
                    If IsNothing(BarReader(_ThreadId).GetBarStringQualityScore(1)) = False Then
                        mvarConfidence = BarReader(_ThreadId).GetBarStringQualityScore(1)
                    End If

                    leftPos = BarRect.Left
                    top = BarRect.Top
                    barWidth = BarRect.Width
                    barHeight = BarRect.Height
                    ' A barcode close to the top edge gets its rectangle moved up: top 15 and
                    ' height 30 give 15 - 30 = -15, under 20, so top becomes 5 and height 40.
                    If top - barHeight < 20 Then
                        top = top - 10 'bring rectangle into the readable area
                        barHeight = barHeight + 10
                    End If

                    ' The Right and Bottom fields receive the rectangle's width and height, not
                    ' edge coordinates, and the position string built later uses the same left,
                    ' top, width, height order.
                    mvarBarcodeLeft = leftPos
                    mvarBarcodeTop = top
                    mvarBarcodeRight = barWidth
                    mvarBarcodeBottom = barHeight
                    BarTop(1) = leftPos
                    BarLeft(1) = top
                    BarBottom(1) = barWidth
                    BarRight(1) = barHeight
                    BarList(1) = mvarBarcodeResult
                    mvarBarcodePosition = mvarBarcodeLeft & "," & mvarBarcodeTop
                    mvarBarcodeResult = ""
                    mvarBCType = ""
                    ix = 0
                    ' Fills the per-barcode arrays from slot 1 to the scanned count, so the arrays
                    ' must be able to hold as many entries as the reader returns on one page.
                    For x = 1 To ScannedBbarcodeCount
                        mvarBarcodeResult = Trim(BarReader(_ThreadId).GetBarString(x))
                        mvarBCType = BarReader(_ThreadId).GetBarStringType(x)
                        direction = BarReader(_ThreadId).GetBarStringDirection(x)
                        BarRect = BarReader(_ThreadId).GetBarStringRect(x)
                        leftPos = BarRect.Left
                        top = BarRect.Top
                        barWidth = BarRect.Width
                        barHeight = BarRect.Height
                        mvarBCType = BarReader(_ThreadId).GetBarStringType(x)
                        qualityscore = BarReader(_ThreadId).GetBarStringQualityScore(x)
                        BarTop(x) = top

                        BarLeft(x) = leftPos
                        BarBottom(x) = barWidth
                        BarRight(x) = barHeight
                        If Math.Abs(barWidth - leftPos) < 20 Or Math.Abs(top - barHeight) < 20 Then
                        End If
                        barConfidence(x) = qualityscore
                        ' One leading and one trailing asterisk are stripped, so "*ABC*" is stored
                        ' in BarList as "ABC" and "**AB" as "*AB".
                        If Left(mvarBarcodeResult, 1) = "*" Then
                            mvarBarcodeResult = Right(mvarBarcodeResult, mvarBarcodeResult.Length - 1)
                        End If
                        If Right(mvarBarcodeResult, 1) = "*" Then
                            mvarBarcodeResult = Left(mvarBarcodeResult, mvarBarcodeResult.Length - 1)
                        End If

                        BarList(x) = mvarBarcodeResult

                        BarType(x) = mvarBCType

                        mvarBarcodeResult = mvarBarcodeResult & BarReader(_ThreadId).GetBarString(x) + "(" + mvarBCType + ")" & vbCrLf
                    Next

                    ' The final pass reads the arrays after this call, so the order of the page's
                    ' lists is whatever SortBarcodes leaves in them for the document type's
                    ' SearchOrder.
                    SortBarcodes(ScannedBbarcodeCount, DocTypePropsArray(_ThreadId).SearchOrder)

                    mvarBarcodeResult = ""
                    mvarBarcodePosition = ""
                    mvarBCType = ""
                    mvarConfidence = ""
                    Dim tempRegexResult As String = ""
                    ' Final pass: a barcode is kept when its length is at least MinLength, at most
                    ' MaxLength (0 means no limit) and its score meets Confidencethreshold. With
                    ' MinLength 4, MaxLength 0 and threshold 50, "12345" scored 60 is kept and
                    ' "123" is dropped.
                    For x = 1 To ScannedBbarcodeCount
                        If BarList(x).Length >= DocTypePropsArray(_ThreadId).MinLength And (DocTypePropsArray(_ThreadId).MaxLength = 0 Or BarList(x).Length <= DocTypePropsArray(_ThreadId).MaxLength) And barConfidence(x) >= DocTypePropsArray(_ThreadId).Confidencethreshold Then
                            Dim foundRegex As Boolean = False

                            ' With a regex configured, a barcode is kept only when
                            ' GetRegexExpression returns a non-empty string for it. Kept barcodes
                            ' are appended to all four lists together, so entry n of each list
                            ' describes the same barcode.
                            If DocTypePropsArray(_ThreadId).SplitIfContains = True And DocTypePropsArray(_ThreadId).RegexPattern <> "" Then
                                tempRegexResult = GetRegexExpression(DocTypePropsArray(_ThreadId).RegexPattern, BarList(x))

                                If tempRegexResult <> "" Then
                                    mvarBarcodeResult = mvarBarcodeResult + "|" & BarList(x)
                                    mvarBCType = mvarBCType + "|" + BarType(x)
                                    mvarBarcodePosition = mvarBarcodePosition + "|" & BarLeft(x) & "," & BarTop(x) & "," & BarBottom(x) & "," & BarRight(x)

                                    mvarConfidence = mvarConfidence + "|" & barConfidence(x)
                                End If
                            Else

                                mvarBarcodeResult = mvarBarcodeResult + "|" & BarList(x)
                                mvarBCType = mvarBCType + "|" + BarType(x)
                                mvarBarcodePosition = mvarBarcodePosition + "|" & BarLeft(x) & "," & BarTop(x) & "," & BarBottom(x) & "," & BarRight(x)
                                mvarConfidence = mvarConfidence + "|" & barConfidence(x)
                            End If
                        End If
                    Next

                    ' Only the value list is split on the configured delimiter: with ";" a value
                    ' "A;B" becomes two value entries while the type, position and confidence
                    ' lists keep one entry for that barcode.
                    If DocTypePropsArray(_ThreadId).BarDelimiter <> "" Then
                        mvarBarcodeResult = mvarBarcodeResult.Replace(DocTypePropsArray(_ThreadId).BarDelimiter, "|")
                    End If
                    ' Each entry was appended with a leading pipe, so one leading pipe is removed
                    ' from each list, turning "|A|B" into "A|B".
                    If Left(mvarBarcodeResult, 1) = "|" Then
                        mvarBarcodeResult = Right(mvarBarcodeResult, Len(mvarBarcodeResult) - 1)
                    End If
                    If Left(mvarBarcodePosition, 1) = "|" Then
                        mvarBarcodePosition = Right(mvarBarcodePosition, Len(mvarBarcodePosition) - 1)
                    End If
                    If Left(mvarBCType, 1) = "|" Then
                        mvarBCType = Right(mvarBCType, Len(mvarBCType) - 1)
                    End If
                    If Left(mvarConfidence, 1) = "|" Then
                        mvarConfidence = Right(mvarConfidence, Len(mvarConfidence) - 1)
                    End If
                    T = mvarBarcodeResult
                End If

                ' With two pages expected, page 2's lists are appended to page 1's fields after a
                ' pipe, so page 1 ends up holding both pages' barcodes, while page 2's Barcodes
                ' keeps the empty value set at the start of the loop.
                If DocTypePropsArray(_ThreadId).TwoPagesExpected = True Then
                    If i = 2 Then
                        Me.threadPages(1).Barcodes = threadPages(1).Barcodes & "|" & mvarBarcodeResult
                        Me.threadPages(1).Confidence = threadPages(1).Confidence & "|" & mvarConfidence
                        Me.threadPages(1).BarcodePositions = threadPages(1).BarcodePositions & "|" & mvarBarcodePosition
                        Me.threadPages(1).BarcodeType = threadPages(1).BarcodeType & "|" & mvarBCType

                    Else
                        Me.threadPages(i).Barcodes = mvarBarcodeResult
                        Me.threadPages(i).BarcodeType = mvarBCType
                        Me.threadPages(i).BarcodePositions = mvarBarcodePosition

                        Me.threadPages(i).Confidence = mvarConfidence
                    End If
                Else
                    ' With a cover page, any later page that has barcodes gets page 1's lists put
                    ' in front of its own, joined by a pipe.
                    If DocTypePropsArray(_ThreadId).CoverPage = True And i > 1 And mvarBarcodeResult <> "" Then
                        Me.threadPages(i).Barcodes = threadPages(1).Barcodes & "|" & mvarBarcodeResult
                        Me.threadPages(i).Confidence = threadPages(1).Confidence & "|" & mvarConfidence
                        Me.threadPages(i).BarcodePositions = threadPages(1).BarcodePositions & "|" & mvarBarcodePosition
                        Me.threadPages(i).BarcodeType = threadPages(1).BarcodeType & "|" & mvarBCType
                    Else
                        ' Cover page whose page 2 and page 1 both have no barcodes: page 1 is
                        ' filled with ExpectedBarcodeCount - 1 "New" entries, for example 3 gives
                        ' "New|New|", and page 2's Barcodes becomes "New|New||".
                        If DocTypePropsArray(_ThreadId).CoverPage = True And i = 2 And mvarBarcodeResult = "" And threadPages(1).Barcodes = "" Then
                            threadPages(1).Barcodes = ""
                            For x = 1 To DocTypePropsArray(_ThreadId).ExpectedBarcodeCount - 1
                                threadPages(1).Barcodes = threadPages(1).Barcodes & "New|"
                            Next
                            Me.threadPages(i).Barcodes = threadPages(1).Barcodes & "|" & mvarBarcodeResult
                            Me.threadPages(i).Confidence = threadPages(1).Confidence & "|" & mvarConfidence
                            Me.threadPages(i).BarcodePositions = threadPages(1).BarcodePositions & "|" & mvarBarcodePosition
                            Me.threadPages(i).BarcodeType = threadPages(1).BarcodeType & "|" & mvarBCType
                        Else
                            If DocTypePropsArray(_ThreadId).CoverPage = True And i = 2 And mvarBarcodeResult <> "" And threadPages(2).Barcodes = "" Then
                                threadPages(1).Barcodes = ""
                                For x = 1 To DocTypePropsArray(_ThreadId).ExpectedBarcodeCount
                                    threadPages(1).Barcodes = threadPages(1).Barcodes & "New|"
                                    threadPages(i).Confidence = threadPages(i).Confidence & "None|"
                                    threadPages(i).BarcodePositions = threadPages(i).BarcodePositions & "None|"
                                    threadPages(i).BarcodeType = threadPages(i).BarcodeType & "None|"
                                Next

                                Me.threadPages(i).Barcodes = threadPages(1).Barcodes & mvarBarcodeResult
                                Me.threadPages(i).Confidence = threadPages(1).Confidence & "|" & mvarConfidence
                                Me.threadPages(i).BarcodePositions = threadPages(1).BarcodePositions & "|" & mvarBarcodePosition
                                Me.threadPages(i).BarcodeType = threadPages(1).BarcodeType & "|" & mvarBCType
                            Else
                                ' Cover page with nothing recorded on page 2: when fewer barcodes
                                ' were scanned than the document type expects, each of the four
                                ' lists is padded to the expected count.
                                If DocTypePropsArray(_ThreadId).CoverPage = True And i = 2 And mvarBarcodeResult = "" Then
                                    If ScannedBbarcodeCount < DocTypePropsArray(_ThreadId).ExpectedBarcodeCount Then
                                        'Pad Barcodes
                                        threadPages(i).Barcodes = ""
                                        threadPages(i).Confidence = ""
                                        threadPages(i).BarcodePositions = ""
                                        threadPages(i).BarcodeType = ""
                                        ' Each of the expected slots takes the value GetDataKey
                                        ' returns for that position, or a default when it returns
                                        ' empty: "5" for confidence, "No Position", "None" for the
                                        ' type and "New" for the value.
                                        For y = 1 To DocTypePropsArray(_ThreadId).ExpectedBarcodeCount
                                            T = GetDataKey(mvarConfidence, y - 1, "|")
                                            If T = "" Then
                                                T = "5"

                                            End If

                                            threadPages(i).Confidence = threadPages(i).Confidence & T & "|"
                                            T = GetDataKey(mvarBarcodePosition, y - 1, "|")
                                            If T = "" Then
                                                T = "No Position"

                                            End If
                                            threadPages(i).BarcodePositions = threadPages(i).BarcodePositions & T & "|"
                                            T = GetDataKey(mvarBCType, y - 1, "|")
                                            If T = "" Then
                                                T = "None"

                                            End If
                                            threadPages(i).BarcodeType = threadPages(i).BarcodeType & T & "|"
                                            T = GetDataKey(mvarBarcodeResult, y - 1, "|")
                                            If T = "" Then
                                                T = "New"

                                            End If
                                            mvarBarcodeResult = mvarBarcodeResult & T & "|"

                                        Next

                                        ' The padded lists are followed by page 1's barcodes and
                                        ' confidences. If page 1 had none and every slot took its
                                        ' default, an expected count of 2 gives Barcodes "New|New"
                                        ' and Confidence "5|5" after the trailing pipe is trimmed.
                                        Me.threadPages(i).Barcodes = mvarBarcodeResult & threadPages(1).Barcodes
                                        Me.threadPages(i).Confidence = threadPages(i).Confidence & threadPages(1).Confidence
                                        threadPages(i).BarcodeType = threadPages(i).BarcodeType & mvarBCType
                                        threadPages(i).BarcodePositions = threadPages(i).BarcodePositions & mvarBarcodePosition
                                        If Right(threadPages(i).Barcodes, 1) = "|" Then
                                            threadPages(i).Barcodes = Left(threadPages(i).Barcodes, threadPages(i).Barcodes.Length - 1)

                                        End If
                                        If Right(threadPages(i).Confidence, 1) = "|" Then
                                            threadPages(i).Confidence = Left(threadPages(i).Confidence, threadPages(i).Confidence.Length - 1)
                                        End If
                                        If Right(threadPages(i).BarcodePositions, 1) = "|" Then
                                            threadPages(i).BarcodePositions = Left(threadPages(i).BarcodePositions, threadPages(i).BarcodePositions.Length - 1)
                                        End If
                                        If Right(threadPages(i).BarcodeType, 1) = "|" Then
                                            threadPages(i).BarcodeType = Left(threadPages(i).BarcodeType, threadPages(i).BarcodeType.Length - 1)
                                        End If

                                    Else
                                        Me.threadPages(i).Barcodes = mvarBarcodeResult
                                        Me.threadPages(i).BarcodeType = mvarBCType
                                        Me.threadPages(i).BarcodePositions = mvarBarcodePosition
                                        Me.threadPages(i).Confidence = mvarConfidence
                                    End If

                                Else
                                    Me.threadPages(i).Barcodes = mvarBarcodeResult
                                    Me.threadPages(i).BarcodeType = mvarBCType
                                    Me.threadPages(i).BarcodePositions = mvarBarcodePosition
                                    Me.threadPages(i).Confidence = mvarConfidence
                                End If
                            End If
                        End If
                    End If
                End If

                ' The log line shows the page's final value and type lists, or empty lists when
                ' every barcode was filtered out.
                If ScannedBbarcodeCount > 0 Then
                    WriteThreadLog("  " & ScannedBbarcodeCount.ToString & " barcodes found on Page " & i.ToString & " = " & mvarBarcodeResult & "(" & mvarBCType & ")", 1)
                End If
            Next
            ' The returned total counts every barcode the reader reported, including those later
            ' removed by the contains, regex, length or confidence filters.
            BarReader(_ThreadId) = Nothing
            Return barcodecount

        Catch ex As Exception
            WriteThreadLog("   ReadBarcodes Exception Main.  " & ex.ToString, 1)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns the page count for TIFF, JPEG and PDF files, 0 for any other extension or when an
    ''' image fails to load, and -1 after reporting an exception through NotifyError.
    ''' </summary>
    Private Function threadGetPageCount(inFile As String) As Integer
        Try
            Dim Tpages As Integer = 0

            Select Case Path.GetExtension(inFile).ToLower

                Case ".tif", ".tiff", ".jpg", ".jpeg"
                    ' The previously loaded image of this instance is released before loading, so
                    ' m_CurrentImage refers to this file afterwards and stays loaded after the
                    ' method returns.
                    GDImaging.ReleaseGdPictureImage(m_CurrentImage)
                    ' Returning Nothing from this Integer function gives 0, which the caller
                    ' treats the same as an unknown page count.
                    m_CurrentImage = 0
                    m_CurrentImage = GDImaging.CreateGdPictureImageFromFile(inFile)
                    If m_CurrentImage = Nothing Then
                        Return (Nothing)
                    End If
                    ' A single-page TIFF or a JPEG counts as one page, and only a multi-page TIFF
                    ' is asked for its page count.
                    If GDImaging.TiffIsMultiPage(m_CurrentImage) Then
                        Tpages = GDImaging.GetPageCount(m_CurrentImage)
                    Else
                        Tpages = 1
                    End If
                Case ".pdf"
                    ' The PDF is loaded only to read its page count and is closed and disposed
                    ' before the count is returned.
                    Dim pdfDocument As New GdPicturePDF()
                    pdfDocument.LoadFromFile(inFile, False)
                    Tpages = pdfDocument.GetPageCount()
                    pdfDocument.CloseDocument()
                    pdfDocument.Dispose()
                Case Else
                    'Return default
            End Select
            Return Tpages

        Catch ex As Exception
            NotifyError("   ThreadGetPageCount: " & ex.Message)
            Return -1
        End Try
    End Function

End Class
