' Drives interactive PDF annotation on the GdPicture viewer. Ribbon and radial-menu buttons arm
' the viewer to draw an ellipse, rectangle, line, arrow, freehand stroke, text or image, using the
' colour picker, width slider and myFont. The viewer's added and selected events store the
' annotation index in mvarLastAnnotation, which the delete buttons and the Delete key later use,
' and selecting an annotation moves the radial menu, colour picker and width slider next to it.
' The file also rebuilds the page thumbnails while keeping their tags, keeps the page buttons in
' step with the viewer, and on exit can return a QC document to QC status before closing and
' disposing the viewers and document.
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Data.SqlClient
Imports System.IO
Imports System.Windows.Forms


Imports GdPicture14
Imports GdPicture14.Annotations

Imports DevComponents.DotNetBar.Rendering
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.SuperGrid

Imports DevComponents.Tree


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'new variables

#Region "PDF Annotations"
    ''' <summary>
    ''' Arms the viewer for the next drawing based on the mode string stored in
    ''' RibbonBarAnnotation.Tag. If no tag is set, or the tag is not one of the listed strings,
    ''' nothing is armed.
    ''' </summary>
    Private Sub btnFloatAnnotation_Click(sender As Object, e As EventArgs)
        If Not IsNothing(RibbonBarAnnotation.Tag) Then
            Select Case RibbonBarAnnotation.Tag.ToString
                Case "circ"
                    ' Border width is the slider value divided by 250, so a slider value of 50
                    ' gives 0.2. The shape is outlined in the picked colour and not filled.
                    GdViewer1.AddEllipseAnnotInteractive(False, True, Color.White, ColorPickerAnnotate.SelectedColor, SliderWidth.Value / 250, 1.0F)
                Case "rect"
                    GdViewer1.AddRectangleAnnotInteractive(False, True, Color.White, ColorPickerAnnotate.SelectedColor, SliderWidth.Value / 250, 1.0F)
                Case "line"
                    GdViewer1.AddLineAnnotInteractive(ColorPickerAnnotate.SelectedColor, SliderWidth.Value / 250, LineCap.Flat, LineCap.Flat, 1.0F)
                Case "arrow"
                    ' The arrow head uses a much larger divisor than the line width. For a slider
                    ' value of 50, the head is 10 wide and 10 long while the line is 0.2.
                    Dim WidthArrow As Single = SliderWidth.Value / 5
                    GdViewer1.AddLineArrowAnnotInteractive(ColorPickerAnnotate.SelectedColor, SliderWidth.Value / 250, WidthArrow, WidthArrow, True, 1.0F)
                Case "sketch"
                    GdViewer1.AddFreeHandAnnotInteractive(ColorPickerAnnotate.SelectedColor, SliderWidth.Value / 250, LineCap.Flat, LineCap.Flat, 1.0F)
                Case "highlight"
                    ' Highlight is a yellow line drawn at half opacity, so text under it stays
                    ' readable.
                    GdViewer1.AddLineAnnotInteractive(Color.Yellow, SliderWidth.Value / 250, LineCap.Flat, LineCap.Flat, 0.5F)
                Case "whiteout"
                    GdViewer1.AddFreeHandAnnotInteractive(Color.White, SliderWidth.Value / 250, LineCap.Flat, LineCap.Flat, 1.0F)
                    GdViewer1.Cursor = Cursors.Cross
                Case "blackout"
                    GdViewer1.AddFreeHandAnnotInteractive(Color.Black, SliderWidth.Value / 250, LineCap.Flat, LineCap.Flat, 1.0F)
                    GdViewer1.Cursor = Cursors.Cross
                Case "select"
                    ' Cancels any drawing that is still armed before switching the mouse to area
                    ' selection, so the next drag selects instead of drawing.
                    GdViewer1.CancelLastAnnotInteractiveAdd()
                    GdViewer1.MouseMode = GdPicture14.ViewerMouseMode.MouseModeAreaSelection
                Case "text"
                    ' Text is placed with the literal "New Text", which the user then edits; font
                    ' family, style and size come from myFont.
                    GdViewer1.AddTextAnnotationInteractive("New Text", ColorPickerAnnotate.SelectedColor, myFont.FontFamily.ToString, myFont.Style, myFont.Size, True, Color.Red, Color.White, 1.0F, 0)
                Case "watermark"
                    GdViewer1.AddTextAnnotationInteractive("Watermark", ColorPickerAnnotate.SelectedColor, myFont.FontFamily.ToString, myFont.Style, myFont.Size, True, Color.Red, Color.White, 0.5F, 0)
            End Select
        End If
    End Sub

    Private Sub btnWatermark_Click(sender As Object, e As EventArgs) Handles btnWatermark2.Click
        ' Same call as the "watermark" ribbon mode, at half opacity; the radial menu is then
        ' hidden so it does not cover the placement.
        GdViewer1.AddTextAnnotationInteractive("Watermark", ColorPickerAnnotate.SelectedColor, myFont.FontFamily.ToString, myFont.Style, myFont.Size, True, Color.Red, Color.White, 0.5F, 0)
        radialMenuEdit.Visible = False
    End Sub

    ''' <summary>
    ''' Arms the viewer to place the image file as an embedded image annotation. A missing path does
    ''' nothing, and any exception from the viewer is swallowed, so a failed stamp gives no message.
    ''' </summary>
    Private Sub AddStamp(ByVal stampFile As String)
        Try
            If File.Exists(stampFile) Then
                Dim myImage As New GdPicture14.GdPictureImaging
                GdViewer1.AddEmbeddedImageAnnotInteractive(stampFile, False, Color.White, 0.02, 1.0F)

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs after the user finishes drawing. It records the new index so Delete can remove it, and
    ''' marks the document and page as changed.
    ''' </summary>
    Private Sub GdViewer1_AnnotationAddedByUser(ByVal AnnotationIdx As Integer) Handles GdViewer1.AnnotationAddedByUser
        mvarLastAnnotation = AnnotationIdx
        'refresh the changes
        DocumentChanged = True
        PageChanged = True
        radialMenuEdit.Visible = False
        ' In sketch mode the freehand tool is armed again right away, so the user can draw several
        ' strokes in a row without pressing the button each time.
        If RibbonBarAnnotation.Tag = "sketch" Then
            GdViewer1.AddFreeHandAnnotInteractive(ColorPickerAnnotate.SelectedColor, SliderWidth.Value / 250, LineCap.Flat, LineCap.Flat, 1.0F)
            GdViewer1.Cursor = Cursors.Cross
        End If
        Try
            ColorPickerAnnotate.Visible = False

            Dim x As Integer = 0
            Dim y As Integer = 0

            ' Converts the generic annotation to its concrete type so its bounds can be read.
            ' Errors here are swallowed so they cannot interrupt drawing.
            Dim mvarAnnotation As GdPicture14.Annotations.Annotation = GdViewer1.GetAnnotationFromIdx(AnnotationIdx)
            Select Case mvarAnnotation.GetAnnotationType
                Case GdPicture14.Annotations.Annotation.GdPictureAnnotationType.AnnotationTypeRectangle
                    Dim annot As GdPicture14.Annotations.AnnotationRectangle = TryCast(mvarAnnotation, GdPicture14.Annotations.AnnotationRectangle)
                    GDcurrentPDF.GetPageTextArea(annot.Left, annot.Top, annot.Width, annot.Height)
                Case GdPicture14.Annotations.Annotation.GdPictureAnnotationType.AnnotationTypeLine
                    Dim annot As GdPicture14.Annotations.AnnotationLine = TryCast(mvarAnnotation, GdPicture14.Annotations.AnnotationLine)
                    GdViewer1.CoordDocumentInchToViewerPixel(annot.Left, annot.Top, x, y)

            End Select
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Shows the radial edit menu and moves it to the selected annotation's top-left corner,
    ''' converted from document inches to viewer pixels.
    ''' </summary>
    Private Sub GdViewer1_AnnotationSelected(ByVal AnnotationIdx As Integer) Handles GdViewer1.AnnotationSelected
        Try
            mvarLastAnnotation = AnnotationIdx
            radialMenuEdit.Visible = True
            Dim x As Integer
            Dim y As Integer
            Dim mvarAnnot As GdPicture14.Annotations.Annotation
            ' The event's index is stored first, but positioning only happens when the viewer
            ' still reports a selection; otherwise the menu is shown at its previous position.
            If GdViewer1.GetSelectedAnnotationIdx >= 0 Then
                ColorPickerAnnotate.Visible = False
                mvarAnnot = GdViewer1.GetAnnotationFromIdx(mvarLastAnnotation)
                Select Case mvarAnnot.GetAnnotationType
                    Case GdPicture14.Annotations.Annotation.GdPictureAnnotationType.AnnotationTypeLine
                        Dim annot As GdPicture14.Annotations.AnnotationLine = TryCast(mvarAnnot, GdPicture14.Annotations.AnnotationLine)
                        GdViewer1.CoordDocumentInchToViewerPixel(annot.Left, annot.Top, x, y)
                        radialMenuEdit.Left = x
                        radialMenuEdit.Top = y
                    Case GdPicture14.Annotations.Annotation.GdPictureAnnotationType.AnnotationTypeEllipse
                        Dim annot As GdPicture14.Annotations.AnnotationEllipse = TryCast(mvarAnnot, GdPicture14.Annotations.AnnotationEllipse)
                        GdViewer1.CoordDocumentInchToViewerPixel(annot.Left, annot.Top, x, y)
                        radialMenuEdit.Left = x
                        radialMenuEdit.Top = y
                    Case GdPicture14.Annotations.Annotation.GdPictureAnnotationType.AnnotationTypeRectangle
                        Dim annot As GdPicture14.Annotations.AnnotationRectangle = TryCast(mvarAnnot, GdPicture14.Annotations.AnnotationRectangle)
                        GdViewer1.CoordDocumentInchToViewerPixel(annot.Left, annot.Top, x, y)
                        radialMenuEdit.Left = x
                        radialMenuEdit.Top = y
                    Case GdPicture14.Annotations.Annotation.GdPictureAnnotationType.AnnotationTypeFreeHand
                        Dim annot As GdPicture14.Annotations.AnnotationFreeHand = TryCast(mvarAnnot, GdPicture14.Annotations.AnnotationFreeHand)
                        GdViewer1.CoordDocumentInchToViewerPixel(annot.Left, annot.Top, x, y)
                        radialMenuEdit.Left = x
                        radialMenuEdit.Top = y
                    Case GdPicture14.Annotations.Annotation.GdPictureAnnotationType.AnnotationTypeLineArrow
                        Dim annot As GdPicture14.Annotations.AnnotationLineArrow = TryCast(mvarAnnot, GdPicture14.Annotations.AnnotationLineArrow)
                        GdViewer1.CoordDocumentInchToViewerPixel(annot.Left, annot.Top, x, y)
                        radialMenuEdit.Left = x
                        radialMenuEdit.Top = y
                    Case GdPicture14.Annotations.Annotation.GdPictureAnnotationType.AnnotationTypeText
                        Dim annot As GdPicture14.Annotations.AnnotationText = TryCast(mvarAnnot, GdPicture14.Annotations.AnnotationText)
                        GdViewer1.CoordDocumentInchToViewerPixel(annot.Left, annot.Top, x, y)
                        radialMenuEdit.Left = x
                        radialMenuEdit.Top = y
                    Case GdPicture14.Annotations.Annotation.GdPictureAnnotationType.AnnotationTypeEmbeddedImage
                        Dim annot As GdPicture14.Annotations.AnnotationEmbeddedImage = TryCast(mvarAnnot, GdPicture14.Annotations.AnnotationEmbeddedImage)
                        GdViewer1.CoordDocumentInchToViewerPixel(annot.Left, annot.Top, x, y)
                        radialMenuEdit.Left = x
                        radialMenuEdit.Top = y
                    Case Else
                        ' Types not listed, such as ellipses drawn by other means, show a message
                        ' and leave the menu where it was, though the picker and slider are still
                        ' placed relative to it.
                        MsgBox("Annotation Type Not defined " & mvarAnnot.GetAnnotationType.ToString)
                End Select
                ' The colour picker sits 50 px above the menu, and the slider 25 px to the left
                ' and 50 px below. For a menu at (300, 200), the picker lands at (300, 150) and
                ' the slider at (275, 250).
                ColorPickerAnnotate.Left = radialMenuEdit.Left
                ColorPickerAnnotate.Top = radialMenuEdit.Top - 50
                SliderWidth.Left = radialMenuEdit.Left - 25
                SliderWidth.Top = radialMenuEdit.Top + 50
            End If

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Shared by three delete buttons. It removes the last added or selected annotation, then sets
    ''' the index to -1 so a repeated click does nothing until another annotation is added or
    ''' selected.
    ''' </summary>
    Private Sub btnDeleteAnnotation_Click(sender As Object, e As EventArgs) Handles btnDeleteAnnotation2.Click, btnPrivacyDeleteAnnotation.Click, btnQCDeleteAnnotation.Click
        If (mvarLastAnnotation >= 0) Then
            GdViewer1.DeleteAnnotation(mvarLastAnnotation)
            mvarLastAnnotation = -1
        End If
        radialMenuEdit.Visible = False
    End Sub

    ''' <summary>
    ''' The buttons below arm the same tools as the matching ribbon modes, without reading
    ''' RibbonBarAnnotation.Tag.
    ''' </summary>
    Private Sub btnDrawCircle_Click(sender As Object, e As EventArgs) Handles btnDrawCircle2.Click
        GdViewer1.AddEllipseAnnotInteractive(False, True, Color.White, ColorPickerAnnotate.SelectedColor, SliderWidth.Value / 250, 1.0F)
    End Sub

    Private Sub btnDrawRectangle_Click(sender As Object, e As EventArgs) Handles btnDrawRectangle2.Click
        GdViewer1.AddRectangleAnnotInteractive(False, True, Color.White, ColorPickerAnnotate.SelectedColor, SliderWidth.Value / 250, 1.0F)
    End Sub

    Private Sub btnDrawArrow_Click(sender As Object, e As EventArgs) Handles btnDrawArrow2.Click
        Dim WidthArrow As Single = SliderWidth.Value / 5
        GdViewer1.AddLineArrowAnnotInteractive(ColorPickerAnnotate.SelectedColor, SliderWidth.Value / 250, WidthArrow, WidthArrow, True, 1.0F)
    End Sub

    Private Sub btnDrawLine_Click(sender As Object, e As EventArgs) Handles btnDrawLine2.Click
        GdViewer1.AddLineAnnotInteractive(ColorPickerAnnotate.SelectedColor, SliderWidth.Value / 250, LineCap.Flat, LineCap.Flat, 1.0F)
    End Sub

    Private Sub btnDrawSketch_Click(sender As Object, e As EventArgs) Handles btnDrawSketch2.Click
        GdViewer1.AddFreeHandAnnotInteractive(ColorPickerAnnotate.SelectedColor, SliderWidth.Value / 250, LineCap.Flat, LineCap.Flat, 1.0F)
    End Sub

    ''' <summary>
    ''' Shared by three buttons; each button's own Tag picks the shape. A tag not listed leaves the
    ''' viewer unarmed.
    ''' </summary>
    Private Sub btnWhiteout_Click(sender As Object, e As EventArgs) Handles btnWhiteout2.Click, btnPrivacyDrawWhiteout.Click, btnQCPrivacyDrawWhiteout.Click
        Select Case sender.tag
            Case "rect"
                ' Draws a filled white rectangle with no stroke, so covered content disappears
                ' without a visible border.
                GdViewer1.AddRectangleAnnotInteractive(True, False, Color.White, Color.Black, 0.1, 1.0F)
                GdViewer1.Cursor = Cursors.Cross
            Case "sketch"
                GdViewer1.AddFreeHandAnnotInteractive(Color.White, SliderWidth.Value / 250, LineCap.Flat, LineCap.Flat, 1.0F)
                GdViewer1.Cursor = Cursors.Cross
            Case "line", "default"
                GdViewer1.AddLineAnnotInteractive(Color.White, SliderWidth.Value / 250, LineCap.Flat, LineCap.Flat, 1.0F)
                GdViewer1.Cursor = Cursors.Hand


        End Select
    End Sub

    ''' <summary>
    ''' Same yellow, half-opacity line as the ribbon "highlight" mode, with a hand cursor.
    ''' </summary>
    Private Sub btnHighlight_Click(sender As Object, e As EventArgs) Handles btnHighlight2.Click

        GdViewer1.AddLineAnnotInteractive(Color.Yellow, SliderWidth.Value / 250, LineCap.Flat, LineCap.Flat, 0.5F)
        GdViewer1.Cursor = Cursors.Hand

    End Sub

    Private Sub btnBlackout_Click(sender As Object, e As EventArgs) Handles btnBlackout2.Click
        Select Case sender.tag
            Case "rect"
                ' Filled black rectangle with no stroke; the other tags draw black freehand
                ' strokes or lines at the slider width.
                GdViewer1.AddRectangleAnnotInteractive(True, False, Color.Black, Color.Black, 0.1, 1.0F)
                GdViewer1.Cursor = Cursors.Cross
            Case "sketch"
                GdViewer1.AddFreeHandAnnotInteractive(Color.Black, SliderWidth.Value / 250, LineCap.Flat, LineCap.Flat, 1.0F)
                GdViewer1.Cursor = Cursors.Cross
            Case "line", "default"
                GdViewer1.AddLineAnnotInteractive(Color.Black, SliderWidth.Value / 250, LineCap.Flat, LineCap.Flat, 1.0F)
                GdViewer1.Cursor = Cursors.Hand


        End Select

    End Sub

    ''' <summary>
    ''' Only cancels the pending drawing. Unlike the ribbon "select" mode, it leaves the mouse mode
    ''' as it is.
    ''' </summary>
    Private Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect2.Click
        GdViewer1.CancelLastAnnotInteractiveAdd()

    End Sub
#End Region

    ''' <summary>
    ''' Reloads the thumbnail strip from GDcurrentPDF after pages change, and puts each page's tag
    ''' back by position.
    ''' </summary>
    Private Sub reloadPDFandThumbTags()
        Try
            ' this sub updates the current PDF with any changes like combine PDFs/
            'save 
            Dim saveThumbTags(Math.Max(1000, ThumbPages2.ItemCount - 1)) As String
            ' Holds tags for at least 1001 pages, and grows to fit the page count before and
            ' after the reload.
            ' Untagged pages are stored as "" rather than Nothing, so the restore loop can tell a
            ' page that existed before the reload from one that did not.
            For iThumb As Integer = 0 To (ThumbPages2.ItemCount - 1)
                If Not IsNothing(ThumbPages2.GetItemTag(iThumb)) Then
                    saveThumbTags(iThumb) = ThumbPages2.GetItemTag(iThumb)
                Else
                    saveThumbTags(iThumb) = ""
                End If
            Next
            ThumbPages2.LoadFromGdPicturePDF(GDcurrentPDF)
            ' ReDim Preserve keeps the saved tags and adds Nothing slots for the extra pages.
            If ThumbPages2.ItemCount > saveThumbTags.Length Then
                ReDim Preserve saveThumbTags(ThumbPages2.ItemCount - 1)
            End If

            ' Pages that existed before the reload get their saved tag back. New pages, whose
            ' slots are still Nothing, fall back to strthumbTags. For example, going from 5 pages
            ' to 7, pages 5 and 6 take strthumbTags(5) and strthumbTags(6).
            For ithumb As Integer = 0 To (ThumbPages2.ItemCount - 1)
                'attempt to fix thumbnail tabs
                If Not IsNothing(saveThumbTags(ithumb)) Then
                    ThumbPages2.SetItemTag(ithumb, saveThumbTags(ithumb))
                Else
                    ThumbPages2.SetItemTag(ithumb, strthumbTags(ithumb))
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Shared exit handler. If the QC tree's first node has children, the user must confirm before
    ''' the first child's document is set back to "QC".
    ''' </summary>
    Private Sub btnDocsExit_Click(sender As Object, e As EventArgs) Handles btnDocsExit3.Click, btnQCExit.Click, RibbonTabItemExit.Click
        Try
            If TreeGXQA.Nodes(0).Nodes.Count > 0 Then
                'this is the qc due back document so lets reset it to qc
                Dim TreeGxDir As String
                ' The first child's Tag holds the directory key passed to dbUpdateQCStatus.
                TreeGxDir = TreeGXQA.Nodes(0).Nodes(0).Tag
                Dim mresult As Integer = MsgBox("You have active documents in the QC Release State.  If you exit, the file will revert back to QC status.  Would you like to exit?", MsgBoxStyle.Question + MsgBoxStyle.YesNo)
                If mresult = MsgBoxResult.Yes Then
                    'reset document status = qc
                    dbUpdateQCStatus(TreeGxDir, "QC", "")
                Else
                    ' Answering No cancels the whole exit, and nothing is closed.
                    Exit Sub
                End If
            End If
            ' The document is closed and GdPicture images are released before the viewers and the
            ' PDF object are disposed. An exception at any step shows a message and stops before
            ' Application.Exit.
            GDcurrentPDF.CloseDocument()
            GdPictureDocumentUtilities.ReleaseAllGdPictureImages()
            GdViewer1.Dispose()
            gdviewerminingOverview.Dispose()
            GDcurrentPDF.Dispose()
            saveMostRecent()
            Application.Exit()
        Catch ex As Exception
            MsgBox("Exception thrown on exit" & ex.Message)
        End Try

    End Sub
    Private Sub saveMostRecent()
    End Sub
    ''' <summary>
    ''' Enables both page buttons, then disables whichever one would step past the first or last
    ''' page. A one-page document disables both.
    ''' </summary>
    Private Sub GdViewer1_MouseWheel(sender As Object, e As MouseEventArgs) Handles GdViewer1.MouseWheel
        btnPreviousPage.Enabled = True
        btnNextPage.Enabled = True

        If GdViewer1.CurrentPage = 1 Then
            btnPreviousPage.Enabled = False
        End If
        If GdViewer1.CurrentPage = GdViewer1.PageCount Then
            btnNextPage.Enabled = False
        End If
        If GdViewer1.PageCount = 1 Then
            btnPreviousPage.Enabled = False
            btnNextPage.Enabled = False
        End If
        ' Processes pending window messages so the new button states are drawn before the handler
        ' returns.
        Application.DoEvents()

    End Sub

    Private Sub GdViewer1_KeyUp(sender As Object, e As KeyEventArgs) Handles GdViewer1.KeyUp

        ' Delete works like the delete buttons. Keys.Add and Keys.Subtract are the numeric keypad
        ' plus and minus keys, which zoom the viewer.
        Select Case e.KeyCode
            Case Keys.Delete
                If (mvarLastAnnotation >= 0) Then
                    GdViewer1.DeleteAnnotation(mvarLastAnnotation)
                    mvarLastAnnotation = -1
                End If
            Case Keys.Add
                GdViewer1.ZoomIN()
            Case Keys.Subtract
                GdViewer1.ZoomOUT()
        End Select
    End Sub
    ''' <summary>
    ''' After any zoom, the mouse returns to default mode and the current selection is applied
    ''' again, so the selection shown matches the new scale.
    ''' </summary>
    Private Sub GdViewer1_AfterZoomChange() Handles GdViewer1.AfterZoomChange
        GdViewer1.MouseMode = GdPicture14.ViewerMouseMode.MouseModeDefault
        radialMenuEdit.Refresh()
        GdViewer1.SelectAnnotation(GdViewer1.GetSelectedAnnotationIdx)
    End Sub
End Class
