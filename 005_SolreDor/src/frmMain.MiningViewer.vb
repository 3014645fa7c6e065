' Lets the user mark OCR zones on a rendered page in the mining overview viewer, then OCRs and
' stores them for up to five text fields. A drawn rectangle is scaled from viewer document units
' to rendered-page pixels, clipped from mvarrenderpage to a temp TIFF, and OCRed. It is also
' turned into a zone-location string ("OCR:…" or, with an anchor, "AOCR-…") in MiningProps.Fields.
' The form fields intRegionIDs(1..5), myTextControl, mvarSelectedRegion and mvarselectedzone link
' each viewer region to its field, so myTextControl must point at a field box before a zone is
' drawn. Moving or resizing a region later rewrites the selected field's string through
' SetRegionControls. The rest toggles mining options, imports INI profiles into the database and
' doc-type tree, and reads list selections.
Imports System.IO
Imports System.IO.Directory
Imports GdPicture14
Imports System.Text.RegularExpressions
Imports DevComponents.DotNetBar
Imports DevComponents.AdvTree
Imports System.Data.SqlClient
Imports EldaDorFabric10

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns with a warning unless the session is Pro or Enterprise edition. It then switches to
    ''' the mining and text-extraction tabs and OCRs the stored region of interest, but only when a
    ''' page is loaded and both ROI width and height are positive. The ROI is held as fractions of
    ''' the page, the form SetROI writes.
    ''' </summary>
    Private Sub BtnMiningSettings_Click(sender As Object, e As EventArgs) Handles TabSettingsMining.Click

        Dim IRSession20 As Boolean = ModCCP.IRSession.FeatureSet And 2

        If ModCCP.IRSession.ProEdition = False And ModCCP.IRSession.EntEdition = False Then
            popupWarning("Text mining is not included with this license.")
            Exit Sub
        End If

        Dim Top As Single
        Dim left As Single
        Dim pagetop As Single
        Dim pageLeft As Single

        TabControlSettings.SelectedTab = TabSettingsMining
        TabControlExtraction.SelectedTab = TabItemExtractText

        If GDcurrentPDF.GetPageCount() = 0 Then Exit Sub
        'Rubberband a rectangle to be OCR'ed
        If ModCCP.CurrentDoc.ROIWidth > 0 And ModCCP.CurrentDoc.ROIHeight > 0 Then
            Dim sOCR As String = ""
            Dim iType As Integer
            Dim OutputTifPath As String = Temp_Path() & "ZoneClip.tif"

            ' pageLeft and pagetop hold the rendered page's pixel width and height, not positions.
            ' The ROI fractions are scaled by them: ROILeft 0.25 and ROIWidth 0.5 on a page 2480
            ' pixels wide give a clip starting at x 620 that is 1240 pixels wide.
            pageLeft = _gdPictureImaging.GetWidth(mvarrenderpage)
            pagetop = _gdPictureImaging.GetHeight(mvarrenderpage)
            left = ModCCP.CurrentDoc.ROILeft * pageLeft
            Dim length As Single = ModCCP.CurrentDoc.ROIWidth * pageLeft
            Top = ModCCP.CurrentDoc.ROITop * pagetop
            Dim height As Single = ModCCP.CurrentDoc.ROIHeight * pagetop


            ' The clip is a separate image, saved as a Group 4 TIFF in the temp folder and
            ' released right after, so only the file reaches the OCR engine and the rendered page
            ' itself is untouched.
            Dim pnClip As Integer = _gdPictureImaging.CreateClonedGdPictureImageArea(mvarrenderpage, left, Top, length, height)
            _gdPictureImaging.SaveAsTIFF(pnClip, OutputTifPath, TiffCompression.TiffCompressionCCITT4)
            _gdPictureImaging.ReleaseGdPictureImage(pnClip)


            ' OCR runs only when text mining is switched on. The engine is picked by OCRMode
            ' compared in lower case, and any value other than "tesseract" goes to the Nicom path.
            ' The text is written to slot 1 of PageOCRText whatever page is shown.
            If ModuleStartUp.MiningProps.TextMining Then
                If ModCCP.OCRSettings.OCRMode.ToLower = "tesseract" Then
                    sOCR = IRServices.OCRTesseractClipboard(OutputTifPath)

                Else
                    sOCR = IRServices.OCRNicomClipboard(OutputTifPath, iType, "")


                End If
                IRServices.PageOCRText(1) = sOCR


            End If
            ' Returns the viewer to default mouse mode after a ROI read; with no positive ROI the
            ' mode is left as it was.
            gdviewerminingOverview.MouseMode = ViewerMouseMode.MouseModeDefault
        End If

    End Sub

    ''' <summary>
    ''' Records the press position in form-level fields.
    ''' </summary>
    Private Sub GdViewerMiningOverview_MouseDown(sender As Object, e As MouseEventArgs) Handles gdviewerminingOverview.MouseDown
        mousedownx = e.X
        mousedowny = e.Y
    End Sub


    ''' <summary>
    ''' Branches on mouse mode and button. In area-selection mode, a left-button release turns the
    ''' drawn rectangle into a zone for the field in myTextControl and OCRs it. A right-button
    ''' release or pan mode does nothing. Otherwise, when regions exist, it either re-OCRs the
    ''' anchor boxes if the anchor region is selected, or re-reads the selected field zone. If
    ''' myTextControl is not one of the five field boxes, the region gets an empty name and no zone
    ''' location or region ID is recorded.
    ''' </summary>
    Private Sub gdViewerMiningOverview_MouseUp(sender As Object, e As MouseEventArgs) Handles gdviewerminingOverview.MouseUp
        ' The Catch shows any failure, possibly after only part of the fields were updated.
        Try
            Dim OCR As String = ""
            Dim Top As Single
            Dim left As Single
            Dim width As Single
            Dim height As Single
            Dim pagetop As Single
            Dim pageLeft As Single
            Dim newTop As Single
            Dim newLeft As Single
            Dim newHeight As Single
            Dim newWidth As Single
            Dim OCRcount As Integer
            Dim OCRBottom As Integer
            Dim OutputPDFPath As String = Temp_Path() & "TIF2PDF.tif"
            Dim zoneChars As String = ""
            Dim strLeft As String = ""
            Dim confidence As Integer


            If gdviewerminingOverview.MouseMode = ViewerMouseMode.MouseModeAreaSelection And e.Button = Windows.Forms.MouseButtons.Left Then 'draw Zone rectangle
                If gdviewerminingOverview.IsRect() Then
                    ' Viewer coordinates are in document units, so each one is divided by the
                    ' viewer page size and multiplied by the rendered image's pixel size. For
                    ' example, Top 2 on a page 11 units high rendered at 3300 pixels gives newTop
                    ' 600.
                    gdviewerminingOverview.GetRectCoordinatesOnDocument(left, Top, width, height)

                    pagetop = gdviewerminingOverview.PageHeight
                    pageLeft = gdviewerminingOverview.PageWidth
                    newTop = Top / pagetop * _gdPictureImaging.GetHeight(mvarrenderpage)
                    newLeft = left / pageLeft * _gdPictureImaging.GetWidth(mvarrenderpage)
                    newHeight = height / pagetop * _gdPictureImaging.GetHeight(mvarrenderpage)
                    newWidth = width / pageLeft * _gdPictureImaging.GetWidth(mvarrenderpage)



                    Dim pnClip As Integer = _gdPictureImaging.CreateClonedGdPictureImageArea(mvarrenderpage, newLeft, newTop, newWidth, newHeight)
                    ' The new clone is shown in the original-clip viewer before the previous clone
                    ' is released, so that viewer is switched off the old image before it is
                    ' freed. mvarOCRClip holds the displayed clone between calls.
                    Dim prevOCRClip As Integer = mvarOCRClip
                    mvarOCRClip = _gdPictureImaging.CreateClonedGdPictureImage(pnClip)
                    GdViewerOCROriginal.DisplayFromGdPictureImage(mvarOCRClip)
                    If prevOCRClip <> 0 Then _gdPictureImaging.ReleaseGdPictureImage(prevOCRClip)
                    ' The file at OutputPDFPath is a TIFF with automatic compression; the OCR step
                    ' below reads this file, while the in-memory clip is released.
                    _gdPictureImaging.SaveAsTIFF(pnClip, OutputPDFPath, TiffCompression.TiffCompressionAUTO)
                    _gdPictureImaging.ReleaseGdPictureImage(pnClip)

                    'AddRegion and set Colored rectangle
                    Dim regionName As String = ""
                    If myTextControl Is txtSimpleField1 Then
                        regionName = "Field1OCR"

                    ElseIf myTextControl Is txtSimpleField2 Then
                        regionName = "Field2OCR"

                    ElseIf myTextControl Is txtSimpleField3 Then
                        regionName = "Field3OCR"

                    ElseIf myTextControl Is txtSimpleField4 Then
                        regionName = "Field4OCR"

                    ElseIf myTextControl Is txtSimpleField5 Then
                        regionName = "Field5OCR"
                    End If
                    ' The region is added in document units (the unconverted left, Top, width and
                    ' height), drawn in salmon with a NOT-mask pen.
                    gdviewerminingOverview.AddRegion(regionName, left, Top, width, height, GdPicture14.ForegroundMixMode.ForegroundMixModeNOTMASKPEN, Color.Salmon)


                    ' GetRegionID(RegionCount) takes the ID of the last region in the viewer,
                    ' which is the one just added. That ID is kept in intRegionIDs at the field's
                    ' index (1 to 5), so later clicks can map a selected region back to its field.
                    mvarSelectedRegion = gdviewerminingOverview.GetRegionID(gdviewerminingOverview.RegionCount)
                    If myTextControl Is txtSimpleField1 Then
                        intRegionIDs(1) = mvarSelectedRegion
                    ElseIf myTextControl Is txtSimpleField2 Then
                        intRegionIDs(2) = mvarSelectedRegion
                    ElseIf myTextControl Is txtSimpleField3 Then
                        intRegionIDs(3) = mvarSelectedRegion
                    ElseIf myTextControl Is txtSimpleField4 Then
                        intRegionIDs(4) = mvarSelectedRegion
                    ElseIf myTextControl Is txtSimpleField5 Then
                        intRegionIDs(5) = mvarSelectedRegion
                    End If


                    ' With an anchor string, the pixel position is made relative to the anchor by
                    ' subtracting AnchorLeft and AnchorTop, while width and height stay absolute.
                    ' Page 1 has no page suffix and later pages append ":page". For example, left
                    ' 600, AnchorLeft 100, top 600, AnchorTop 50, size 1200x300 on page 2 with
                    ' anchor "INV" gives "AOCR-INV:500:550:1200:300:2". CInt rounds halves to
                    ' even.
                    If ModuleStartUp.MiningProps.HasAnchorString = True Then
                        newTop -= ModuleStartUp.MiningProps.AnchorTop
                        newLeft -= ModuleStartUp.MiningProps.AnchorLeft

                        If intCurrentPage = 1 Then
                            zoneChars = "AOCR-" & ModuleStartUp.MiningProps.AnchorString & ":" & CInt(newLeft).ToString & ":" & CInt(newTop).ToString & ":" &
                                CInt(newWidth).ToString & ":" & CInt(newHeight).ToString
                        Else
                            zoneChars = "AOCR-" & ModuleStartUp.MiningProps.AnchorString & ":" & CInt(newLeft).ToString & ":" & CInt(newTop).ToString & ":" &
                                CInt(newWidth).ToString & ":" & CInt(newHeight).ToString & ":" & intCurrentPage.ToString
                        End If
                    Else

                        ' Without an anchor the string is "OCR:left:top:width:height" in
                        ' rendered-page pixels, for example "OCR:600:600:1200:300" on page 1, with
                        ' ":3" appended on page 3.
                        If intCurrentPage = 1 Then
                            zoneChars = "OCR:" & CInt(newLeft).ToString & ":" & CInt(newTop).ToString & ":" & CInt(newWidth).ToString & ":" & CInt(newHeight).ToString
                        Else
                            zoneChars = "OCR:" & CInt(newLeft).ToString & ":" & CInt(newTop).ToString & ":" & CInt(newWidth).ToString & ":" & CInt(newHeight).ToString & ":" & intCurrentPage.ToString
                        End If

                    End If

                    If myTextControl Is txtSimpleField1 Then
                        ModuleStartUp.MiningProps.Fields(1).zoneLocation = zoneChars
                    ElseIf myTextControl Is txtSimpleField2 Then
                        ModuleStartUp.MiningProps.Fields(2).zoneLocation = zoneChars
                    ElseIf myTextControl Is txtSimpleField3 Then
                        ModuleStartUp.MiningProps.Fields(3).zoneLocation = zoneChars
                    ElseIf myTextControl Is txtSimpleField4 Then
                        ModuleStartUp.MiningProps.Fields(4).zoneLocation = zoneChars
                    ElseIf myTextControl Is txtSimpleField5 Then
                        ModuleStartUp.MiningProps.Fields(5).zoneLocation = zoneChars

                    End If

                    'now OCR the zones
                    strLeft = OCRGetCharacterSet()
                    ' For Tesseract, the OCR region of interest is zeroed first, because the
                    ' anchor branch below sets it to the anchor rectangle. The saved clip file is
                    ' then read using the character set from OCRGetCharacterSet. OCRcount is the
                    ' value the color tests below compare.
                    If ModCCP.OCRSettings.OCRMode.ToLower = "tesseract" Then
                        IRServices.GDSetOCRROI(0, 0, 0, 0)
                        OCR = IRServices.GDOcrClipboard(OutputPDFPath, 0, OCRcount, OCRBottom, strLeft)
                    Else
                        OCR = IRServices.OCRNicomClipboard(OutputPDFPath, OCRcount, strLeft)
                    End If

                    ' A non-empty RegexRule on the field replaces the raw OCR text with what
                    ' GetRegexExpression extracts; an empty rule keeps the raw text.
                    If myTextControl Is txtSimpleField1 Then
                        If ModuleStartUp.MiningProps.Fields(1).RegexRule <> "" Then
                            OCR = IRServices.GetRegexExpression(ModuleStartUp.MiningProps.Fields(1).RegexRule, OCR)
                        End If
                    ElseIf myTextControl Is txtSimpleField2 Then
                        If ModuleStartUp.MiningProps.Fields(2).RegexRule <> "" Then
                            OCR = IRServices.GetRegexExpression(ModuleStartUp.MiningProps.Fields(2).RegexRule, OCR)
                        End If
                    ElseIf myTextControl Is txtSimpleField3 Then
                        If ModuleStartUp.MiningProps.Fields(3).RegexRule <> "" Then
                            OCR = IRServices.GetRegexExpression(ModuleStartUp.MiningProps.Fields(3).RegexRule, OCR)
                        End If
                    ElseIf myTextControl Is txtSimpleField4 Then
                        If ModuleStartUp.MiningProps.Fields(4).RegexRule <> "" Then
                            OCR = IRServices.GetRegexExpression(ModuleStartUp.MiningProps.Fields(4).RegexRule, OCR)
                        End If
                    ElseIf myTextControl Is txtSimpleField5 Then
                        If ModuleStartUp.MiningProps.Fields(5).RegexRule <> "" Then
                            OCR = IRServices.GetRegexExpression(ModuleStartUp.MiningProps.Fields(5).RegexRule, OCR)
                        End If
                    End If

                    ' The box gets the text and keeps the zone string in its Tag, the same value
                    ' just stored in zoneLocation.
                    myTextControl.Text = OCR
                    myTextControl.Tag = zoneChars
                    If OCRcount > 85 Then
                        myTextControl.BackColor = Color.LightGreen
                    ElseIf OCRcount > 75 Then
                        myTextControl.BackColor = Color.DarkOrange
                    Else
                        myTextControl.BackColor = Color.Red
                    End If
                    ' Green only when OCRcount is strictly above QAConfidence. With QAConfidence
                    ' 80, a count of 80 turns the box red and 81 turns it green.
                    If OCRcount > ModuleStartUp.MiningProps.QAConfidence Then
                        myTextControl.BackColor = Color.LightGreen
                    Else
                        myTextControl.BackColor = Color.Red
                    End If
                End If
                ' The viewer returns to default mode whether or not a rectangle was drawn. The
                ' selected zone is then looked up among the five stored region IDs; if none is
                ' selected, intIndex stays 0 and the handler returns below.
                gdviewerminingOverview.MouseMode = ViewerMouseMode.MouseModeDefault

                Dim ZoneClick As String = ""
                Dim intIndex As Integer
                Dim lConfidence As LabelX
                For i As Integer = 1 To 5
                    If gdviewerminingOverview.GetRegionSelected(intRegionIDs(i)) Then
                        mvarSelectedRegion = intRegionIDs(i)
                        mvarselectedzone = i
                        intIndex = i
                        Exit For
                    End If
                Next
                If intIndex = 1 Then
                    myTextControl = txtSimpleField1
                    lConfidence = lblField1Confidence
                ElseIf intIndex = 2 Then
                    myTextControl = txtSimpleField2
                    lConfidence = lblField2Confidence
                ElseIf intIndex = 3 Then
                    myTextControl = txtSimpleField3
                    lConfidence = lblField3Confidence
                ElseIf intIndex = 4 Then
                    myTextControl = txtSimpleField4
                    lConfidence = lblfield4Confidence
                ElseIf intIndex = 5 Then
                    myTextControl = txtSimpleField5
                    lConfidence = lblfield5Confidence
                Else
                    Exit Sub
                End If

                ' OCRRegion re-reads the zone from the stored field definition on the current page
                ' and fills in a confidence. A positive value is shown with the click description
                ' and colors the box through GetTargetColor; zero or less hides the label and
                ' whitens the box.
                OCR = OCRRegion(gdviewerminingOverview.CurrentPage, intIndex, MiningProps.Fields(intIndex), confidence, False, ZoneClick, False)
                If confidence > 0 Then
                    lConfidence.Visible = True
                    lConfidence.Text = confidence.ToString & "% Confidence " & ZoneClick
                    myTextControl.BackColor = GetTargetColor(confidence)

                Else
                    lConfidence.Text = "No Zon OCR Data"
                    lConfidence.Visible = False
                    myTextControl.BackColor = Color.White
                End If


            ElseIf e.Button = Windows.Forms.MouseButtons.Right Or gdviewerminingOverview.MouseMode = ViewerMouseMode.MouseModePan Then
                ' Right-button releases and pan mode leave zones and fields untouched.
                Exit Sub
            Else
                ' In default mode a click does something only when regions exist: it either
                ' refreshes the anchor boxes or re-OCRs the selected field zone.
                If gdviewerminingOverview.RegionCount > 0 Then
                    gdviewerminingOverview.GetRectCoordinatesOnDocument(left, Top, width, height)
                    pagetop = gdviewerminingOverview.PageHeight
                    pageLeft = gdviewerminingOverview.PageWidth
                    newTop = Top / pagetop * _gdPictureImaging.GetHeight(mvarrenderpage)
                    newLeft = left / pageLeft * _gdPictureImaging.GetWidth(mvarrenderpage)
                    newHeight = height / pagetop * _gdPictureImaging.GetHeight(mvarrenderpage)
                    newWidth = width / pageLeft * _gdPictureImaging.GetWidth(mvarrenderpage)

                    Dim ClickOnZone As String = ""

                    ' When the selected region is the anchor ROI, its pixel rectangle becomes the
                    ' new AnchorROI and the page is OCRed inside it with a letters-only character
                    ' set. DoEvents lets the notification paint before the OCR call blocks the UI
                    ' thread.
                    If mvarSelectedRegion = mvarAnchorROIRegion Then 'we changed ref
                        ModuleStartUp.MiningProps.AnchorROI.X = gdviewerminingOverview.GetRegionLeftPixels(mvarAnchorROIRegion)
                        ModuleStartUp.MiningProps.AnchorROI.Y = gdviewerminingOverview.GetRegionTopPixels(mvarAnchorROIRegion)
                        ModuleStartUp.MiningProps.AnchorROI.Width = gdviewerminingOverview.GetRegionWidthPixels(mvarAnchorROIRegion)
                        ModuleStartUp.MiningProps.AnchorROI.Height = gdviewerminingOverview.GetRegionHeightPixels(mvarAnchorROIRegion)
                        popupNotification("OCRing for Zone Anchors")
                        Application.DoEvents()

                        Dim intResX As Integer = _gdPictureImaging.GetHorizontalResolution(mvarrenderpage)
                        Dim intResY As Integer = _gdPictureImaging.GetVerticalResolution(mvarrenderpage)

                        Dim sChars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"

                        Dim sOCR2 = ""
                        Dim iIndex As Integer
                        Dim regionBottom As Integer

                        IRServices.GDSetOCRROI(ModuleStartUp.MiningProps.AnchorROI.X, ModuleStartUp.MiningProps.AnchorROI.Y, ModuleStartUp.MiningProps.AnchorROI.Width, ModuleStartUp.MiningProps.AnchorROI.Height)
                        sOCR2 = IRServices.GDOcrClipboard("", mvarrenderpage, iIndex, regionBottom, sChars)
                        ' All regions are removed, field zones included. DisplayBoxes then redraws
                        ' boxes for the anchor string at the page's resolution, and the ID it
                        ' returns becomes both the anchor region and the selected region.
                        gdviewerminingOverview.RemoveAllRegions()
                        mvarAnchorROIRegion = IRServices.DisplayBoxes(gdviewerminingOverview, intResX, intResY, ModuleStartUp.MiningProps.AnchorString)
                        mvarSelectedRegion = mvarAnchorROIRegion
                        Exit Sub
                    End If


                    ' If no field region is selected, the loop finishes with region equal to 6,
                    ' which falls to the Else below and returns.
                    Dim region As Integer
                    For region = 1 To 5
                        If gdviewerminingOverview.GetRegionSelected(intRegionIDs(region)) Then
                            mvarSelectedRegion = intRegionIDs(region)
                            mvarselectedzone = region

                            Exit For
                        End If
                    Next
                    Dim zoneConfidence As Integer
                    Dim fieldTextBox As DevComponents.DotNetBar.Controls.TextBoxX
                    Dim fieldLabel As LabelX

                    If region = 1 Then
                        fieldTextBox = txtSimpleField1
                        fieldLabel = lblField1Confidence
                    ElseIf region = 2 Then
                        fieldTextBox = txtSimpleField2
                        fieldLabel = lblField2Confidence
                    ElseIf region = 3 Then
                        fieldTextBox = txtSimpleField3
                        fieldLabel = lblField3Confidence
                    ElseIf region = 4 Then
                        fieldTextBox = txtSimpleField4
                        fieldLabel = lblfield4Confidence
                    ElseIf region = 5 Then
                        fieldTextBox = txtSimpleField5
                        fieldLabel = lblfield5Confidence
                    Else
                        Exit Sub
                    End If

                    ' Re-OCRs the selected field's stored zone on the current page; ClickOnZone
                    ' receives the text appended to the label.
                    OCR = OCRRegion(gdviewerminingOverview.CurrentPage, region, MiningProps.Fields(region), zoneConfidence, False, ClickOnZone, False)

                    If zoneConfidence > 0 Then
                        fieldLabel.Visible = True
                        fieldLabel.Text = zoneConfidence.ToString & "% Confidence " & ClickOnZone
                        fieldTextBox.BackColor = GetTargetColor(zoneConfidence)

                    Else
                        fieldLabel.Text = "No Zon OCR Data"
                        fieldLabel.Visible = False
                        fieldTextBox.BackColor = Color.White
                    End If

                    ' The label finally reads "Confidence n%", replacing the text set above, even
                    ' when it was hidden for zero confidence.
                    If Not IsNothing(fieldLabel) Then
                        fieldLabel.Text = "Confidence " & zoneConfidence.ToString & "%"
                    End If

                    If Not IsNothing(fieldTextBox) Then
                        fieldTextBox.Text = OCR
                        ' The Tag is refreshed from the stored zoneLocation, not from the
                        ' rectangle just clicked.
                        fieldTextBox.Tag = ModuleStartUp.MiningProps.Fields(region).zoneLocation
                        ' Green above 85, orange above QAConfidence, red otherwise. With
                        ' QAConfidence 80, a confidence of 82 gives orange and 80 gives red; if
                        ' QAConfidence is 85 or more, orange never appears.
                        If zoneConfidence > 85 Then
                            fieldTextBox.BackColor = Color.LightGreen
                        ElseIf zoneConfidence > MiningProps.QAConfidence Then
                            fieldTextBox.BackColor = Color.DarkOrange
                        Else
                            fieldTextBox.BackColor = Color.Red
                        End If
                    End If

                End If

            End If
        Catch ex As Exception
            popupWarning(ex.Message)
        End Try

    End Sub



    ''' <summary>
    ''' Paints the background of each occurrence of Word in the box with color1. It uses a
    ''' case-sensitive, culture-sensitive IndexOf over a copy of the text taken at the start, and
    ''' finally puts the caret back at position 0 with nothing selected.
    ''' </summary>
    Public Sub highlightWord(T As DevComponents.DotNetBar.Controls.RichTextBoxEx, Word As String, color1 As Color)
        Dim s_index As Integer = 0
        Dim last_index As Integer
        Dim start_loop As Integer = 0
        Dim strBox As String = T.Text
        last_index = 0


        ' Find the matches.
        Dim done As Boolean = False
        While Not done
            ' Each search resumes one character after the previous match's start, so overlapping
            ' matches are all colored: "aa" in "aaa" matches at 0 and 1.
            Dim i As Integer = strBox.IndexOf(Word, last_index)
            If i < 0 Then
                done = True
            Else
                ' Select the matching text.
                T.[Select](i, Word.Length)

                ' Highlight it.
                T.SelectionBackColor = color1

                ' Start the next search after this match.
                last_index = i + 1
            End If
        End While

        ' Select the start of the text.
        T.[Select](start_loop, 0)
    End Sub
    ''' <summary>
    ''' Saves a viewer region as fractions of the viewer page size in CurrentDoc's ROI fields, the
    ''' form BtnMiningSettings_Click scales back to pixels. VB's "/" gives a floating-point result,
    ''' so a region 620 pixels from the left on a page 2480 wide stores ROILeft 0.25 rather than 0.
    ''' </summary>
    Private Sub SetROI(ByVal RegionID As Integer)
        Dim left As Integer = gdviewerminingOverview.GetRegionLeftPixels(RegionID)
        Dim Top As Integer = gdviewerminingOverview.GetRegionTopPixels(RegionID)
        Dim length As Integer = gdviewerminingOverview.GetRegionWidthPixels(RegionID)
        Dim height As Integer = gdviewerminingOverview.GetRegionHeightPixels(RegionID)


        ModCCP.CurrentDoc.ROILeft = CSng(left / gdviewerminingOverview.PageWidth)
        ModCCP.CurrentDoc.ROITop = CSng(Top / gdviewerminingOverview.PageHeight)
        ModCCP.CurrentDoc.ROIWidth = CSng(length / gdviewerminingOverview.PageWidth)
        ModCCP.CurrentDoc.ROIHeight = CSng(height / gdviewerminingOverview.PageHeight)

    End Sub

    ''' <summary>
    ''' Resizing a region rewrites the selected field's zone string.
    ''' </summary>
    Private Sub GdViewerMiningOverview_RegionResizedByUser(ByVal RegionID As Integer) Handles gdviewerminingOverview.RegionResizedByUser
        SetRegionControls(RegionID)

    End Sub

    ''' <summary>
    ''' Does the same as resize. SetRegionControls catches and reports its own errors, and this
    ''' outer Catch discards anything else.
    ''' </summary>
    Private Sub GdViewerMiningOverview_RegionMovedByUser(ByVal RegionID As Integer) Handles gdviewerminingOverview.RegionMovedByUser
        Try
            SetRegionControls(RegionID)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the zone-location string after a region is moved or resized. RegionID supplies the
    ''' geometry, but the string goes to whichever of the five stored field regions is selected in
    ''' the viewer. RegionID becomes mvarSelectedRegion, and if no field region is selected nothing
    ''' is stored.
    ''' </summary>
    Private Sub SetRegionControls(ByVal RegionID As Integer)
        Try
            gdviewerminingOverview.MouseMode = ViewerMouseMode.MouseModeDefault

            Dim RegionLeft As Single
            Dim RegionTop As Single
            Dim RegionWidth As Single
            Dim RegionHeight As Single
            Dim zoneLoc As String = ""
            Dim intFieldIndex As Integer
            Dim boolFoundZone As Boolean = False
            intFieldIndex = RegionID
            mvarSelectedRegion = RegionID
            For intFieldIndex = 1 To 5
                If gdviewerminingOverview.GetRegionSelected(intRegionIDs(intFieldIndex)) Then
                    mvarselectedzone = intFieldIndex
                    boolFoundZone = True
                    Exit For
                End If

            Next

            RegionLeft = gdviewerminingOverview.GetRegionLeft(RegionID)
            RegionTop = gdviewerminingOverview.GetRegionTop(RegionID)
            RegionWidth = gdviewerminingOverview.GetRegionWidth(RegionID)
            RegionHeight = gdviewerminingOverview.GetRegionHeight(RegionID)

            Dim tmpX As Integer
            Dim tmpy As Integer
            Dim tmpWidth As Integer
            Dim tmpHeight As Integer

            ' Region geometry is read in viewer document units, treated as inches, and converted
            ' to rendered-page pixels. For example, a left of 2 on an 8.5-inch page 2550 pixels
            ' wide gives tmpX 600.
            tmpX = CInt(RegionLeft / _gdPictureImaging.GetWidthInches(mvarrenderpage) * _gdPictureImaging.GetWidth(mvarrenderpage))
            tmpy = CInt(RegionTop / _gdPictureImaging.GetHeightInches(mvarrenderpage) * _gdPictureImaging.GetHeight(mvarrenderpage))
            tmpWidth = CInt(RegionWidth / _gdPictureImaging.GetWidthInches(mvarrenderpage) * _gdPictureImaging.GetWidth(mvarrenderpage))
            tmpHeight = CInt(RegionHeight / _gdPictureImaging.GetHeightInches(mvarrenderpage) * _gdPictureImaging.GetHeight(mvarrenderpage))

            ' Anchored zones are stored relative to the anchor position, with width and height
            ' absolute, in the same format the mouse-up path builds.
            If MiningProps.HasAnchorString = True Then
                tmpX -= ModuleStartUp.MiningProps.AnchorLeft
                tmpy -= ModuleStartUp.MiningProps.AnchorTop
                ' As in the mouse-up path, pages after the first append ":page".
                zoneLoc = "AOCR-" & ModuleStartUp.MiningProps.AnchorString & ":" & tmpX.ToString & ":" & tmpy.ToString & ":" & tmpWidth.ToString & ":" & tmpHeight.ToString
                If intCurrentPage <> 1 Then zoneLoc = zoneLoc & ":" & intCurrentPage.ToString
            Else
                If intCurrentPage = 1 Then
                    zoneLoc = "OCR:" & tmpX.ToString & ":" & tmpy.ToString & ":" & tmpWidth.ToString & ":" & tmpHeight.ToString
                Else
                    zoneLoc = "OCR:" & tmpX.ToString & ":" & tmpy.ToString & ":" & tmpWidth.ToString & ":" & tmpHeight.ToString & ":" & intCurrentPage.ToString

                End If

            End If

            ' The write is skipped when no field region is selected, which is also when
            ' intFieldIndex has run past the loop to 6.
            If boolFoundZone Then
                ModuleStartUp.MiningProps.Fields(intFieldIndex).zoneLocation = zoneLoc


            End If
        Catch ex As Exception
            popupWarning(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Checking the box turns text mining on and expands the extraction panel. sender is used
    ''' late-bound, so Checked is resolved at run time.
    ''' </summary>
    Private Sub ChkOCRMining_CheckedChanged(sender As Object, e As EventArgs) Handles chkTextMining.CheckedChanged

        ModuleStartUp.MiningProps.TextMining = sender.Checked
        exPanelTextExtraction.Expanded = sender.checked
    End Sub
    ''' <summary>
    ''' Same pattern for barcode mining and its panel.
    ''' </summary>
    Private Sub ChkMineForBarcodes_CheckedChanged(sender As Object, e As EventArgs) Handles chkMineForBarcodes.CheckedChanged
        ModuleStartUp.MiningProps.BarcodeMining = sender.Checked
        exPanelBarcodeExtraction.Expanded = sender.checked
    End Sub

    ''' <summary>
    ''' Imports an INI profile. Each section other than "General" and those starting with "&lt;"
    ''' becomes a doc type, created in the database and added under the first root node of the
    ''' doc-type tree. The excluded sections instead update the profile named in lblProfileName.
    ''' Barcode settings are saved and doc types reloaded once per section, so a file with n
    ''' sections triggers n reloads.
    ''' </summary>
    Private Sub BtnLoadProfile_Click(sender As Object, e As EventArgs) Handles btnLoadDTC.Click
        Try

            OpenFileDialog1.InitialDirectory = Application.StartupPath & "\Settings"
            OpenFileDialog1.FileName = ""
            OpenFileDialog1.Filter = ModCCP.IRSession.ProductName & " Load Profile Settings (ini)|*.ini"
            OpenFileDialog1.Multiselect = False
            ' Cancelling the dialog leaves settings, database and tree unchanged.
            If OpenFileDialog1.ShowDialog() <> DialogResult.OK Then
                Exit Sub
            End If
            Dim strOutputIni As String = OpenFileDialog1.FileName()
            Me.Cursor = Cursors.Default

            'open the ini file and load each section as a doc type

            Dim strSections As New Specialized.StringCollection
            strSections = ModuleStartUp.GetINISectionNames(strOutputIni)
            For Each section As String In strSections
                If section <> "General" And Not section.StartsWith("<") Then

                    ' Loads the section's settings, then creates a profile record from
                    ' MiningProps. On success, a node with DataKeyString "DocType|0" is appended
                    ' under the tree's first root, which must already exist.
                    ModuleStartUp.OALoadSettings(section, strOutputIni)

                    If ModDB.DBCreateProfileSettings(section, "", MiningProps) = True Then
                        Dim AdvParentNode As Node = Me.AdvTreeDocTypes.Nodes.Item(0)
                        Dim newNode As New Node
                        newNode.Style.BackColor = System.Drawing.Color.Transparent
                        newNode.Text = section
                        newNode.Tag = ""
                        newNode.CheckBoxVisible = False
                        newNode.DataKeyString = "DocType|0"

                        AdvParentNode.Nodes.Add(newNode)

                    Else
                        popupNotification("  Problem creating new doc type")
                    End If


                    btnDocTypeSaveProfile.Text = "Update DocType"
                Else
                    ' Uses the sample path kept in btnBrowseForSample.Tag.
                    ModDB.DBUpdateProfileSettings(lblProfileName.Text, btnBrowseForSample.Tag, MiningProps)

                End If


                ModuleStartUp.SaveBarcodeSettings(section)
                reloadCurrentDBDocTypes()
            Next section
        Catch ex As Exception
            ' Any failure ends the loop, so later sections are not imported; the cursor is reset
            ' before the message box.
            Me.Cursor = Cursors.Default
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the selected item's Tag and the Tag of the item after it as strings. With no
    ''' selection, SelectedItems(0) throws and the empty Catch absorbs it.
    ''' </summary>
    Private Sub LvCloudDocuments_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvCloudDocuments.SelectedIndexChanged
        Try
            Dim item As ListViewItem
            Dim currentDoc As String = ""
            Dim nextDoc As String = ""
            Dim intItemIndex As Integer

            currentDoc = CType(lvCloudDocuments.SelectedItems(0).Tag, String)
            intItemIndex = lvCloudDocuments.SelectedIndices(0)
            If intItemIndex < lvCloudDocuments.Items.Count Then
                nextDoc = CType(lvCloudDocuments.Items(intItemIndex + 1).Tag, String)

            End If


        Catch ex As Exception

        End Try
    End Sub


End Class
