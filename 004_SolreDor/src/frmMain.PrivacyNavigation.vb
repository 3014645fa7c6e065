Imports SolreDor.ModConstants
Imports System.Threading.Thread
Imports GdPicture14
Imports System.IO
Imports System.Drawing.Printing
Imports Microsoft.VisualBasic.FileIO
Imports SolreDor.ModDB
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Core
Imports DevComponents

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Searches either every page or only selectedPage for intype/inpattern. Each page is routed by
    ''' the page type stored in its thumbnail tag: image pages are OCRed first and then searched as
    ''' OCR text, OCR and redacted pages go to SearchRegex, and text-based PDF pages go to
    ''' SearchTextDocsForPrivacy. Any other page type is skipped. The first exception ends the whole
    ''' loop.
    ''' </summary>
    Private Sub SearchKeywordRedactions(ByVal intype As String, ByVal inpattern As String)
        ' Scratch document that receives each OCR result. It is reused across loop iterations,
        ' closed after each use and disposed in Finally.
        Dim objGdPictureDocument As New GdPicture14.GdPicturePDF
        Try
            Dim intStartPage As Integer
            Dim intEndPage As Integer
            If rbAllPages.Checked = True Then
                intStartPage = 1
                ' The page count is read once here. The OCR replacement below adds one page and
                ' removes one, so the count is unchanged when the loop ends.
                intEndPage = GDcurrentPDF.GetPageCount
                pbarSearch.Visible = True
                ' Maximum is one past the last page, so the bar never quite fills. For example,
                ' with 4 pages the value reaches 4 of 5.
                pbarSearch.Maximum = intEndPage + 1
            Else
                intStartPage = selectedPage
                intEndPage = selectedPage
                pbarSearch.Visible = False
                pbarSearch.Maximum = intEndPage + 1
            End If
            Dim strPageType As String
            If rbAllPages.Checked = True Then
                lblSearchResults.Text = "Find results for all Pages"
            Else
                lblSearchResults.Text = "Results for page " & selectedPage.ToString & " of " & GdViewer1.PageCount.ToString
            End If
            For I = intStartPage To intEndPage
                pbarSearch.Value = I
                ' Lets the progress bar repaint and the UI respond during a long multi-page run.
                Application.DoEvents()
                GDcurrentPDF.SelectPage(I)
                ' Thumbnails are zero-based, so page I's tag sits at item I - 1. The page type is
                ' read from this tag with key 4 and "|" as separator.
                Dim strPageTag As String = ThumbPages2.GetItemTag(I - 1)
                strPageType = GetDataKey(strPageTag, 4, "|")
                GDcurrentPDF.SelectPage(I)

                If strPageType = "image" Or strPageType = "pdfimage" Then
                    DevComponents.DotNetBar.ToastNotification.ToastBackColor =
                    System.Drawing.Color.SlateBlue
                    DevComponents.DotNetBar.ToastNotification.Show(Me,
                        "Page " & I.ToString & " has Image data, OCRing page " & I.ToString & ".",
                        My.Resources._513_light_bulb, 5000,
                    DevComponents.DotNetBar.eToastGlowColor.Blue,
                    DevComponents.DotNetBar.eToastPosition.MiddleCenter)
                    ' Renders the page at the session DPI and reduces it to 1 bit per pixel. CCITT
                    ' Group 4 TIFF compression only applies to bilevel images.
                    Dim gdImageID = GDcurrentPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True)
                    _gdPictureImaging.ConvertTo1Bpp(gdImageID)
                    Dim saveStatus As GdPictureStatus = _gdPictureImaging.SaveAsTIFF(gdImageID, Temp_Path() & "\ocrClip.tif", GdPicture14.TiffCompression.TiffCompressionCCITT4)
                    ' The rendered image is released right after saving, so only the TIFF file on
                    ' disk is kept.
                    _gdPictureImaging.ReleaseGdPictureImage(gdImageID)
                    IRServices.OCRThickenCharacters = False
                    IRServices.OCRRemUnderlines = False
                    IRServices.OCRSmooth = False
                    IRServices.OCRRemoveGridLines = True
                    ' OCR runs only if the TIFF was written, and the page is replaced only if OCR
                    ' reports success. On failure the page keeps its image type and is not
                    ' searched.
                    If saveStatus = GdPictureStatus.OK AndAlso IRServices.OCRNicomZone("fullpage", Temp_Path() & "\ocrClip.tif", 1, 1, Temp_Path() & "\ocrpage.pdf") Then
                        objGdPictureDocument.LoadFromFile(Temp_Path() & "\ocrpage.pdf", True)
                        GDcurrentPDF.ClonePage(objGdPictureDocument, 1)
                        GDcurrentPDF.SwapPages(I, GDcurrentPDF.GetPageCount)
                        GDcurrentPDF.DeletePage(GDcurrentPDF.GetPageCount)
                        reloadPDFandThumbTags()
                        GdViewer1.DisplayFromGdPicturePDF(GDcurrentPDF)
                        GdViewer1.DisplayPage(I)
                        ' Must be closed before the next iteration loads another OCR result into
                        ' the same object.
                        objGdPictureDocument.CloseDocument()
                        ' The tag is retyped to "ocr", so later searches send this page straight
                        ' to SearchRegex without OCRing it again.
                        strPageTag = Replace(strPageTag, "|image", "|ocr")
                        strPageTag = Replace(strPageTag, "|pdfimage", "|ocr")
                        ThumbPages2.SetItemTag(I - 1, strPageTag)
                        CurrentDoc.CurrentPageTag = strPageTag
                        SearchRegex(intype, inpattern, I, rbAllPages.Checked)
                    End If
                ElseIf strPageType = "ocr" Or strPageType = "redacted" Or
                    strPageType = "pdfocr" Or strPageType = "redactedocr" Then
                    SearchRegex(intype, inpattern, I, rbAllPages.Checked)
                ElseIf strPageType = "text" Or strPageType = "pdftext" Or
                    strPageType = "pdf" Then
                    SearchTextDocsForPrivacy(intype, inpattern, I)
                End If
            Next

        Catch ex As Exception
            MsgBox("btnSearch Click: " & ex.Message)
        Finally
            objGdPictureDocument.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Shared by three buttons, but the current state is always read from btnDocumentsShowTree's
    ''' text. The other two buttons only copy that text, so all three stay in sync whichever one is
    ''' clicked.
    ''' </summary>
    Private Sub btnDocumentsShowTree_Click(sender As Object, e As EventArgs) Handles btnDocumentsShowTree.Click, btnFilePagesShow.Click, btnPagesShow.Click
        ' "show" means the tree panel is collapsed now, so this click expands it.
        If btnDocumentsShowTree.Text.ToLower = "show" Then
            TabControlLeft.SelectedTab = TabItemDocuments
            scMain.Panel1Collapsed = False
            btnDocumentsShowTree.Text = "Hide"
            btnDocumentsShowTree.Tooltip = "Hide the Document Structure Tree"
        Else
            TabControlLeft.SelectedTab = TabItemDocuments
            btnDocumentsShowTree.Text = "Show"
            btnDocumentsShowTree.Tooltip = "Show the Document Structure Tree"
            scMain.Panel1Collapsed = True
        End If
        btnDocumentsShowTree.Refresh()
        btnPagesShow.Text = btnDocumentsShowTree.Text
        btnFilePagesShow.Text = btnDocumentsShowTree.Text
    End Sub

    ''' <summary>
    ''' Toggles the main tab between the thumbnails and the page viewer. The state is held in
    ''' btnToggleThumbsView's text, and btnPagesThumbs mirrors it.
    ''' </summary>
    Private Sub btnToggleThumbsView_Click(sender As Object, e As EventArgs) Handles btnToggleThumbsView.Click, btnPagesThumbs.Click
        ' "Thumbs" means the viewer is showing, so this click switches to the thumbnail tab.
        If btnToggleThumbsView.Text.ToLower = "thumbs" Then
            tabMain.SelectedTab = TabItemPages2
            btnToggleThumbsView.Text = "Viewer"
            btnToggleThumbsView.Tooltip = "Display the detailed page viewer"
        Else
            tabMain.SelectedTab = TabItemAnnotations
            btnToggleThumbsView.Text = "Thumbs"
            btnToggleThumbsView.Tooltip = "Display the thumbnails"
        End If
        btnToggleThumbsView.Refresh()
        btnPagesThumbs.Text = btnToggleThumbsView.Text
    End Sub


    Private Sub comboRegex_KeyUp(sender As Object, e As KeyEventArgs) Handles comboRegex.KeyUp
        If e.KeyCode = Keys.Enter Then
            ' Enter in the pattern box runs the same search as the button. The key event args are
            ' passed as plain EventArgs.
            btnPatternSearch_Click(sender, e)
        End If
    End Sub

    Private Sub ComboBoxEx1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles comboRegex.SelectedIndexChanged
        lblSearchResults.Text = "Search Results " & comboRegex.GetItemText(comboRegex.SelectedItem)
    End Sub
    ''' <summary>
    ''' Reloads both pattern combos and rebuilds the identity settings group for the selected
    ''' workflow, so the choices match the workflow's stored privacy strings.
    ''' </summary>
    Private Sub cmbPrivacyWorkflow_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbPrivacyWorkflow.SelectedIndexChanged
        dbGetPrivacyStrings(comboRegex, cmbPrivacyWorkflow.Text)
        dbBuildPrivacyUI(gboxIDentitySettings, cmbPrivacyWorkflow.Text)
        dbGetPrivacyStrings(ComboPatterns, cmbPrivacyWorkflow.Text)
    End Sub
    ''' <summary>
    ''' Rotates every selected page by 90 degrees, then reapplies the earlier selection to the
    ''' reloaded thumbnails. Unselected pages are not touched.
    ''' </summary>
    Private Sub btnPageRotate2_Click(sender As Object, e As EventArgs) Handles btnPageRotate2.Click, btnPageRotate.Click
        Try
            ' Remembers which pages were selected so the selection can be restored after the
            ' thumbnails are reloaded. It holds one entry for each thumbnail.
            Dim structureSelectState(ThumbPages2.ItemCount) As Boolean
            ' Rotate pdf page
            For I = 1 To ThumbPages2.ItemCount
                If ThumbPages2.GetItemSelectState(I - 1) Then
                    GDcurrentPDF.SelectPage(I)
                    ' The measurement unit is set on the selected page before RotatePage is
                    ' called.
                    GDcurrentPDF.SetMeasurementUnit(GdPicture14.PdfMeasurementUnit.PdfMeasurementUnitUndefined)
                    GDcurrentPDF.RotatePage(90)
                    structureSelectState(I - 1) = True
                Else
                    structureSelectState(I - 1) = False
                End If
            Next
            ' The reload rebuilds the thumbnails from the rotated document. The loop after it only
            ' turns selections back on and never clears them.
            reloadPDFandThumbTags()
            For I = 1 To ThumbPages2.ItemCount
                If structureSelectState(I - 1) Then
                    ThumbPages2.SetItemSelectState(I - 1, True)
                End If
            Next
        Catch ex As Exception
            MsgBox("PageRotate " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Switches to the annotation ribbon and viewer on the page that is current. Both annotate
    ''' buttons stay disabled after success and are re-enabled only if an exception occurs.
    ''' </summary>
    Private Sub btnPageAnnotate_Click(sender As Object, e As EventArgs) Handles btnPageAnnotate.Click, btnPageEdit2.Click
        Try
            RibbonTabAnnotations.Select()
            ' Sets only the button caption. The document tree panel's collapsed state is not
            ' changed here.
            btnDocumentsShowTree.Text = "Hide"
            tabMain.SelectedTab = TabItemAnnotations
            locPageText = ""
            blnDocsIsSource = False
            ' Captured before the reload so the same page can be redisplayed afterwards.
            Dim I As Integer = selectedPage
            btnPageAnnotate.Enabled = False
            btnPageEdit2.Enabled = False
            reloadPDFandThumbTags()
            GdViewer1.DisplayFromGdPicturePDF(GDcurrentPDF)
            GdViewer1.DisplayPage(I)
            GdViewer1.SetZoomHeightViewer()
            GdViewer1.Focus()
        Catch ex As Exception
            btnPageAnnotate.Enabled = True
            btnPageEdit2.Enabled = True
            MsgBox("PageAnnotate " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes every selected page from the PDF and from the thumbnail strip, then clears the
    ''' selection.
    ''' </summary>
    Private Sub btnPageDelete2_Click(sender As Object, e As EventArgs) Handles btnPageDelete2.Click, btnPageDelete.Click
        Try
            Dim strItemTag As String
            ' Walks from the last thumbnail to the first, so removing an item never shifts the
            ' indexes still to be visited. Example: with 5 pages and items 1 and 3 selected, page
            ' 4 is deleted first, then page 2. Going forward would instead make the old page 4
            ' become page 3 before its turn.
            For I = (ThumbPages2.ItemCount - 1) To 0 Step -1
                If ThumbPages2.GetItemSelectState(I) Then
                    strItemTag = ThumbPages2.GetItemTag(I)
                    IsNumeric(GetDataKey(strItemTag, 0, "|"))
                    GDcurrentPDF.DeletePage(I + 1)
                    ThumbPages2.RemoveItem(I)
                    DocumentChanged = True
                End If
            Next
            reloadPDFandThumbTags()
            GdViewer1.DisplayFromGdPicturePDF(GDcurrentPDF)
            GdViewer1.Refresh()
            btnPageDelete.Enabled = False
            btnPageDelete2.Enabled = False
            ThumbPages2.Refresh()
            ' Index -1 clears the selection, which matches the disabled delete buttons.
            ThumbPages2.SelectItem(-1)
        Catch ex As Exception
            MsgBox("DeletePage " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Zoom, magnifier and pan handlers each serve both the privacy toolbar and the quality
    ''' toolbar, acting on the one shared viewer.
    ''' </summary>
    Private Sub btnPrivacyZIn_Click(sender As Object, e As EventArgs) Handles btnPrivacyZIn.Click, btnQualityZin.Click
        GdViewer1.ZoomIN()
    End Sub

    Private Sub btnPrivacyZout_Click(sender As Object, e As EventArgs) Handles btnPrivacyZout1.Click, btnQualityZOut.Click
        GdViewer1.ZoomOUT()

    End Sub

    Private Sub btnPrivacyZoomAll_Click(sender As Object, e As EventArgs) Handles btnPrivacyZoomExtents.Click, btnQualityZExtents.Click
        GdViewer1.SetZoomFitViewer()
    End Sub

    Private Sub btnPrivacyZWin_Click(sender As Object, e As EventArgs) Handles btnPrivacyZWin.Click, btnQualityZWin.Click
        ' The magnifier mode stays active until another handler changes MouseMode.
        GdViewer1.MouseMode = ViewerMouseMode.ViewerMouseModeMagnifier
        GdViewer1.Cursor = Cursors.Cross

    End Sub

    Private Sub btnPrivacyPan_Click(sender As Object, e As EventArgs) Handles btnPrivacyPan.Click, btnQualityPan.Click
        GdViewer1.MouseMode = ViewerMouseMode.ViewerMouseModePan
        GdViewer1.Cursor = Cursors.SizeAll
    End Sub

    ''' <summary>
    ''' Moves the viewer back one page. Before moving, it offers to burn pending annotations and,
    ''' for authorized users, auto-save the project PDF. It then updates the arrow states, the page
    ''' caption, selectedPage and any barcode overlays.
    ''' </summary>
    Private Sub btnPrivacyPrevious_Click(sender As Object, e As EventArgs) Handles btnPrivacyPrevious.Click, btnQUalityPrevious.Click
        Try
            ' Remembered so the viewer can return to this page after the reload that follows
            ' burning.
            Dim intCurrentPage As Integer = GDcurrentPDF.GetCurrentPage
            If PageChanged Then
                Dim res As MsgBoxResult
                res = MsgBox("You have changes on your page, would you like to make them permanent?", MsgBoxStyle.YesNo)
                ' Answering No keeps PageChanged set and navigation still goes ahead, so the
                ' question appears again on the next page move.
                If res = MsgBoxResult.Yes Then
                    'Burn the annotations to the new GDpicture
                    GdViewer1.BurnAnnotationsToPage(True)
                    PageChanged = False
                    DocumentChanged = True
                    reloadPDFandThumbTags()
                    PageChanged = False
                    DocumentChanged = True
                    If GDcurrentPDF.GetPageCount > 0 And CurrentUser.Authorized = True Then
                        ' The auto-save target is the project folder plus the current project name
                        ' with ".pdf". DocumentChanged is cleared only when this save runs.
                        gdSaveToPDF(ProjectFolder & "\" & CurrentUser.CurrentProject & ".pdf", GDcurrentPDF, ThumbPages2)
                        DevComponents.DotNetBar.Controls.DesktopAlert.Show(
                                "Auto Save Completed.",
                                Microsoft.VisualBasic.ChrW(&HF005).ToString,
                                 eSymbolSet.Awesome, System.Drawing.Color.Empty,
                                                      DevComponents.DotNetBar.Controls.eDesktopAlertColor.Office2016Blue,
                                                      DevComponents.DotNetBar.Controls.eAlertPosition.MiddleCenter, 7,
                                                 _RunningAlertId, AddressOf AlertClicked)
                        DocumentChanged = False
                    End If
                    GdViewer1.DisplayPage(intCurrentPage)
                End If
            End If

            ' Page 1 cannot go back, so there the previous arrow is disabled and the viewer stays
            ' put.
            If GdViewer1.CurrentPage > 1 Then
                GdViewer1.DisplayPreviousPage()

                If GdViewer1.CurrentPage = GdViewer1.PageCount Then
                    btnPrivacyNext.Enabled = False
                Else
                    btnPrivacyNext.Enabled = True
                End If
            Else
                btnPrivacyPrevious.Enabled = False
            End If

            ' The arrow's symbol colour follows its Enabled state: white when usable, light gray
            ' when not.
            If btnPrivacyNext.Enabled = True Then
                btnPrivacyNext.SymbolColor = Color.White
            Else
                btnPrivacyNext.SymbolColor = Color.LightGray
            End If
            If GdViewer1.CurrentPage = 1 Then
                btnPrivacyPrevious.Enabled = False
            End If
            If btnPrivacyPrevious.Enabled = True Then
                btnPrivacyPrevious.SymbolColor = Color.White
            Else
                btnPrivacyPrevious.SymbolColor = Color.LightGray
            End If
            locPageText = GdViewer1.GetPageText
            ' The caption uses DotNetBar text markup, with a line break between "Page" and "n of
            ' m".
            btnPrivacyPage.Text = "<font color=""#FFFFFF"">Page</font><br />" &
                "<font color=""#FFFFFF"">" &
                GdViewer1.CurrentPage.ToString & " of " &
                GdViewer1.PageCount.ToString & "</font>"
            btnQualityPage.Text = btnPrivacyPage.Text
            selectedPage = GdViewer1.CurrentPage

            ' Barcode regions are drawn only when positions were recorded for this page. The wait
            ' cursor covers the drawing.
            If IRServices.PageBarcodePositions(selectedPage) <> "" Then
                Me.Cursor = Cursors.WaitCursor
                displayBarcodeRegionsinViewer(GDcurrentPDF, IRServices.PageBarcodePositions(selectedPage), IRServices.PageConfidence(selectedPage), GdViewer1)
                Me.Cursor = Cursors.Default
            End If

            ' Only the quality toolbar's previous arrow is mirrored here.
            btnQUalityPrevious.Enabled = btnPrivacyPrevious.Enabled
            btnPrivacyPage.Refresh()
            btnQualityPage.Refresh()
        Catch ex As Exception
            MsgBox("PreviousPage " & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Moves the viewer forward one page, with the same burn-and-auto-save prompt as the previous
    ''' handler. After any move, or at the last page, the previous arrow is enabled.
    ''' </summary>
    Private Sub btnPrivacyNext_Click(sender As Object, e As EventArgs) Handles btnPrivacyNext.Click, btnQualityNext.Click
        Try
            Dim intCurrentPage As Integer = GDcurrentPDF.GetCurrentPage
            If PageChanged = True Then
                Dim res As MsgBoxResult
                res = MsgBox("You have changes on your page, would you like to make them permanent?", MsgBoxStyle.YesNo)
                If res = MsgBoxResult.Yes Then
                    'Burn the annotations to the new GDpicture
                    GdViewer1.BurnAnnotationsToPage(True)
                    PageChanged = False
                    reloadPDFandThumbTags()
                    PageChanged = False
                    DocumentChanged = True
                    If GDcurrentPDF.GetPageCount > 0 And CurrentUser.Authorized = True Then
                        gdSaveToPDF(ProjectFolder & "\" & CurrentUser.CurrentProject & ".pdf", GDcurrentPDF, ThumbPages2)
                        DevComponents.DotNetBar.Controls.DesktopAlert.Show(
                       "Auto Save Completed.",
                       Microsoft.VisualBasic.ChrW(&HF005).ToString,
                        eSymbolSet.Awesome, System.Drawing.Color.Empty,
                                             DevComponents.DotNetBar.Controls.eDesktopAlertColor.Office2016Blue,
                                             DevComponents.DotNetBar.Controls.eAlertPosition.MiddleCenter, 7,
                                        _RunningAlertId, AddressOf AlertClicked)
                        DocumentChanged = False
                    End If
                    GdViewer1.DisplayPage(intCurrentPage)
                End If
            End If

            ' Moving is possible only before the last page. At the last page the next arrow is
            ' disabled instead.
            If GdViewer1.CurrentPage < GdViewer1.PageCount Then
                GdViewer1.DisplayNextPage()
                btnPrivacyPrevious.Enabled = True
                If GdViewer1.CurrentPage = GdViewer1.PageCount Then
                    btnPrivacyNext.Enabled = False
                Else
                    btnPrivacyNext.Enabled = True
                End If
            Else
                btnPrivacyNext.Enabled = False
                btnPrivacyPrevious.Enabled = True


            End If
            If btnPrivacyNext.Enabled = True Then
                btnPrivacyNext.SymbolColor = Color.White
            Else
                btnPrivacyNext.SymbolColor = Color.LightGray
            End If
            If btnPrivacyPrevious.Enabled = True Then
                btnPrivacyPrevious.SymbolColor = Color.White
            Else
                btnPrivacyPrevious.SymbolColor = Color.LightGray
            End If
            locPageText = GdViewer1.GetPageText
            btnPrivacyPage.Text = "<font color=""#FFFFFF"">Page</font><br />" &
                "<font color=""#FFFFFF"">" &
                GdViewer1.CurrentPage.ToString & " of " & GdViewer1.PageCount.ToString & "</font>"
            btnQualityPage.Text = btnPrivacyPage.Text
            btnQUalityPrevious.Enabled = btnPrivacyPrevious.Enabled
            selectedPage = GdViewer1.CurrentPage
            btnPrivacyPage.Refresh()

            If IRServices.PageBarcodePositions(selectedPage) <> "" Then
                Me.Cursor = Cursors.WaitCursor
                displayBarcodeRegionsinViewer(GDcurrentPDF, IRServices.PageBarcodePositions(selectedPage), IRServices.PageConfidence(selectedPage), GdViewer1)
                Me.Cursor = Cursors.Default
            End If
            btnPrivacyPage.Refresh()
            btnQualityPage.Refresh()
        Catch ex As Exception
            MsgBox("NextPage " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the project, removes the ComposerDownloads temp folder, and blanks the current
    ''' document's name and title.
    ''' </summary>
    Private Sub btnDocClose_Click(sender As Object, e As EventArgs) Handles btnDocClose.Click
        ClearProject()
        DeleteDirectory(Path.Combine(Path.GetTempPath, "ComposerDownloads\"))
        CurrentDoc.FileName = ""
        CurrentDoc.DocTitle = ""
    End Sub
    ''' <summary>
    ''' Deletes the folder and everything inside it. Any failure is ignored, so closing a document
    ''' goes on even if files are locked.
    ''' </summary>
    Private Sub DeleteDirectory(ByVal path As String)
        Try
            If Directory.Exists(path) Then
                Directory.Delete(path, True)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' PDF/A output is not compatible with encryption, so turning it on clears and disables the
    ''' encryption and permission options. Turning it off only re-enables them and leaves them
    ''' unchecked.
    ''' </summary>
    Private Sub chksaveToPDFA_CheckedChanged(sender As Object, e As EventArgs) Handles chkSavetoPDFA.CheckedChanged
        If chkSavetoPDFA.Checked = True Then
            chkEncrypt.Checked = False
            chkDisableCopy.Checked = False
            chkDisablePrint.Checked = False
            chkDisableModify.Checked = False
        End If
        chkEncrypt.Enabled = Not chkSavetoPDFA.Checked
        chkDisableCopy.Enabled = Not chkSavetoPDFA.Checked
        chkDisablePrint.Enabled = Not chkSavetoPDFA.Checked
        chkDisableModify.Enabled = Not chkSavetoPDFA.Checked

        PDFSettings.SaveToPDFA = chkSavetoPDFA.Checked
    End Sub

    ''' <summary>
    ''' Colours the confirmation box green when it matches the first owner password and salmon when
    ''' it does not. It is checked on each key release in this box only.
    ''' </summary>
    Private Sub txtOwner2_KeyUp(sender As Object, e As KeyEventArgs) Handles txtOwner2.KeyUp
        If txtOwner1.Text = txtOwner2.Text Then
            txtOwner2.BackColor = Color.LightGreen
        Else
            txtOwner2.BackColor = Color.Salmon
        End If


    End Sub

    Private Sub txtUser2_KeyUp(sender As Object, e As KeyEventArgs) Handles txtUser2.KeyUp
        If txtUser1.Text = txtUser2.Text Then
            txtUser2.BackColor = Color.LightGreen
        Else
            txtUser2.BackColor = Color.Salmon
        End If
    End Sub

    ''' <summary>
    ''' Shows or hides the password fields and copies the encrypt flag and both passwords into
    ''' PDFSettings. The passwords are copied only when this box changes, so text typed afterwards
    ''' is not stored by this handler.
    ''' </summary>
    Private Sub chkEncrypt_CheckedChanged(sender As Object, e As EventArgs) Handles chkEncrypt.CheckedChanged
        If chkEncrypt.Checked = True Then
            lblOwner.Visible = True
            lblUser.Visible = True
        Else
            lblOwner.Visible = False
            lblUser.Visible = False
        End If
        PDFSettings.PDFEncrypt = chkEncrypt.Checked
        PDFSettings.PDFOwnerPassword = txtOwner1.Text
        PDFSettings.PDFUserPassword = txtUser1.Text

        ' Every password textbox follows the owner label's visibility, so all of them appear and
        ' disappear together.
        txtOwner1.Visible = lblOwner.Visible
        txtOwner2.Visible = lblOwner.Visible
        lblConfirmPwd.Visible = lblOwner.Visible
        lblConfirmUserPwd.Visible = lblUser.Visible
        txtUser1.Visible = lblOwner.Visible
        txtUser2.Visible = lblOwner.Visible
    End Sub

    Private Sub chkSearchablePDF_CheckedChanged(sender As Object, e As EventArgs) Handles chkSearchablePDF.CheckedChanged
        PDFSettings.SearchablePDF = chkSearchablePDF.Checked
    End Sub

    Private Sub btnCloseDocStructureFlyout_Click(sender As Object, e As EventArgs) Handles btnCloseDocStructureFlyout.Click
        FlyStructure.Close()
    End Sub

    ''' <summary>
    ''' Starts an interactive white freehand stroke whose width is the slider value divided by 250.
    ''' For example, a slider value of 50 gives 0.2. The whiteout button then takes this tool's
    ''' symbol, and its Tag records the tool kind.
    ''' </summary>
    Private Sub ButtonItem10_Click(sender As Object, e As EventArgs) Handles ButtonItem10.Click
        'white line
        GdViewer1.AddFreeHandAnnotInteractive(Color.White, SliderWidth.Value / 250, System.Drawing.Drawing2D.LineCap.Flat, System.Drawing.Drawing2D.LineCap.Flat, 1)
        btnWhiteout2.Symbol = sender.symbol
        btnWhiteout2.Tag = "sketch"
    End Sub

    ''' <summary>
    ''' Requires text selected in the viewer. It passes that text as both arguments to
    ''' PDFFindAndReplaceGDPDF for selectedPage, then redisplays the page and closes the flyouts.
    ''' </summary>
    Private Sub ButtonItem11_Click(sender As Object, e As EventArgs) Handles ButtonItem11.Click
        If GdViewer1.GetSelectedText.Length = 0 Then
            DevComponents.DotNetBar.ToastNotification.Show(Me,
            "Please select a word to redact ", My.Resources._513_light_bulb, 3000,
             eToastGlowColor.Red, eToastPosition.TopRight)

            Exit Sub
        End If
        IRServices.PDFFindAndReplaceGDPDF(GdViewer1.GetSelectedText, GdViewer1.GetSelectedText, GDcurrentPDF, selectedPage)
        GdViewer1.DisplayFromGdPicturePDF(GDcurrentPDF)
        GdViewer1.DisplayPage(selectedPage)
        closeFlyouts()
    End Sub

    ''' <summary>
    ''' Starts an interactive white straight line with the same width as the other tools. This tool
    ''' copies the sender's image, not its symbol, onto the whiteout button.
    ''' </summary>
    Private Sub ButtonItem14_Click(sender As Object, e As EventArgs) Handles ButtonItem14.Click
        'white line
        GdViewer1.AddLineAnnotInteractive(Color.White, SliderWidth.Value / 250, System.Drawing.Drawing2D.LineCap.Flat, System.Drawing.Drawing2D.LineCap.Flat, 1)
        GdViewer1.Cursor = System.Windows.Forms.Cursors.Cross
        btnWhiteout2.Image = sender.image
        btnWhiteout2.Tag = "line"
    End Sub

    ''' <summary>
    ''' Starts an interactive rectangle in white for both colours and tags the whiteout button
    ''' "rect".
    ''' </summary>
    Private Sub ButtonItem18_Click(sender As Object, e As EventArgs) Handles btnWhiteoutSketch.Click
        'white rectangle
        GdViewer1.AddRectangleAnnotInteractive(True, False, Color.White, Color.White, 0.1, 1)
        GdViewer1.Cursor = System.Windows.Forms.Cursors.Cross
        btnWhiteout2.Symbol = sender.symbol
        btnWhiteout2.Tag = "rect"

    End Sub

    ''' <summary>
    ''' Black counterpart of the white freehand tool. It uses the same width calculation and updates
    ''' the blackout button instead.
    ''' </summary>
    Private Sub ButtonItem15_Click(sender As Object, e As EventArgs) Handles ButtonItem15.Click
        'black line
        GdViewer1.AddFreeHandAnnotInteractive(Color.Black, SliderWidth.Value / 250, System.Drawing.Drawing2D.LineCap.Flat, System.Drawing.Drawing2D.LineCap.Flat, 1)
        btnBlackout2.Symbol = sender.symbol
        btnBlackout2.Tag = "sketch"
    End Sub

End Class
