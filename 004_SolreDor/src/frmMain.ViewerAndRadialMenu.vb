' Handles the viewer side of the main form. A left-button rectangle in area-selection mode becomes
' clipboard text, taken from the PDF's text layer when the page tag names a PDF type, or otherwise
' from OCR of that region cut from a 300 DPI render. An ordinary text selection is copied with
' words from the search-results list masked by x's. The page-changed handler records the current
' page number and page tag in ModCCP, and the mouse-up handler reads both, so page changes must
' reach ModCCP before a selection is processed. Color, width, opacity, font and delete actions
' from the radial menu and its pop-ups all act on the annotation whose index is held in
' mvarLastAnnotation.
Imports System.Drawing.Printing
Imports RestSharp
Imports Newtonsoft
Imports System.Environment
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Media
Imports DevComponents.DotNetBar
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.ApplicationServices
Imports SolreDor.CCP_XML
Imports GdPicture14
Imports GdPicture14.Annotations
Imports GdPicture14.Annotations.Annotation
Imports SautinSoft
Imports System.ComponentModel

Partial Public Class frmMain
#Region "GdPicture Controls"

    'Text Select on PDF
    Private Sub GdViewer1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles GdViewer1.MouseUp
        ' Every failure in this handler is only written to the log with WriteLog and
        ' Err.Description, so a failed OCR or clipboard call shows the user nothing.
        Try
            Dim fileType As String = ""
            Dim annoText As String = ""
            Dim TextArea As String = ""
            Dim confidence As Integer = 0
            ' The OCR path runs only when a left-button release ends a rectangle drawn in
            ' area-selection mode; every other release falls to the Else branch below.
            If GdViewer1.MouseMode = ViewerMouseMode.ViewerMouseModeAreaSelection And e.Button = Windows.Forms.MouseButtons.Left Then
                If GdViewer1.IsRect Then
                    ' q picks the branch of the Select below: 7 copies one region's text to the
                    ' clipboard, and any other value runs the loop in Case Else.
                    Dim q As Integer = 7
                    Dim MouseSelection As String = GdViewer1.GetSelectedText
                    If MouseSelection <> "" Then
                        btnPrivacyBlackoutWord.Enabled = True
                    End If
                    Dim selTop As Single
                    Dim selLeft As Single
                    Dim selHeight As Single
                    Dim selWidth As Single
                    Select Case q
                        Case Is = 7 'Region Select and Recognize text using OCR
                            ' The clipboard is cleared first, so when neither the text layer nor
                            ' OCR finds anything the clipboard is left empty rather than holding
                            ' an older copy.
                            System.Windows.Forms.Clipboard.Clear()
                            GdViewer1.Cursor = Cursors.Default
                            ' Points the PDF object at the page the viewer shows
                            ' (ModCCP.selectedPage, kept up to date by GdViewer1_PageChanged), so
                            ' the text lookup and the render below use that page.
                            GDcurrentPDF.SelectPage(ModCCP.selectedPage)
                            Dim selectdPage As Integer
                            Dim currentpg As String = ModCCP.CurrentDoc.CurrentPageTag
                            If currentpg <> "" Then
                                fileType = (GetDataKey(currentpg, 4, "|"))
                            End If
                            ' Only pages whose tag gives the type pdf, pdftext or pdfocr try the
                            ' embedded text layer first; an empty tag leaves fileType as "" and
                            ' goes straight to OCR.
                            If fileType.ToLower = "pdf" Or fileType.ToLower = "pdftext" Or fileType.ToLower = "pdfocr" Then
                                ' The text-layer lookup takes the rectangle in inches, while the
                                ' image crop further down uses document coordinates scaled to
                                ' pixels.
                                GdViewer1.GetRectCoordinatesOnDocumentInches(selLeft, selTop, selWidth, selHeight)
                                TextArea = GDcurrentPDF.GetPageTextArea(selLeft, selTop, selWidth, selHeight)
                                ' When the text layer gives text, it is copied and the viewer is
                                ' reset right here, because Return skips both the OCR and the
                                ' reset at the end of the handler.
                                If TextArea.Length > 0 Then
                                    System.Windows.Forms.Clipboard.SetText(TextArea)
                                    GdViewer1.ClearRect()
                                    GdViewer1.MouseMode = ViewerMouseMode.ViewerMouseModeDefault
                                    GdViewer1.Cursor = Cursors.Hand
                                    Return
                                End If
                            End If
                            ' The returned value is a handle to the rendered image, and it must be
                            ' released after use (as done a few lines below).
                            selectdPage = GDcurrentPDF.RenderPageToGdPictureImage(300, True, 0)
                            Dim imageWidth As Single = GdViewer1.PageWidth
                            Dim imageHeight As Single = GdViewer1.PageHeight
                            Dim Top2 As Single, Left2 As Single, Width2 As Single, Height2 As Single
                            GdViewer1.GetRectCoordinatesOnDocument(selLeft, selTop, selWidth, selHeight)
                            ' Scales the selection from viewer page units to pixels of the 300 DPI
                            ' render by ratio, e.g. selLeft 250 on a PageWidth of 1000 with a
                            ' 2550-pixel-wide render gives Left2 = 637.5, which CInt rounds to
                            ' 638.
                            Top2 = (selTop / imageHeight) * _gdPictureImaging.GetHeight(selectdPage)
                            Left2 = (selLeft / imageWidth) * _gdPictureImaging.GetWidth(selectdPage)
                            Height2 = (selHeight / imageHeight) * _gdPictureImaging.GetHeight(selectdPage)
                            Width2 = (selWidth / imageWidth) * _gdPictureImaging.GetWidth(selectdPage)
                            Dim cloneHasText As Boolean = GDcurrentPDF.PageHasText()
                            ' The crop is saved as a CCITT4 TIFF before either image handle is
                            ' released, and the file ocrClip.tif in the temp folder is overwritten
                            ' on each selection.
                            Dim ClonedPictureImage As Integer = _gdPictureImaging.CreateClonedGdPictureImageArea(selectdPage, CInt(Left2), CInt(Top2), CInt(Width2), CInt(Height2))
                            _gdPictureImaging.SaveAsTIFF(ClonedPictureImage, ModCCP.Temp_Path & "\ocrClip.tif", TiffCompression.TiffCompressionCCITT4)
                            _gdPictureImaging.ReleaseGdPictureImage(ClonedPictureImage)
                            _gdPictureImaging.ReleaseGdPictureImage(selectdPage)
                            ' OCR pre-processing flags are set on IRServices before each OCR call:
                            ' grid-line removal on, while thickening, smoothing and underline
                            ' removal are off.
                            IRServices.OCRThickenCharacters = False
                            IRServices.OCRSmooth = False
                            IRServices.OCRRemUnderlines = False
                            IRServices.OCRRemoveGridLines = True
                            ' The mode check ignores case, and any value other than "tesseract"
                            ' uses the OCRNicomClipboard path. Only that path takes confidence, so
                            ' after Tesseract it stays 0 and the toast is red.
                            If ModCCP.OCRSettings.OCRMode.ToLower = "tesseract" Then
                                GdViewer1.GetRectCoordinatesOnDocument(selLeft, selTop, selWidth, selHeight)
                                annoText = IRServices.OCRTesseractClipboard(ModCCP.Temp_Path & "\ocrClip.tif")
                            Else
                                annoText = IRServices.OCRNicomClipboard(ModCCP.Temp_Path & "\ocrClip.tif", confidence, "")
                            End If
                            If annoText.Length > 0 Then
                                System.Windows.Forms.Clipboard.SetText(annoText)
                                ' Toast color follows the confidence score: above 80 green, 66 to
                                ' 80 goldenrod, 65 or lower red; e.g. 72 gives goldenrod.
                                If confidence > 80 Then
                                    DevComponents.DotNetBar.ToastNotification.ToastBackColor = Color.DarkGreen
                                ElseIf confidence > 65 Then
                                    DevComponents.DotNetBar.ToastNotification.ToastBackColor = Color.DarkGoldenrod
                                Else
                                    DevComponents.DotNetBar.ToastNotification.ToastBackColor = Color.DarkRed
                                End If
                                DevComponents.DotNetBar.ToastNotification.Show(Me, "'" & annoText & "' (Copied to Clipboard with Confidence " & confidence.ToString & ")", My.Resources._513_light_bulb, 3000, eToastGlowColor.Green, eToastPosition.MiddleCenter)
                            Else
                                ' Empty OCR output leaves the clipboard cleared and only shows
                                ' this red notice.
                                DevComponents.DotNetBar.ToastNotification.ToastBackColor = Color.Red
                                DevComponents.DotNetBar.ToastNotification.Show(Me, "No OCR text was found in this area!", My.Resources._513_light_bulb, 3000, eToastGlowColor.Green, eToastPosition.MiddleCenter)
                            End If
                        ' Applies one rectangle to every page of the document: each page is
                        ' rendered, cropped at the same scaled position, OCR'd, and its text
                        ' stored in IRServices.PageOCRText under that page number.
                        Case Else
                            GdViewer1.Cursor = Cursors.Default
                            Dim imageWidth As Single = GdViewer1.PageWidth
                            Dim imageHeight As Single = GdViewer1.PageHeight
                            ' The rectangle is read once, before the loop, so every page is
                            ' cropped at the same relative position of its own render.
                            GdViewer1.GetRectCoordinatesOnDocument(selLeft, selTop, selWidth, selHeight)
                            Dim currentpg As String = ModCCP.CurrentDoc.CurrentPageTag
                            If currentpg <> "" Then
                                fileType = (GetDataKey(currentpg, 4, "|"))
                            End If
                            ' As in the region case, a text-layer hit on the current page copies
                            ' the text and returns before any page is OCR'd.
                            If fileType.ToLower = "pdf" Or fileType.ToLower = "pdftext" Or fileType.ToLower = "pdfocr" Then
                                GdViewer1.GetRectCoordinatesOnDocumentInches(selLeft, selTop, selWidth, selHeight)
                                TextArea = GDcurrentPDF.GetPageTextArea(selLeft, selTop, selWidth, selHeight)
                                If TextArea.Length > 0 Then
                                    System.Windows.Forms.Clipboard.SetText(TextArea)
                                    GdViewer1.ClearRect()
                                    GdViewer1.MouseMode = ViewerMouseMode.ViewerMouseModeDefault
                                    GdViewer1.Cursor = Cursors.Hand
                                    Return
                                End If
                            End If
                            Dim pageCount As Integer = GDcurrentPDF.GetPageCount
                            Dim selectdPage As Integer
                            Dim Top2 As Single, Left2 As Single, Width2 As Single, Height2 As Single
                            Dim cloneHasText As Boolean
                            Dim pageConfidence As Integer
                            For page As Integer = 1 To pageCount
                                ' Each pass selects the page, renders it at 300 DPI and redisplays
                                ' the viewer from the PDF object before scaling the rectangle to
                                ' that render's size.
                                GDcurrentPDF.SelectPage(page)
                                selectdPage = GDcurrentPDF.RenderPageToGdPictureImage(300, True, 0)
                                GdViewer1.DisplayFromGdPicturePDF(GDcurrentPDF)
                                Top2 = (selTop / imageHeight) * _gdPictureImaging.GetHeight(selectdPage)
                                Left2 = (selLeft / imageWidth) * _gdPictureImaging.GetWidth(selectdPage)
                                Height2 = (selHeight / imageHeight) * _gdPictureImaging.GetHeight(selectdPage)
                                Width2 = (selWidth / imageWidth) * _gdPictureImaging.GetWidth(selectdPage)
                                cloneHasText = GDcurrentPDF.PageHasText()
                                Dim filePath As String = Temp_Path & "ocrClip" & ".tif"
                                Dim ClonedPictureImage2 As Integer = _gdPictureImaging.CreateClonedGdPictureImageArea(selectdPage, CInt(Left2), CInt(Top2), CInt(Width2), CInt(Height2))
                                _gdPictureImaging.SaveAsTIFF(ClonedPictureImage2, filePath, TiffCompression.TiffCompressionCCITT4)
                                _gdPictureImaging.ReleaseGdPictureImage(ClonedPictureImage2)
                                _gdPictureImaging.ReleaseGdPictureImage(selectdPage)
                                IRServices.OCRThickenCharacters = False
                                IRServices.OCRRemUnderlines = False
                                IRServices.OCRRemoveGridLines = True
                                If ModCCP.OCRSettings.OCRMode.ToLower = "tesseract" Then
                                    GdViewer1.GetRectCoordinatesOnDocument(selLeft, selTop, selWidth, selHeight)
                                    annoText = IRServices.OCRTesseractClipboard(ModCCP.Temp_Path & "\ocrClip.tif")
                                Else
                                    annoText = IRServices.OCRNicomClipboard(ModCCP.Temp_Path & "\ocrClip.tif", pageConfidence, "")
                                End If
                                ' Pages with OCR text get an entry in PageOCRText; a page with
                                ' none gets a notice instead, so empty pages can produce one toast
                                ' each.
                                If annoText.Length > 0 Then
                                    IRServices.PageOCRText(page) = annoText
                                Else
                                    DevComponents.DotNetBar.ToastNotification.Show(Me, "No OCR text was found on page " & page.ToString, My.Resources._513_light_bulb, 3000, eToastGlowColor.Green, eToastPosition.MiddleCenter)
                                End If
                            Next
                    End Select
                End If
            Else
                ' Plain text selection: on a page with a text layer, the selected text is copied
                ' with each word from lstSearchResults (taken from its tooltip) replaced by an
                ' equal-length run of x's.
                If GDcurrentPDF.PageHasText = True Then
                    If GdViewer1.GetSelectedText <> "" Then
                        Dim searchText As String = GdViewer1.GetSelectedText
                        For sg As Integer = 0 To lstSearchResults.Items.Count - 1
                            Dim blackText As String = lstSearchResults.Items.Item(sg).ToolTipText
                            ' The mask length comes from the listed text before any trailing
                            ' period is trimmed, so "Smith." gives "xxxxxx". Exact-case "Smith."
                            ' is replaced first, then "smith" in any case is also replaced with
                            ' the six-x mask.
                            Dim thisMask As New String("x"c, blackText.Length)
                            searchText = Replace(searchText, blackText, thisMask, 1, , CompareMethod.Binary)
                            If Strings.Right(blackText, 1) = "." Then
                                blackText = Strings.Left(blackText, blackText.Length - 1)
                            End If
                            ' Regex.Escape makes punctuation in the listed text match literally,
                            ' and IgnoreCase catches case variants that the binary Replace above
                            ' leaves alone.
                            searchText = Regex.Replace(searchText, Regex.Escape(blackText), thisMask, RegexOptions.IgnoreCase)
                        Next
                        System.Windows.Forms.Clipboard.SetText(searchText)
                    End If
                End If
                ' Both blackout buttons are enabled whenever any text is selected, even on pages
                ' without a text layer.
                If GdViewer1.GetSelectedText <> "" Then
                    btnPrivacyBlackoutWord.Enabled = True
                    btnQCBlackoutWord.Enabled = True
                End If
            End If
            ' Leaves pan mode in place; every other mode goes back to default with a hand cursor,
            ' and the selection rectangle is cleared either way.
            If GdViewer1.MouseMode <> ViewerMouseMode.ViewerMouseModePan Then
                GdViewer1.MouseMode = ViewerMouseMode.ViewerMouseModeDefault
                GdViewer1.Cursor = Cursors.Hand
            End If
            GdViewer1.ClearRect()
        Catch ex As Exception
            WriteLog("   Viewer1_Mouseup" & Err.Description, 2)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on each page change. It updates the page label, records the current page and its
    ''' thumbnail tag in ModCCP for the mouse-up handler, and sets which redaction tools and
    ''' navigation buttons are shown.
    ''' </summary>
    Private Sub GdViewer1_PageChanged() Handles GdViewer1.PageChanged
        ' The label text uses font markup that the DevComponents label renders, so the page number
        ' shows in white under the word "Page".
        lblPageNumber.Text = "<font color=" & """" & "#FFFFFF" & """" & ">Page</font><br />  <span>     </span>" & "<font color=" & """" & "#FFFFFF" & """" & ">" & GdViewer1.CurrentPage.ToString & "</font>"
        ModCCP.selectedPage = GdViewer1.CurrentPage
        ' Thumbnail items are numbered from zero while viewer pages start at 1, hence the minus
        ' one; with no tag, nothing below runs and the buttons keep their last state.
        Dim currentpg As String = ThumbPages2.GetItemTag(GdViewer1.CurrentPage - 1)
        Dim OCRPage As Boolean = False
        If currentpg IsNot Nothing Then
            ModCCP.CurrentDoc.CurrentPageTag = currentpg
            ' The blackout panel is 3.5 button widths by default and shrinks to 1.5 for text
            ' pages.
            PanelBlackout.Width = btnRectRedact.Width * 3.5
            ' Tags containing "|text" or "pdftext" (any case) count as text pages; every other
            ' tag, including ocr, pdfocr, redactedocr and unknown ones, is treated as an OCR page.
            If currentpg.ToLower.Contains("|text") Or currentpg.ToLower.Contains("pdftext") Then
                OCRPage = False
                PanelBlackout.Width = btnRectRedact.Width * 1.5
            ElseIf currentpg.ToLower.Contains("|ocr") Then
                OCRPage = True
            ElseIf currentpg.ToLower.Contains("|pdfocr") Or currentpg.ToLower.Contains("|redactedocr") Then
                OCRPage = True
            Else
                OCRPage = True
            End If
            PageChanged = False

            btnRectRedact.Visible = True
            btnSketchRedact.Visible = True
            btnLinearRedact.Visible = True
            ' Text redaction is offered only on text pages; the edit menu, width slider and color
            ' picker are hidden on every page change.
            btnTextRedact.Visible = Not OCRPage
            radialMenuEdit.Visible = False
            SliderWidth.Visible = False
            ColorPickerAnnotate.Visible = False
            ' Next is disabled on the last page and Previous on the first, so a one-page document
            ' has both disabled; disabled buttons get a light gray symbol.
            If GdViewer1.CurrentPage = GdViewer1.PageCount Then
                btnNextPage.Enabled = False
            Else
                btnNextPage.Enabled = True
            End If
            If GdViewer1.CurrentPage = 1 Then
                btnPreviousPage.Enabled = False
            Else
                btnPreviousPage.Enabled = True
            End If
            If btnNextPage.Enabled = True Then
                btnNextPage.SymbolColor = Color.White
            Else
                btnNextPage.SymbolColor = Color.LightGray
            End If
            If btnPreviousPage.Enabled = True Then
                btnPreviousPage.SymbolColor = Color.White
            Else
                btnPreviousPage.SymbolColor = Color.LightGray
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each region the user selects is removed from the viewer as soon as it is picked.
    ''' </summary>
    Private Sub GdViewer1_RegionSelectedByUser(RegionID As Integer) Handles GdViewer1.RegionSelectedByUser
        GdViewer1.RemoveRegionByID(RegionID)

    End Sub


    Private Sub SliderWidth_MouseUp(sender As Object, e As MouseEventArgs) Handles SliderWidth.MouseUp
        SliderWidth.Visible = False
    End Sub
    ''' <summary>
    ''' Sets the border width of the last annotation to the slider value divided by 100, e.g. 250
    ''' gives 2.5. This applies to line, ellipse, rectangle, freehand and arrow annotations;
    ''' highlighters and sticky notes are left unchanged.
    ''' </summary>
    Private Sub SliderWidthItemClick(sender As System.Object, e As System.EventArgs)
        Try
            Dim XX As GdPicture14.Annotations.Annotation
            ' mvarLastAnnotation holds the index of the annotation being edited; if no annotation
            ' has that index, nothing changes.
            XX = GdViewer1.GetAnnotationFromIdx(mvarLastAnnotation)
            If IsNothing(XX) Then
                Exit Sub
            End If
            Select Case XX.GetAnnotationType
                Case Is = GdPictureAnnotationType.AnnotationTypeLine
                    TryCast(XX, AnnotationLine).BorderWidth = SliderWidth.Value / 100
                Case Is = GdPictureAnnotationType.AnnotationTypeEllipse
                    TryCast(XX, AnnotationEllipse).BorderWidth = SliderWidth.Value / 100
                Case Is = GdPictureAnnotationType.AnnotationTypeRectangle
                    TryCast(XX, AnnotationRectangle).BorderWidth = SliderWidth.Value / 100
                Case Is = GdPictureAnnotationType.AnnotationTypeFreeHand
                    TryCast(XX, AnnotationFreeHand).BorderWidth = SliderWidth.Value / 100
                Case Is = GdPictureAnnotationType.AnnotationTypeLineArrow
                    TryCast(XX, AnnotationLineArrow).BorderWidth = SliderWidth.Value / 100
                Case Is = GdPictureAnnotationType.AnnotationTypeRectangleHighlighter
                Case Is = GdPictureAnnotationType.AnnotationTypeStickyNote
            End Select
            If XX.GetAnnotationType = GdPictureAnnotationType.AnnotationTypeLine Then

            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub ColorPickerAnnotate_PopupClose(sender As Object, e As System.EventArgs) Handles ColorPickerAnnotate.PopupClose
        ColorPickerAnnotate.Visible = False
    End Sub
    ''' <summary>
    ''' Shows the color picker and opens it with PerformClick, then reads SelectedColor as soon as
    ''' that call returns. Shapes get it as their stroke color and text annotations as their fore
    ''' color.
    ''' </summary>
    Private Sub ColorPickerAnnotateItemClick(sender As System.Object, e As System.EventArgs)
        Try
            Dim XX As GdPicture14.Annotations.Annotation
            XX = GdViewer1.GetAnnotationFromIdx(mvarLastAnnotation)
            SliderWidth.Visible = False
            ColorPickerAnnotate.Visible = True
            ColorPickerAnnotate.PerformClick()
            XX = GdViewer1.GetAnnotationFromIdx(mvarLastAnnotation)
            If IsNothing(XX) Then
                Exit Sub
            End If
            Select Case XX.GetAnnotationType
                Case Is = GdPictureAnnotationType.AnnotationTypeLine
                    TryCast(XX, AnnotationLine).StrokeColor = ColorPickerAnnotate.SelectedColor
                Case Is = GdPictureAnnotationType.AnnotationTypeEllipse
                    TryCast(XX, AnnotationEllipse).StrokeColor = ColorPickerAnnotate.SelectedColor
                Case Is = GdPictureAnnotationType.AnnotationTypeRectangle
                    TryCast(XX, AnnotationRectangle).StrokeColor = ColorPickerAnnotate.SelectedColor
                Case Is = GdPictureAnnotationType.AnnotationTypeFreeHand
                    TryCast(XX, AnnotationFreeHand).StrokeColor = ColorPickerAnnotate.SelectedColor
                Case Is = GdPictureAnnotationType.AnnotationTypeLineArrow
                    TryCast(XX, AnnotationLineArrow).StrokeColor = ColorPickerAnnotate.SelectedColor
                Case Is = GdPictureAnnotationType.AnnotationTypeText
                    TryCast(XX, AnnotationText).ForeColor = ColorPickerAnnotate.SelectedColor
            End Select
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Switches to the pages tab and opens the document tree in the left panel. btnPagesShow is set
    ''' to "Hide" only if the panel was already open before this click expands it.
    ''' </summary>
    Private Sub RibbonTabPages_Click(sender As Object, e As System.EventArgs) Handles RibbonTabPages.Click
        If Not scMain.Panel1Collapsed Then
            btnPagesShow.Text = "Hide"
        End If
        tabMain.SelectedTab = TabItemPages2
        HideMenuPanel()
        TabControlLeft.SelectedTab = TabItemDocuments
        scMain.Panel1Collapsed = False
        btnDocumentsShowTree.Text = "Hide"
        btnDocumentsShowTree.Tooltip = "Hide the Document Structure Tree"
    End Sub

    ''' <summary>
    ''' Dispatches on the clicked item's text, ignoring case. Each action except delete re-fetches
    ''' the annotation at mvarLastAnnotation and stops if none exists. Unknown texts do nothing.
    ''' </summary>
    Private Sub RadialMenuItemClick(sender As System.Object, e As System.EventArgs)
        Try
            Dim item As RadialMenuItem = TryCast(sender, RadialMenuItem)
            If item Is Nothing Then
                Exit Sub
            End If
            Dim XX As GdPicture14.Annotations.Annotation
            Select Case item.Text.ToLower
                Case "color"
                    SliderWidth.Visible = False
                    ColorPickerAnnotate.Visible = True
                    ColorPickerAnnotate.PerformClick()
                    XX = GdViewer1.GetAnnotationFromIdx(mvarLastAnnotation)
                    If IsNothing(XX) Then
                        Exit Sub
                    End If
                    Select Case XX.GetAnnotationType
                        Case Is = GdPictureAnnotationType.AnnotationTypeLine
                            TryCast(XX, AnnotationLine).StrokeColor = ColorPickerAnnotate.SelectedColor
                        Case Is = GdPictureAnnotationType.AnnotationTypeEllipse
                            TryCast(XX, AnnotationEllipse).StrokeColor = ColorPickerAnnotate.SelectedColor
                        Case Is = GdPictureAnnotationType.AnnotationTypeRectangle
                            TryCast(XX, AnnotationRectangle).StrokeColor = ColorPickerAnnotate.SelectedColor
                        Case Is = GdPictureAnnotationType.AnnotationTypeFreeHand
                            TryCast(XX, AnnotationFreeHand).StrokeColor = ColorPickerAnnotate.SelectedColor
                        Case Is = GdPictureAnnotationType.AnnotationTypeLineArrow
                            TryCast(XX, AnnotationLineArrow).StrokeColor = ColorPickerAnnotate.SelectedColor
                        Case Is = GdPictureAnnotationType.AnnotationTypeText
                            TryCast(XX, AnnotationText).ForeColor = ColorPickerAnnotate.SelectedColor
                    End Select
                ' Shows the slider and applies its current value at once with the same
                ' divide-by-100 rule as SliderWidthItemClick.
                Case "width"
                    ColorPickerAnnotate.Visible = False
                    SliderWidth.Visible = True
                    XX = GdViewer1.GetAnnotationFromIdx(mvarLastAnnotation)
                    If IsNothing(XX) Then
                        Exit Sub
                    End If
                    Select Case XX.GetAnnotationType
                        Case Is = GdPictureAnnotationType.AnnotationTypeLine
                            TryCast(XX, AnnotationLine).BorderWidth = SliderWidth.Value / 100
                        Case Is = GdPictureAnnotationType.AnnotationTypeEllipse
                            TryCast(XX, AnnotationEllipse).BorderWidth = SliderWidth.Value / 100
                        Case Is = GdPictureAnnotationType.AnnotationTypeRectangle
                            TryCast(XX, AnnotationRectangle).BorderWidth = SliderWidth.Value / 100
                        Case Is = GdPictureAnnotationType.AnnotationTypeFreeHand
                            TryCast(XX, AnnotationFreeHand).BorderWidth = SliderWidth.Value / 100
                        Case Is = GdPictureAnnotationType.AnnotationTypeLineArrow
                            TryCast(XX, AnnotationLineArrow).BorderWidth = SliderWidth.Value / 100
                        Case Is = GdPictureAnnotationType.AnnotationTypeRectangleHighlighter
                        Case Is = GdPictureAnnotationType.AnnotationTypeStickyNote
                    End Select
                    If XX.GetAnnotationType = GdPictureAnnotationType.AnnotationTypeLine Then

                    End If
                ' Makes text or embedded-image annotations more opaque: opacity times 1.25, capped
                ' at 1; e.g. 0.5 becomes 0.625.
                Case "trans2"
                    XX = GdViewer1.GetAnnotationFromIdx(mvarLastAnnotation)
                    XX = GdViewer1.GetAnnotationFromIdx(mvarLastAnnotation)
                    If IsNothing(XX) Then
                        Exit Sub
                    End If
                    If XX.GetAnnotationType = GdPictureAnnotationType.AnnotationTypeText Then
                        Dim textAnnotation As AnnotationText = TryCast(XX, AnnotationText)
                        textAnnotation.Opacity = textAnnotation.Opacity * 1.25
                        If textAnnotation.Opacity >= 1 Then
                            textAnnotation.Opacity = 1
                        End If
                    End If
                    If XX.GetAnnotationType = GdPictureAnnotationType.AnnotationTypeEmbeddedImage Then
                        Dim imageAnnotation As AnnotationEmbeddedImage = TryCast(XX, AnnotationEmbeddedImage)
                        imageAnnotation.Opacity = imageAnnotation.Opacity * 1.25
                        If imageAnnotation.Opacity >= 1 Then
                            imageAnnotation.Opacity = 1
                        End If
                    End If
                ' Makes text or embedded-image annotations more transparent: opacity times 0.85,
                ' floored at 0.1. Starting from 1, the 15th click reaches the floor. The floor
                ' keeps the value above zero, so "trans2" can still raise it, because 0 times 1.25
                ' stays 0.
                Case "trans"
                    XX = GdViewer1.GetAnnotationFromIdx(mvarLastAnnotation)
                    If IsNothing(XX) Then
                        radialMenuEdit.Visible = False
                        Exit Sub
                    End If
                    XX = GdViewer1.GetAnnotationFromIdx(mvarLastAnnotation)
                    If XX.GetAnnotationType = GdPictureAnnotationType.AnnotationTypeText Then
                        Dim textAnnotation As AnnotationText = TryCast(XX, AnnotationText)
                        textAnnotation.Opacity = textAnnotation.Opacity * 0.85
                        If textAnnotation.Opacity <= 0.1 Then
                            textAnnotation.Opacity = 0.1F
                        End If
                    End If
                    If XX.GetAnnotationType = GdPictureAnnotationType.AnnotationTypeEmbeddedImage Then
                        Dim imageAnnotation As AnnotationEmbeddedImage = TryCast(XX, AnnotationEmbeddedImage)
                        imageAnnotation.Opacity = imageAnnotation.Opacity * 0.85
                        If imageAnnotation.Opacity <= 0.1 Then
                            imageAnnotation.Opacity = 0.1F
                        End If
                    End If
                ' Deletes by index with no lookup first, then hides the edit menu because its
                ' target is gone.
                Case "delete"
                    GdViewer1.DeleteAnnotation(mvarLastAnnotation)
                    radialMenuEdit.Visible = False
                ' The dialog result is not checked, so FontDialog1.Font is applied whether the
                ' dialog was confirmed or cancelled.
                Case "font"
                    FontDialog1.ShowDialog()
                    myFont = FontDialog1.Font
                    XX = GdViewer1.GetAnnotationFromIdx(mvarLastAnnotation)
                    If IsNothing(XX) Then
                        Exit Sub
                    End If
                    If XX.GetAnnotationType = GdPictureAnnotationType.AnnotationTypeText Then
                        Dim textAnnotation As AnnotationText = TryCast(XX, AnnotationText)
                        textAnnotation.FontName = myFont.Name
                        textAnnotation.FontSize = myFont.Size
                        ' The style is rebuilt from Regular by adding each flag the font has;
                        ' FontStyle flags are distinct bits, so Bold plus Italic gives 3.
                        textAnnotation.FontStyle = FontStyle.Regular
                        If myFont.Bold Then
                            textAnnotation.FontStyle += FontStyle.Bold
                        End If
                        If myFont.Italic Then
                            textAnnotation.FontStyle += FontStyle.Italic
                        End If
                        If myFont.Underline Then
                            textAnnotation.FontStyle += FontStyle.Underline
                        End If
                        If myFont.Strikeout Then
                            textAnnotation.FontStyle += FontStyle.Strikeout
                        End If
                    End If
            End Select
        Catch ex As Exception
            MsgBox("radialMenuItemCLick: " & ex.Message)
        End Try
    End Sub

#End Region


End Class
