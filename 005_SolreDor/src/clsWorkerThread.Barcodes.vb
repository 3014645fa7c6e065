' Reads barcodes from an image file page by page, using the reader settings and barcode types held
' in this thread's document-type properties, and writes the results into threadPages as
' pipe-delimited lists. For each page the code scans, collects the raw strings, drops pages that
' fail the containing-string test, and fills the 1-based Bar arrays. It then sorts those arrays by
' location, filters them by length, confidence and regex, and joins them into the mvar fields. The
' mvar fields act as scratch space that is rebuilt on every page. The last step stores them per
' page, or merges them into page 1 for two-page and cover-page document types. DocTypePropsArray
' and MiningProps are read at index _ThreadId, so each worker sees only its own settings.
Imports SoftekBarcodeNet

Partial Public Class clsWorkerThread

    ''' <summary>
    ''' Returns the number of barcodes the reader reported across the scanned pages, or 0 if setup
    ''' or page storage throws. pagecount is ByRef: the caller gets back the counted or adjusted
    ''' page total, which may be forced to 1 or 2. PageNum is the first page scanned. If PageNum is
    ''' greater than the final pagecount, no page is scanned and the result is 0.
    ''' </summary>
    Public Function ReadBarcodes(ByVal inFileName As String, ByVal PageNum As Integer, ByRef pagecount As Integer) As Integer
        Try
            'create a barcode reader for this thread
            Dim oBarCodeUtils(_ThreadId) As BarcodeReader
            ' Dim with an upper bound of _ThreadId gives _ThreadId + 1 slots, and only slot
            ' _ThreadId is used. The array is local, so each call builds a fresh reader that no
            ' other call shares.
            oBarCodeUtils(_ThreadId) = New BarcodeReader

            Dim barcodecount As Integer
            Dim i As Integer
            Dim rdlx As Long
            Dim rdly As Long
            Dim rdlwidth As Long
            Dim rdlheight As Long
            Dim r As System.Drawing.Rectangle
            Dim totalbarcodes As Integer = 0
            Dim seppageconf As Integer
            Dim strWorkingVar As String = ""

            ' A pagecount of 0 means the caller did not know it, so the file is counted here. Any
            ' non-zero value passed in is used as given.
            If pagecount = 0 Then pagecount = threadGetPageCount(inFileName)

            'reset all barcode types before applying the document type settings
            oBarCodeUtils(_ThreadId).LicenseKey = "YOUR-SOFTEK-LICENSE-KEY"
            ' Every symbology starts disabled, so the only types read are the ones enabled by the
            ' flag tests below.
            oBarCodeUtils(_ThreadId).ReadCode128 = False
            oBarCodeUtils(_ThreadId).ReadCode39 = False
            oBarCodeUtils(_ThreadId).ReadCode25 = False
            oBarCodeUtils(_ThreadId).ReadEAN13 = False
            oBarCodeUtils(_ThreadId).ReadEAN8 = False
            oBarCodeUtils(_ThreadId).ReadUPCA = False
            oBarCodeUtils(_ThreadId).ReadUPCE = False
            oBarCodeUtils(_ThreadId).ReadCodabar = False
            oBarCodeUtils(_ThreadId).ReadPDF417 = False
            oBarCodeUtils(_ThreadId).ReadQRCode = False
            oBarCodeUtils(_ThreadId).ReadPatchCodes = False
            oBarCodeUtils(_ThreadId).Code39NeedStartStop = False
            oBarCodeUtils(_ThreadId).ExtendedCode39 = False
            oBarCodeUtils(_ThreadId).ReadShortCode128 = False

            'the document type holds the barcode types to search as flags
            mvarBCType = CStr(DocTypePropsArray(_ThreadId).Type)
            ' Type is a set of bit flags, and each bit that is set enables its symbology. For
            ' example, a Type that holds both the Code39 and Code128 bits turns on both readers.
            ' mvarBCType holds the flags only briefly here, because the page loop resets it and
            ' later fills it with type names.
            If (CLng(mvarBCType) And Classes.Enums.BarcodeType.Code39) <> 0 Then
                oBarCodeUtils(_ThreadId).ReadCode39 = True
            End If
            If (DocTypePropsArray(_ThreadId).Type And 2) <> 0 Then
                oBarCodeUtils(_ThreadId).ExtendedCode39 = True
            End If
            If (DocTypePropsArray(_ThreadId).Type And 3) <> 0 Then
                oBarCodeUtils(_ThreadId).Code39NeedStartStop = True
            End If
            ' A single UPC flag turns on all four retail symbologies together: EAN-13, EAN-8,
            ' UPC-A and UPC-E.
            If (CLng(mvarBCType) And Classes.Enums.BarcodeType.UPC) <> 0 Then
                oBarCodeUtils(_ThreadId).ReadEAN13 = True
                oBarCodeUtils(_ThreadId).ReadEAN8 = True
                oBarCodeUtils(_ThreadId).ReadUPCA = True
                oBarCodeUtils(_ThreadId).ReadUPCE = True
            End If
            If (CLng(mvarBCType) And Classes.Enums.BarcodeType.Code128) <> 0 Then
                oBarCodeUtils(_ThreadId).ReadCode128 = True
            End If
            If (CLng(mvarBCType) And 8) <> 0 Then
                oBarCodeUtils(_ThreadId).ReadCode25 = True
            End If
            If (CLng(mvarBCType) And 16) <> 0 Then
                oBarCodeUtils(_ThreadId).ReadCode25ni = True
            End If
            If (CLng(mvarBCType) And Classes.Enums.BarcodeType.CODABAR) <> 0 Then
                oBarCodeUtils(_ThreadId).ReadCodabar = True
            End If
            If (CLng(mvarBCType) And Classes.Enums.BarcodeType.PatchCode) <> 0 Then
                oBarCodeUtils(_ThreadId).ReadPatchCodes = True
            End If
            If (CLng(mvarBCType) And Classes.Enums.BarcodeType.PDF417) <> 0 Then
                oBarCodeUtils(_ThreadId).ReadPDF417 = True
            End If
            If (CLng(mvarBCType) And Classes.Enums.BarcodeType.DataMatrix) <> 0 Then
                oBarCodeUtils(_ThreadId).ReadDataMatrix = True
            End If
            If (CLng(mvarBCType) And Classes.Enums.BarcodeType.QRCode) <> 0 Then
                oBarCodeUtils(_ThreadId).ReadQRCode = True
            End If

            'reader settings
            oBarCodeUtils(_ThreadId).MultipleRead = True
            oBarCodeUtils(_ThreadId).Despeckle = False
            ' Median filter, line jump, skew tolerance and the length bounds come from the
            ' document type. The other reader settings are fixed for every document.
            oBarCodeUtils(_ThreadId).MedianFilter = DocTypePropsArray(_ThreadId).MedianFilter
            If oBarCodeUtils(_ThreadId).ReadQRCode <> 1 Then
                oBarCodeUtils(_ThreadId).NoiseReduction = oBarCodeUtils(_ThreadId).NoiseReduction
            End If
            oBarCodeUtils(_ThreadId).QuietZoneSize = 0
            oBarCodeUtils(_ThreadId).LineJump = DocTypePropsArray(_ThreadId).LineJump
            oBarCodeUtils(_ThreadId).ScanDirection = 15
            oBarCodeUtils(_ThreadId).SkewTolerance = DocTypePropsArray(_ThreadId).SkewTolerance
            oBarCodeUtils(_ThreadId).ColorThreshold = 0
            oBarCodeUtils(_ThreadId).ColorProcessingLevel = 2
            oBarCodeUtils(_ThreadId).GammaCorrection = 100
            oBarCodeUtils(_ThreadId).MinLength = DocTypePropsArray(_ThreadId).MinLength
            oBarCodeUtils(_ThreadId).MaxLength = DocTypePropsArray(_ThreadId).MaxLength
            oBarCodeUtils(_ThreadId).SkewLineJump = 1
            ' When the document type sets MaxLength to 0, the reader is given 999 instead. The
            ' later keep/drop filter still reads the document setting itself, not this reader
            ' value.
            If oBarCodeUtils(_ThreadId).MaxLength = 0 Then
                oBarCodeUtils(_ThreadId).MaxLength = 999
            End If
            oBarCodeUtils(_ThreadId).AllowDuplicateValues = True
            oBarCodeUtils(_ThreadId).BarcodesAtTopOfPage = True
            ' This start page is only a first value, because the loop sets PageNo again for every
            ' page it scans.
            oBarCodeUtils(_ThreadId).PageNo = PageNum
            ' These two assignments run after the Type bit tests, so for these two options the
            ' document's ExtendedCode39 and Code39ExpectStartStop settings take precedence.
            oBarCodeUtils(_ThreadId).ExtendedCode39 = DocTypePropsArray(_ThreadId).ExtendedCode39
            oBarCodeUtils(_ThreadId).Code39NeedStartStop = DocTypePropsArray(_ThreadId).Code39ExpectStartStop
            oBarCodeUtils(_ThreadId).DatabarOptions = 255
            oBarCodeUtils(_ThreadId).DeskewMode = 2

            'determine how many pages to loop for
            'dim limit for pages to be scanned depending of type of document
            Dim toppage As Integer
            ' Page range: a two-page document type always scans pages 1 and 2. If there is no file
            ' splitting, no bookmark splitting and no workflow name, only page 1 is scanned. For
            ' example, a 5-page file with none of these set scans just page 1. In any other case
            ' the full pagecount is kept.
            If DocTypePropsArray(_ThreadId).TwoPagesExpected = True Then
                pagecount = 2
            Else
                If MiningProps(_ThreadId).SplitFiles = False And DocTypePropsArray(_ThreadId).BookmarkSplits = False And MiningProps(_ThreadId).WorkflowName = "" Then
                    pagecount = 1
                End If
            End If

            ' The loop runs to pagecount inclusive, and threadPages is indexed by the real page
            ' number, so it must hold at least pagecount + 1 entries.
            For toppage = PageNum To pagecount
                NotifyProgress("ExtractBarcodes" & vbCrLf & " page:" & toppage.ToString)
                ' The page's stored barcodes are cleared before scanning. In cover-page mode this
                ' means page 1 starts empty on every call that reaches it.
                threadPages(toppage).Barcodes = ""
                ' DoEvents lets pending window messages run between pages, because the scan itself
                ' blocks.
                Application.DoEvents()
                ' A scan failure on one page is logged and treated as zero barcodes for that page.
                ' The loop then continues with the next page, and the failed page adds nothing to
                ' totalbarcodes.
                Try
                    oBarCodeUtils(_ThreadId).PageNo = toppage
                    barcodecount = oBarCodeUtils(_ThreadId).ScanBarCode(inFileName)
                    totalbarcodes = totalbarcodes + barcodecount
                Catch ex As Exception
                    WriteThreadLog("   ReadBarcodes Exception " & barcodecount.ToString & ":" & ex.Message, 1)
                    barcodecount = 0
                End Try
                If barcodecount <= 0 Then
                    ' The four result fields are emptied at the start of every page, so values
                    ' from the previous page never carry over.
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
                Dim sFilteredBarcodes As String
                'get all barcodes found
                For i = 1 To barcodecount
                    ' First pass: each trimmed string is added to a pipe-terminated list, for
                    ' example "A1|B2|". If SplitIfContains is on and a regex pattern is set, only
                    ' strings for which IsRegexFound returns more than 0 are added. This list only
                    ' decides whether the page has anything to process and feeds the
                    ' containing-string test. The values that are finally stored are rebuilt later
                    ' from BarList.
                    sFilteredBarcodes = Trim(oBarCodeUtils(_ThreadId).GetBarString(i))

                    If DocTypePropsArray(_ThreadId).SplitIfContains And Not (IsNothing(DocTypePropsArray(_ThreadId).RegexPattern)) Then
                        If IsRegexFound(sFilteredBarcodes, DocTypePropsArray(_ThreadId).RegexPattern, 1) > 0 Then
                            mvarBarcodeResult = mvarBarcodeResult & sFilteredBarcodes & "|"
                        End If
                    Else
                        mvarBarcodeResult = mvarBarcodeResult & sFilteredBarcodes & "|"
                    End If
                Next i

                Dim found As Boolean
                ' Containing-string test, which ignores case. If the setting holds "|", it is a
                ' list of alternatives, and finding any one of them keeps the page. For example,
                ' "inv|po" keeps a page whose list is "PO123|". An empty alternative, such as the
                ' one a trailing "|" produces, matches every page. A setting with no pipe must be
                ' found on every page except page 1, which is always kept.
                If DocTypePropsArray(_ThreadId).SplitIfContains And Not (IsNothing(DocTypePropsArray(_ThreadId).SplitOnContainingString)) Then
                    Dim splitvalues() As String
                    If DocTypePropsArray(_ThreadId).SplitOnContainingString.ToLower().Contains("|") Then
                        splitvalues = DocTypePropsArray(_ThreadId).SplitOnContainingString.ToLower.Split("|")
                        found = False
                        For items = 0 To splitvalues.Length - 1
                            If mvarBarcodeResult.ToLower.Contains(splitvalues(items).ToLower) Then
                                found = True
                            End If
                        Next
                        If found = False Then
                            'can not find container string on the page so empty barcode result
                            mvarBarcodeResult = ""
                            ' Setting barcodecount to 0 makes the second pass and the final log
                            ' line skip this page.
                            barcodecount = 0
                        End If
                    Else
                        If mvarBarcodeResult.ToLower.Contains(DocTypePropsArray(_ThreadId).SplitOnContainingString.ToLower) = False And Not toppage = 1 Then
                            'can not find container string on the page so empty barcode result
                            mvarBarcodeResult = ""
                            barcodecount = 0
                        End If
                    End If

                End If

                ' Only pages whose first-pass list is still non-empty reach the detail work. Every
                ' other page stores the empty fields set at the top of the loop.
                If mvarBarcodeResult <> "" Then

                    mvarBCType = oBarCodeUtils(_ThreadId).GetBarStringType(1)
                    oBarCodeUtils(_ThreadId).GetBarStringDirection(1)
                    r = oBarCodeUtils(_ThreadId).GetBarStringRect(1)

                    If Not (IsNothing(oBarCodeUtils(_ThreadId).GetBarStringQualityScore(1))) Then

                        mvarConfidence = oBarCodeUtils(_ThreadId).GetBarStringQualityScore(1)

                    End If

                    ' When the box sits near the top edge, it is grown upward by 10. For example,
                    ' top 25 and height 10 give 25 - 10 = 15, which is below 20, so the box
                    ' becomes top 15 and height 20.
                    rdlx = r.Left
                    rdly = r.Top
                    rdlwidth = r.Width
                    rdlheight = r.Height
                    'barcode is mostly within the page margin at the top
                    'extend length to extend on top
                    If rdly - rdlheight < 20 Then
                        rdly = rdly - 10
                        rdlheight = rdlheight + 10
                    End If
                    mvarBarcodeLeft = rdlx
                    mvarBarcodeTop = rdly
                    mvarBarcodeRight = rdlwidth
                    mvarBarcodeBottom = rdlheight
                    BarTop(1) = rdlx
                    BarLeft(1) = rdly
                    BarBottom(1) = rdlwidth
                    BarRight(1) = rdlheight
                    BarList(1) = mvarBarcodeResult
                    mvarBarcodePosition = (mvarBarcodeLeft & "," & mvarBarcodeTop)

                    ' The first-pass list has served its purpose and is cleared here. The second
                    ' pass then works barcode by barcode from index 1.
                    mvarBarcodeResult = ""
                    mvarBCType = ""

                    ' Second pass: for every barcode the reader returned, this fills BarList,
                    ' BarType, the box arrays and barConfidence, all 1-based. SortBarcodes then
                    ' reorders these arrays. Barcodes that the first-pass regex filter dropped are
                    ' still included here, and are filtered again after the sort.
                    For i = 1 To barcodecount
                        mvarBarcodeResult = Trim(oBarCodeUtils(_ThreadId).GetBarString(i))
                        mvarBCType = oBarCodeUtils(_ThreadId).GetBarStringType(i)
                        oBarCodeUtils(_ThreadId).GetBarStringDirection(i)

                        r = oBarCodeUtils(_ThreadId).GetBarStringRect(i)

                        rdlx = r.Left
                        rdly = r.Top
                        rdlwidth = r.Width
                        rdlheight = r.Height

                        mvarBCType = oBarCodeUtils(_ThreadId).GetBarStringType(i)
                        seppageconf = oBarCodeUtils(_ThreadId).GetBarStringQualityScore(i)
                        ' The box is stored as left, top, width and height in BarLeft, BarTop,
                        ' BarBottom and BarRight. The position string later writes these four
                        ' values in that order.
                        BarTop(i) = rdly
                        BarLeft(i) = rdlx
                        BarBottom(i) = rdlwidth
                        BarRight(i) = rdlheight
                        If Math.Abs(rdlwidth - rdlx) < 20 Or Math.Abs(rdly - rdlheight) < 20 Then
                        End If
                        barConfidence(i) = seppageconf
                        ' One leading and one trailing asterisk are removed, so "*ABC123*" becomes
                        ' "ABC123". Asterisks inside the value are left alone, and a value of just
                        ' "*" becomes empty.
                        If Strings.Left(mvarBarcodeResult, 1) = "*" Then mvarBarcodeResult = Microsoft.VisualBasic.Right(mvarBarcodeResult, mvarBarcodeResult.Length - 1)
                        If Strings.Right(mvarBarcodeResult, 1) = "*" Then mvarBarcodeResult = Microsoft.VisualBasic.Left(mvarBarcodeResult, mvarBarcodeResult.Length - 1)
                        BarList(i) = mvarBarcodeResult
                        BarType(i) = mvarBCType

                        mvarBarcodeResult = mvarBarcodeResult & oBarCodeUtils(_ThreadId).GetBarString(i) & "(" & mvarBCType & ")" & vbCrLf
                    Next i

                    'call sort routine for page barcodes to get right order based on locations
                    SortBarcodes(barcodecount, DocTypePropsArray(_ThreadId).SearchOrder)

                    ' The four output lists are rebuilt from the sorted arrays. Each kept barcode
                    ' adds a leading "|" to every list, and that extra pipe is removed after the
                    ' loop.
                    mvarBarcodeResult = ""
                    mvarBarcodePosition = ""
                    mvarBCType = ""
                    mvarConfidence = ""

                    For i = 1 To barcodecount
                        ' Both length bounds are inclusive. With MinLength 4 and MaxLength 10,
                        ' "AB12" is kept and "AB1" is dropped. The comparison uses the document
                        ' setting; its MaxLength 0 means no limit, as for the reader.
                        If BarList(i).Length >= DocTypePropsArray(_ThreadId).MinLength And (DocTypePropsArray(_ThreadId).MaxLength = 0 Or BarList(i).Length <= DocTypePropsArray(_ThreadId).MaxLength) And barConfidence(i) >= DocTypePropsArray(_ThreadId).Confidencethreshold Then
                            ' VB's = treats Nothing as equal to "", so a missing pattern and an
                            ' empty pattern both skip the regex filter. Otherwise a barcode is
                            ' kept only when GetRegexExpression returns a non-empty match. For
                            ' example, keeping A1 at box 10,20,100,30 with confidence 80 adds
                            ' "|A1" to the result, "|10,20,100,30" to the positions and "|80" to
                            ' the confidence list.
                            If DocTypePropsArray(_ThreadId).SplitIfContains And Not (DocTypePropsArray(_ThreadId).RegexPattern = "") Then
                                If Not GetRegexExpression(DocTypePropsArray(_ThreadId).RegexPattern, BarList(i)) = "" Then
                                    mvarBarcodeResult = mvarBarcodeResult & "|" & BarList(i)
                                    mvarBCType = mvarBCType & "|" & BarType(i)
                                    mvarBarcodePosition = mvarBarcodePosition & "|" & BarLeft(i) & "," & BarTop(i) & "," & BarBottom(i) & "," & BarRight(i)
                                    mvarConfidence = mvarConfidence & "|" & barConfidence(i)
                                End If
                            Else
                                mvarBarcodeResult = mvarBarcodeResult & "|" & BarList(i)
                                mvarBCType = mvarBCType & "|" & BarType(i)
                                mvarBarcodePosition = mvarBarcodePosition & "|" & BarLeft(i) & "," & BarTop(i) & "," & BarBottom(i) & "," & BarRight(i)
                                mvarConfidence = mvarConfidence & "|" & barConfidence(i)
                            End If
                        End If
                    Next i

                    'get barcode in format for bardelimiter this should allow formats like AB-1234-32-7*PO#1234#
                    If DocTypePropsArray(_ThreadId).BarDelimiter <> "" Then
                        ' Each occurrence of the delimiter inside the joined result becomes its
                        ' own value. For example, delimiter "*" turns "AB-1234*PO#1" into
                        ' "AB-1234|PO#1". Only the result list is split this way; the type,
                        ' position and confidence lists keep one entry per barcode, so their
                        ' counts can differ from the result list.
                        mvarBarcodeResult = mvarBarcodeResult.Replace(DocTypePropsArray(_ThreadId).BarDelimiter, "|")
                    End If
                    'removes extra pipe added by looping thru number of barcodes found

                    If Strings.Left(mvarBarcodeResult, 1) = "|" Then mvarBarcodeResult = Microsoft.VisualBasic.Right(mvarBarcodeResult, Len(mvarBarcodeResult) - 1)
                    ' Only the first character is checked, so each list loses at most one leading
                    ' pipe.
                    If Strings.Left(mvarBarcodePosition, 1) = "|" Then mvarBarcodePosition = Microsoft.VisualBasic.Right(mvarBarcodePosition, Len(mvarBarcodePosition) - 1)
                    If Strings.Left(mvarBCType, 1) = "|" Then mvarBCType = Microsoft.VisualBasic.Right(mvarBCType, Len(mvarBCType) - 1)
                    If Strings.Left(mvarConfidence, 1) = "|" Then mvarConfidence = Microsoft.VisualBasic.Right(mvarConfidence, Len(mvarConfidence) - 1)

                End If
                'Only do the following if there is supposed to be 2 pages in a document
                If DocTypePropsArray(_ThreadId).TwoPagesExpected = True Then

                    'If we are looking at the 2nd page then add the page 2 barcode(s) to the page 1 barcode(s) list
                    'so that they can all be assigned to a file together
                    If toppage = 2 Then
                        ' On page 2, the values are appended to page 1's lists so the whole
                        ' document is filed together. For example, page 1 "A" and page 2 "B" give
                        ' page 1 "A|B". Page 2's own entry keeps the empty Barcodes value set at
                        ' the top of the loop.
                        threadPages(1).Barcodes = threadPages(1).Barcodes & "|" & mvarBarcodeResult
                        threadPages(1).Confidence = threadPages(1).Confidence & "|" & mvarConfidence
                        threadPages(1).BarcodePositions = threadPages(1).BarcodePositions & "|" & mvarBarcodePosition
                        threadPages(1).BarcodeType = threadPages(1).BarcodeType & "|" & mvarBCType
                    Else
                        ' In a two-page document this branch only runs for page 1, which stores
                        ' its own lists.
                        threadPages(toppage).Barcodes = mvarBarcodeResult
                        threadPages(toppage).BarcodeType = mvarBCType
                        threadPages(toppage).BarcodePositions = mvarBarcodePosition
                        threadPages(toppage).Confidence = mvarConfidence
                    End If

                Else
                    ' In cover-page mode, page 1's values form a prefix for later pages. The first
                    ' branch handles the case where either the current result or page 1's stored
                    ' list already holds several values. The Else branch handles the single-value
                    ' case.
                    If DocTypePropsArray(_ThreadId).CoverPage = True Then
                        If mvarBarcodeResult.Contains("|") Or threadPages(1).Barcodes.Contains("|") Then
                            ' if the page 1 barcode was found just save it
                            If toppage = 1 And Not mvarBarcodeResult = "" Then
                                threadPages(1).Barcodes = mvarBarcodeResult
                                threadPages(1).Confidence = mvarConfidence
                                threadPages(1).BarcodePositions = mvarBarcodePosition
                                threadPages(1).BarcodeType = mvarBCType
                                strWorkingVar = threadPages(1).Barcodes
                            End If

                            ' find how many barcodes have been set already
                            Dim temparray = threadPages(1).Barcodes.Split("|")
                            Dim icounter As Integer = temparray.Length

                            ' On page 1, when fewer values were found than expected, exactly one
                            ' "Not Filed" placeholder with confidence 5 is appended. For example,
                            ' with 4 expected, "A|B" becomes "A|B|Not Filed". A single value (a
                            ' count of 1) gets no placeholder.
                            If toppage = 1 And icounter < DocTypePropsArray(_ThreadId).ExpectedBarcodeCount And Not icounter = 1 Then
                                threadPages(1).Barcodes = threadPages(1).Barcodes & "|" & "Not Filed"
                                threadPages(1).Confidence = threadPages(1).Confidence & "|" & "5"
                                threadPages(1).BarcodePositions = threadPages(1).BarcodePositions & "|" & "None"
                                threadPages(1).BarcodeType = threadPages(1).BarcodeType & "|" & "None"
                                strWorkingVar = threadPages(1).Barcodes
                            End If

                            ' A later page with results stores page 1's working value, then "|",
                            ' then its own result. strWorkingVar is local and only set while page
                            ' 1 is processed, so when a call starts after page 1 the prefix is
                            ' empty.
                            If toppage > 1 And Not mvarBarcodeResult = "" Then
                                threadPages(toppage).Barcodes = strWorkingVar & "|" & mvarBarcodeResult
                                threadPages(toppage).Confidence = threadPages(1).Confidence & "|" & mvarConfidence
                                threadPages(toppage).BarcodePositions = threadPages(1).BarcodePositions & "|" & mvarBarcodePosition
                                threadPages(toppage).BarcodeType = threadPages(1).BarcodeType & "|" & mvarBCType
                            ElseIf toppage = 2 And mvarBarcodeResult = "" And threadPages(1).Barcodes = "" Then
                                threadPages(toppage).Barcodes = strWorkingVar & "|" & mvarBarcodeResult
                                threadPages(toppage).Confidence = threadPages(1).Confidence & "|" & mvarConfidence
                                threadPages(toppage).BarcodePositions = threadPages(1).BarcodePositions & "|" & mvarBarcodePosition
                                threadPages(toppage).BarcodeType = threadPages(1).BarcodeType & "|" & mvarBCType
                            ElseIf toppage = 2 And Not mvarBarcodeResult = "" And threadPages(2).Barcodes = "" Then
                                threadPages(toppage).Barcodes = strWorkingVar & mvarBarcodeResult
                                threadPages(toppage).Confidence = threadPages(1).Confidence & "|" & mvarConfidence
                                threadPages(toppage).BarcodePositions = threadPages(1).BarcodePositions & "|" & mvarBarcodePosition
                                threadPages(toppage).BarcodeType = threadPages(1).BarcodeType & "|" & mvarBCType

                            ElseIf toppage = 2 And mvarBarcodeResult = "" AndAlso icounter <= DocTypePropsArray(_ThreadId).ExpectedBarcodeCount Then
                                threadPages(1).Barcodes = strWorkingVar & "|" & "%filename"
                                threadPages(1).Confidence = threadPages(1).Confidence & "|" & "5"
                                threadPages(1).BarcodePositions = threadPages(1).BarcodePositions & "|" & "None"
                                threadPages(1).BarcodeType = threadPages(1).BarcodeType & "|" & "None"
                                If Strings.Right(threadPages(toppage).Barcodes, 1) = "|" Then threadPages(toppage).Barcodes = Microsoft.VisualBasic.Left(threadPages(toppage).Barcodes, threadPages(toppage).Barcodes.Length - 1)
                                If Strings.Right(threadPages(toppage).Confidence, 1) = "|" Then threadPages(toppage).Confidence = Microsoft.VisualBasic.Left(threadPages(toppage).Confidence, threadPages(toppage).Confidence.Length - 1)
                                If Strings.Right(threadPages(toppage).BarcodePositions, 1) = "|" Then threadPages(toppage).BarcodePositions = Microsoft.VisualBasic.Left(threadPages(toppage).BarcodePositions, threadPages(toppage).BarcodePositions.Length - 1)
                                If Strings.Right(threadPages(toppage).BarcodeType, 1) = "|" Then threadPages(toppage).BarcodeType = Microsoft.VisualBasic.Left(threadPages(toppage).BarcodeType, threadPages(toppage).BarcodeType.Length - 1)
                            End If
                        Else
                            'If they want this some other way than adding a new barcode to the end each time it can be changed here
                            If toppage = 2 And mvarBarcodeResult = "" Then
                                If barcodecount < DocTypePropsArray(_ThreadId).ExpectedBarcodeCount Then
                                    threadPages(1).Barcodes = strWorkingVar & "|" & "%filename"
                                    threadPages(1).Confidence = threadPages(1).Confidence & "|" & "5"
                                    threadPages(1).BarcodePositions = threadPages(1).BarcodePositions & "|" & "None"
                                    threadPages(1).BarcodeType = threadPages(1).BarcodeType & "|" & "None"
                                    If Strings.Right(threadPages(toppage).Barcodes, 1) = "|" Then threadPages(toppage).Barcodes = Microsoft.VisualBasic.Left(threadPages(toppage).Barcodes, threadPages(toppage).Barcodes.Length - 1)
                                    If Strings.Right(threadPages(toppage).Confidence, 1) = "|" Then threadPages(toppage).Confidence = Microsoft.VisualBasic.Left(threadPages(toppage).Confidence, threadPages(toppage).Confidence.Length - 1)
                                    If Strings.Right(threadPages(toppage).BarcodePositions, 1) = "|" Then threadPages(toppage).BarcodePositions = Microsoft.VisualBasic.Left(threadPages(toppage).BarcodePositions, threadPages(toppage).BarcodePositions.Length - 1)
                                    If Strings.Right(threadPages(toppage).BarcodeType, 1) = "|" Then threadPages(toppage).BarcodeType = Microsoft.VisualBasic.Left(threadPages(toppage).BarcodeType, threadPages(toppage).BarcodeType.Length - 1)
                                End If
                            ElseIf toppage = 1 And Not mvarBarcodeResult = "" Then
                                ' found the first barcode and starting barcodes found should be cleared.
                                'if more are found on later pages each will be added in order
                                threadPages(1).Barcodes = ""
                                threadPages(1).Confidence = ""
                                threadPages(1).BarcodePositions = ""
                                threadPages(1).BarcodeType = ""
                                For j = 1 To DocTypePropsArray(_ThreadId).ExpectedBarcodeCount
                                    threadPages(1).Barcodes = threadPages(1).Barcodes & "Not Filed" & "|"
                                    threadPages(1).Confidence = threadPages(1).Confidence & "5" & "|"
                                    threadPages(1).BarcodePositions = threadPages(1).BarcodePositions & "None" & "|"
                                    threadPages(1).BarcodeType = threadPages(1).BarcodeType & "None" & "|"
                                Next j
                                strWorkingVar = threadPages(1).Barcodes
                                threadPages(1).Barcodes = threadPages(1).Barcodes & mvarBarcodeResult
                                threadPages(1).Confidence = threadPages(1).Confidence & mvarConfidence
                                threadPages(1).BarcodePositions = threadPages(1).BarcodePositions & mvarBarcodePosition
                                threadPages(1).BarcodeType = threadPages(1).BarcodeType & mvarBCType
                                ' no barcode has been found on the cover page but the user thinks that they should have some
                            ElseIf toppage = 1 And mvarBarcodeResult = "" Then
                                ' Nothing was found on the cover, so the lists become the
                                ' placeholders followed by "%filename". With 1 expected, Barcodes
                                ' is "Not Filed|%filename". The positions list ends with the
                                ' current position field, which is empty on this path.
                                threadPages(1).Barcodes = ""
                                threadPages(1).Confidence = ""
                                threadPages(1).BarcodePositions = ""
                                threadPages(1).BarcodeType = ""
                                ' Default them all to Not Filed for the expected number of barcodes
                                For j = 1 To DocTypePropsArray(_ThreadId).ExpectedBarcodeCount
                                    threadPages(1).Barcodes = threadPages(1).Barcodes & "Not Filed" & "|"
                                    threadPages(1).Confidence = threadPages(1).Confidence & "5" & "|"
                                    threadPages(1).BarcodePositions = threadPages(1).BarcodePositions & "None" & "|"
                                    threadPages(1).BarcodeType = threadPages(1).BarcodeType & "None" & "|"
                                Next j
                                threadPages(1).Barcodes = threadPages(1).Barcodes & "%filename"
                                threadPages(1).Confidence = threadPages(1).Confidence & "5"
                                threadPages(1).BarcodePositions = threadPages(1).BarcodePositions & mvarBarcodePosition
                                threadPages(1).BarcodeType = threadPages(1).BarcodeType & "None"
                            End If
                        End If
                    Else
                        ' Default mode: each page stores only its own lists, and other pages are
                        ' not touched.
                        threadPages(toppage).Barcodes = mvarBarcodeResult
                        threadPages(toppage).BarcodeType = mvarBCType
                        threadPages(toppage).BarcodePositions = mvarBarcodePosition
                        threadPages(toppage).Confidence = mvarConfidence
                    End If
                End If
                ' Pages whose barcodecount was set to 0 by the containing-string test are not
                ' logged. The text that is logged is the final pipe-joined result for the page.
                If barcodecount > 0 Then WriteThreadLog("  " & barcodecount.ToString & " barcodes found on Page " & toppage.ToString & " = " & mvarBarcodeResult & "(" & mvarBCType & ")", 1)
                'next page in multiple page document
            Next toppage
            ' totalbarcodes counts the raw hits the reader reported. It is taken before the regex,
            ' containing-string, length and confidence filters, so it can be larger than the
            ' number of values stored.
            oBarCodeUtils(_ThreadId) = Nothing
            ReadBarcodes = totalbarcodes
        Catch ex As Exception
            ' An error outside the per-page try, such as in reader setup or in the storage step,
            ' ends the whole call. The full exception is logged and 0 is returned, and any pages
            ' already written to threadPages keep their values.
            WriteThreadLog("   ReadBarcodes Exception Main.  " & ex.ToString, 1)
            Return 0
        End Try
    End Function

End Class
