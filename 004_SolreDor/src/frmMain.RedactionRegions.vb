' Finds, previews and applies privacy redactions in the currently loaded PDF, and handles deleting
' pages from the thumbnail strip. A search step (pattern button or checked identity boxes) fills
' lstSearchResults and marks candidates in GdViewer1. Approve-all then reads each list row back,
' finds its text again page by page, and redacts every hit into GDcurrentPDF through
' AddRedactRegion. The document is redisplayed afterward. The handlers share form state:
' GDcurrentPDF, the thumbnail tags in ThumbPages2, IRServices' per-page barcode arrays, and the
' redaction colour radio buttons. Searching must run before approving, since approval works only
' from the rows the search left in the list.
Imports GdPicture14
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports System.Data.SqlClient
Imports Newtonsoft
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Xml.Linq

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs one regex search per checked identity box and totals the hits for the approve button
    ''' and result label. The first pass counts checked boxes to size the progress bar, and the
    ''' second pass does the searching.
    ''' </summary>
    Private Sub LoadPrivacyToLabels()

        Dim intFindCount, intCurrentCount As Integer

        Try
            Dim chk As CheckBoxX
            Dim myLabel As LabelX
            Dim strfoundTems As String = ""
            lstSearchResults.Items.Clear()
            GdViewer1.DisplayFromGdPicturePDF(GDcurrentPDF)
            ' Maximum ends as one plus the number of checked boxes, e.g. three checked boxes give
            ' a maximum of 4.
            pbarSearch.Maximum = 0
            pbarSearch.Maximum = 1
            For Each c As Control In gboxIDentitySettings.Controls
                If TypeOf c Is DevComponents.DotNetBar.Controls.CheckBoxX Then
                    chk = TryCast(c, DevComponents.DotNetBar.Controls.CheckBoxX)
                    If chk.Checked Then
                        pbarSearch.Maximum += 1
                    End If
                End If
            Next
            pbarSearch.Value = 0
            pbarSearch.TextVisible = True
            pbarSearch.TextVisible = True
            pbarSearch.Visible = True


            For Each c As Control In gboxIDentitySettings.Controls
                If TypeOf c Is DevComponents.DotNetBar.Controls.CheckBoxX Then
                    chk = TryCast(c, DevComponents.DotNetBar.Controls.CheckBoxX)

                    If chk.Checked Then
                        myLabel = New DevComponents.DotNetBar.LabelX
                        ' A checked box with no description or tag is skipped, and the scan
                        ' continues with the remaining boxes.
                        If Not String.IsNullOrEmpty(chk.AccessibleDescription) AndAlso Not String.IsNullOrEmpty(Convert.ToString(chk.Tag)) Then
                            myLabel.BackColor = Color.LightGreen
                            pbarSearch.Value += 1
                            pbarSearch.Text = Microsoft.VisualBasic.Strings.Left(chk.Text, 15)
                            pbarSearch.Text = chk.Text

                            System.Windows.Forms.Application.DoEvents()
                            ' The box's AccessibleDescription is passed as the pattern text and
                            ' its Tag as the value, so each box carries its own search definition.
                            intCurrentCount = SearchRegexRedactions(chk.AccessibleDescription, chk.Tag, True)

                            ' The running total is what later enables btnPrivacyApproveAll; boxes
                            ' with zero hits add nothing.
                            intFindCount += intCurrentCount
                            If intCurrentCount > 0 Then
                                myLabel.BackColor = Color.Crimson
                                myLabel.Text = chk.AccessibleDescription & "-" & intCurrentCount.ToString & " suspect items."
                                strfoundTems &= "   " & chk.AccessibleDescription & vbCrLf
                            Else
                                myLabel.BackColor = Color.Transparent
                                myLabel.Text = chk.AccessibleDescription & " - nothing found"
                            End If
                            ' DoEvents plus a short sleep lets the progress bar and viewer repaint
                            ' between boxes on the UI thread.
                            System.Windows.Forms.Application.DoEvents()
                            System.Threading.Thread.Sleep(100)
                        End If

                    End If
                End If
            Next

            If intFindCount > 0 Then
                btnPrivacyApproveAll.Enabled = True
                lblSearchResults.Text = intFindCount.ToString & " Patterns Found"
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Private Sub btnPrivacyClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrivacyClear.Click
        ' Clears both the viewer marks and the candidate list, then re-reads the page text so
        ' later searches use the viewer's current text.
        GdViewer1.RemoveAllRegions()
        lstSearchResults.Items.Clear()
        locPageText = GdViewer1.GetPageText
    End Sub
    Private Sub RemoveResultClick(ByVal sender As Object, ByVal e As EventArgs)
        ' Only acts when exactly one row is selected; with none or several selected, the list is
        ' just refreshed.
        If lstSearchResults.SelectedItems.Count = 1 Then
            lstSearchResults.Items.Remove(lstSearchResults.SelectedItems(0))
        End If
        lstSearchResults.Refresh()
    End Sub
    ''' <summary>
    ''' Turns the candidate rows into redactions in GDcurrentPDF. The first thumbnail's tag decides
    ''' how: OCR-type pages are searched again per row and redacted region by region, along with
    ''' stored barcode positions. Text-type PDFs go through a find-and-replace service instead.
    ''' </summary>
    Private Sub btnPrivacyApproveAll_Click(sender As Object, e As EventArgs) Handles btnPrivacyApproveAll.Click
        Try
            'does not approve full zones
            ' below all pages are parsed, text is masked, and a new search is used to find tokens
            Dim intItemCount As Integer = 0

            Dim templeft, temptop, tempWidth, tempheight As Single
            Dim SearchString, iType, ExtractedPageText, newPageTag As String
            Dim startPage, stopPage As Integer
            Dim FoundList(10), searchBarcodes(10), Occurence, HitCoordinates As String
            Dim regionheight As Single
            Dim i As Integer


            ' Unlicensed sessions leave before any state is touched.
            If IRSession.isFreemium Then
                popupFreemium("This feature is only available with licensed versions of " & Application.ProductName)
                Exit Sub
            End If
            ' The range is 1-based and inclusive. With a single selected page, both loops below
            ' run once.
            If rbAllPages.Checked Then
                startPage = 1
                stopPage = GDcurrentPDF.GetPageCount
            Else
                startPage = selectedPage
                stopPage = selectedPage
            End If
            Cursor = Cursors.WaitCursor
            pbarSearch.Visible = True
            pbarSearch.Maximum = lstSearchResults.Items.Count
            lblSearchResults.Text = "Approve Redactions: "
            pbarSearch.Text = "Processing"
            ' The "?" acts as a one-character wildcard for Kill, so every matching clone file is
            ' removed. The exception from Kill when nothing matches is swallowed.
            Dim sClonePdfname = Temp_Path() & "clonedpage?.pdf"

            Try
                Kill(sClonePdfname)
            Catch ex As Exception

            End Try

            Dim jIndex As Integer
            ' Field 4 of the "|" separated tag on thumbnail 0 is taken as the page kind for the
            ' whole document; an empty field is treated as plain PDF text.
            newPageTag = ThumbPages2.GetItemTag(0)
            ExtractedPageText = GetDataKey(newPageTag, 4, "|")
            intItemCount = 0

            If ExtractedPageText = "" Then ExtractedPageText = "pdftext"

            If (ExtractedPageText = "ocr" Or ExtractedPageText = "redacted" Or ExtractedPageText = "redactedocr" Or ExtractedPageText = "pdfocr") Then

                'This IF is to redact the linked OCR field - does not need to be found

                Dim lstItem As ListViewItem

                For jndex = 0 To lstSearchResults.Items.Count - 1
                    lstItem = lstSearchResults.Items(jndex)
                    ' Each row keeps the search text in its tooltip, the occurrence in column 2
                    ' and the detection type in column 3.
                    SearchString = lstItem.ToolTipText
                    Occurence = lstItem.SubItems(2).Text
                    iType = lstItem.SubItems(3).Text
                    If (iType.ToLower() <> "barcodes") And (iType.ToLower() <> "<barcodes>") Then
                        intItemCount = 0
                        For iPage As Integer = startPage To stopPage
                            intItemCount = 1
                            ' SearchText is asked for occurrence 1, 2, 3 and so on until it
                            ' returns False. Every hit's inch rectangle is redacted and, when
                            ' auditing is on, logged with its occurrence number.
                            While GdViewer1.SearchText(iPage, SearchString, intItemCount, chkCaseSensitive.Checked, chkWholeWord.Checked, templeft, temptop, tempWidth, tempheight) = True

                                AddRedactRegion(iPage, templeft, temptop, tempWidth, tempheight)
                                HitCoordinates = templeft.ToString & "," & temptop.ToString & "," & tempWidth.ToString & "," & tempheight.ToString
                                If IRSession.AuditDetails = True Then DBAddPrivacyDetails(strAuditConn, CurrentUser.EmailAddress, iType, "", iPage, intItemCount, HitCoordinates, CurrentDoc.FileName, CurrentDoc.GUIID)
                                intItemCount += 1
                            End While
                        Next


                    ElseIf iType.ToLower.Contains("barcodes") Then

                        ' For barcode rows, the tooltip holds several decoded values separated by
                        ' "|". Each value is searched separately on every page, and its occurrence
                        ' counter restarts at 1.
                        searchBarcodes = SearchString.Split("|")
                        intItemCount = 0
                        For iPage As Integer = startPage To stopPage
                            intItemCount = 1
                            For jIndex = 0 To searchBarcodes.Length - 1
                                intItemCount = 1
                                While GdViewer1.SearchText(iPage, searchBarcodes(jIndex), intItemCount, chkCaseSensitive.Checked, chkWholeWord.Checked, templeft, temptop, tempWidth, tempheight) = True

                                    AddRedactRegion(iPage, templeft, temptop, tempWidth, tempheight)
                                    HitCoordinates = templeft.ToString & "," & temptop.ToString & "," & tempWidth.ToString & "," & tempheight.ToString
                                    If IRSession.AuditDetails = True Then DBAddPrivacyDetails(strAuditConn, CurrentUser.EmailAddress, iType, searchBarcodes(jIndex), iPage, intItemCount, HitCoordinates, CurrentDoc.FileName, CurrentDoc.GUIID)
                                    intItemCount += 1

                                End While
                            Next

                        Next


                    End If
                Next

                'Barcode Detections Text Loop

                For i = startPage To stopPage
                    ' Second pass that redacts stored barcode locations directly by position
                    ' rather than by text. Pages with an empty position string are skipped.
                    intItemCount = 1
                    FoundList = New String(10) {} 'clear the array
                    searchBarcodes = New String(10) {} 'clear the array
                    If IRServices.PageBarcodePositions(i) <> "" Then
                        ' Each "|" separated entry is one barcode location string, passed on with
                        ' a fixed region height of 5 and logged under the type "Barcodes".
                        Dim a() As String = IRServices.PageBarcodePositions(i).Split("|")

                        For Each Location As String In a
                            regionheight = 5
                            RedactBarcodeRegion(Location, i, regionheight)
                            If IRSession.AuditDetails = True Then DBAddPrivacyDetails(strAuditConn, CurrentUser.EmailAddress, "Barcodes", "", i, intItemCount, Location, CurrentDoc.FileName, CurrentDoc.GUIID)
                            intItemCount += 1
                        Next
                    End If
                Next i

                ' The barcode loop sets the counter to at least 1 for each page, so this holds
                ' whenever the page range is not empty.
                If intItemCount > 0 Then
                    btnPrivacyApproveAll.Enabled = False
                    ' Every OCR-like kind is rewritten to "redactedocr", which the kind check
                    ' above still routes to this branch on a later approve.
                    newPageTag = Replace(newPageTag, "|ocr", "|redactedocr")
                    newPageTag = Replace(newPageTag, "|pdfocr", "|redactedocr")
                    newPageTag = Replace(newPageTag, "|pdfimage", "|redactedocr")
                    ThumbPages2.SetItemTag(0, newPageTag)
                    CurrentDoc.CurrentPageTag = newPageTag
                End If
                'Regex Redaction

            ElseIf (ExtractedPageText = "pdftext" Or ExtractedPageText = "text" Or ExtractedPageText = "pdf") Then
                Dim regex As String
                ' Text that is not a valid regex is used as typed; otherwise the combo's
                ' SelectedValue supplies the pattern.
                If IRServices.RegexIsValidPattern(comboRegex.Text) = False Then
                    regex = comboRegex.Text
                Else
                    comboRegex.Enabled = True
                    regex = comboRegex.SelectedValue
                End If

                IRServices.PDFFindAndReplaceGDPDFtoListView(comboRegex.Text, regex, GDcurrentPDF, i, lstSearchResults, chkWholeWord.Checked)

            Else
                MsgBox("Approve page type not recognized")
            End If
            ' Regions are cleared and the PDF is redisplayed so the viewer shows the redacted
            ' content, starting at the first page of the range.
            GdViewer1.RemoveAllRegions()
            GdViewer1.DisplayFromGdPicturePDF(GDcurrentPDF)
            GdViewer1.DisplayPage(startPage)
            ' The infraction record uses the number of rows still in the list as its count, taken
            ' before the list is cleared below.
            If IRSession.AuditInfractions Then DBAddPrivacyInfraction(CurrentDoc.FileName, CurrentDoc.FileName, CurrentUser.EmailAddress, lstSearchResults.Items.Count, "barcodes", CurrentDoc.GUIID)
            Cursor = Cursors.Default
            GdViewer1.BurnAnnotationsToPage(True)
            PageChanged = False
            DocumentChanged = True
            lstSearchResults.Items.Clear()
            btnPrivacyApproveAll.Enabled = False
            pbarSearch.Visible = False
            lblSearchResults.Text = "Finished Redactions"
        Catch ex As Exception
            Cursor = Cursors.Default
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Draws a gold, non-editable viewer region that only previews a hit; the PDF is not changed.
    ''' The box is nudged down and shortened, e.g. top 2.00 in becomes 2.02 and height 0.25 becomes
    ''' 0.20.
    ''' </summary>
    Private Sub AddSearchRegion(ByVal occurence As Integer, ByVal leftCoordinate As Single, ByVal topCoordinate As Single, ByVal regionWidth As Single, ByVal regionheight As Single, ByVal ensureVisibility As Boolean)

        topCoordinate = topCoordinate * 1.01 'offset
        regionheight = regionheight * 0.8

        Dim i As Integer = GdViewer1.AddRegionInches("SearchResult" & occurence, leftCoordinate, topCoordinate, regionWidth, regionheight, GdPicture14.ForegroundMixMode.ForegroundMixModeMASKPEN, Color.Gold)
        GdViewer1.SetRegionEditable(i, False)
        If ensureVisibility Then
            GdViewer1.EnsureRegionVisibility(i)
        End If
    End Sub
    ''' <summary>
    ''' Expects "x,y,w,h" in image pixels and grows the box by the buffer on every side. For
    ''' example, "100,200,50,20" with buffer 5 gives 95,195,60,30. The box is mapped through the
    ''' page's TIF image into PDF space and then redacted.
    ''' </summary>
    Private Sub RedactBarcodeRegion2(ByVal strPosition As String, ByVal iPage As Integer, RedactionBuffer As Integer, inpdf As GdPicturePDF)
        Try

            Dim iX, iY, iH, iW As Single
            Dim Left, Top, Width, Height As Single
            Dim pdfLeft, pdfTop, pdfWidth, pdfHeight As Single
            If strPosition Is Nothing Then Exit Sub

            Dim myPositions() As String = strPosition.Split("|")
            Dim myPosSplit() As String = strPosition.Split(",")
            ' The string pieces are converted to Single implicitly, so a missing or non-numeric
            ' field throws and is absorbed by the empty Catch.
            iX = myPosSplit(0) - RedactionBuffer
            iY = myPosSplit(1) - RedactionBuffer
            iW = myPosSplit(2) + (2 * RedactionBuffer)
            iH = (myPosSplit(3)) + (2 * RedactionBuffer)

            Left = iX : Top = iY : Width = iW : Height = iH

            ConvertImageToPDFCoordinates(Temp_Path() & CurrentDoc.GUIID & ".tif", iPage, Left, Top, Width, Height, pdfLeft, pdfTop, pdfWidth, pdfHeight)

            ' The converted values are scaled by the page width and height, so they are handled as
            ' fractions of the page before being passed on as inches.
            pdfLeft *= inpdf.GetPageWidth
            pdfTop *= inpdf.GetPageHeight
            pdfWidth *= inpdf.GetPageWidth
            pdfHeight *= inpdf.GetPageHeight

            AddRedactBarcode(iPage, pdfLeft, pdfTop, pdfWidth, pdfHeight)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Same colour handling as AddRedactRegion but with no size adjustment, and errors are silently
    ''' ignored instead of rethrown.
    ''' </summary>
    Private Sub AddRedactBarcode(ByVal inPage As Integer, ByVal leftCoordinate As Single, ByVal topCoordinate As Single, ByVal regionWidth As Single, ByVal regionheight As Single)
        Try
            ' Page, unit and origin are set before every call so the coordinates are read as
            ' inches from the page's top-left corner.
            GDcurrentPDF.SelectPage(inPage)
            GDcurrentPDF.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitInch)
            GDcurrentPDF.SetOrigin(PdfOrigin.PdfOriginTopLeft)

            ' Black and white apply a true redaction to the page content; any other choice only
            ' draws a 75-alpha gold rectangle over it.
            If rbRedactBlack.Checked = True Then

                MyRedactionColor = Color.Black
                GDcurrentPDF.SetLineAlpha(255)
                GDcurrentPDF.AddRedactionRegion(leftCoordinate, topCoordinate, regionWidth, regionheight, 0, 0, 0)
                GDcurrentPDF.ApplyRedaction()


            ElseIf rbRedactWhite.Checked = True Then
                MyRedactionColor = Color.White
                GDcurrentPDF.AddRedactionRegion(leftCoordinate, topCoordinate, regionWidth, regionheight, 255, 255, 255)
                GDcurrentPDF.ApplyRedaction()
            Else
                MyRedactionColor = Color.Gold
                GDcurrentPDF.SetFillAlpha(75)
                GDcurrentPDF.SetFillColor(MyRedactionColor)
                GDcurrentPDF.DrawRectangle(leftCoordinate, topCoordinate, regionWidth, regionheight, True, False)
            End If


        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Applies one redaction to GDcurrentPDF in the colour chosen by the radio buttons. Errors are
    ''' rethrown, so approve-all's handler shows them and stops the run.
    ''' </summary>
    Private Sub AddRedactRegion(ByVal inPage As Integer, ByVal leftCoordinate As Single, ByVal topCoordinate As Single, ByVal regionWidth As Single, ByVal regionheight As Single)
        Try

            ' The hit box is shifted down 1%, cut to 80% height and widened 1%, e.g. 1.00 × 0.25
            ' in becomes 1.01 × 0.20 in.
            topCoordinate = topCoordinate * 1.01 'offset
            regionheight = regionheight * 0.8 'offset
            regionWidth = regionWidth * 1.01 'offset


            GDcurrentPDF.SelectPage(inPage)
            GDcurrentPDF.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitInch)
            GDcurrentPDF.SetOrigin(PdfOrigin.PdfOriginTopLeft)

            If rbRedactBlack.Checked = True Then

                MyRedactionColor = Color.Black
                GDcurrentPDF.SetLineAlpha(255)
                GDcurrentPDF.AddRedactionRegion(leftCoordinate, topCoordinate, regionWidth, regionheight, 0, 0, 0)
                GDcurrentPDF.ApplyRedaction()


            ElseIf rbRedactWhite.Checked = True Then
                MyRedactionColor = Color.White
                GDcurrentPDF.AddRedactionRegion(leftCoordinate, topCoordinate, regionWidth, regionheight, 255, 255, 255)
                GDcurrentPDF.ApplyRedaction()
            Else
                MyRedactionColor = Color.Gold
                GDcurrentPDF.SetFillAlpha(75)
                GDcurrentPDF.SetFillColor(MyRedactionColor)
                GDcurrentPDF.DrawRectangle(leftCoordinate, topCoordinate, regionWidth, regionheight, True, False)
            End If


        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Adds a yellow, non-editable region with this occurrence's name to the viewer and can scroll
    ''' it into view. Exceptions are swallowed.
    ''' </summary>
    Private Sub AddRedactHilight(ByVal inPage As Integer, ByVal occurence As Integer, ByVal leftCoordinate As Single, ByVal topCoordinate As Single, ByVal regionWidth As Single, ByVal regionheight As Single, ByVal ensureVisibility As Boolean)

        Try

            MyRedactionColor = Color.Yellow

            Dim i As Integer = GdViewer1.AddRegionInches("SearchResult" & occurence, leftCoordinate, topCoordinate, regionWidth, regionheight, GdPicture14.ForegroundMixMode.ForegroundMixModeMASKPEN, MyRedactionColor)
            GdViewer1.SetRegionEditable(i, False)
            If ensureVisibility Then
                GdViewer1.EnsureRegionVisibility(i)
            End If

            GDcurrentPDF.SelectPage(inPage)
            GDcurrentPDF.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitInch)
            GDcurrentPDF.SetLineColor(MyRedactionColor)
            GDcurrentPDF.SetLineWidth(regionheight)
            Dim pageHeight As Single
            pageHeight = GDcurrentPDF.GetPageHeight
            Dim MidHeight As Single
            MidHeight = regionheight / 2


        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Any exception from the viewer's count is reported as zero occurrences.
    ''' </summary>
    Private Function GetSearchResultCount(ByVal page As Integer, ByVal searchedTerm As String, ByVal caseSensitive As Boolean, wholeWord As Boolean) As Integer
        Try
            Return GdViewer1.GetTextOccurrenceCount(page, searchedTerm, caseSensitive, wholeWord)
        Catch ex As Exception
            Return 0
        End Try
    End Function
    Private Sub ResetSearch()

    End Sub
    ''' <summary>
    ''' On Delete, removes every selected thumbnail and its PDF page, then rebuilds tags, the viewer
    ''' and the page numbering.
    ''' </summary>
    Private Sub thumbPages_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles ThumbPages2.KeyUp

        Try

            Dim i As Integer
            Dim strPageTag As String
            Dim StrResult As String

            If e.KeyCode = Keys.Delete Then

                ' The loop walks backward so removing an item does not shift the indexes still to
                ' be checked. Thumbnail index i is PDF page i + 1.
                For i = ThumbPages2.ItemCount - 1 To 0 Step -1
                    If ThumbPages2.GetItemSelectState(i) Then

                        strPageTag = ThumbPages2.GetItemTag(i)
                        StrResult = GetDataKey(strPageTag, 0, "|")
                        GDcurrentPDF.DeletePage(i + 1)
                        ThumbPages2.RemoveItem(i)
                    End If
                    DocumentChanged = True
                Next
                ' Runs only after all deletions so tags and numbering are rebuilt once against the
                ' final page set.
                reloadPDFandThumbTags()
                GdViewer1.DisplayFromGdPicturePDF(GDcurrentPDF)
                GdViewer1.Refresh()
                btnPageDelete.Enabled = False
                ThumbPages2.Refresh()
                ThumbPages2.SelectItem(-1)
                RenumberPages()
            End If

        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Runs the search chosen in comboRegex over the document and shows candidates for approval.
    ''' Barcode data is extracted first when needed.
    ''' </summary>
    Private Sub btnPatternSearch_Click(sender As Object, e As EventArgs) Handles btnPatternSearch.Click
        Try
            Cursor = Cursors.WaitCursor

            tabMain.SelectedTab = TabItemAnnotations
            pbarSearch.Text = comboRegex.Text
            lstSearchResults.Items.Clear()
            GdViewer1.DisplayFromGdPicturePDF(GDcurrentPDF)
            'OCR Barcodes here Like ocr
            If comboRegex.Text.ToLower.Contains("barcode") And CurrentDoc.IsBarcodeExtracted = False Then
                tsProgressBar.Visible = True
                tsDBIndex.Visible = True
                tsDBIndex.Text = "Rendering Pages"
                ' Without an active image, the PDF is saved to a temp file and rendered to a
                ' multipage TIF named by the document GUID. RedactBarcodeRegion2 also reads that
                ' TIF for coordinate mapping.
                If CurrentDoc.ActiveImage = "" Then
                    GDcurrentPDF.SelectPage(1)
                    Dim sConvertedTIFname = Temp_Path() & CurrentDoc.GUIID.ToString & ".tif"
                    Dim sPDFname As String = Temp_Path() & CurrentDoc.GUIID.ToString & ".pdf"
                    Cursor = Cursors.WaitCursor
                    popupNotification("Please wait while we render pages ")

                    Application.DoEvents()
                    gdSaveToPDF(sPDFname, GDcurrentPDF, ThumbPages2, False, 0)

                    System.Threading.Thread.Sleep(200)
                    Dim iPagesRendered As Integer = IRServices.ConvertPDF2TIF(sPDFname, sConvertedTIFname, True, tsProgressBar, lblPanelProgress)

                    Application.DoEvents()
                    System.Threading.Thread.Sleep(200)
                    If iPagesRendered > 0 Then
                        CurrentDoc.ActiveImage = sConvertedTIFname
                    End If
                End If

                tsDBIndex.Text = "Extracting Barcodes"
                popupNotification("Please wait while barcodes are searched")
                Application.DoEvents()
                ' Reads barcodes from page 1 through the last page of the image. Only page 1's
                ' confidence, text and types are copied into the result boxes and myDocs(0).
                Dim PagesBarcoded As Integer = IRServices.ReadBarcodes(CurrentDoc.ActiveImage, 1, GDcurrentPDF.GetPageCount, tsProgressBar)
                txtResultsBarConfidence.Text = IRServices.PageConfidence(1)
                txtResultsBarcodes.Text = IRServices.PageBarcodeOCR(1)
                txtResultsBarTypes.Text = IRServices.PageBarcodeType(1)
                myDocs(0).Barcodes = IRServices.PageBarcodeOCR(1)
                If PagesBarcoded > 0 Then CurrentDoc.IsBarcodeExtracted = True
                tsProgressBar.Visible = False
                tsDBIndex.Visible = True

            End If


            ' A valid regex runs a pattern search limited by the all-pages option; any other text
            ' runs a keyword search with the combo's SelectedValue.
            If IRServices.RegexIsValidPattern(comboRegex.Text) = True Then

                Dim intFounditems = SearchRegexRedactions(comboRegex.Text, comboRegex.SelectedValue, rbAllPages.Checked)

            Else
                SearchKeywordRedactions(comboRegex.Text, comboRegex.SelectedValue)
            End If

            GdViewer1.DisplayFromGdPicturePDF(GDcurrentPDF)
            GdViewer1.DisplayFirstPage()
            ' Barcode regions are drawn only when the text is exactly "barcodes", ignoring case,
            ' and only for the selected page.
            If comboRegex.Text.ToLower = "barcodes" Then
                displayBarcodeRegionsinViewer(GDcurrentPDF, IRServices.PageBarcodePositions(selectedPage), IRServices.PageConfidence(selectedPage), GdViewer1)
            End If


            pbarSearch.Visible = False
            btnNextPage.Enabled = True
            lblSearchResults.Text = "Redaction Candidates:"
            btnPrivacyPage.Text = "Page" & vbCrLf & "1 of " & GdViewer1.PageCount.ToString
            btnPrivacyPage.Refresh()
            btnPatternApprove.Enabled = True
            Cursor = Cursors.Default
            GdViewer1.SetZoomFitViewer()

        Catch ex As Exception
            ' The cursor is restored and the error is shown.
            Cursor = Cursors.Default
            MsgBox(ex.Message)
        End Try
    End Sub

End Class
