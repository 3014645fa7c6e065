' Reads barcodes page by page from an image or PDF with the Softek reader, configured from the
' document-type settings held at index _ThreadId, and stores pipe-delimited values, types,
' positions and confidences in threadPages. ReadBarcodes calls threadGetPageCount when it is given
' a page count of zero. For each page it fills the shared parallel arrays BarList, BarType,
' BarTop, BarLeft, BarBottom, BarRight and barConfidence, calls SortBarcodes to reorder them, and
' then filters them by length and confidence into the mvar fields. PDFFindinPDF clones one page to
' a temp PDF and collects regex matches from its text layer or through SautinSoft DocumentCore,
' and PDFImageGetRegexHitCount sums regex hits per page through GetRegexHits.
Imports SolreDor.modCCP
Imports System.IO
Imports SolreDor.ModuleStartUp
Imports Newtonsoft.Json
Imports GdPicture14
Imports Microsoft.VisualBasic.Devices
Imports RestSharp
Imports System.Threading
Imports SoftekBarcodeNet
Imports System.Text.RegularExpressions
Imports SautinSoft.Document
Imports DevComponents.DotNetBar.Controls


Partial Public Class clsWorkerThread


    ''' <summary>
    ''' Scans pages PageNum through pagecount and returns the total that ScanBarCode reported,
    ''' counted before any filtering, so the total can exceed the number of barcodes stored.
    ''' pagecount is ByRef and may be rewritten here. Example: PageNum 1, pagecount 0 and a 5-page
    ''' TIFF with no split or two-page flags gives pagecount 5 from the file and then 1, so only
    ''' page 1 is scanned. Any exception outside the per-page scan returns 0, and pages already
    ''' processed keep what was written to them.
    ''' </summary>
    Public Function ReadBarcodes(inFileName As String, PageNum As Integer, ByRef pagecount As Integer) As Integer

        Try
            Dim BarCount As Integer
            ' The array has _ThreadId + 1 slots, but only the slot at _ThreadId is used. It is
            ' local to this call, so each call builds and configures its own reader.
            Dim reader(_ThreadId) As SoftekBarcodeNet.BarcodeReader
            reader(_ThreadId) = New SoftekBarcodeNet.BarcodeReader()
            Dim I As Integer
            Dim Left As Long
            Dim Top As Long
            Dim width As Long
            Dim height As Long
            Dim Area As System.Drawing.Rectangle
            Dim totBarCount As Integer = 0
            ' threadGetPageCount returns 0 for unsupported extensions or unreadable images and -1
            ' on an exception. Either value leaves the page loop empty unless the page count is
            ' overridden below.
            If pagecount = 0 Then pagecount = threadGetPageCount(inFileName)
            reader(_ThreadId).LicenseKey = "YOUR-SOFTEK-LICENSE-KEY"
            ' Every symbology is switched off first, so only those whose flag bits are set in the
            ' document type's Type mask get enabled below.
            reader(_ThreadId).ReadCode128 = False
            reader(_ThreadId).ReadCode39 = False
            reader(_ThreadId).ReadCode25 = False
            reader(_ThreadId).ReadEAN13 = False
            reader(_ThreadId).ReadEAN8 = False
            reader(_ThreadId).ReadUPCA = False
            reader(_ThreadId).ReadUPCE = False
            reader(_ThreadId).ReadCodabar = False
            reader(_ThreadId).ReadPDF417 = False
            reader(_ThreadId).ReadQRCode = False
            reader(_ThreadId).ReadPatchCodes = False
            reader(_ThreadId).Code39NeedStartStop = False
            reader(_ThreadId).ExtendedCode39 = False
            reader(_ThreadId).ReadShortCode128 = False


            ' Type is a bit mask of BarcodeTypes flags, and each And test checks one flag.
            ' mvarBCType holds the mask here and is reused later for the type text of the results.
            mvarBCType = DocTypePropsArray(_ThreadId).Type
            If (mvarBCType And BarcodeTypes.Code39Barcode) <> 0 Then
                reader(_ThreadId).ReadCode39 = True
            End If
            ' The Code 39 extended and start/stop options set from the mask here are overwritten
            ' further down by the document type's ExtendedCode39 and Code39ExpectStartStop values.
            If (DocTypePropsArray(_ThreadId).Type And BarcodeTypes.Code39ExtBarcode) <> 0 Then
                reader(_ThreadId).ExtendedCode39 = True
            End If
            If (DocTypePropsArray(_ThreadId).Type And BarcodeTypes.Code39AllBarcode) <> 0 Then
                reader(_ThreadId).Code39NeedStartStop = True
            End If

            ' The single UPC/EAN flag enables all four related symbologies together.
            If (mvarBCType And BarcodeTypes.UPCEANBarcode) <> 0 Then
                reader(_ThreadId).ReadEAN13 = True
                reader(_ThreadId).ReadEAN8 = True
                reader(_ThreadId).ReadUPCA = True
                reader(_ThreadId).ReadUPCE = True
            End If
            If (mvarBCType And BarcodeTypes.Code128Barcode) <> 0 Then
                reader(_ThreadId).ReadCode128 = True
            End If
            If (mvarBCType And BarcodeTypes.Code25Barcode) <> 0 Then
                reader(_ThreadId).ReadCode25 = True
            End If
            If (mvarBCType And BarcodeTypes.Code25NoIndustryBarcode) <> 0 Then
                reader(_ThreadId).ReadCode25ni = True
            End If
            If (mvarBCType And BarcodeTypes.CodaBarBarcode) <> 0 Then
                reader(_ThreadId).ReadCodabar = True
            End If
            If (mvarBCType And BarcodeTypes.PatchCodesBarcode) <> 0 Then
                reader(_ThreadId).ReadPatchCodes = True
            End If
            If (mvarBCType And BarcodeTypes.PDF417Barcode) <> 0 Then
                reader(_ThreadId).ReadPDF417 = True
            End If
            If (mvarBCType And BarcodeTypes.DataMatrixBarcode) <> 0 Then
                reader(_ThreadId).ReadDataMatrix = True
            End If
            If (mvarBCType And BarcodeTypes.QRCodeBarcode) <> 0 Then
                reader(_ThreadId).ReadQRCode = True
            End If

            ' MultipleRead lets ScanBarCode report every barcode on a page, and that count drives
            ' all the per-barcode loops below.
            reader(_ThreadId).MultipleRead = True
            reader(_ThreadId).Despeckle = False
            reader(_ThreadId).MedianFilter = DocTypePropsArray(_ThreadId).MedianFilter
            If reader(_ThreadId).ReadQRCode <> 1 Then
                reader(_ThreadId).NoiseReduction = reader(_ThreadId).NoiseReduction
            End If
            reader(_ThreadId).QuietZoneSize = 0
            reader(_ThreadId).LineJump = DocTypePropsArray(_ThreadId).LineJump
            reader(_ThreadId).ScanDirection = 15
            reader(_ThreadId).SkewTolerance = DocTypePropsArray(_ThreadId).SkewTolerance
            reader(_ThreadId).ColorThreshold = 0
            reader(_ThreadId).ColorProcessingLevel = 2
            reader(_ThreadId).GammaCorrection = 100
            reader(_ThreadId).MinLength = DocTypePropsArray(_ThreadId).MinLength
            reader(_ThreadId).MaxLength = DocTypePropsArray(_ThreadId).MaxLength
            reader(_ThreadId).SkewLineJump = 1

            ' A MaxLength of 0 in the settings is treated as no limit by raising it to 999. The
            ' later filter applies the same rule to the unchanged setting.
            If reader(_ThreadId).MaxLength = 0 Then
                reader(_ThreadId).MaxLength = 999
            End If

            ' Duplicate values are kept, so the same code printed twice on a page counts twice and
            ' is stored twice.
            reader(_ThreadId).AllowDuplicateValues = True

            reader(_ThreadId).BarcodesAtTopOfPage = True

            reader(_ThreadId).PageNo = PageNum
            reader(_ThreadId).ExtendedCode39 = DocTypePropsArray(_ThreadId).ExtendedCode39
            reader(_ThreadId).Code39NeedStartStop = DocTypePropsArray(_ThreadId).Code39ExpectStartStop

            reader(_ThreadId).DatabarOptions = 255

            reader(_ThreadId).DeskewMode = 2

            ' Sets the page range. TwoPagesExpected forces two pages, and split or bookmark-split
            ' modes keep the file's page count. Otherwise only one page is read.
            If DocTypePropsArray(_ThreadId).TwoPagesExpected = True Then

                pagecount = 2
            ElseIf MiningProps(_ThreadId).SplitFiles = True Or DocTypePropsArray(_ThreadId).BookmarkSplits = True Then
            Else
                pagecount = 1
            End If
            ' The range is inclusive. If PageNum is greater than pagecount nothing is scanned and
            ' 0 is returned. threadPages is indexed by page number.
            For PageIndex As Integer = PageNum To pagecount
                NotifyProgress("ExtractBarcodes" & vbNewLine & " page:" & PageIndex.ToString)
                ' Cleared before scanning. In two-page mode page 2's own entry keeps this empty
                ' value because its results are appended to page 1 instead.
                threadPages(PageIndex).Barcodes = ""
                ' Lets queued window messages run between pages so the interface stays responsive
                ' during a long scan.
                Application.DoEvents()

                Try
                    reader(_ThreadId).PageNo = PageIndex

                    ' ScanBarCode reads the page chosen by PageNo and returns how many barcodes it
                    ' found. An exception on one page is logged and treated as zero so the loop
                    ' moves on to the next page.
                    BarCount = reader(_ThreadId).ScanBarCode(inFileName)
                    totBarCount += BarCount
                Catch ex As Exception
                    WriteThreadLog("   ReadBarcodes Exception " & BarCount.ToString & ":" & ex.Message, 1)
                    BarCount = 0
                End Try

                ' With no barcodes, every result field is emptied so the page is stored with empty
                ' strings.
                If BarCount <= 0 Then
                    mvarBarcodeResult = ""
                    mvarBCType = ""
                    mvarBarcodePosition = ""
                    mvarConfidence = ""
                Else
                    mvarBarcodeResult = ""
                    ' This first pass joins the raw values with trailing pipes so the contains
                    ' test below can search all barcodes on the page at once.
                    For I = 1 To BarCount
                        ' MY STUFF
                        mvarBarcodeResult += Trim(reader(_ThreadId).GetBarString(I)) & "|"
                    Next

                    ' When SplitOnCOntainingString holds pipes, each part is an alternative and
                    ' any one present keeps the page. Example: "INV|PO" with results "PO123|X9|"
                    ' keeps the page. Setting BarCount to 0 makes all the loops below skip the
                    ' page.
                    If DocTypePropsArray(_ThreadId).SplitIfContains = True And Not IsNothing(DocTypePropsArray(_ThreadId).SplitOnCOntainingString) Then
                        Dim MyArray As String()
                        If DocTypePropsArray(_ThreadId).SplitOnCOntainingString.ToLower.Contains("|") Then
                            MyArray = DocTypePropsArray(_ThreadId).SplitOnCOntainingString.ToLower.Split("|")
                            Dim blnFound As Boolean = False
                            For inI As Integer = 0 To MyArray.Length - 1
                                If mvarBarcodeResult.ToLower.Contains(MyArray(inI).ToLower) Then
                                    blnFound = True
                                End If
                            Next
                            If blnFound = False Then
                                mvarBarcodeResult = ""
                                BarCount = 0
                            End If
                        Else
                            ' With a single search string, page 1 is exempt from this test. Any
                            ' later page whose barcodes lack the string loses all its barcodes.
                            If Not mvarBarcodeResult.ToLower.Contains(DocTypePropsArray(_ThreadId).SplitOnCOntainingString.ToLower) And Not PageIndex = 1 Then
                                mvarBarcodeResult = ""
                                BarCount = 0
                            End If
                        End If

                    End If

                    ' The first barcode's type, rectangle and score are read here. The
                    ' mvarBarcodeLeft/Top/Right/Bottom fields keep that rectangle after the page
                    ' is done, while the result strings are rebuilt below.
                    mvarBCType = reader(_ThreadId).GetBarStringType((1))
                    reader(_ThreadId).GetBarStringDirection(1)
                    Area = reader(_ThreadId).GetBarStringRect(1)
                    If Not IsNothing(reader(_ThreadId).GetBarStringQualityScore(1)) Then
                        mvarConfidence = reader(_ThreadId).GetBarStringQualityScore(1)
                    End If
                    Left = Area.Left
                    Top = Area.Top
                    width = Area.Width
                    height = Area.Height


                    ' A barcode near the top edge is given a 10-unit margin. Example: Top 25 and
                    ' height 10 give 15, which is below 20, so Top becomes 15 and height becomes
                    ' 20.
                    If Top - height < 20 Then
                        Top = Top - 10
                        height = height + 10
                    End If
                    mvarBarcodeLeft = CInt(Left)
                    mvarBarcodeTop = CInt(Top)
                    ' The Right and Bottom fields receive the width and height, not edge
                    ' coordinates.
                    mvarBarcodeRight = CInt(width)
                    mvarBarcodeBottom = CInt(height)



                    '***************************************************************************
                    '* Remarks - This puts the properties in an array incase your going to
                    '*           sort the array, you can sort it like any other array
                    '***************************************************************************

                    BarTop(1) = CInt(Left)
                    BarLeft(1) = CInt(Top)
                    BarBottom(1) = CInt(width)
                    BarRight(1) = CInt(height)


                    BarList(1) = mvarBarcodeResult

                    mvarBarcodePosition = mvarBarcodeLeft & "," & mvarBarcodeTop

                    mvarBarcodeResult = ""
                    mvarBCType = ""
                    Dim sConfidence As Integer
                    ' The second pass fills the parallel arrays from index 1 to BarCount, so each
                    ' array needs at least BarCount + 1 slots.
                    For I = 1 To BarCount
                        mvarBarcodeResult = Trim(reader(_ThreadId).GetBarString(I))
                        mvarBCType = reader(_ThreadId).GetBarStringType((I))
                        reader(_ThreadId).GetBarStringDirection(I)
                        Area = reader(_ThreadId).GetBarStringRect(I)


                        Left = Area.Left
                        Top = Area.Top
                        width = Area.Width
                        height = Area.Height

                        mvarBCType = reader(_ThreadId).GetBarStringType((I))
                        ' The reader's quality score is kept as the confidence value that the
                        ' filter below compares with Confidencethreshold.
                        sConfidence = reader(_ThreadId).GetBarStringQualityScore(I)

                        BarTop(I) = CInt(Top)
                        BarLeft(I) = CInt(Left)
                        ' As above, BarBottom holds the width and BarRight the height, and
                        ' positions are later written in that order.
                        BarBottom(I) = CInt(width)
                        BarRight(I) = CInt(height)
                        barConfidence(I) = sConfidence

                        '***************************************************************************
                        '* Remarks - This puts the properties in an array incase your going to
                        '*           sort the array, you can sort it like any other array
                        '***************************************************************************'

                        'My stuff:

                        If Strings.Left(mvarBarcodeResult, 1) = "*" Then mvarBarcodeResult = Right(mvarBarcodeResult, mvarBarcodeResult.Length - 1)
                        ' Together with the line before it, removes one leading and one trailing
                        ' asterisk. Example: "*ABC123*" becomes "ABC123" before it is stored in
                        ' BarList.
                        If Right(mvarBarcodeResult, 1) = "*" Then mvarBarcodeResult = Strings.Left(mvarBarcodeResult, mvarBarcodeResult.Length - 1)

                        BarList(I) = mvarBarcodeResult
                        BarType(I) = mvarBCType


                        mvarBarcodeResult = mvarBarcodeResult & reader(_ThreadId).GetBarString(I) & "(" & mvarBCType & ")" & vbNewLine

                    Next

                    '*** Now Sort the bars before adding them to the string
                    SortBarcodes(BarCount, DocTypeProps.SearchOrder)

                    ' The four result strings are rebuilt from the sorted arrays. Each kept
                    ' barcode is appended with a leading pipe, which is stripped after the loop.
                    mvarBarcodeResult = ""
                    mvarBarcodePosition = ""
                    mvarBCType = ""
                    mvarConfidence = ""
                    ' A barcode is kept only if its length is at least MinLength, at most
                    ' MaxLength (0 meaning no limit), and its confidence reaches the threshold.
                    ' Example: MinLength 3 with values "A12" and "B7" keeps only "A12", which ends
                    ' up as "A12" once the leading pipe is removed.
                    For I = 1 To BarCount

                        '*** Moved here from directly after Sort - The only reason..  Writing results to barcode variables... No Biggie...
                        If BarList(I).Length >= DocTypePropsArray(_ThreadId).MinLength And
                                    (DocTypePropsArray(_ThreadId).MaxLength = 0 Or BarList(I).Length <= DocTypePropsArray(_ThreadId).MaxLength) And
                                    barConfidence(I) >= DocTypePropsArray(_ThreadId).Confidencethreshold Then
                            ' Here each barcode must itself contain the whole
                            ' SplitOnCOntainingString, including any pipes, unlike the page-level
                            ' test above, which splits on pipes.
                            If DocTypePropsArray(_ThreadId).SplitIfContains = True And Not IsNothing(DocTypePropsArray(_ThreadId).SplitOnCOntainingString) Then
                                If BarList(I).ToLower.Contains(DocTypePropsArray(_ThreadId).SplitOnCOntainingString.ToLower) Then
                                    mvarBarcodeResult = mvarBarcodeResult & "|" & BarList(I)
                                    mvarBCType = mvarBCType & "|" & BarType(I)
                                    ' Each position is written as left,top,width,height, so the
                                    ' positions string gets one such group per kept barcode, in
                                    ' the same order as the values.
                                    mvarBarcodePosition = mvarBarcodePosition & "|" & BarLeft(I) & "," & BarTop(I) & "," & BarBottom(I) & "," & BarRight(I)
                                    mvarConfidence = mvarConfidence & "|" & barConfidence(I)
                                End If
                            Else
                                mvarBarcodeResult = mvarBarcodeResult & "|" & BarList(I)
                                mvarBCType = mvarBCType & "|" & BarType(I)
                                mvarBarcodePosition = mvarBarcodePosition & "|" & BarLeft(I) & "," & BarTop(I) & "," & BarBottom(I) & "," & BarRight(I)
                                mvarConfidence = mvarConfidence & "|" & barConfidence(I)
                            End If

                        End If
                    Next
                    ' The document type's delimiter inside a value is turned into a pipe, which
                    ' splits that value into several fields. Example: delimiter ";" turns "A;B"
                    ' into "A|B". Only the values string changes, so its field count can differ
                    ' from the type, position and confidence strings.
                    If Not DocTypePropsArray(_ThreadId).BarDelimiter = "" Then
                        mvarBarcodeResult = mvarBarcodeResult.Replace(DocTypePropsArray(_ThreadId).BarDelimiter, "|")
                    End If
                    ' Removes the leading pipe added by the first kept barcode from each of the
                    ' four strings.
                    If Strings.Left(mvarBarcodeResult, 1) = "|" Then mvarBarcodeResult = Right$(mvarBarcodeResult, Len(mvarBarcodeResult) - 1)
                    If Strings.Left(mvarBarcodePosition, 1) = "|" Then mvarBarcodePosition = Right$(mvarBarcodePosition, Len(mvarBarcodePosition) - 1)
                    If Strings.Left(mvarBCType, 1) = "|" Then mvarBCType = Right$(mvarBCType, Len(mvarBCType) - 1)
                    If Strings.Left(mvarConfidence, 1) = "|" Then mvarConfidence = Right$(mvarConfidence, Len(mvarConfidence) - 1)
                End If
                ' In two-page mode, page 2's results are appended after page 1's with a pipe, so
                ' both pages' barcodes end up on page 1's entry.
                If DocTypePropsArray(_ThreadId).TwoPagesExpected = True Then
                    If PageIndex = 2 Then
                        threadPages(1).Barcodes &= "|" & mvarBarcodeResult
                        threadPages(1).Confidence &= "|" & mvarConfidence
                        threadPages(1).BarcodePositions &= "|" & mvarBarcodePosition
                        threadPages(1).BarcodeType &= "|" & mvarBCType

                    Else
                        threadPages(PageIndex).Barcodes = mvarBarcodeResult
                        threadPages(PageIndex).BarcodeType = mvarBCType
                        threadPages(PageIndex).BarcodePositions = mvarBarcodePosition
                        threadPages(PageIndex).Confidence = mvarConfidence

                    End If
                ElseIf DocTypePropsArray(_ThreadId).CoverPage = True And PageIndex > 1 And Not mvarBarcodeResult = "" Then


                    ' With a cover page, each later page that has barcodes gets page 1's values in
                    ' front of its own. A later page with no kept barcodes falls to the last
                    ' branch and stores empty strings.
                    threadPages(PageIndex).Barcodes = threadPages(1).Barcodes & "|" & mvarBarcodeResult
                    threadPages(PageIndex).Confidence = threadPages(1).Confidence & "|" & mvarConfidence
                    threadPages(PageIndex).BarcodePositions = threadPages(1).BarcodePositions & "|" & mvarBarcodePosition
                    threadPages(PageIndex).BarcodeType = threadPages(1).BarcodeType & "|" & mvarBCType


                Else
                    ' This is the default case: the page stores only its own filtered results.
                    threadPages(PageIndex).Barcodes = mvarBarcodeResult
                    threadPages(PageIndex).BarcodeType = mvarBCType
                    threadPages(PageIndex).BarcodePositions = mvarBarcodePosition
                    threadPages(PageIndex).Confidence = mvarConfidence

                End If


                ' The logged count is the count before filtering, next to the filtered values.
                If BarCount > 0 Then
                    WriteThreadLog("  " & BarCount.ToString & " barcodes found on Page " & PageIndex.ToString & " = " & mvarBarcodeResult & "(" & mvarBCType & ")", 1)

                End If
            Next
            ' Drops this call's reader reference once all pages are done.
            reader(_ThreadId) = Nothing

            ReadBarcodes = totBarCount
        Catch ex As Exception
            WriteThreadLog("   ReadBarcodes Exception Main.  " & ex.ToString, 1)

            ReadBarcodes = 0
        End Try

    End Function
    ''' <summary>
    ''' Counts pages of a TIFF, JPEG or PDF file through GdPicture. Any other extension returns 0, a
    ''' failed image load returns 0, and an exception returns -1 after NotifyError is called.
    ''' </summary>
    Private Function threadGetPageCount(inFile As String) As Integer
        Dim RetValue As Integer
        Try
            RetValue = 0
            Dim strFileExtension As String
            strFileExtension = Path.GetExtension(inFile).ToLower

            If strFileExtension = ".tif" Or strFileExtension = ".tiff" Or strFileExtension = ".jpg" Or strFileExtension = ".jpeg" Then
                ' Releases whatever image handle m_CurrentImage holds from an earlier call before
                ' loading this file. The new image stays loaded in m_CurrentImage after this
                ' method returns.
                GDImaging.ReleaseGdPictureImage(m_CurrentImage)

                m_CurrentImage = 0
                WriteThreadLog("   mesGetPageCount: Created GDHandle " & m_CurrentImage.ToString, 2)
                m_CurrentImage = GDImaging.CreateGdPictureImageFromFile(inFile)
                WriteThreadLog("   mesGetPageCount: Created GDHandle " & m_CurrentImage.ToString, 2)


                If m_CurrentImage = 0 Then
                    Return 0
                End If


                ' A single-page TIFF or a JPEG counts as one page.
                If GDImaging.TiffIsMultiPage(m_CurrentImage) Then
                    RetValue = GDImaging.GetPageCount(m_CurrentImage)
                Else
                    RetValue = 1
                End If
            ElseIf strFileExtension = ".pdf" Then
                ' The PDF is opened only to read its count, and it is closed and disposed before
                ' returning.
                Dim gdpdf As New GdPicturePDF
                gdpdf.LoadFromFile(inFile, False)
                RetValue = gdpdf.GetPageCount
                gdpdf.CloseDocument()
                gdpdf.Dispose()

            End If

            Return RetValue


        Catch ex As Exception
            NotifyError("   ThreadGetPageCount: " & ex.Message)
            Return -1
        Finally

        End Try


    End Function
    ''' <summary>
    ''' Orders the first BarCount entries of the shared parallel arrays with an exchange sort. All
    ''' seven arrays are swapped together so each index still describes one barcode. Order 2 sorts
    ''' by ascending BarLeft, order 3 by descending BarLeft, and any other value by ascending BarTop
    ''' with a 25-unit tolerance.
    ''' </summary>
    Private Sub SortBarcodes(BarCount As Integer, BCSortOrder As Integer)


        Dim ListTmp As String

        Dim LeftTmp As Integer
        Dim TopTmp As Integer
        Dim RightTmp As Integer
        Dim BottomTmp As Integer
        Dim TypeTmp As String
        Dim ConfidenceTmp As Integer
        Dim i As Integer

        Dim J As Integer


        '***************************************************************************
        '* Remarks - Sort the array by the value passed from page.sort
        '*           1 = Top to Bottom
        '*           2 = Left to Right
        '*           3 = Right to Left
        '***************************************************************************


        If BCSortOrder = 2 Then          '*** Left to Right
            ' Each entry J is compared with every later entry and swapped when the later one is
            ' further left, so slot J ends up holding the smallest remaining left value. Example:
            ' lefts 300, 100, 200 become 100, 300, 200 and then 100, 200, 300.
            For J = 1 To BarCount
                For i = J + 1 To BarCount

                    If BarLeft(J) > BarLeft(i) Then

                        ListTmp = BarList(J)
                        TypeTmp = BarType(J)
                        TopTmp = BarTop(J)
                        LeftTmp = BarLeft(J)
                        BottomTmp = BarBottom(J)
                        RightTmp = BarRight(J)
                        ConfidenceTmp = barConfidence(J)

                        BarList(J) = BarList(i)
                        BarType(J) = BarType(i)
                        BarTop(J) = BarTop(i)
                        BarLeft(J) = BarLeft(i)
                        BarBottom(J) = BarBottom(i)
                        BarRight(J) = BarRight(i)
                        barConfidence(J) = barConfidence(i)


                        BarList(i) = ListTmp
                        BarType(i) = TypeTmp
                        BarTop(i) = TopTmp
                        BarLeft(i) = LeftTmp
                        BarBottom(i) = BottomTmp
                        BarRight(i) = RightTmp
                        barConfidence(i) = ConfidenceTmp


                    End If

                Next i
            Next J

        ElseIf BCSortOrder = 3 Then          '*** Right to Left
            For J = 1 To BarCount
                For i = J + 1 To BarCount

                    ' The reversed comparison puts the largest left value first, giving
                    ' right-to-left order.
                    If BarLeft(J) < BarLeft(i) Then

                        ListTmp = BarList(J)
                        TypeTmp = BarType(J)
                        TopTmp = BarTop(J)
                        LeftTmp = BarLeft(J)
                        BottomTmp = BarBottom(J)
                        RightTmp = BarRight(J)
                        ConfidenceTmp = barConfidence(J)

                        BarList(J) = BarList(i)
                        BarType(J) = BarType(i)
                        BarTop(J) = BarTop(i)
                        BarLeft(J) = BarLeft(i)
                        BarBottom(J) = BarBottom(i)
                        BarRight(J) = BarRight(i)
                        barConfidence(J) = barConfidence(i)

                        BarList(i) = ListTmp
                        BarType(i) = TypeTmp
                        BarTop(i) = TopTmp
                        BarLeft(i) = LeftTmp
                        BarBottom(i) = BottomTmp
                        BarRight(i) = RightTmp
                        barConfidence(i) = ConfidenceTmp

                    End If

                Next i
            Next J

        Else

            For J = 1 To BarCount
                For i = J + 1 To BarCount


                    ' Entry J moves after entry i only if its top is more than 25 units lower, so
                    ' barcodes within 25 units count as one row and keep their scan order.
                    ' Example: tops 100 and 90 stay as they are because 100 is not above 115, but
                    ' tops 140 and 90 are swapped.
                    If BarTop(J) > BarTop(i) + 25 Then

                        ListTmp = BarList(J)
                        TypeTmp = BarType(J)
                        TopTmp = BarTop(J)
                        LeftTmp = BarLeft(J)
                        BottomTmp = BarBottom(J)
                        RightTmp = BarRight(J)
                        ConfidenceTmp = barConfidence(J)

                        BarList(J) = BarList(i)
                        BarType(J) = BarType(i)
                        BarTop(J) = BarTop(i)
                        BarLeft(J) = BarLeft(i)
                        BarBottom(J) = BarBottom(i)
                        BarRight(J) = BarRight(i)
                        barConfidence(J) = barConfidence(i)

                        BarList(i) = ListTmp
                        BarType(i) = TypeTmp
                        BarTop(i) = TopTmp
                        BarLeft(i) = LeftTmp
                        BarBottom(i) = BottomTmp
                        BarRight(i) = RightTmp
                        barConfidence(i) = ConfidenceTmp
                    End If

                Next i
            Next J

        End If

    End Sub
    ''' <summary>
    ''' Finds regex matches on page inPage and returns how many were found. Matched text goes into
    ''' textarray, and replacement text goes into replacearray, masked through ReplaceCharacters
    ''' when strReplaceMask is set and copied unchanged otherwise. replacearray is written by index,
    ''' so the caller must size it. A clone or save failure, or any exception, returns 0.
    ''' </summary>
    Public Function PDFFindinPDF(inDocGUID As String, doctype As String, InScript As String, inExpression As String, ByRef inPDF As GdPicturePDF, inPage As Integer, ByRef textarray As String(), ByRef replacearray As String(), strReplaceMask As String) As Integer
        Dim outPDF0 As New GdPicture14.GdPicturePDF
        Try
            ' The temp file name combines the document GUID and page number, so calls for
            ' different documents or pages write to different files.
            Dim tmpPage As String = ModCCP.Temp_Path() & inDocGUID & "clonedpage" & inPage.ToString & ".pdf"
            Dim tmpReplacepage As String = ModCCP.Temp_Path() & inDocGUID & "Replacepage" & inPage.ToString & ".pdf"
            ' Holds up to 1000 matches from index 0. A 1001st match raises an index exception,
            ' which the inner Catch turns into a return value of 0.
            Dim returnarray(999) As String
            outPDF0.NewPDF()


            '***************************************************************************
            '* Remarks - Clone the page to another PDF
            '***************************************************************************
            If outPDF0.ClonePage(inPDF, inPage) <> GdPictureStatus.OK Then
                MsgBox("Error loading redaction page")
                outPDF0.CloseDocument()
                Return 0
            End If
            ' A failed save is retried once after _sleepWait. If the second save also fails, the
            ' method returns 0.
            If outPDF0.SaveToFile(tmpPage) <> GdPictureStatus.OK Then
                WriteThreadLog("  Clone File error. retrying page " & inPage.ToString, 1)
                Threading.Thread.Sleep(_sleepWait)
                If outPDF0.SaveToFile(tmpPage) <> GdPictureStatus.OK Then
                    outPDF0.CloseDocument()
                    Return 0
                End If
            End If

            ' The serial is assigned before DocumentCore is used below.
            DocumentCore.Serial = "YOUR-SAUTINSOFT-SERIAL"
            WriteThreadLog("   Loading RedactionDocument", 3)


            Try
                ' Matching ignores case on both search paths.
                Dim myReg As New Regex(inExpression, RegexOptions.IgnoreCase)
                Dim i As Integer = 0
                Dim fcount As Integer = 0
                '***************************************************************************
                '* Remarks - Find The Words and Replace them with the Black Box Mask
                '***************************************************************************
                If doctype.ToLower = "pdfocr" Or doctype.ToLower = "image" Or doctype.ToLower = "pdfimage" Then
                    ' OCR and image document types are searched in the cloned page's GdPicture
                    ' text layer. The match count comes from the collection, and each match's
                    ' single whole-match capture fills one slot.
                    Dim PageSTring As String = outPDF0.GetPageText()
                    Dim myRegexHitCollection As MatchCollection = myReg.Matches(PageSTring, 0)
                    fcount = myRegexHitCollection.Count
                    For Each rhit As Match In myRegexHitCollection
                        '***************************************************************************
                        '* Remarks - Find the location of all found Registered Search Terms
                        '***************************************************************************
                        For Each MyItem As Capture In rhit.Captures

                            If Not strReplaceMask = "" Then
                                replacearray(i) = ReplaceCharacters(MyItem.Value, strReplaceMask)
                                returnarray(i) = MyItem.Value
                            Else
                                returnarray(i) = MyItem.Value
                                replacearray(i) = MyItem.Value
                            End If

                            i += 1
                        Next
                    Next
                    ' Skips the DocumentCore search, since the arrays are already filled from the
                    ' text layer.
                    GoTo CHRDLG
                End If
                '***************************************************************************
                '* Remarks - Find the words in the PDF Document + the price.
                '***************************************************************************
                Dim outdocument As New DocumentCore
                If Not IsNothing(outdocument) Then
                    outdocument = DocumentCore.Load(tmpPage)
                End If
                i = 0


                ' Other document types load the saved temp page into DocumentCore, and every range
                ' that Find returns for the regex is stored as text.
                For Each myrng As ContentRange In outdocument.Content.Find(myReg)

                    If Not strReplaceMask = "" Then
                        replacearray(i) = ReplaceCharacters(myrng.ToString, strReplaceMask)
                        returnarray(i) = myrng.ToString
                    Else
                        returnarray(i) = myrng.ToString
                        replacearray(i) = myrng.ToString
                    End If

                    i += 1
                Next
                fcount = i

CHRDLG:

                ' textarray receives the whole 1000-slot array whatever the count, and slots
                ' beyond fcount stay Nothing.
                textarray = returnarray
                outPDF0.CloseDocument()
                Return fcount
            Catch ex As Exception
                outPDF0.CloseDocument()
                NotifyError("    PDFFindinPDF" & ex.Message)
                Return 0
            End Try

        Catch ex As Exception
            NotifyError("    PDFFindinPDF" & ex.Message)

            Return 0
        Finally
            ' The cloned document is disposed on every exit path, including the early returns.
            outPDF0.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Counts regex hits on one page, or on every page when SearchAllPages is True, by passing each
    ''' page's text to GetRegexHits with its page number. A type containing "gender" wraps the
    ''' pattern so it only matches whole words. Example: "he|she" becomes
    ''' "(?&lt;!\w)(?:he|she)(?!\w)", which no longer matches inside "the". Any exception returns 0.
    ''' </summary>
    Public Function PDFImageGetRegexHitCount(ByRef inPDF As GdPicturePDF, intype As String, inpattern As String, inPage As Integer, ByRef MyListView As ListView, ByRef SearchAllPages As Boolean, blnSearchWholeWord As Boolean) As Integer
        '***************************************************************************
        '* Remarks - Find the words in the PDF Document + the price.
        '***************************************************************************
        Dim PageSTring As String
        Dim TotalCount As System.Int32
        Try

            ' Reads the text of the page currently selected in inPDF. In the all-pages branch this
            ' value is replaced page by page.
            PageSTring = inPDF.GetPageText()
            If intype.ToLower.Contains("gender") Then blnSearchWholeWord = True
            If intype.ToLower.Contains("gender") Then inpattern = "(?<!\w)(?:" & inpattern & ")(?!\w)"

            If SearchAllPages = True Then
                ' Selecting pages changes the caller's document, so after the loop its last page
                ' stays selected.
                For k As Integer = 1 To inPDF.GetPageCount
                    inPDF.SelectPage(k)
                    PageSTring = inPDF.GetPageText()
                    TotalCount += GetRegexHits(PageSTring, intype, inpattern, MyListView, k)
                Next
            Else
                TotalCount = GetRegexHits(PageSTring, intype, inpattern, MyListView, inPage)
            End If
            Return TotalCount
        Catch ex As Exception
            NotifyError("   PDFImageGetRegexHitCount: " & ex.Message)
            Return 0
        End Try

    End Function


End Class
