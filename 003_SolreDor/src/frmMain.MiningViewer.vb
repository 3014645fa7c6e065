' Lets the user set up text-mining zones on a rendered page and load mining profiles. A rectangle
' drawn on the overview viewer is mapped from viewer units to image pixels, cropped from the page
' image in mvarrenderpage, saved as a temporary TIFF and OCRed by Tesseract or the other engine,
' depending on OCRSettings.OCRMode. The text goes into whichever of the five field boxes
' myTextControl points at. The region's ID is stored in intRegionIDs(1..5), and an "OCR:" or
' "AOCR-" zone string is stored in MiningProps.Fields(k).zoneLocation, which is rebuilt whenever a
' region is moved or resized. mvarSelectedRegion, mvarselectedzone, intCurrentPage and
' myTextControl are shared form state that these handlers read and overwrite.
Imports System.IO
Imports Microsoft.Win32
Imports DevComponents.DotNetBar
Imports Microsoft.VisualBasic.FileIO
Imports nsoftware.IPWorksZip
Imports System.Drawing.Imaging
Imports nsoftware.IPWorksSSH
Imports nsoftware.IPWorks
Imports nsoftware.IPWorksSSH.Sshkeys
Imports GdPicture14
Imports SautinSoft.Document
Imports RestSharp
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports DevComponents.AdvTree
Imports System.Collections.Specialized

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private Sub BtnMiningSettings_Click(sender As Object, e As EventArgs) Handles TabSettingsMining.Click
        Dim bWithConfidence As Boolean = ModCCP.IRSession.FeatureSet And 2

        ' The edition check runs before the tab switch, so an unlicensed user stays on the current
        ' tab.
        If ModCCP.IRSession.ProEdition = False And ModCCP.IRSession.EntEdition = False Then
            popupWarning("Text mining is not included with this license.")
            Exit Sub
        End If


        TabControlSettings.SelectedTab = TabSettingsMining
        TabControlExtraction.SelectedTab = TabItemExtractText

        ' A document with no pages has nothing to clip, so the tabs are switched but no OCR runs.
        If GDcurrentPDF.GetPageCount = 0 Then Exit Sub
        ' The ROI is held as fractions of the page, as written by SetROI, and is scaled back to
        ' image pixels here. For example, ROILeft 0.25 on a 2480-pixel-wide page gives ROIX 620. A
        ' zero width or height means no ROI has been set.
        If ModCCP.CurrentDoc.ROIWidth > 0 And ModCCP.CurrentDoc.ROIHeight > 0 Then

            Dim strTextZone As String = ""
            Dim strBarcodeZone As String = ""
            ' The same temporary file name is reused on every click, so each clip overwrites the
            ' previous one.
            Dim strTargetFile As String = Temp_Path() & "ZoneClip.tif"
            Dim PageWidth, PageHeight As Single
            Dim ROIX, ROIY, ROIWidth, ROIHeight As Single

            PageWidth = _gdPictureImaging.GetWidth(mvarrenderpage)
            PageHeight = _gdPictureImaging.GetHeight(mvarrenderpage)
            ROIX = ModCCP.CurrentDoc.ROILeft * PageWidth
            ROIWidth = ModCCP.CurrentDoc.ROIWidth * PageWidth
            ROIY = ModCCP.CurrentDoc.ROITop * PageHeight
            ROIHeight = ModCCP.CurrentDoc.ROIHeight * PageHeight

            ' The cloned area is saved as Group 4 TIFF and released straight away, so OCR below
            ' reads only the file on disk.
            Dim intClipID As Integer = _gdPictureImaging.CreateClonedGdPictureImageArea(mvarrenderpage, ROIX, ROIY, ROIWidth, ROIHeight)
            Dim intConfidence As Integer
            _gdPictureImaging.SaveAsTIFF(intClipID, strTargetFile, TiffCompression.TiffCompressionCCITT4)
            _gdPictureImaging.ReleaseGdPictureImage(intClipID)

            If ModuleStartUp.MiningProps.TextMining Then

                ' The mode is compared in lower case, and any value other than "tesseract" goes to
                ' the Nicom path.
                If ModCCP _
                    .OCRSettings _
                    .OCRMode _
                    .ToLower() _
                    = "tesseract" Then
                    strTextZone = IRServices.OCRTesseractClipboard(strTargetFile)
                Else
                    strTextZone = IRServices _
                        .OCRNicomClipboard(strTargetFile, intConfidence, "")
                End If
                ' The result always lands in slot 1 of PageOCRText, whatever page is being shown.
                IRServices.PageOCRText(1) = strTextZone

            End If

            gdviewerminingOverview.MouseMode = ViewerMouseMode.MouseModeDefault


        End If

    End Sub

    ''' <summary>
    ''' The press position is kept in form fields; the release handler below works from the viewer's
    ''' rectangle instead.
    ''' </summary>
    Private Sub GdViewerMiningOverview_MouseDown(sender As Object, e As MouseEventArgs) _
        Handles gdviewerminingOverview.MouseDown

        mousedownx = e.X
        mousedowny = e.Y
    End Sub

    ''' <summary>
    ''' Handles three cases on release. A left-button area selection OCRs a new zone for the active
    ''' field. A right-click or pan does nothing. A click when regions already exist either re-reads
    ''' the anchor ROI or re-OCRs the selected field zone. Any exception is shown as a warning
    ''' popup.
    ''' </summary>
    Private Sub gdViewerMiningOverview_MouseUp(sender As Object, e As MouseEventArgs) _
        Handles gdviewerminingOverview.MouseUp

        Try


            Dim NICOMRegions As Integer = 0
            Dim intOCRCount As Integer
            Dim blnCurrentZone As Boolean

            Dim strOCRText As String = ""
            Dim strOCRConfidence As String = ""
            ' The selected area is written to this fixed temporary TIFF before being passed to the
            ' OCR engine.
            Dim strOCRTargetFile As String = Temp_Path() & "TIF2PDF.tif"
            Dim strZoneLoc As String = ""

            If gdviewerminingOverview.MouseMode = ViewerMouseMode.MouseModeAreaSelection And e.Button = MouseButtons.Left Then

                Dim imgOCRArea As Integer

                Dim regionLeft As Single, regionTop As Single, regionRight As Single, regionBottom As Single
                Dim fPageElementLeft As Single, fPageElementTop As Single,
                    fPageElementWidth As Single, fPageElementHeight As Single
                Dim PageHeight As Single, PageWidth As Single
                Dim imageType As String = ""

                ' IsRect is only true when a rectangle was actually drawn, so a plain click in
                ' area mode skips straight to the region search below.
                If gdviewerminingOverview.IsRect = True Then

                    gdviewerminingOverview.GetRectCoordinatesOnDocument(regionLeft, regionTop, regionRight,
                        regionBottom)

                    PageWidth = gdviewerminingOverview.PageWidth
                    PageHeight = gdviewerminingOverview.PageHeight

                    ' Viewer coordinates are scaled by image pixels over viewer page size. For
                    ' example, regionLeft 2 on a PageWidth of 8.5 with a 2550-pixel image gives
                    ' 600. The third and fourth values are scaled the same way and passed as width
                    ' and height to the clone call.
                    fPageElementTop = (regionTop / PageHeight) * _gdPictureImaging.GetHeight(mvarrenderpage)
                    fPageElementLeft = (regionLeft / PageWidth) * _gdPictureImaging.GetWidth(mvarrenderpage)

                    fPageElementWidth = (regionRight / PageWidth) * _gdPictureImaging.GetWidth(mvarrenderpage)
                    fPageElementHeight = (regionBottom / PageHeight) * _gdPictureImaging.GetHeight(mvarrenderpage)

                    imgOCRArea = _gdPictureImaging.CreateClonedGdPictureImageArea(mvarrenderpage, fPageElementLeft,
                        fPageElementTop, fPageElementWidth, fPageElementHeight)


                    ' The new clip is shown before the previous one is released, so the OCR
                    ' preview never shows a freed image. mvarOCRClip must stay alive while it is
                    ' displayed.
                    Dim intPrevOCRClip As Integer = mvarOCRClip
                    mvarOCRClip = _gdPictureImaging.CreateClonedGdPictureImage(imgOCRArea)
                    GdViewerOCROriginal.DisplayFromGdPictureImage(mvarOCRClip)
                    If intPrevOCRClip <> 0 Then _gdPictureImaging.ReleaseGdPictureImage(intPrevOCRClip)

                    ' A separate copy went to the preview, so the area image can be released once
                    ' it has been saved for OCR.
                    _gdPictureImaging.SaveAsTIFF(imgOCRArea, strOCRTargetFile, TiffCompression.TiffCompressionAUTO)
                    _gdPictureImaging.ReleaseGdPictureImage(imgOCRArea)


                    ' imageType names the new region after the active field. It stays empty if
                    ' myTextControl is none of the five boxes.
                    If myTextControl Is txtSimpleField1 Then imageType = "Field1OCR"
                    If myTextControl Is txtSimpleField2 Then imageType = "Field2OCR"
                    If myTextControl Is txtSimpleField3 Then imageType = "Field3OCR"
                    If myTextControl Is txtSimpleField4 Then imageType = "Field4OCR"
                    If myTextControl Is txtSimpleField5 Then imageType = "Field5OCR"

                    gdviewerminingOverview _
                        .AddRegion(imageType, regionLeft, regionTop, regionRight, regionBottom,
                            ForegroundMixMode.ForegroundMixModeNOTMASKPEN, System.Drawing.Color.Salmon)

                    ' The newly added region is taken to be the last one, at index RegionCount,
                    ' and its ID is stored in the slot for the active field.
                    mvarSelectedRegion = gdviewerminingOverview.GetRegionID(gdviewerminingOverview.RegionCount)
                    If myTextControl Is txtSimpleField1 Then intRegionIDs(1) = mvarSelectedRegion
                    If myTextControl Is txtSimpleField2 Then intRegionIDs(2) = mvarSelectedRegion
                    If myTextControl Is txtSimpleField3 Then intRegionIDs(3) = mvarSelectedRegion
                    If myTextControl Is txtSimpleField4 Then intRegionIDs(4) = mvarSelectedRegion
                    If myTextControl Is txtSimpleField5 Then intRegionIDs(5) = mvarSelectedRegion

                    Dim bInitialOCR = True

                    ' With an anchor, the zone is stored relative to the anchor's position. For
                    ' example, left 600 and top 300 with AnchorLeft 100 and AnchorTop 50 give
                    ' "AOCR-anchor:500:250:w:h". Pages after the first append ":page". CInt rounds
                    ' each value to a whole pixel.
                    If ModuleStartUp.MiningProps.HasAnchorString Then

                        fPageElementTop = fPageElementTop - ModuleStartUp.MiningProps.AnchorTop
                        fPageElementLeft = fPageElementLeft - ModuleStartUp.MiningProps.AnchorLeft

                        If intCurrentPage = 1 Then
                            strZoneLoc = "AOCR-" + (ModuleStartUp.MiningProps.AnchorString + ":" _
                                                    + CInt(fPageElementLeft).ToString + ":" +
                                                    CInt(fPageElementTop).ToString _
                                                    + ":" + CInt(fPageElementWidth).ToString + ":" +
                                                    CInt(fPageElementHeight).ToString)
                        Else
                            strZoneLoc = "AOCR-" + (ModuleStartUp.MiningProps.AnchorString + ":" _
                                                    + CInt(fPageElementLeft).ToString + ":" +
                                                    CInt(fPageElementTop).ToString _
                                                    + ":" +
                                                    CInt(fPageElementWidth).ToString + ":" +
                                                    CInt(fPageElementHeight).ToString) + ":" + intCurrentPage.ToString()
                        End If
                    Else
                        ' Without an anchor, absolute pixels are used, for example
                        ' "OCR:600:300:800:120" on page 1 or "OCR:600:300:800:120:2" on page 2.
                        If intCurrentPage = 1 Then
                            strZoneLoc = "OCR:" + CInt(fPageElementLeft).ToString + ":" + CInt(fPageElementTop).ToString + ":" +
                                         CInt(fPageElementWidth).ToString + ":" + CInt(fPageElementHeight).ToString
                        Else
                            strZoneLoc = "OCR:" + CInt(fPageElementLeft).ToString + ":" + CInt(fPageElementTop).ToString + ":" +
                                         CInt(fPageElementWidth).ToString + ":" + CInt(fPageElementHeight).ToString + ":" +
                                         intCurrentPage.ToString()
                        End If
                    End If

                    ' The zone string is saved in the field settings that OCRRegion later receives
                    ' as the zone definition.
                    If myTextControl Is txtSimpleField1 Then ModuleStartUp.MiningProps.Fields(1).zoneLocation = strZoneLoc
                    If myTextControl Is txtSimpleField2 Then ModuleStartUp.MiningProps.Fields(2).zoneLocation = strZoneLoc
                    If myTextControl Is txtSimpleField3 Then ModuleStartUp.MiningProps.Fields(3).zoneLocation = strZoneLoc
                    If myTextControl Is txtSimpleField4 Then ModuleStartUp.MiningProps.Fields(4).zoneLocation = strZoneLoc
                    If myTextControl Is txtSimpleField5 Then ModuleStartUp.MiningProps.Fields(5).zoneLocation = strZoneLoc

                    ' The string from OCRGetCharacterSet is passed as the last argument to
                    ' whichever engine runs.
                    strOCRConfidence = OCRGetCharacterSet()
                    If ModCCP _
                        .OCRSettings _
                        .OCRMode _
                        .ToLower() _
                        = "tesseract" Then
                        ' The OCR ROI is zeroed first so a box left by the anchor path below does
                        ' not restrict OCR of this clip.
                        IRServices.GDSetOCRROI(0, 0, 0, 0)
                        strOCRText = IRServices _
                            .GDOcrClipboard(strOCRTargetFile, 0, NICOMRegions, intOCRCount, strOCRConfidence)
                    Else
                        strOCRText = IRServices _
                            .OCRNicomClipboard(strOCRTargetFile, NICOMRegions, strOCRConfidence)
                    End If


                    ' Only the active field's regex rule applies, and only when it is non-empty.
                    ' GetRegexExpression then replaces the raw OCR text.
                    If myTextControl Is txtSimpleField1 Then
                        If ModuleStartUp.MiningProps.Fields(1).RegexRule <> "" Then
                            strOCRText = IRServices _
                                .GetRegexExpression(ModuleStartUp.MiningProps.Fields(1).RegexRule, strOCRText)
                        End If
                    ElseIf myTextControl Is txtSimpleField2 Then
                        If ModuleStartUp.MiningProps.Fields(2).RegexRule <> "" Then
                            strOCRText = IRServices _
                                .GetRegexExpression(ModuleStartUp.MiningProps.Fields(2).RegexRule, strOCRText)
                        End If
                    ElseIf myTextControl Is txtSimpleField3 Then
                        If ModuleStartUp.MiningProps.Fields(3).RegexRule <> "" Then
                            strOCRText = IRServices _
                                .GetRegexExpression(ModuleStartUp.MiningProps.Fields(3).RegexRule, strOCRText)
                        End If
                    ElseIf myTextControl Is txtSimpleField4 Then
                        If ModuleStartUp.MiningProps.Fields(4).RegexRule <> "" Then
                            strOCRText = IRServices _
                                .GetRegexExpression(ModuleStartUp.MiningProps.Fields(4).RegexRule, strOCRText)
                        End If
                    ElseIf myTextControl Is txtSimpleField5 Then
                        If ModuleStartUp.MiningProps.Fields(5).RegexRule <> "" Then
                            strOCRText = IRServices _
                                .GetRegexExpression(ModuleStartUp.MiningProps.Fields(5).RegexRule, strOCRText)
                        End If
                    End If

                    ' Tag carries the zone string alongside the displayed text.
                    myTextControl.Text = strOCRText
                    myTextControl.Tag = strZoneLoc

                    If NICOMRegions > 85 Then
                        myTextControl.BackColor = Color.LightGreen
                    ElseIf NICOMRegions > 75 Then
                        myTextControl.BackColor = Color.DarkOrange
                    Else
                        myTextControl.BackColor = Color.Red
                    End If


                    ' The final colour depends on QAConfidence. With QAConfidence 80, a score of
                    ' 82 gives green and a score of 80 gives red.
                    If NICOMRegions > ModuleStartUp.MiningProps.QAConfidence Then

                        myTextControl.BackColor = Color.LightGreen
                    Else
                        myTextControl.BackColor = Color.Red
                    End If

                End If 'IF.. IsRect
                ' Mouse mode is reset after every area selection, whether or not a rectangle was
                ' drawn.
                gdviewerminingOverview.MouseMode = ViewerMouseMode.MouseModeDefault


                ' Finds the first of the five field regions that the viewer reports as selected.
                ' If none is selected, k ends at 6 and the handler exits at the Else branch below.
                Dim selectedregion As Boolean
                Dim stuffout As String = ""
                Dim k As Integer = 1
                Do


                    selectedregion = gdviewerminingOverview.GetRegionSelected(intRegionIDs(k))
                    If selectedregion = True Then
                        blnCurrentZone = True
                        mvarSelectedRegion = intRegionIDs(k)
                        mvarselectedzone = k


                        Exit Do
                    End If
                    k = k + 1

                Loop While k <= 5

                ' Maps the selected slot to its text box and confidence label; from here on
                ' myTextControl points at the selected field.
                Dim lblConfidence As DevComponents.DotNetBar.LabelX
                If k = 1 Then
                    myTextControl = txtSimpleField1
                    lblConfidence = lblField1Confidence
                ElseIf k = 2 Then
                    myTextControl = txtSimpleField2
                    lblConfidence = lblField2Confidence
                ElseIf k = 3 Then
                    myTextControl = txtSimpleField3
                    lblConfidence = lblField3Confidence
                ElseIf k = 4 Then
                    myTextControl = txtSimpleField4
                    lblConfidence = lblfield4Confidence
                ElseIf k = 5 Then
                    myTextControl = txtSimpleField5
                    lblConfidence = lblfield5Confidence

                Else
                    Exit Sub
                End If

                Dim myConfidence As Integer
                ' The zone is re-read through OCRRegion using the field's stored settings.
                ' myConfidence and stuffout come back filled in for the label.
                strOCRText = OCRRegion(gdviewerminingOverview.CurrentPage, k,
                    ModuleStartUp.MiningProps.Fields(k), myConfidence, False, stuffout, False)


                ' A confidence of zero hides the label and resets the box to white.
                If myConfidence > 0 Then
                    lblConfidence.Visible = True
                    lblConfidence.Text = myConfidence.ToString() + "% Confidence " + stuffout
                    myTextControl.BackColor = GetTargetColor(myConfidence)

                Else
                    lblConfidence.Text = "No Zon OCR Data"
                    lblConfidence.Visible = False
                    myTextControl.BackColor = Color.White
                End If

            ElseIf e.Button = MouseButtons.Right Or gdviewerminingOverview.MouseMode = ViewerMouseMode.MouseModePan Then

            ElseIf gdviewerminingOverview.RegionCount > 0 Then 'The user is probably trying to select an already built region. Just fall out gracefully.

                ' Reached when regions exist and the user clicked rather than drew, typically to
                ' pick an existing region.
                Dim regionLeft As Single, regionTop As Single, regionRight As Single, regionBottom As Single
                Dim fPageElementLeft As Single, fPageElementTop As Single,
                    fPageElementWidth As Single, fPageElementHeight As Single
                Dim PageHeight As Single, PageWidth As Single


                gdviewerminingOverview.GetRectCoordinatesOnDocument(regionLeft, regionTop, regionRight, regionBottom)

                PageWidth = gdviewerminingOverview.PageWidth
                PageHeight = gdviewerminingOverview.PageHeight

                fPageElementTop = (regionTop / PageHeight) * _gdPictureImaging.GetHeight(mvarrenderpage)
                fPageElementLeft = (regionLeft / PageWidth) * _gdPictureImaging.GetWidth(mvarrenderpage)

                fPageElementWidth = (regionRight / PageWidth) * _gdPictureImaging.GetWidth(mvarrenderpage)
                fPageElementHeight = (regionBottom / PageHeight) * _gdPictureImaging.GetHeight(mvarrenderpage)


                Dim strConfidence As String = ""

                ' When the anchor region is selected, its pixel box becomes AnchorROI and the area
                ' is OCRed again with letters only. Anchor boxes are then redrawn, and the new
                ' anchor region ID is selected.
                If mvarSelectedRegion = mvarAnchorROIRegion Then

                    ModuleStartUp.MiningProps.AnchorROI.X = gdviewerminingOverview.GetRegionLeftPixels(
                        mvarAnchorROIRegion)
                    ModuleStartUp.MiningProps.AnchorROI.Y = gdviewerminingOverview.GetRegionTopPixels(
                        mvarAnchorROIRegion)
                    ModuleStartUp.MiningProps.AnchorROI.Width = gdviewerminingOverview.GetRegionWidthPixels(
                        mvarAnchorROIRegion)
                    ModuleStartUp.MiningProps.AnchorROI.Height = gdviewerminingOverview.GetRegionHeightPixels(
                        mvarAnchorROIRegion)
                    popupNotification("OCRing for Zone Anchors")
                    ' DoEvents lets the notification paint before the OCR call below blocks the UI
                    ' thread.
                    Application.DoEvents()

                    Dim DPI_X As Integer = _gdPictureImaging.GetHorizontalResolution(mvarrenderpage)
                    Dim DPI_Y As Integer = _gdPictureImaging.GetVerticalResolution(mvarrenderpage)

                    Dim tmpstring As String
                    Dim strChars = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"

                    ' This sets the OCR ROI that the Tesseract branch above resets to zero before
                    ' its own OCR call.
                    IRServices.GDSetOCRROI(ModuleStartUp.MiningProps.AnchorROI.X,
                        ModuleStartUp.MiningProps.AnchorROI.Y, ModuleStartUp.MiningProps.AnchorROI.Width,
                        ModuleStartUp.MiningProps.AnchorROI.Height)
                    tmpstring = IRServices.GDOcrClipboard("", mvarrenderpage, Nothing, Nothing, strChars)

                    ' Every region, including the field zones, is cleared from the viewer before
                    ' the anchor boxes are drawn.
                    gdviewerminingOverview.RemoveAllRegions()
                    mvarAnchorROIRegion = IRServices.DisplayBoxes(gdviewerminingOverview, DPI_X, DPI_Y,
                        ModuleStartUp.MiningProps.AnchorString)
                    mvarSelectedRegion = mvarAnchorROIRegion


                Else
                    ' The same first-selected-slot search as the area-selection branch; no
                    ' selection leaves k at 6 and exits.
                    Dim selectedregion As Boolean

                    Dim k As Integer = 1
                    Do
                        selectedregion = gdviewerminingOverview.GetRegionSelected(intRegionIDs(k))
                        If selectedregion = True Then
                            blnCurrentZone = True
                            mvarSelectedRegion = intRegionIDs(k)
                            mvarselectedzone = k

                            Exit Do
                        End If
                        k = k + 1

                    Loop While k <= 5
                    Dim txtControl As DevComponents.DotNetBar.Controls.TextBoxX
                    Dim lblConfidence As DevComponents.DotNetBar.LabelX
                    'And can help determine which field we're messing with.


                    If k = 1 Then
                        txtControl = txtSimpleField1
                        lblConfidence = lblField1Confidence
                    ElseIf k = 2 Then
                        txtControl = txtSimpleField2
                        lblConfidence = lblField2Confidence
                    ElseIf k = 3 Then
                        txtControl = txtSimpleField3
                        lblConfidence = lblField3Confidence
                    ElseIf k = 4 Then
                        txtControl = txtSimpleField4
                        lblConfidence = lblfield4Confidence
                    ElseIf k = 5 Then
                        txtControl = txtSimpleField5
                        lblConfidence = lblfield5Confidence

                    Else
                        Exit Sub
                    End If

                    ' strConfidence receives the extra confidence text that OCRRegion returns for
                    ' the label.
                    Dim myConfidence As Integer
                    strOCRText = OCRRegion(gdviewerminingOverview.CurrentPage, k,
                        ModuleStartUp.MiningProps.Fields(k), myConfidence, False, strConfidence, False)

                    If myConfidence > 0 Then

                        lblConfidence.Visible = True
                        lblConfidence.Text = myConfidence.ToString() + "% Confidence " + strConfidence
                        txtControl.BackColor = GetTargetColor(myConfidence)

                    Else
                        lblConfidence.Text = "No Zon OCR Data"
                        lblConfidence.Visible = False
                        txtControl.BackColor = Color.White
                    End If

                    ' The label text is then replaced with "Confidence N%", and the box colour is
                    ' set again by the thresholds below.
                    If Not IsNothing(lblConfidence) Then
                        lblConfidence.Text = "Confidence " + myConfidence.ToString() + "%"
                    End If

                    If Not IsNothing(txtControl) Then
                        txtControl.Text = strOCRText
                        txtControl.Tag = ModuleStartUp.MiningProps.Fields(k).zoneLocation


                        ' Above 85 is green, above QAConfidence is orange, and anything else is
                        ' red. With QAConfidence 60, a score of 90 gives green, 70 gives orange
                        ' and 50 gives red.
                        If myConfidence > 85 Then
                            txtControl.BackColor = Color.LightGreen
                        ElseIf myConfidence > ModuleStartUp.MiningProps.QAConfidence Then

                            txtControl.BackColor = Color.DarkOrange
                        Else
                            txtControl.BackColor = Color.Red
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any failure in the handler is shown as a warning popup instead of being thrown.
            popupWarning(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Colours every occurrence of Word in the rich text box. The search restarts one character
    ''' past each match start, so overlapping matches are found too; "aa" in "aaa" matches at 0 and
    ''' 1. The selection is collapsed to the start at the end.
    ''' </summary>
    Sub highlightWord(ByVal T As DevComponents.DotNetBar.Controls.RichTextBoxEx, ByVal Word As String,
        ByVal color1 As Color)
        Dim start As Integer = 0
        Dim stringVariable As String = T.Text

        Dim myInt As Integer = 0

        Dim flag As Boolean = False

        Do While flag = False

            Dim myIndex As Integer = stringVariable.IndexOf(Word, myInt)

            If myIndex >= 0 Then
                T.Select(myIndex, Word.Length)

                T.SelectionBackColor = color1
                myInt = myIndex + 1
            Else
                flag = True
            End If

        Loop
        T.Select(start, 0)
    End Sub

    ''' <summary>
    ''' Stores a region as fractions of the viewer page size in CurrentDoc. BtnMiningSettings_Click
    ''' multiplies these fractions back by image pixels. For example, a left of 300 on a 1200-wide
    ''' page stores 0.25.
    ''' </summary>
    Private Sub SetROI(ByVal RegionID As Integer)
        Dim regionLeft As Integer, regionTop As Integer, regionWidth As Integer, regionHeight As Integer


        regionLeft = gdviewerminingOverview.GetRegionLeftPixels(RegionID)
        regionTop = gdviewerminingOverview.GetRegionTopPixels(RegionID)
        regionWidth = gdviewerminingOverview.GetRegionWidthPixels(RegionID)
        regionHeight = gdviewerminingOverview.GetRegionHeightPixels(RegionID)

        ModCCP.CurrentDoc.ROILeft = (regionLeft / gdviewerminingOverview.PageWidth)
        ModCCP.CurrentDoc.ROITop = (regionTop / gdviewerminingOverview.PageHeight)
        ModCCP.CurrentDoc.ROIWidth = (regionWidth / gdviewerminingOverview.PageWidth)
        ModCCP.CurrentDoc.ROIHeight = (regionHeight / gdviewerminingOverview.PageHeight)

    End Sub

    ''' <summary>
    ''' Resizing and moving both rebuild the selected field's zone string through SetRegionControls.
    ''' </summary>
    Private Sub GdViewerMiningOverview_RegionResizedByUser(regionID As Integer) _
        Handles gdviewerminingOverview.RegionResizedByUser

        SetRegionControls(regionID)
    End Sub

    Private Sub GdViewerMiningOverview_RegionMovedByUser(RegionID As Integer) _
        Handles gdviewerminingOverview.RegionMovedByUser

        ' Errors from a move are discarded here; SetRegionControls already shows its own message
        ' box.
        Try
            SetRegionControls(RegionID)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the zone location string for whichever field region is selected, after the user
    ''' moves or resizes it. Region values from the viewer are in inches and are converted to pixels
    ''' through the image's size in inches. For example, 2 inches on an 8.5-inch, 2550-pixel page
    ''' gives 600. Assigning to Integer rounds each result.
    ''' </summary>
    Private Sub SetRegionControls(ByVal RegionID As Integer)

        Dim fLeft, fTop, fW, fH As Single
        Dim startx, starty, w, h, i As Integer
        Dim ZoneLocationStr As String
        Dim returncode, zonecount As Integer
        Dim blnUpToDate, blnzonefound As Boolean

        Try
            'This isn't for mining anymore, just for setting zones.

            gdviewerminingOverview.MouseMode = ViewerMouseMode.MouseModeDefault


            ZoneLocationStr = ""
            blnzonefound = False
            zonecount = RegionID


            ' The moved region becomes the current selection even when it belongs to none of the
            ' five fields.
            mvarSelectedRegion = RegionID

            ' Finds the selected field slot. If none is found, blnzonefound stays False and no
            ' zone string is written.
            zonecount = 1
            Do
                blnUpToDate = gdviewerminingOverview.GetRegionSelected(intRegionIDs(zonecount))
                If blnUpToDate = True Then

                    mvarselectedzone = zonecount

                    blnzonefound = True
                    Exit Do
                End If
                zonecount = zonecount + 1
            Loop While zonecount <= 5

            fLeft = gdviewerminingOverview.GetRegionLeft(RegionID)
            fTop = gdviewerminingOverview.GetRegionTop(RegionID)
            fW = gdviewerminingOverview.GetRegionWidth(RegionID)
            fH = gdviewerminingOverview.GetRegionHeight(RegionID)

            startx = fLeft / _gdPictureImaging.GetWidthInches(mvarrenderpage) * _gdPictureImaging.GetWidth(mvarrenderpage)
            starty = fTop / _gdPictureImaging.GetHeightInches(mvarrenderpage) * _gdPictureImaging.GetHeight(mvarrenderpage)
            w = fW / _gdPictureImaging.GetWidthInches(mvarrenderpage) * _gdPictureImaging.GetWidth(mvarrenderpage)
            h = fH / _gdPictureImaging.GetHeightInches(mvarrenderpage) * _gdPictureImaging.GetHeight(mvarrenderpage)

            ' Anchor offsets are subtracted so the zone keeps its position relative to the anchor,
            ' as in the mouse-up path.
            If ModuleStartUp.MiningProps.HasAnchorString Then
                startx = startx - ModuleStartUp.MiningProps.AnchorLeft
                starty = starty - ModuleStartUp.MiningProps.AnchorTop
                ' As in the mouse-up path, pages after the first append ":page".
                ZoneLocationStr = "AOCR-" + (ModuleStartUp.MiningProps.AnchorString + ":" + startx.ToString + ":" + starty.ToString _
                                             + ":" + w.ToString + ":" + h.ToString)
                If intCurrentPage <> 1 Then ZoneLocationStr = ZoneLocationStr + ":" + intCurrentPage.ToString()

            Else

                If intCurrentPage = 1 Then
                    ZoneLocationStr = "OCR:" + startx.ToString + ":" + starty.ToString + ":" + w.ToString + ":" + h.ToString
                Else
                    ZoneLocationStr = "OCR:" + startx.ToString + ":" + starty.ToString + ":" + w.ToString + ":" + h.ToString + ":" + intCurrentPage.ToString()
                End If
            End If

            ' zonecount still holds the matching slot because the loop exits as soon as it finds
            ' one.
            If blnzonefound = True Then ModuleStartUp.MiningProps.Fields(zonecount).zoneLocation = ZoneLocationStr


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Exit Sub

    End Sub

    ''' <summary>
    ''' sender is read late-bound, which requires Option Strict Off. The flag both enables text
    ''' mining and expands its panel.
    ''' </summary>
    Private Sub ChkOCRMining_CheckedChanged(sender As Object, e As EventArgs) _
        Handles chkTextMining.CheckedChanged

        ModuleStartUp.MiningProps.TextMining = sender.Checked
        exPanelTextExtraction.Expanded = sender.checked
    End Sub

    ''' <summary>
    ''' Same pattern as the text-mining checkbox: the flag is stored and its panel is expanded or
    ''' collapsed to match.
    ''' </summary>
    Private Sub ChkMineForBarcodes_CheckedChanged(sender As Object, e As EventArgs) _
        Handles chkMineForBarcodes.CheckedChanged

        ModuleStartUp.MiningProps.BarcodeMining = sender.Checked

        exPanelBarcodeExtraction.Expanded = sender.checked
    End Sub

    ''' <summary>
    ''' Imports each section of a chosen INI file. A normal section loads into MiningProps, is
    ''' created as a DB profile, and is added as a doc-type node when creation succeeds. "General"
    ''' and sections starting with "&lt;" update the current profile instead. Barcode settings are
    ''' saved and doc types reloaded for every section.
    ''' </summary>
    Private Sub BtnLoadProfile_Click(sender As Object, e As EventArgs) _
        Handles btnLoadDTC.Click
        'Load settings from a file.
        Dim strLoadPath As String

        Try
            ' The dialog opens in the Settings folder under the application's start-up path.
            OpenFileDialog1.InitialDirectory = Application.StartupPath & "\Settings"
            OpenFileDialog1.FileName = ""
            OpenFileDialog1.Filter =
                ModCCP _
                    .IRSession _
                    .ProductName + " Load Profile Settings (ini)|*.ini"
            OpenFileDialog1.Multiselect = False

            If OpenFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then

                strLoadPath = OpenFileDialog1.FileName
                Cursor = System.Windows.Forms.Cursors.Default
            Else
                Exit Sub
            End If


            Dim strSectionstrings As New StringCollection
            Dim SectionString As String

            ' Section names are read once up front; each loop pass then works on one section.
            strSectionstrings = GetINISectionNames(strLoadPath)

            For Each SectionString In strSectionstrings
                ' VB's And evaluates both tests; any section other than "General" that does not
                ' start with "<" is treated as a new doc type.
                If SectionString <> "General" And Not SectionString.StartsWith("<") Then

                    ' OALoadSettings fills MiningProps from the section before it is handed to the
                    ' database call.
                    OALoadSettings(SectionString, strLoadPath)

                    If ModDB.DBCreateProfileSettings(SectionString, "", MiningProps) = True Then 'We want to create a new document class


                        Dim DocTypesRoot As DevComponents.AdvTree.Node = AdvTreeDocTypes.Nodes(0)
                        Dim Type1 As New DevComponents.AdvTree.Node

                        Type1.Style.BackColor = System.Drawing.Color.Transparent
                        Type1.Text = SectionString
                        Type1.Tag = ""
                        Type1.CheckBoxVisible = False
                        ' Nodes added here get the key "DocType|0" and an empty Tag.
                        Type1.DataKeyString = "DocType" & "|" & 0


                        DocTypesRoot.Nodes.Add(Type1)

                    Else
                        popupNotification("  Problem creating new doc type")
                    End If

                    btnDocTypeSaveProfile.Text = "Update DocType"

                Else
                    ' Updates the profile named in lblProfileName, using the sample path held in
                    ' btnBrowseForSample.Tag.
                    ModDB.DBUpdateProfileSettings(lblProfileName.Text, btnBrowseForSample.Tag, MiningProps)
                End If

                SaveBarcodeSettings(SectionString)


                ' Doc types are reloaded after every section, including the General ones.
                reloadCurrentDBDocTypes()
            Next
        Catch ex As Exception
            ' An exception stops the loop, so sections after the failing one are not imported.
            Cursor = System.Windows.Forms.Cursors.Default
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
