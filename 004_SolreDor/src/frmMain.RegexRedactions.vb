' Searches the loaded document for private data and redacts or highlights it, all on the main
' form. RedactBarcodes turns barcode positions read by IRServices into redaction regions on a
' GdPicturePDF, with one audit row per barcode. SearchRegexRedactions walks the chosen pages and
' picks a search for each page by its kind: barcode regions, OCR of image pages followed by
' SearchRegex, a text-bound search for text pages, or find-and-replace for any other kind.
' lstSearchResults is the shared result store, with columns text, count, page and suspect type; it
' is used to skip duplicates, to draw highlights in GdViewer1 and to build the clipboard export. A
' page must be displayed in GdViewer1 before its text is read, and btnReset_Click clears the
' viewer regions, the list and the masked page text together.
Imports GdPicture14
Imports SolreDor.EldaDorLib
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Redacts every barcode region on every page and returns the total. On any exception it
    ''' logs and shows the error and returns 0, the default Integer value.
    ''' </summary>
    Private Function RedactBarcodes(ByRef strTempFile As String, ByRef mypdf As GdPicture14.GdPicturePDF, strMask As String) As Integer
        Try
            Dim strType As String
            Dim strPositions() As String
            Dim strBinaryResults() As String
            Dim intLeft, intTop, intHeight, intWidth As Integer
            Dim ostripBarcodeType() As String
            Dim OneBarcodeType As String
            Dim ReadProgress As Integer
            Dim barcodesFound As Integer
            Dim pdfTop,
                    pdfRight,
                    pdfLeft,
                    pdfBottom As Single
            Dim pagewidth, pageHeight As Single
            Dim spandwidth, spanheight As Single
            Dim totalbarcodes As Integer
            Dim x, y As Single

            ReDim strPositions(10)
            ReDim strBinaryResults(10)
            barcodesFound = 0
            totalbarcodes = 0


            ' ReadBarcodes fills IRServices with per-page barcode results, which the loop below
            ' reads back by page number; its return value is only stored in each audit row.
            ReadProgress = IRServices.ReadBarcodes(strTempFile, 1, 0, tsProgressBar)  ' Reads Barcodes
            ' Redact all found barcodes

            With currentDoc
                ' Pages are 1-based and run to currentDoc.Pagecount, so IRServices must hold
                ' results for the same document and page count.
                For pageindex = 1 To currentDoc.Pagecount
                    ' The default indexer of IRServices gives the page's barcode text; an empty
                    ' string means the page had no barcodes and is skipped whole.
                    strType = IRServices(pageindex)
                    OneBarcodeType = IRServices.PageBarcodeType(pageindex)
                    If strType <> "" Then
                        ' each page
                        strPositions = IRServices.PageBarcodePositions(pageindex).Split("|")
                        ostripBarcodeType = strType.Split("|")
                        'if this page has found barcodes, then: get the positioning elements:
                        For intindex = 0 To strPositions.Length - 1 'each separate barcode
                            ' Empty entries, such as one after a trailing "|", are skipped, so
                            ' they add no region, no audit row and no count.
                            If strPositions(intindex).Length > 0 Then
                                intLeft = GetDataKey(strPositions(intindex), 0, ",")
                                intTop = GetDataKey(strPositions(intindex), 1, ",")
                                intWidth = GetDataKey(strPositions(intindex), 2, ",")
                                intHeight = GetDataKey(strPositions(intindex), 3, ",")
                                ' This calls ConvertImageToPDFCoordinates, not the "2" variant
                                ' below, and it fills pdfLeft, pdfTop, pdfRight and pdfBottom by
                                ' reference.
                                ConvertImageToPDFCoordinates(strTempFile, pageindex, intLeft, intTop, intWidth, intHeight, pdfLeft, pdfTop, pdfRight, pdfBottom)
                                ' Unit 0 matches the unit PDFImageAddRedactRegion2 sets, so page
                                ' sizes read here and the region it adds are in the same unit.
                                mypdf.SetMeasurementUnit(CType(0, PdfMeasurementUnit))
                                pageWidth = mypdf.GetPageWidth
                                pageHeight = mypdf.GetPageHeight
                                mypdf.GetPageImageResolution(1, x, y)


                                ' Multiplying by page size treats the converted values as
                                ' fractions of the page, and pdfRight and pdfBottom are scaled as
                                ' a width and height, not as edges; for example 0.1 of a 600-wide
                                ' page gives a left of 60.
                                pdfLeft = pdfLeft * pageWidth
                                pdfTop = pdfTop * pageHeight
                                spandwidth = pdfRight * pageWidth
                                spanheight = pdfBottom * pageHeight
                                ' The mask text decides whether this is a true black or white
                                ' redaction or only a gold highlight.
                                PDFImageAddRedactRegion2(mypdf, strMask, pageindex, 1, pdfLeft, pdfTop, spandwidth, spanheight, True)
                                ' One audit row is written per barcode, with the region packed as
                                ' "left|top|width|height" in the same scaled units used for the
                                ' redaction.
                                DBAddPrivacyDetails(strPrivacyAuditConn, CurrentUser.EmailAddress, "Barcodes", IRServices(pageindex), pageindex, ReadProgress, pdfLeft & "|" & pdfTop & "|" & spandwidth & "|" & spanheight, strTempFile, "12345")

                                barcodesFound += 1
                            End If

                        Next
                        ' The page count is folded into the total and reset, so barcodesFound only
                        ' ever holds the current page's count.
                        totalbarcodes += barcodesFound
                        barcodesFound = 0
                    End If
                Next

            End With

            ' The notification is shown even when the total is zero.
            popupNotification("    " & totalbarcodes.ToString & " Barcode(s) Redacted  on this document.")
            Return totalbarcodes
        Catch ex As Exception
            WriteLog("RedactBarcodes: " & ex.Message, 1)
            popupWarning("RedactBarcodes: " & ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Adds one region on inPage at top-left-based coordinates in unit 0, choosing from inMask:
    ''' "black" or "white" redact the area, and any other mask draws a translucent gold rectangle.
    ''' Any error is rethrown to the caller.
    ''' </summary>
    Public Sub PDFImageAddRedactRegion2(inPDF As GdPicturePDF, ByRef inMask As String, inPage As Integer, occurence As Integer, leftCoordinate As Single, topCoordinate As Single, regionWidth As Single,
                                        regionheight As Single, ensureVisibility As Boolean)

        Try

            ' The page is selected and the unit and origin are set on every call, because the
            ' caller's coordinates assume a top-left origin where y grows downward, as it does in
            ' image pixels.
            inPDF.SelectPage(inPage)
            inPDF.SetMeasurementUnit(CType(0, PdfMeasurementUnit))
            inPDF.SetOrigin(PdfOrigin.PdfOriginTopLeft)
            Dim redactColor As Color
            ' The test ignores case and checks "black" first, so a mask that contains both words
            ' redacts in black.
            If inMask.ToLower.Contains("black") Then
                redactColor = Color.Black

                inPDF.SetFillColor(redactColor)
                ' ApplyRedaction runs right after each region is added, so each call commits its
                ' own region and none are left pending.
                inPDF.AddRedactionRegion(leftCoordinate, topCoordinate, regionWidth, regionheight, 0, 0, 0)
                inPDF.ApplyRedaction()

            ElseIf inMask.ToLower.Contains("white") Then
                redactColor = Color.White

                inPDF.SetFillColor(redactColor)
                inPDF.AddRedactionRegion(leftCoordinate, topCoordinate, regionWidth, regionheight, 255, 255, 255)
                inPDF.ApplyRedaction()
            Else
                ' This branch only draws a filled rectangle at alpha 75 and applies no redaction,
                ' so the text under it stays in the PDF.
                redactColor = Color.Gold
                inPDF.SetFillAlpha(75)
                inPDF.SetFillColor(redactColor)
                inPDF.DrawRectangle(leftCoordinate, topCoordinate, regionWidth, regionheight, True, False)

            End If

        Catch ex As Exception
            ' Rethrowing lets the caller's handler log and report the error; in RedactBarcodes
            ' that ends the whole barcode pass.
            Throw
        End Try


    End Sub

    ''' <summary>
    ''' Scales a pixel rectangle on page inpage of an image file to GDcurrentPDF page coordinates,
    ''' using the ratio between the image's pixel size and the PDF page size. On any exception the
    ''' ByRef outputs keep whatever values they already had.
    ''' </summary>
    Private Sub ConvertImageToPDFCoordinates2(inImage As String, inpage As Integer, inL As Integer, inT As Integer, inW As Integer, inH As Integer,
                                             ByRef outl As Double, ByRef outt As Double, ByRef outw As Double, ByRef outh As Double)
        Dim pdfpagewidth As Single
        Dim pdfpageheight As Single
        Dim imgWidth As Integer
        Dim imgheight As Integer
        Dim mygdPictureimage As Integer

        Try
            ' The image file is loaded only to read the pixel size of the requested page.
            mygdPictureimage = _gdPictureImaging.CreateGdPictureImageFromFile(inImage)
            _gdPictureImaging.SelectPage(mygdPictureimage, inpage)
            imgWidth = _gdPictureImaging.GetWidth(mygdPictureimage)
            imgheight = _gdPictureImaging.GetHeight(mygdPictureimage)
            ' This changes the shared GDcurrentPDF's measurement unit and selected page, and the
            ' page size is then read in unit 3.
            GDcurrentPDF.SetMeasurementUnit(CType(3, PdfMeasurementUnit))
            GDcurrentPDF.SelectPage(inpage)
            pdfpagewidth = GDcurrentPDF.GetPageWidth
            pdfpageheight = GDcurrentPDF.GetPageHeight

            ' Find the whole page ratio of the page in PDF to image.
            outl = CDbl(inL) / CDbl(imgWidth) * pdfpagewidth
            ' Each output is the input divided by the image size and multiplied by the page size;
            ' for an image 1000 pixels wide and a page 600 wide, inL 250 gives outl 150. The
            ' values are converted to Double first, so a zero image size gives infinity or NaN
            ' rather than an exception.
            outt = CDbl(inT) / CDbl(imgheight) * pdfpageheight
            outw = CDbl(inW) / CDbl(imgWidth) * pdfpagewidth
            outh = CDbl(inH) / CDbl(imgheight) * pdfpageheight
            ' The image handle is released only when every step above succeeds.
            _gdPictureImaging.ReleaseGdPictureImage(mygdPictureimage)

        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Searches one page, or every page when allpages is set, and picks a search by page kind; rows
    ''' go into lstSearchResults and highlights into GdViewer1. It returns the running match total,
    ''' or 0 after a logged exception.
    ''' </summary>
    Private Function SearchRegexRedactions(inPhrase As String, inPattern As String, allpages As Boolean) As Integer
        Dim intTotalMatches As Integer = 0
        Dim CurrentGDpage As Integer
        Dim ImgPageParts As String
        Dim PageKind As String
        Dim NicomPage As String
        Dim myImgHeap As Integer
        Dim newpdf2 As New GdPicturePDF
        Dim myOutput(250) As String
        Dim PageRedactions As Integer = 0
        Dim totalRedactions As Integer = 0
        Dim lvi As ListViewItem
        Dim AllRegions() As String
        Dim InitialVisit As Integer
        Dim FinalVisit As Integer
        Dim x_In_space() As String
        Dim j, result_Count As Integer
        Dim searchRegexString As String
        Dim thisOccurence As Integer
        Dim thisTopPoint As Single
        Dim thisLeftPoint As Single
        Dim thisheight As Single
        Dim thisWidth As Single
        Try
            ' A selectedPage of 0 is treated as page 1 so the single-page range is valid.
            If selectedPage = 0 Then selectedPage = 1 ' correct case of page num
            If allpages Then
                InitialVisit = 1
                FinalVisit = GDcurrentPDF.GetPageCount
                pbarSearch.Visible = True
                ' The maximum is one above the last page, so assigning the page number to Value
                ' stays in range in both modes.
                pbarSearch.Maximum = FinalVisit + 1
            Else
                InitialVisit = selectedPage
                FinalVisit = selectedPage
                pbarSearch.Visible = False
                pbarSearch.Maximum = FinalVisit + 1
            End If

            If rbAllPages.Checked = True Or allpages = True Then
                lblSearchResults.Text = "Searching for: "
            Else
                lblSearchResults.Text = "Results for page " & selectedPage.ToString & " of " & GdViewer1.PageCount.ToString
            End If

            ' The "barcodes" pattern ignores case and uses the stored IRServices barcode results
            ' instead of any text search.
            If inPattern.ToLower = "barcodes" Then
                For CurrentGDpage = InitialVisit To FinalVisit
                    pbarSearch.Value = CurrentGDpage
                    Application.DoEvents()
                    GDcurrentPDF.SelectPage(CurrentGDpage)
                    ' The temp TIFF is named from the document's GUIID; it is the image the
                    ' barcode positions are drawn from.
                    Dim strTempTif As String = Temp_Path() & CurrentDoc.GUIID & ".tif"
                    Dim strTempPDF As String = Temp_Path() & CurrentDoc.GUIID & ".pdf"
                    NicomPage = IRServices(CurrentGDpage) ' Keep track of what kind of document it is

                    If NicomPage <> "" Then 'CheckBarcode Page
                        myImgHeap = _gdPictureImaging.CreateGdPictureImageFromFile(strTempTif)
                        ' The helper draws this page's barcode regions in the viewer and returns
                        ' how many it drew; that count drives the row loop below.
                        PageRedactions = displayBarcodeRegionsinViewerFromGDImage(myImgHeap, IRServices.PageBarcodePositions(CurrentGDpage), IRServices.PageConfidence(CurrentGDpage), GdViewer1)

                        For j = 1 To PageRedactions
                            lvi = New ListViewItem
                            ImgPageParts = IRServices(CurrentGDpage)
                            ' The page's barcode text is split on "|" and indexed with j - 1,
                            ' since the loop runs from 1 but the array starts at 0.
                            AllRegions = ImgPageParts.Split("|")
                            lvi.Text = "Barcode" & AllRegions(j - 1)
                            x_In_space = IRServices.PageBarcodeType(CurrentGDpage).Split("|")
                            lvi.SubItems(0).Text = AllRegions(j - 1)

                            ' Each barcode gets its own row, so its count column is always "1".
                            lvi.SubItems.Add(1.ToString)
                            lvi.SubItems.Add(CurrentGDpage.ToString)
                            lvi.SubItems.Add(inPhrase)
                            AllRegions = IRServices.PageBarcodePositions(CurrentGDpage).Split("|")
                            lvi.SubItems.Add(AllRegions(j - 1))

                            lvi.Name = "Pg" & CurrentGDpage.ToString & "-" & IRServices(CurrentGDpage)
                            lvi.Tag = CurrentGDpage.ToString
                            lvi.ToolTipText = IRServices(CurrentGDpage)
                            lstSearchResults.Items.Add(lvi)
                        Next
                        ' The image is released once per page, after all that page's rows are
                        ' built.
                        _gdPictureImaging.ReleaseGdPictureImage(myImgHeap)
                        intTotalMatches += PageRedactions
                    End If
                Next

            Else
                For CurrentGDpage = InitialVisit To FinalVisit
                    pbarSearch.Value = CurrentGDpage
                    Application.DoEvents()

                    GDcurrentPDF.SelectPage(CurrentGDpage)
                    ' Thumbnails load only once, when empty; their tags hold per-page data, and
                    ' field 4 of the "|"-separated tag is the page kind.
                    If ThumbPages2.ItemCount = 0 Then
                        ThumbPages2.LoadFromGdPicturePDF(GDcurrentPDF)
                    End If
                    ' Thumbnail items are zero-based, so page n is item n - 1.
                    ImgPageParts = ThumbPages2.GetItemTag(CurrentGDpage - 1)
                    PageKind = GetDataKey(ImgPageParts, 4, "|")
                    ' When the tag has no kind, the kind is taken from the whole document through
                    ' GetDocType.
                    If PageKind = "" Then PageKind = GetDocType(GDcurrentPDF)

                    If PageKind = "image" Or PageKind = "pdfimage" Then
                        ' result is fixed at Yes, so OCR always runs; the toast only informs the
                        ' user.
                        Dim result As MsgBoxResult = MsgBoxResult.Yes

                        ToastNotification.ToastBackColor = Color.SlateBlue
                        ToastNotification.Show(Me, "Page " & CurrentGDpage.ToString & " has Image data, OCRing page " & CurrentGDpage.ToString & ".", My.Resources._513_light_bulb, 5000, eToastGlowColor.Blue, CType(1, eToastPosition))
                        If result = MsgBoxResult.Yes Then
                            ' perform OCR
                            lblSearchResults.Text = "OCRing Page " & CurrentGDpage.ToString

                            ' The page is rendered at the session DPI, reduced to 1 bit per pixel
                            ' and saved as a CCITT4 TIFF for the OCR step.
                            myImgHeap = GDcurrentPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True, 0)
                            _gdPictureImaging.ConvertTo1Bpp(myImgHeap)
                            Dim saveStatus As GdPictureStatus = _gdPictureImaging.SaveAsTIFF(myImgHeap, Temp_Path() & "\ocrClip.tif", TiffCompression.TiffCompressionCCITT4)
                            _gdPictureImaging.ReleaseGdPictureImage(myImgHeap)
                            ' check settings of OCR here:
                            IRServices.OCRThickenCharacters = False
                            IRServices.OCRSmooth = False
                            IRServices.OCRRemUnderlines = False
                            IRServices.OCRRemoveGridLines = True


                            ' When the save fails or OCR returns False the page is left unchanged
                            ' and is not searched.
                            If saveStatus = GdPictureStatus.OK AndAlso IRServices.OCRNicomZone("fullpage", Temp_Path() & "\ocrClip.tif", 1, 1, Temp_Path & "\ocrpage.pdf") = True Then
                                ' now replace this page with the new OCR pdf:

                                newpdf2.LoadFromFile(Temp_Path() & "\ocrpage.pdf", True)

                                ' Replacing the page in place works in three steps: with 5 pages
                                ' and page 2 being OCRed, cloning makes 6 pages, swapping puts the
                                ' OCR page at 2 and the old page at 6, and deleting page 6 brings
                                ' the count back to 5.
                                GDcurrentPDF.ClonePage(newpdf2, 1)
                                GDcurrentPDF.SwapPages(CurrentGDpage, GDcurrentPDF.GetPageCount)
                                GDcurrentPDF.DeletePage((GDcurrentPDF.GetPageCount))
                                ' Thumbnails and the viewer are reloaded so they show the new
                                ' page.
                                reloadPDFandThumbTags()
                                GdViewer1.DisplayFromGdPicturePDF(GDcurrentPDF)
                                GdViewer1.DisplayPage(selectedPage)
                                newpdf2.CloseDocument()

                                ' The tag kind is rewritten to "ocr", so later passes send this
                                ' page to the OCR branch. "|image" does not occur inside
                                ' "|pdfimage", so the two replaces do not overlap.
                                ImgPageParts = Replace(ImgPageParts, "|image", "|ocr")
                                ImgPageParts = Replace(ImgPageParts, "|pdfimage", "|ocr")

                                ThumbPages2.SetItemTag(CurrentGDpage - 1, ImgPageParts)
                                CurrentDoc.CurrentPageTag = ImgPageParts
                                ' SearchRegex returns the number of distinct hits on the page, not
                                ' occurrences, and that number is added to both totals.
                                PageRedactions = SearchRegex(inPhrase, inPattern, CurrentGDpage, allpages)
                                totalRedactions += PageRedactions
                                intTotalMatches += PageRedactions

                            End If

                        End If
                    ElseIf PageKind = "ocr" Or PageKind = "redactedocr" Or PageKind = "pdfocr" Then
                        ' OCR pages already have a text layer, so they go straight to the regex
                        ' search.
                        PageRedactions = SearchRegex(inPhrase, inPattern, CurrentGDpage, allpages)
                        totalRedactions += PageRedactions
                        intTotalMatches += PageRedactions
                    ElseIf PageKind = "text" Or PageKind = "pdftext" Then
                        ' Special Search Textbound words only:

                        Dim IsWholeWord As Boolean = chkWholeWord.Checked

                        ' ReDim without Preserve clears the array, so strings from an earlier page
                        ' cannot be read as hits for this one.
                        ReDim myOutput(100)
                        Dim redactionResultsCount As Integer
                        thisOccurence = 1
                        ' First Search gets number of occurences and highlights them all:
                        Dim strThisResult As String = inPhrase
                        ' PDFFindinPDF fills myOutput from index 0 and returns how many entries it
                        ' filled; the loop below reads only that many.
                        redactionResultsCount = IRServices.PDFFindinPDF(inPhrase, inPattern, GDcurrentPDF, CurrentGDpage, myOutput)
                        PageRedactions = redactionResultsCount
                        totalRedactions += redactionResultsCount
                        ' The gender override applies to the count from GetSearchResultCount; the
                        ' SearchText calls below still read chkWholeWord directly.
                        If inPhrase.ToLower.Contains("gender") Then IsWholeWord = True ' stops spurious partial matches
                        For j = 0 To redactionResultsCount - 1

                            result_Count = 0
                            thisOccurence = 1
                            ' Get Unique word redaction's count and use this as redacted values.
                            result_Count = GetSearchResultCount(CurrentGDpage, myOutput(j), chkCaseSensitive.Checked, IsWholeWord)
                            ' SearchText is called with occurrence 1, 2, 3 and so on until it
                            ' returns False; each hit becomes a highlight, and only the first is
                            ' flagged.
                            Dim last_search = GdViewer1.SearchText(CurrentGDpage, myOutput(j), thisOccurence, chkCaseSensitive.Checked, chkWholeWord.Checked, thisLeftPoint, thisTopPoint, thisWidth, thisheight)
                            While last_search
                                AddRedactHilight(CurrentGDpage, thisOccurence, thisLeftPoint, thisTopPoint, thisWidth, thisheight, thisOccurence = 1)
                                thisOccurence = thisOccurence + 1

                                last_search = GdViewer1.SearchText(CurrentGDpage, myOutput(j), thisOccurence, chkCaseSensitive.Checked, chkWholeWord.Checked, thisLeftPoint, thisTopPoint, thisWidth, thisheight)
                            End While
                            ' Display result if redacted words found in GdViewer.
                            If result_Count > 0 Then

                                ' A row is added only when the count is above zero, using the
                                ' found word as text and the count as column 1.
                                lvi = New ListViewItem
                                lvi.Text = strThisResult
                                lvi.SubItems(0).Text = myOutput(j)               ' word
                                lvi.SubItems.Add(result_Count.ToString)    ' count
                                lvi.SubItems.Add(CurrentGDpage.ToString)
                                lvi.SubItems.Add(inPhrase)
                                lvi.Name = "Pg" & CurrentGDpage.ToString & "-" & myOutput(j)
                                lvi.Tag = CurrentGDpage.ToString
                                lvi.ToolTipText = strThisResult
                                lstSearchResults.Items.Add(lvi)
                                thisOccurence = 0   ' reset for next pass
                            End If
                            ' In this branch the total grows by occurrences, while the OCR
                            ' branches add distinct hits.
                            intTotalMatches += result_Count
                        Next

                        ' The approve and clear buttons and the label update only once something
                        ' has been found.
                        If intTotalMatches > 0 Then
                            btnPrivacyApproveAll.Enabled = True
                            btnPrivacyClear.Enabled = True
                            lblSearchResults.Text = intTotalMatches.ToString & " Patterns Found"
                        End If
                    Else

                        PageKind = GetDocType(GDcurrentPDF)
                        Dim lastOccurence As Integer = 1
                        ' This branch takes its regex from the combo box's selected value, not
                        ' from inPattern.
                        searchRegexString = Me.comboRegex.SelectedValue

                        ' myOutput(0)= occurences, myoutput(1) = pattern, myOutput(2)= Suspect Item
                        myOutput = IRServices.PDFFindAndReplaceGDPDF(inPhrase, searchRegexString, GDcurrentPDF, CurrentGDpage)
                        ' After find-and-replace the viewer shows the document's last page, and
                        ' the marker searches below read that page while adding regions under
                        ' CurrentGDpage.
                        Dim newCount = GDcurrentPDF.GetPageCount()
                        reloadPDFandThumbTags()
                        GdViewer1.DisplayFromGdPicturePDF(GDcurrentPDF)
                        GdViewer1.DisplayPage(newCount)


                        GdViewer1.Refresh()
                        ' highlight the suspect items:

                        Dim last_search = GdViewer1.SearchText(newCount, "<Private>", lastOccurence, chkCaseSensitive.Checked, chkWholeWord.Checked, thisLeftPoint, thisTopPoint, thisWidth, thisheight)
                        While last_search
                            ' The colour is set before each AddRedactRegion call, so "<Private>"
                            ' regions are light yellow and "<Pvt>" regions light goldenrod.
                            MyRedactionColor = Color.LightYellow
                            AddRedactRegion(CurrentGDpage, thisLeftPoint, thisTopPoint, thisWidth, thisheight)
                            lastOccurence = lastOccurence + 1
                            last_search = GdViewer1.SearchText(newCount, "<Private>", lastOccurence, chkCaseSensitive.Checked, chkWholeWord.Checked, thisLeftPoint, thisTopPoint, thisWidth, thisheight)
                        End While

                        lastOccurence = 1 ' reset for next pass
                        ' The occurrence counter restarts at 1 so the second marker is searched
                        ' from its first hit.
                        last_search = GdViewer1.SearchText(newCount, "<Pvt>", lastOccurence, chkCaseSensitive.Checked, chkWholeWord.Checked, thisLeftPoint, thisTopPoint, thisWidth, thisheight)
                        While last_search
                            MyRedactionColor = Color.LightGoldenrodYellow
                            AddRedactRegion(CurrentGDpage, thisLeftPoint, thisTopPoint, thisWidth, thisheight)
                            lastOccurence = lastOccurence + 1
                            last_search = GdViewer1.SearchText(newCount, "<Pvt>", lastOccurence, chkCaseSensitive.Checked, chkWholeWord.Checked, thisLeftPoint, thisTopPoint, thisWidth, thisheight)
                        End While

                        lastOccurence = 0 ' reset again

                        Dim testitem As String
                        For Each testitem In myOutput
                            If IsNothing(testitem) Then
                                Exit For
                            End If
                        Next
                        Dim imgCount = myOutput.Length
                        ' One summary row per page is built from slots 0 and 1 of the array
                        ' returned by find-and-replace, as the comment above it describes.
                        lvi = New ListViewItem
                        lvi.SubItems(0).Text = myOutput(0)            ' occurences of this replaced pattern
                        lvi.SubItems.Add(myOutput(1))                 ' pattern found
                        lvi.SubItems.Add(CurrentGDpage.ToString)      ' page number
                        lvi.SubItems.Add(inPhrase)                    ' suspect item
                        lstSearchResults.Items.Add(lvi)

                    End If

                Next
            End If

            ' The total mixes distinct hits from the OCR paths, occurrences from the text path and
            ' barcode regions; the find-and-replace path adds nothing.
            Return intTotalMatches

        Catch ex As Exception
            ' The logged label differs from the method name, so search logs for this prefix.
            WriteLog("btnSHowRedactions: " & ex.Message, 1)
            Return 0
        End Try


    End Function
    ''' <summary>
    ''' Finds the distinct regex hits in one page's text, adds one row per new hit with its
    ''' occurrence count, and highlights every listed string on that page. It returns the number of
    ''' distinct hits, or 0 when the page has no text or an error occurs.
    ''' </summary>
    Private Function SearchRegex(intype As String, inpattern As String, inPage As Integer, ByRef SearchAllPages As Boolean) As Integer
        Dim ResultsCount As Integer
        Dim IsWholeWord As Boolean
        Dim isNotUnique As Boolean
        Dim searchRegexString As String
        Try

            ' The clear button is enabled unless the viewer reports document type 3 or 5.
            If GdViewer1.GetDocumentType <> CType(3, DocumentType) And GdViewer1.GetDocumentType <> CType(5, DocumentType) Then
                btnPrivacyClear.Enabled = True
            End If

            IsWholeWord = chkWholeWord.Checked
            isNotUnique = False

            Dim myTotalCount As Integer = 0

            ' get the current page
            Me.Cursor = Cursors.WaitCursor
            GdViewer1.DisplayPage(inPage)
            ' locPageText is the form's shared copy of the page text; the highlight loop below
            ' masks found strings in it, and btnReset_Click restores it.
            locPageText = GdViewer1.GetPageText()
            Dim myLv2 As New List(Of ListViewItem)

            searchRegexString = ""

            ' Searches whose type names gender always match whole words only, for counting.
            If intype.ToLower.Contains("gender") Then IsWholeWord = True

            If IRServices.RegexIsValidPattern(intype) Then
                searchRegexString = inpattern
            Else
                searchRegexString = intype
            End If


            Dim CurrentTextPage = GdViewer1.GetPageText()
            If CurrentTextPage.Length = 0 Then Me.Cursor = Cursors.Default : Return 0

            ' 51 slots, 0 to 50; GetRegexHits grows the array for more.
            Dim RegexList(50) As String
            ' The value chosen above is replaced here, so GetRegexHits always gets inpattern.
            searchRegexString = inpattern
            Dim TotalTextFound As Integer = 0
            ' GetRegexHits puts each hit in RegexList from index 0 and returns how many it found.
            TotalTextFound = GetRegexHits(CurrentTextPage, searchRegexString, RegexList, "xx")

            Dim foundInSearchResult As Boolean = False

            If TotalTextFound > 0 Then
                btnPrivacyApproveAll.Enabled = True
                btnPrivacyClear.Enabled = True
            End If

            For j = 0 To TotalTextFound - 1
                searchRegexString = RegexList(j)

                isNotUnique = False

                ' ListViewItem.Text is SubItems(0), so this compares the hit, ignoring case, with
                ' earlier rows for the same page, read from column 2, and skips hits already
                ' listed.
                For Each Litem As ListViewItem In lstSearchResults.Items ' check for existing entries so we dont return multiple regex results
                    If Litem.Text.ToLower = searchRegexString.ToLower And Litem.SubItems(2).Text = inPage.ToString Then
                        foundInSearchResult = True
                        Exit For
                    Else
                        foundInSearchResult = False
                    End If
                Next
                If foundInSearchResult Then Continue For
                ' isNotUnique is set True at the end of the body, so this loop runs exactly once
                ' per hit.
                While Not isNotUnique

                    lblSearchResults.Text = "Results for page " & inPage.ToString & " of " & GdViewer1.PageCount.ToString
                    lblSearchResults.Invalidate()
                    lblSearchResults.Update()
                    lblSearchResults.Refresh()
                    ResultsCount = 0    ' must reset each page


                    ResultsCount = GetSearchResultCount(inPage, searchRegexString, chkCaseSensitive.Checked, IsWholeWord)


                    ' * Highlight search phrase on page.
                    If ResultsCount > 0 Then
                        Dim lvi As ListViewItem
                        lvi = New ListViewItem
                        ' The columns are hit, count, page and type, the same order
                        ' btnPrivacyExport_Click reads.
                        lvi.SubItems(0).Text = searchRegexString
                        lvi.SubItems.Add(ResultsCount.ToString)
                        lvi.SubItems.Add(inPage.ToString)
                        lvi.SubItems.Add(intype)
                        lvi.Name = "Pg" & inPage.ToString & "-" & searchRegexString
                        lvi.Tag = inPage
                        lvi.ToolTipText = searchRegexString

                        lstSearchResults.Items.Add(lvi)
                        lstSearchResults.Refresh()
                        myTotalCount += ResultsCount
                    End If

                    isNotUnique = True
                End While
            Next

            Me.Cursor = Cursors.Default

            ' Every row in the list is searched on inPage, including rows from other pages, so a
            ' string found elsewhere is also highlighted here if it appears.
            For myx = 0 To lstSearchResults.Items.Count - 1
                Dim thisLine As String = lstSearchResults.Items(myx).ToolTipText
                Dim thisTopPoint, thisLeftPoint, thisWidth, thisheight As Single
                Dim thisOccurence As Integer = 1
                Dim fromGDpage = GdViewer1.CurrentPage
                Dim usesPage As Integer = inPage
                ' The mask has the same length as the string, so masking locPageText keeps later
                ' text at the same offsets.
                Dim tempMask As New String("x", thisLine.Length)
                locPageText = Replace(locPageText, thisLine, tempMask)
                While GdViewer1.SearchText(inPage, thisLine, thisOccurence, chkCaseSensitive.Checked, chkWholeWord.Checked, thisLeftPoint, thisTopPoint, thisWidth, thisheight)
                    AddSearchRegion(thisOccurence, thisLeftPoint, thisTopPoint, thisWidth, thisheight, thisOccurence = 1)    ' high= first
                    thisOccurence = thisOccurence + 1
                End While

            Next

            ' In an all-pages search the "no matches" toast is shown only after the last page, so
            ' it does not repeat for each empty page.
            If SearchAllPages Then
                If inPage = GDcurrentPDF.GetPageCount Then
                    If lstSearchResults.Items.Count = 0 Then
                        ToastNotification.Show(Me, "No " & intype & " matches found", My.Resources._513_light_bulb, 3000, eToastGlowColor.Green, CType(4, eToastPosition))
                    End If
                End If
            Else
                If lstSearchResults.Items.Count = 0 Then
                    ToastNotification.Show(Me, "No " & intype & " matches found", My.Resources._513_light_bulb, 3000, eToastGlowColor.Green, CType(4, eToastPosition))
                End If
            End If

            Return TotalTextFound
        Catch ex As Exception
            ' Errors show a warning and reset the cursor, which the normal path also does at the
            ' end.
            popupWarning("SearchRegex: " & ex.Message)
            Me.Cursor = Cursors.Default
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Counts the literal phrase inscrypt on inPage, adds one row when found, and highlights every
    ''' listed string on that page. Errors are swallowed.
    ''' </summary>
    Private Sub SearchTextDocsForPrivacy(inscrypt As String, inpattern As String, inPage As Integer)
        Dim ResultsCount As Integer
        Dim IsWholeWord As Boolean

        Try
            Dim StopScanning As Boolean = False
            Dim SearchPage As Integer = 0
            IsWholeWord = chkWholeWord.Checked

            Me.Cursor = Cursors.WaitCursor

            GdViewer1.DisplayPage(inPage)
            Dim SearchPhrase = inscrypt
            If inscrypt.ToLower.Contains("gender") Then IsWholeWord = True

            ' StopScanning is set True at the end of the body, so the loop runs once.
            While StopScanning = False
                lblSearchResults.Invalidate()
                lblSearchResults.Update()
                lblSearchResults.Refresh()
                ResultsCount = 0    ' must reset each page
                ' The gender override affects this count only, not the SearchText calls below.
                ResultsCount = GetSearchResultCount(inPage, SearchPhrase, chkCaseSensitive.Checked, IsWholeWord)


                ' * Highlight search phrase on page.
                If ResultsCount > 0 Then
                    Dim lvi As ListViewItem
                    lvi = New ListViewItem
                    lvi.Text = SearchPhrase
                    lvi.SubItems(0).Text = SearchPhrase
                    lvi.SubItems.Add(ResultsCount.ToString)
                    lvi.SubItems.Add(inPage.ToString)
                    lvi.SubItems.Add(inscrypt)
                    lvi.Name = "Pg" & inPage.ToString & "-" & SearchPhrase
                    lvi.Tag = inPage
                    lvi.ToolTipText = SearchPhrase
                    lstSearchResults.Items.Add(lvi)

                    ' Events are pumped so the new row shows, and the list is switched to Details
                    ' view so its columns appear.
                    Application.DoEvents()
                    lstSearchResults.View = System.Windows.Forms.View.Details
                End If

                ' SearchPage collects the occurrence count that later decides whether the action
                ' buttons are enabled.
                SearchPage += ResultsCount
                StopScanning = True


            End While

            Me.Cursor = Cursors.Default

            ' Unlike SearchRegex, this loop reads each row's Text instead of its ToolTipText and
            ' does not mask locPageText.
            For myx = 0 To lstSearchResults.Items.Count - 1
                Dim thisLine As String = lstSearchResults.Items(myx).Text
                Dim thisTopPoint, thisLeftPoint, thisWidth, thisheight As Single
                Dim fromGDpage = GdViewer1.CurrentPage
                Dim usesPage As Integer = inPage
                Dim thisOccurence As Integer = 1
                thisOccurence = 1
                While GdViewer1.SearchText(inPage, thisLine, thisOccurence, chkCaseSensitive.Checked, chkWholeWord.Checked, thisLeftPoint, thisTopPoint, thisWidth, thisheight)
                    AddSearchRegion(thisOccurence, thisLeftPoint, thisTopPoint, thisWidth, thisheight, thisOccurence = 1)    ' high= first
                    thisOccurence = thisOccurence + 1
                End While

            Next myx
            ' The buttons are enabled only when this call found matches; an earlier state is never
            ' turned off here.
            If SearchPage > 0 Then
                btnPrivacyApproveAll.Enabled = True
                btnPrivacyClear.Enabled = True
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' While the selected pattern names gender, unchecking is undone at once; setting True when it
    ''' is already checked raises no further event, so this cannot loop.
    ''' </summary>
    Private Sub ChkWholeWord_CheckedChanged(sender As Object, e As EventArgs) Handles chkWholeWord.CheckedChanged
        If comboRegex.Text.ToUpper.Contains("GENDER") Then chkWholeWord.Checked = True
    End Sub

    Private Sub btnReset_Click(sender As Object, e As EventArgs) Handles btnPrivacyClear.Click
        ' Viewer regions and list rows are cleared together, because the highlight loops rebuild
        ' regions from the list.
        GdViewer1.RemoveAllRegions()

        lstSearchResults.Items.Clear()
        ' Reading the page text again undoes the x-masking applied by SearchRegex.
        locPageText = GdViewer1.GetPageText()
    End Sub

    ''' <summary>
    ''' Builds a plain-text report from lstSearchResults and copies it to the clipboard; the alert
    ''' is shown before the text is built.
    ''' </summary>
    Private Sub btnPrivacyExport_Click(sender As Object, e As EventArgs) Handles btnPrivacyExport.Click
        Dim FullMessage, ctItems, CurrentItem As String
        DesktopAlert.Show("Privacy Infractions Report copied to your clipboard.", ChrW(&HF005).ToString, eSymbolSet.Awesome, Color.Empty, CType(8, eDesktopAlertColor), CType(2, eAlertPosition), 7, _RunningAlertId, AddressOf AlertClicked)

        CurrentItem = ""
        FullMessage = Application.ProductName & " Privacy Analysis" & vbNewLine & vbNewLine
        For Each Litem As ListViewItem In lstSearchResults.Items
            ctItems = Litem.SubItems(3).Text
            ' A heading is written whenever the type in column 3 changes from the previous row, so
            ' only adjacent rows share one; rows of types A, A, B, A give three headings.
            If ctItems <> CurrentItem Then
                FullMessage = FullMessage & "Suspect " & ctItems & " Found" & vbNewLine
            End If

            ' Each row becomes 'text',count,page, for example '123-45-6789',2,3.
            FullMessage = FullMessage & "    '" & Litem.Text & "'," & Litem.SubItems(1).Text & "," & Litem.SubItems(2).Text & vbNewLine
            CurrentItem = ctItems

        Next
        ' The clipboard gets the whole report at once, replacing its earlier contents.
        Clipboard.SetText(FullMessage)
    End Sub

End Class
