' Event handlers for the main form's redaction tools, approval of pending redactions, email,
' print, page rotation and TWAIN scanner setup. Approval walks a page range and reads each page's
' type from the index-4 key of its "|"-separated thumbnail tag. Image-like pages get viewer redact
' regions for every search hit, plus barcode rectangles. Text pages go through a find-and-replace
' on the PDF, and image pages searched with the "barcodes" pattern get barcode rectangles and the
' text under them. The handlers share GDcurrentPDF, GdViewer1, the ThumbPages2 tags, the
' lstSearchResults rows and IRServices.PageBarcodePositions; initScanner must call
' OpenSelectedSource before it sets any TWAIN option.
Imports System.ComponentModel
Imports System.IO
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports GdPicture14
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports DevComponents.DotNetBar
Imports SolreDor.EldaDorLib
Imports System.Security.Cryptography.X509Certificates
Imports DevComponents.DotNetBar.Controls


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Redact and Merge redact"
    ''' <summary>
    ''' Shared by three buttons. The text currently selected in the viewer is used on selectedPage
    ''' only, and the viewer is then refreshed from GDcurrentPDF.
    ''' </summary>
    Private Sub ButtonItem17_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonItem17.Click, btnPrivacyBlackoutWord.Click, btnQCBlackoutWord.Click
        ' An empty selection shows a three-second toast and changes nothing.
        If GdViewer1.GetSelectedText.Length = 0 Then
            ToastNotification.Show(Me, "Please select a word to redact " _
                                   , My.Resources._513_light_bulb, 3000, eToastGlowColor.Orange, eToastPosition.MiddleCenter)
            Exit Sub
        End If

        ' The selection is passed as both the find and the replace argument, limited to
        ' selectedPage.
        IRServices.PDFFindAndReplaceGDPDF(GdViewer1.GetSelectedText, GdViewer1.GetSelectedText, GDcurrentPDF, selectedPage)
        ' Reloading from GDcurrentPDF shows the edited document, and DisplayPage puts the viewer
        ' back on the page the user was working on.
        GdViewer1.DisplayFromGdPicturePDF(GDcurrentPDF)
        GdViewer1.DisplayPage(selectedPage)
        closeFlyouts()
    End Sub

    ''' <summary>
    ''' Starts a black interactive line annotation whose width is the slider value divided by 250,
    ''' so a slider at 500 gives a width of 2.0.
    ''' </summary>
    Private Sub ButtonItem20_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonItem20.Click
        GdViewer1.AddLineAnnotInteractive(Color.Black, SliderWidth.Value / 250, LineCap.Flat, LineCap.Flat, 1.0F)
        GdViewer1.Cursor = Cursors.Cross

        ' sender is typed as Object, so .symbol is resolved late; the clicked button's symbol is
        ' copied onto btnBlackout2, and its Tag records which drawing tool is active.
        btnBlackout2.Symbol = sender.symbol

        btnBlackout2.Tag = "line"
    End Sub

    ''' <summary>
    ''' Shared by three rectangle buttons. It starts a black interactive rectangle annotation and
    ''' marks btnBlackout2 with the "rect" tag, the same way the line tool sets "line".
    ''' </summary>
    Private Sub ButtonItem21_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBlackoutRect.Click, btnPrivacyRedactRect.Click, btnQCRedactRect.Click
        GdViewer1.AddRectangleAnnotInteractive(True, False, Color.Black, Color.Black, 0.1F, 1.0F)
        GdViewer1.Cursor = Cursors.Cross
        btnBlackout2.Symbol = sender.symbol
        btnBlackout2.Tag = "rect"
    End Sub

    ''' <summary>
    ''' Freemium sessions get a popup and stop before any page is touched. Otherwise the handler
    ''' redacts every row in lstSearchResults on each page in range, then redisplays the document,
    ''' burns annotations, clears the list and reloads the thumbnail tags.
    ''' </summary>
    Private Sub btnApproveRedactions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles btnPatternApprove.Click
        Try
            Dim cntCompleted As Integer = 0

            If IRSession.isFreemium Then
                popupFreemium("This feature is only available with licensed versions of " & Application.ProductName)
                Exit Sub
            End If
            Dim buffer, PageType, strResults, PageBarcodes, strLayerText As String

            Dim minXbc, minYbc, MaxXbc, maxYbc As Single
            Dim barcolPosition, FindPage As String
            'prep for barcodes
            Dim pagesType As String
            Dim minX, minY, MaxX, MaxY As Single

            Dim start_Page, end_Page As Integer
            ' All-pages mode covers 1 through the PDF page count, for example 1..12 for a 12-page
            ' file; otherwise start and end are both selectedPage, so the loop runs once.
            If rbAllPages.Checked = True Then
                start_Page = 1
                end_Page = GDcurrentPDF.GetPageCount
            Else
                start_Page = selectedPage
                end_Page = selectedPage
            End If

            Me.Cursor = Cursors.WaitCursor
            pbarSearch.Visible = True
            ' The progress bar's range is the number of search results, not the number of pages.
            pbarSearch.Maximum = lstSearchResults.Items.Count
            lblSearchResults.Text = "Approve Redactions: "
            pbarSearch.Text = "Processing"

            Dim cloneOfPagePDF, filefordeleteion As String

            ' Kill treats "?" as a one-character wildcard, so any leftover cloned-page file
            ' matching the pattern is deleted; the error Kill raises when nothing matches is
            ' swallowed.
            cloneOfPagePDF = Temp_Path() & "clonedpage?.pdf"
            Try
                Kill(cloneOfPagePDF)

            Catch ex As Exception

            End Try


            For i = start_Page To end_Page

                ' Thumbnail items are zero-based while PDF pages are one-based, hence i - 1.
                PageType = ThumbPages2.GetItemTag((i - 1))
                pagesType = GetDataKey(PageType, 4, "|")

                ' Selecting page i here also decides which page's size RedactBarcodeRegion uses
                ' when it scales coordinates.
                GDcurrentPDF.SelectPage(i)
                Dim matchingResults As Integer = 0

                WriteLog("   Approving Redactions on page " _
                                   & i.ToString _
                                   & " pagetype=" & pagesType, 1)

                ' An untagged page falls through to the text branch below.
                If pagesType = "" Then
                    pagesType = "pdftext"
                End If
                ' Image and OCR pages cannot be edited as text, so matches become viewer redact
                ' regions, which are burned in after the loop.
                If pagesType = "ocr" Or pagesType = "redacted" Or pagesType = "redactedocr" Or pagesType = "pdfocr" Then
                    WriteLog("   Approving Redactions on page " _
                                   & i.ToString, 1)


                    ' Each row carries the search pattern in ToolTipText, its page number in
                    ' SubItems(2) and its kind in SubItems(3); barcode rows also hold a position
                    ' string in SubItems(4).
                    For k = 0 To (lstSearchResults.Items.Count - 1)


                        Dim lvi As ListViewItem = lstSearchResults.Items(k)
                        Dim searchText As String = lvi.ToolTipText
                        Dim FindTex As String = lvi.Text
                        FindPage = lvi.SubItems(2).Text
                        Dim IsBarcodes As String = lvi.SubItems(3).Text


                        ' Clearing PageBarcodePositions(i) at the end of this block means the
                        ' barcode pass runs once per page, on the first row, rather than once for
                        ' every k.
                        If IRServices.PageBarcodePositions(i) <> "" Then
                            For j = 0 To lstSearchResults.Items.Count - 1
                                strResults = lstSearchResults.Items(j).SubItems(3).Text
                                FindPage = lstSearchResults.Items(j).SubItems(2).Text
                                If strResults.ToLower = "barcodes" And FindPage = i.ToString Then
                                    barcolPosition = lstSearchResults.Items(j).SubItems(4).Text
                                    'This burns the text under the barcode
                                    Dim bcOccurrence As Integer = 1
                                    ' Occurrences are numbered from 1, so bcOccurrence walks every
                                    ' hit of the barcode row's text, and each hit gets its own
                                    ' region.
                                    While GdViewer1.SearchText(i, lstSearchResults.Items(j).Text, bcOccurrence, chkCaseSensitive.Checked, chkWholeWord.Checked, minXbc, minYbc, MaxXbc, maxYbc)
                                        AddRedactRegion(i, minXbc, minYbc, MaxXbc, maxYbc)
                                        bcOccurrence = bcOccurrence + 1
                                    End While
                                    'This redacts the barcode
                                    RedactBarcodeRegion(barcolPosition, i, 5)

                                    matchingResults = matchingResults + 1
                                End If
                            Next
                            FindPage = lstSearchResults.Items(0).SubItems(2).Text
                            If strResults.ToLower = "barcodes" And FindPage = i.ToString Then
                                barcolPosition = lstSearchResults.Items(0).SubItems(4).Text
                                RedactBarcodeRegion(barcolPosition, i, 5)

                            End If
                            IRServices.PageBarcodePositions(i) = ""
                            IRServices.PageBarcodePositions(i) = ""
                        End If


                        ' In all-pages mode every row is searched on every page, whatever page the
                        ' row was found on.
                        If FindPage = i.ToString Or rbAllPages.Checked = True Then
                            Dim occurrence As Integer = 1

                            ' Barcode rows are skipped here because the block above already
                            ' handled them.
                            If Not IsBarcodes.ToLower.Contains("barcodes") Then
                                ' SearchText returns the bounding box of the occurrence numbered
                                ' occurrence. It returns False once there are no more, which
                                ' ends the loop.
                                While GdViewer1.SearchText(i, searchText, occurrence, chkCaseSensitive.Checked, chkWholeWord.Checked, minX, minY, MaxX, MaxY)
                                    ' Each hit adds to matchingResults, and any count above zero
                                    ' makes the page's tag change below.
                                    AddRedactRegion(i, minX, minY, MaxX, MaxY)
                                    occurrence = occurrence + 1
                                    matchingResults = matchingResults + 1
                                End While
                            End If


                        End If
                    Next


                    ' Replace works on the whole tag, so "a|ocr" becomes "a|redactedocr". A tag
                    ' that already reads "|redactedocr" has no "|ocr" substring, because "d" sits
                    ' before "ocr", so it stays as it is.
                    If matchingResults > 0 Then
                        btnPrivacyApproveAll.Enabled = False

                        PageType = Replace(PageType, "|ocr", "|redactedocr")
                        PageType = Replace(PageType, "|pdfocr", "|redactedocr")
                        PageType = Replace(PageType, "|pdfimage", "|redactedocr")
                        ' The updated tag is written to both the thumbnail and CurrentDoc, so the
                        ' two stay in step.
                        ThumbPages2.SetItemTag(i - 1, PageType)
                        CurrentDoc.CurrentPageTag = PageType
                    End If


                    ' This pass runs only when the positions for page i were not cleared inside
                    ' the row loop above.
                    If IRServices.PageBarcodePositions(i) <> "" Then
                        For j = 1 To lstSearchResults.Items.Count
                            strResults = lstSearchResults.Items(j - 1).SubItems(3).Text
                            barcolPosition = lstSearchResults.Items(j - 1).SubItems(4).Text

                            FindPage = lstSearchResults.Items(j - 1).SubItems(2).Text
                            If strResults.ToLower = "barcodes" And FindPage = i.ToString Then
                                RedactBarcodeRegion(barcolPosition, i, 5)
                                matchingResults = matchingResults + 1
                            End If
                        Next
                        strResults = lstSearchResults.Items(0).SubItems(3).Text
                        barcolPosition = lstSearchResults.Items(0).SubItems(4).Text
                        FindPage = lstSearchResults.Items(0).SubItems(2).Text
                        If strResults.ToLower = "barcodes" And FindPage = i.ToString Then
                            RedactBarcodeRegion(barcolPosition, i, 5)
                        End If
                        IRServices.PageBarcodePositions(i) = ""
                    End If
                ElseIf pagesType = "pdftext" Or pagesType = "text" Or pagesType = "pdf" Then
                    Dim repTex As String
                    ' If comboRegex.Text is not a valid pattern, the typed text is also used as
                    ' the replacement; otherwise the replacement is the combo's SelectedValue, and
                    ' the barcode rows for this page are redacted as well.
                    If IRServices.RegexIsValidPattern(comboRegex.Text) = False Then
                        repTex = comboRegex.Text
                    Else
                        comboRegex.Enabled = True
                        repTex = comboRegex.SelectedValue
                        If IRServices.PageBarcodePositions(i) <> "" Then
                            For j = 1 To lstSearchResults.Items.Count
                                strResults = lstSearchResults.Items(j - 1).SubItems(3).Text
                                barcolPosition = lstSearchResults.Items(j - 1).SubItems(4).Text
                                FindPage = lstSearchResults.Items(j - 1).SubItems(2).Text
                                If strResults.ToLower = "barcodes" And FindPage = i.ToString Then
                                    RedactBarcodeRegion(barcolPosition, i, 5)
                                    matchingResults = matchingResults + 1
                                End If
                            Next
                            strResults = lstSearchResults.Items(0).SubItems(3).Text
                            barcolPosition = lstSearchResults.Items(0).SubItems(4).Text
                            FindPage = lstSearchResults.Items(0).SubItems(2).Text
                            If strResults.ToLower = "barcodes" And FindPage = i.ToString Then
                                If strResults.ToLower = "barcodes" Then
                                    RedactBarcodeRegion(barcolPosition, i, 5)
                                End If
                                IRServices.PageBarcodePositions(i) = ""
                            End If
                        End If
                    End If

                    ' One call per page does the text replacement for the pattern in comboRegex,
                    ' using the results list and the whole-word flag.
                    IRServices.PDFFindAndReplaceGDPDFtoListView(comboRegex.Text, repTex, GDcurrentPDF, i, lstSearchResults, chkWholeWord.Checked)

                ElseIf pagesType = "pdfimage" And comboRegex.Text.ToLower = "barcodes" Then
                    'This is the process for redacting barcodes and QR images
                    If IRServices.PageBarcodePositions(i) <> "" Then
                        ' Each barcode row on this page gets its rectangle redacted, and
                        ' RedactBarcodeText then covers that row's text on page i only, since
                        ' start and end page are both i.
                        For j = 1 To lstSearchResults.Items.Count
                            strResults = lstSearchResults.Items(j - 1).SubItems(3).Text
                            barcolPosition = lstSearchResults.Items(j - 1).SubItems(4).Text
                            FindPage = lstSearchResults.Items(j - 1).SubItems(2).Text
                            If strResults.ToLower = "barcodes" And FindPage = i.ToString Then
                                RedactBarcodeRegion(barcolPosition, i, 5)
                                'this deletes the text below the barcodes
                                RedactBarcodeText(lstSearchResults.Items(j - 1).Text, i, i)
                                matchingResults = matchingResults + 1
                            End If
                        Next
                        strResults = lstSearchResults.Items(0).SubItems(3).Text
                        barcolPosition = lstSearchResults.Items(0).SubItems(4).Text
                        FindPage = lstSearchResults.Items(0).SubItems(2).Text
                        If strResults.ToLower = "barcodes" And FindPage = i.ToString Then
                            If strResults.ToLower = "barcodes" Then
                                RedactBarcodeRegion(barcolPosition, i, 5)
                            End If
                            IRServices.PageBarcodePositions(i) = ""
                        End If
                    End If
                Else
                    ' This is shown once for each unrecognised page, so a multi-page run can raise
                    ' several boxes; pdfimage pages searched with any pattern other than
                    ' "barcodes" also end here.
                    MsgBox("Approve page type not recognized")
                End If
            Next
            ' Regions are removed and the PDF is redisplayed before annotations are burned, and
            ' the viewer is left on start_Page.
            GdViewer1.RemoveAllRegions()
            GdViewer1.DisplayFromGdPicturePDF(GDcurrentPDF)
            GdViewer1.DisplayPage(start_Page)
            Me.Cursor = Cursors.Default
            GdViewer1.BurnAnnotationsToPage(True)
            ' DocumentChanged marks the document as unsaved, while PageChanged is reset because no
            ' page-level edit is still pending.
            PageChanged = False
            DocumentChanged = True


            ' Clearing the list means the same results cannot be approved twice;
            ' reloadPDFandThumbTags then refreshes the tags written during the loop.
            lstSearchResults.Items.Clear()
            pbarSearch.Visible = False

            reloadPDFandThumbTags()

            lblSearchResults.Text = "Redactions Approved: "
            PageChanged = False
            DocumentChanged = True

            If GDcurrentPDF.GetPageCount > 0 And CurrentUser.Authorized = True And (1 = 0) Then
                Dim NewPdfFilename As String = ProjectFolder & "\" & CurrentUser.CurrentProject & ".pdf"

                gdSaveToPDF(NewPdfFilename, GDcurrentPDF, ThumbPages2, False, 0)
                DesktopAlert.Show("EldaDor Save Completed.", ChrW(&HF005).ToString(), eSymbolSet.Awesome, Color.Empty, CType(8, eDesktopAlertColor), CType(2, eAlertPosition), 7, _RunningAlertId, AddressOf AlertClicked)
                DocumentChanged = False
            End If
            ' The approve button is disabled only after a run finishes; when the catch path runs,
            ' its state is left unchanged.
            btnPatternApprove.Enabled = False
        Catch ex As Exception
            ' Any exception in the run restores the cursor and shows its message.
            Me.Cursor = Cursors.Default
            MsgBox(ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' strPosition holds four comma-separated image coordinates, which are widened by
    ''' RedactionBuffer, mapped to PDF units for page iPage and added as a barcode redaction. A
    ''' Nothing position returns at once, and any parse or conversion error is swallowed.
    ''' </summary>
    Private Sub RedactBarcodeRegion(ByVal strPosition As String, ByVal iPage As Integer, ByVal RedactionBuffer As Integer)
        Try
            If strPosition Is Nothing Then
                Return
            Else
                Dim positions() As String
                positions = strPosition.Split(New Char() {"|"c})

                Dim strOrigx1, strOriginY1, strOriginX2, strOriginY2 As Single
                Dim x1, y1, x2, y2 As Single
                Dim pdfX1, pdfY1, pdfX2, pdfY2 As Single
                Dim coordinates() As String
                'make adjustment to picturebox and get correct locations for redactrectangle or redactimage
                coordinates = strPosition.Split(New Char() {","c})

                ' With "100,200,300,250" and a buffer of 5, the values become 95, 195, 310 and
                ' 260: the first pair moves back by the buffer and the second pair grows by twice
                ' the buffer.
                strOrigx1 = coordinates(0) - RedactionBuffer
                strOriginY1 = coordinates(1) - RedactionBuffer
                strOriginX2 = coordinates(2) + 2 * RedactionBuffer
                strOriginY2 = coordinates(3) + 2 * RedactionBuffer

                x1 = strOrigx1
                y1 = strOriginY1
                x2 = strOriginX2
                y2 = strOriginY2

                ' The mapping uses the page image saved under the document's GUIID in the temp
                ' folder, so that file has to exist for page iPage.
                ConvertImageToPDFCoordinates(Temp_Path() & CurrentDoc.GUIID & ".tif", iPage, x1, y1, x2, y2, _
                                                pdfX1, pdfY1, pdfX2, pdfY2)

                ' The converted values are fractions of the page, scaled by the selected page's
                ' size; for example, 0.25 times a width of 612 gives 153.
                pdfX1 = pdfX1 * GDcurrentPDF.GetPageWidth
                pdfY1 = pdfY1 * GDcurrentPDF.GetPageHeight
                pdfX2 = pdfX2 * GDcurrentPDF.GetPageWidth
                pdfY2 = pdfY2 * GDcurrentPDF.GetPageHeight
                AddRedactBarcode(iPage, pdfX1, pdfY1, pdfX2, pdfY2)

                AddRedactBarcode(iPage, pdfX1, pdfY1, pdfX2, pdfY2)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Adds a redaction region over each occurrence of strText on pages startPage through
    ''' pagecount. Search failures are swallowed.
    ''' </summary>
    Private Sub RedactBarcodeText(ByVal strText As String, ByVal startPage As Integer, pagecount As Integer)
        Try

            Dim start As Integer
            Dim iPage As Integer

            Dim strOrigx1, strOriginY1, strOriginX2, strOriginY2 As Single

            start = 0

            ' The occurrence counter restarts at 1 on each page, and the page is displayed before
            ' it is searched.
            For iPage = startPage To pagecount
                start = 1
                GdViewer1.DisplayPage(iPage)
                ' Each bounding box found becomes a redact region, and the loop stops when
                ' SearchText finds no further occurrence.
                While GdViewer1.SearchText(iPage, strText, start, chkCaseSensitive.Checked, chkWholeWord.Checked, strOrigx1, strOriginY1, strOriginX2, strOriginY2)

                    AddRedactRegion(iPage, strOrigx1, strOriginY1, strOriginX2, strOriginY2)
                    start = start + 1
                End While
            Next
        Catch ex As Exception

        End Try

    End Sub


#End Region

    ''' <summary>
    ''' Needs an authorised license. frmEmail gets the current PDF and the thumbnails, is shown
    ''' modally and is disposed by the Using block.
    ''' </summary>
    Private Sub ButtonItem23_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonItem23.Click
        Try
            Dim emailPdfFile As String = Temp_Path() & "outemail.pdf"
            If Not CurrentUser.Authorized Then
                DesktopAlert.Show("Your license is inactive.  Emailing is disabled.", ChrW(&HF005).ToString(), eSymbolSet.Awesome, Color.Empty, CType(8, eDesktopAlertColor), CType(2, eAlertPosition), 7, _RunningAlertId, AddressOf AlertClicked)
                Exit Sub
            End If

            Using emailForm As New frmEmail(GDcurrentPDF, ThumbPages2)
                emailForm.ShowDialog()
            End Using
        Catch ex As Exception
            MsgBox("SendEmail:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' An unauthorised license blocks printing with an alert; an empty document shows a message box
    ''' instead of the print dialog.
    ''' </summary>
    Private Sub ButtonItem22_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonItem22.Click
        If Not CurrentUser.Authorized Then
            DesktopAlert.Show("Your license is inactive.  Printing is disabled.", ChrW(&HF005).ToString(), eSymbolSet.Awesome, Color.Empty, CType(8, eDesktopAlertColor), CType(2, eAlertPosition), 7, _RunningAlertId, AddressOf AlertClicked)
            Exit Sub
        End If

        If GDcurrentPDF.GetPageCount > 0 Then
            GDcurrentPDF.PrintDialog()
        Else
            MsgBox("There are no pages associated with this file")
        End If
    End Sub

#Region "rotate function"
    ''' <summary>
    ''' Each click turns the current page a quarter turn clockwise; failures show the status from
    ''' GetStat, and exceptions are ignored.
    ''' </summary>
    Private Sub btnPageViewRotate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPageViewRotate.Click
        Try
            ' The current page is displayed first, so the 90° clockwise turn applies to the page
            ' that was showing. GetStat reports the status of the call that failed.
            Dim status As GdPictureStatus = GdViewer1.DisplayPage(GdViewer1.CurrentPage)
            If status = GdPictureStatus.OK Then
                Dim rotation As RotateFlipType = RotateFlipType.Rotate90FlipNone

                status = GdViewer1.Rotate(rotation)
                If status <> GdPictureStatus.OK Then
                    MessageBox.Show("The current page can't be rotated. Status: " + GdViewer1.GetStat().ToString(), "GdViewer.Rotate")
                    Return
                End If
            Else
                MessageBox.Show("The file can't be loaded. Status: " + GdViewer1.GetStat.ToString(), "GdViewer.Rotate")
                Return
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The privacy and quality rotate buttons run the same display-then-rotate sequence as the
    ''' page-view button.
    ''' </summary>
    Private Sub btnPrivacyRotate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrivacyRotate.Click, btnQualityRotate.Click
        Try
            Dim status As GdPictureStatus = GdViewer1.DisplayPage(GdViewer1.CurrentPage)
            If status = GdPictureStatus.OK Then
                Dim rotation As RotateFlipType = RotateFlipType.Rotate90FlipNone

                status = GdViewer1.Rotate(rotation)
                If status <> GdPictureStatus.OK Then
                    MessageBox.Show("The current page can't be rotated. Status: " + GdViewer1.GetStat().ToString(), "GdViewer.Rotate")
                    Return
                End If
            Else
                MessageBox.Show("The file can't be loaded. Status: " + GdViewer1.GetStat.ToString(), "GdViewer.Rotate")
                Return
            End If

        Catch ex As Exception

        End Try


    End Sub

#End Region
    ''' <summary>
    ''' A shorter form of the approve run. On image pages only rows whose page subitem equals i are
    ''' searched, there is no barcode handling, and it ends by whitening the approve button's symbol
    ''' instead of reloading the tags.
    ''' </summary>
    Private Sub btnApproveRedactionsNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Try
            Dim cntCompleted As Integer = 0

            If IRSession.isFreemium Then
                popupFreemium("This feature is only available with licensed versions of " & Application.ProductName)
                Exit Sub
            End If
            Dim buffer, PageType, strResults, PageBarcodes As String

            Dim minXbc, minYbc, MaxXbc, maxYbc As Single
            Dim barcolPosition, FindPage As String
            'prep for barcodes
            Dim minX, minY, MaxX, MaxY As Single
            Dim start_Page, end_Page As Integer
            If rbAllPages.Checked = True Then
                start_Page = 1
                end_Page = GDcurrentPDF.GetPageCount
            Else
                start_Page = selectedPage
                end_Page = selectedPage
            End If


            Me.Cursor = Cursors.WaitCursor
            pbarSearch.Visible = True
            pbarSearch.Maximum = lstSearchResults.Items.Count
            lblSearchResults.Text = "Approve Redactions: "
            pbarSearch.Text = "Processing"

            Dim cloneOfPagePDF, filefordeleteion As String

            cloneOfPagePDF = Temp_Path() & "clonedpage?.pdf"
            Try
                Kill(cloneOfPagePDF)

            Catch ex As Exception

            End Try


            For i = start_Page To end_Page

                PageType = ThumbPages2.GetItemTag((i - 1))
                Dim pagesType As String = GetDataKey(PageType, 4, "|")
                Dim matchingResults As Integer = 0
                If pagesType = "" Then
                    pagesType = "pdftext"
                End If
                If pagesType = "ocr" Or pagesType = "redacted" Or pagesType = "redactedocr" Or pagesType = "pdfocr" Then

                    For k = 0 To (lstSearchResults.Items.Count - 1)


                        Dim lvi As ListViewItem = lstSearchResults.Items(k)
                        Dim searchText As String = lvi.ToolTipText

                        ' Rows are matched only by their own page number, so in all-pages mode
                        ' each row still affects only its own page.
                        If lvi.SubItems(2).Text = i.ToString Then
                            matchingResults = 0
                            ' matchingResults serves as both the occurrence number passed to
                            ' SearchText and the hit count for this row; it is reset for every row
                            ' whose page matches.
                            While GdViewer1.SearchText(i, searchText, matchingResults, chkCaseSensitive.Checked, chkWholeWord.Checked, minX, minY, MaxX, MaxY)
                                AddRedactRegion(i, minX, minY, MaxX, MaxY)
                                matchingResults = matchingResults + 1
                            End While
                        End If


                    Next


                    ' The same tag rewrite as in the main handler: ocr, pdfocr and pdfimage
                    ' segments become redactedocr.
                    If matchingResults > 0 Then
                        PageType = Replace(PageType, "|ocr", "|redactedocr")
                        PageType = Replace(PageType, "|pdfocr", "|redactedocr")
                        PageType = Replace(PageType, "|pdfimage", "|redactedocr")
                        ThumbPages2.SetItemTag(i - 1, PageType)
                        CurrentDoc.CurrentPageTag = PageType
                    End If

                ElseIf pagesType = "pdftext" Or pagesType = "text" Or pagesType = "pdf" Then
                    Dim repTex As String
                    ' The replacement text is chosen the same way as in the main handler, but the
                    ' barcode pass is left out.
                    If IRServices.RegexIsValidPattern(comboRegex.Text) = False Then
                        repTex = comboRegex.Text
                    Else

                        repTex = comboRegex.SelectedValue

                    End If

                    IRServices.PDFFindAndReplaceGDPDFtoListView(comboRegex.Text, repTex, GDcurrentPDF, i, lstSearchResults, chkWholeWord.Checked)

                Else
                    MsgBox("Approve page type not recognized")
                End If
            Next
            GdViewer1.RemoveAllRegions()
            GdViewer1.DisplayFromGdPicturePDF(GDcurrentPDF)
            GdViewer1.DisplayPage(start_Page)
            Me.Cursor = Cursors.Default
            GdViewer1.BurnAnnotationsToPage(True)
            PageChanged = False
            DocumentChanged = True
            btnPatternApprove.SymbolColor = Color.White
            lstSearchResults.Items.Clear()
            pbarSearch.Visible = False


        Catch ex As Exception
            Me.Cursor = Cursors.Default
            MsgBox(ex.Message)

        End Try

    End Sub

#Region "Screen Functions"
    ''' <summary>
    ''' Opens the chosen TWAIN source, then sets a hidden UI, no progress indicators, the stored
    ''' resolution, automatic feed and scan, duplex, and 1-bit black-and-white. An exception shows
    ''' its description and returns False.
    ''' </summary>
    Public Function initScanner() As Boolean
        Try

            'open the selected source
            OpenSelectedSource()

            ' Force not to show the ui
            _gdPictureImaging.TwainSetHideUI(True)

            ' Force not to show the transfer indicators
            _gdPictureImaging.TwainSetIndicators(False)
            _gdPictureImaging.TwainSetResolution(ScannerProps.ScanResolution)
            _gdPictureImaging.TwainSetAutoFeed(True)
            _gdPictureImaging.TwainSetAutoScan(True)

            ' Duplex follows the stored scanner setting and is set both ways, so a setting left on
            ' from earlier is switched off.
            If ScannerProps.Duplex = True Then
                _gdPictureImaging.TwainEnableDuplex(True)
            Else
                _gdPictureImaging.TwainEnableDuplex(False)
            End If


            ' The black-and-white pixel type is paired with a bit depth of 1.
            _gdPictureImaging.TwainSetPixelType(TwainPixelType.TWPT_BW)
            _gdPictureImaging.TwainSetBitDepth(1)

            ' Success is judged by whether TWAIN reports a current source name, not by what
            ' OpenSelectedSource returned.
            If _gdPictureImaging.TwainGetCurrentSourceName(Me.Handle) = "" Then
                Return False
            Else
                Return True
            End If

        Catch
            MsgBox(Err.Description, MsgBoxStyle.Exclamation)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ScannerProps.TwainSource is used as an index into cmbScanners. An index out of range throws
    ''' and ends in the "No scanner Selected" warning, and an empty list warns without opening
    ''' anything.
    ''' </summary>
    Private Function OpenSelectedSource() As Boolean
        Try
            If cmbScanners.Items.Count = 0 Then
                popupWarning("No Twain scanners are available on this machine.")
                Return False
            End If

            Dim sourceName As String

            'Obtain the selected source
            sourceName = cmbScanners.Items(ScannerProps.TwainSource)

            'verify that a source has been selected
            If sourceName >= "" Then
                Dim returnvalue As Boolean
                ' The form's handle is passed as the parent window, and the result of opening the
                ' source is returned as it is.
                returnvalue = _gdPictureImaging.TwainOpenSource(Me.Handle, sourceName)
                If Not returnvalue Then
                    Return False
                Else
                    Return returnvalue
                End If
            Else
                popupWarning("Please, select a TWAIN device first !")
                Return False
            End If
        Catch
            popupWarning("No scanner Selected")
            Return False
        End Try
    End Function
#End Region

End Class
