' Turns rectangles drawn on the mining overview viewer into OCR zones for five fields and keeps
' the zones' stored location strings in step as regions are clicked, moved or resized. A release
' in area-selection mode clips the rectangle, OCRs it, and writes the text, a location string and
' a confidence colour for the field that myTextControl points to. A release in the default mode
' re-reads the selected zone through OCRRegion, or, when the anchor region is selected, OCRs the
' anchor area and redraws its boxes. intRegionIDs(1..5) maps each zone index to a viewer region
' ID; the zone searches in both handlers and in SetRegionControls depend on it. The remaining
' handlers copy checkbox and text values into MiningProps and IndexProps, and load profile
' sections from an .ini file into the database and the doc-type tree.
Imports System.Collections.Specialized
Imports System.Drawing.Drawing2D
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports DevComponents.DotNetBar
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Handles left-button releases in two modes. In area selection it builds a new zone from the
    ''' drawn rectangle and then refreshes the selected zone. Otherwise it either re-OCRs the anchor
    ''' area or re-OCRs the selected zone.
    ''' </summary>
    Private Sub gdViewerMiningOverview_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles gdviewerminingOverview.MouseUp
        ' Exceptions are caught and shown, so a failure partway leaves whatever was updated
        ' before it.
        Try

            Dim ocrstring As String = ""
            ' Each selection overwrites this temp TIFF, and both OCR engines below read the clip
            ' from it.
            Dim OcrTargetFile As String = Temp_Path() & "TIF2PDF.tif"
            Dim confidence As Integer
            Dim leftcoord As Single
            Dim topcoord As Single
            Dim rightcoord As Single
            Dim bottomcoord As Single

            Dim pagewidthinch As Single
            Dim pageheightinch As Single
            Dim ScaledTop As Single
            Dim ScaledLeft As Single
            Dim ScaledBottom As Single
            Dim ScaledRight As Single
            Dim targnum As Integer
            Dim LanguageCode As String = ""
            Dim OCRLocation As String
            Dim ZoneConf As Integer
            Dim zonelabel As LabelX
            Dim zoneTextBox As DevComponents.DotNetBar.Controls.TextBoxX

            If gdviewerminingOverview.MouseMode = GdPicture14.ViewerMouseMode.MouseModeAreaSelection And e.Button = MouseButtons.Left Then

                If gdviewerminingOverview.IsRect Then

                    ' Rectangle coordinates come in the viewer's document units and are scaled to
                    ' image pixels using the page size. For example, a left of 2.0 on a page width
                    ' of 8.5 with a 2550-pixel-wide image gives 2.0 / 8.5 * 2550 = 600.
                    gdviewerminingOverview.GetRectCoordinatesOnDocument(leftcoord, topcoord, rightcoord, bottomcoord)

                    pagewidthinch = gdviewerminingOverview.PageWidth
                    pageheightinch = gdviewerminingOverview.PageHeight

                    ScaledTop = topcoord / pageheightinch * _gdPictureImaging.GetHeight(mvarrenderpage)
                    ScaledLeft = leftcoord / pagewidthinch * _gdPictureImaging.GetWidth(mvarrenderpage)
                    ScaledBottom = bottomcoord / pageheightinch * _gdPictureImaging.GetHeight(mvarrenderpage)
                    ScaledRight = rightcoord / pagewidthinch * _gdPictureImaging.GetWidth(mvarrenderpage)


                    ' clipID is temporary. It is cloned again into mvarOCRClip so the preview
                    ' keeps its own image after clipID is saved to TIFF and released below.
                    Dim clipID As Integer = _gdPictureImaging.CreateClonedGdPictureImageArea(mvarrenderpage, ScaledLeft, ScaledTop, ScaledRight, ScaledBottom)

                    ' The old clip handle is freed only after the preview has switched to the new
                    ' image.
                    Dim prevOCRClip As Integer = mvarOCRClip
                    mvarOCRClip = _gdPictureImaging.CreateClonedGdPictureImage(clipID)

                    GdViewerOCROriginal.DisplayFromGdPictureImage(mvarOCRClip)
                    If prevOCRClip <> 0 Then _gdPictureImaging.ReleaseGdPictureImage(prevOCRClip)

                    ' The TIFF is written before clipID is released because clipID is its source
                    ' image.
                    _gdPictureImaging.SaveAsTIFF(clipID, OcrTargetFile, GdPicture14.TiffCompression.TiffCompressionAUTO)
                    _gdPictureImaging.ReleaseGdPictureImage(clipID)
                    ' defaultgdtext stays empty when myTextControl is none of the five fields, so
                    ' the new region then gets an empty label.
                    Dim defaultgdtext As String = ""

                    If myTextControl Is txtSimpleField1 Then
                        defaultgdtext = "Field1OCR"
                    ElseIf myTextControl Is txtSimpleField2 Then
                        defaultgdtext = "Field2OCR"
                    ElseIf myTextControl Is txtSimpleField3 Then
                        defaultgdtext = "Field3OCR"
                    ElseIf myTextControl Is txtSimpleField4 Then
                        defaultgdtext = "Field4OCR"
                    ElseIf myTextControl Is txtSimpleField5 Then
                        defaultgdtext = "Field5OCR"
                    End If

                    ' Add a region and get the coordinates
                    gdviewerminingOverview.AddRegion(defaultgdtext, CInt(Math.Round(CDbl(leftcoord), 0)), CInt(Math.Round(CDbl(topcoord), 0)), CInt(Math.Round(CDbl(rightcoord), 0)), CInt(Math.Round(CDbl(bottomcoord), 0)), GdPicture14.ForegroundMixMode.ForegroundMixModeNOTMASKPEN, Color.Salmon)
                    ' The newest region is taken to be the one at index RegionCount, that is, the
                    ' region AddRegion just created.
                    mvarSelectedRegion = gdviewerminingOverview.GetRegionID(gdviewerminingOverview.RegionCount)

                    ' The slot matching the active field is updated. The zone searches further
                    ' down and in SetRegionControls look up selected regions through these slots.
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

                    ' Only left and top are shifted by the anchor position; width and height do
                    ' not move with the anchor.
                    If MiningProps.HasAnchorString Then
                        ' Adjust coordinates from Anchor point so we can store that relative position
                        ScaledTop = ScaledTop - MiningProps.AnchorTop
                        ScaledLeft = ScaledLeft - MiningProps.AnchorLeft
                        'Form an OCR Location with Left, top, width, height ordinates

                        If intCurrentPage = 1 Then
                            ' Gives AOCR-<anchor>:left:top:right:bottom[:page]. Only left and top
                            ' are anchor-relative: a scaled left of 600 with AnchorLeft 450 is
                            ' stored as 150, while the right edge stays absolute.
                            OCRLocation = "AOCR-" & ModuleStartUp.MiningProps.AnchorString & ":" & CInt(Math.Round(CDbl(ScaledLeft), 0)).ToString & ":" & CInt(Math.Round(CDbl(ScaledTop), 0)).ToString & ":" & CInt(Math.Round(CDbl(ScaledRight), 0)).ToString & ":" & CInt(Math.Round(CDbl(ScaledBottom), 0)).ToString
                        Else
                            OCRLocation = "AOCR-" & ModuleStartUp.MiningProps.AnchorString & ":" & CInt(Math.Round(CDbl(ScaledLeft), 0)).ToString & ":" & CInt(Math.Round(CDbl(ScaledTop), 0)).ToString & ":" & CInt(Math.Round(CDbl(ScaledRight), 0)).ToString & ":" & CInt(Math.Round(CDbl(ScaledBottom), 0)).ToString & ":" & intCurrentPage.ToString
                        End If
                    Else
                        ' The format is OCR:left:top:width:height, with the page number appended
                        ' only for pages other than 1.
                        If intCurrentPage = 1 Then
                            ' The third and fourth fields are the rounded ScaledRight and
                            ' ScaledBottom. For example, a clip from 600,300 to 900,360 on page 2
                            ' gives "OCR:600:300:900:360:2".
                            OCRLocation = "OCR:" & CInt(Math.Round(CDbl(ScaledLeft), 0)).ToString & ":" & CInt(Math.Round(CDbl(ScaledTop), 0)).ToString & ":" & CInt(Math.Round(CDbl(ScaledRight), 0)).ToString & ":" & CInt(Math.Round(CDbl(ScaledBottom), 0)).ToString
                        Else
                            OCRLocation = "OCR:" & CInt(Math.Round(CDbl(ScaledLeft), 0)).ToString & ":" & CInt(Math.Round(CDbl(ScaledTop), 0)).ToString & ":" & CInt(Math.Round(CDbl(ScaledRight), 0)).ToString & ":" & CInt(Math.Round(CDbl(ScaledBottom), 0)).ToString & ":" & intCurrentPage.ToString
                        End If
                    End If

                    ' If myTextControl matches none of the five fields, no zoneLocation is stored,
                    ' but the text box still receives the OCR text and Tag below.
                    If myTextControl Is txtSimpleField1 Then
                        ModuleStartUp.MiningProps.Fields(1).zoneLocation = OCRLocation
                    ElseIf myTextControl Is txtSimpleField2 Then
                        ModuleStartUp.MiningProps.Fields(2).zoneLocation = OCRLocation
                    ElseIf myTextControl Is txtSimpleField3 Then
                        ModuleStartUp.MiningProps.Fields(3).zoneLocation = OCRLocation
                    ElseIf myTextControl Is txtSimpleField4 Then
                        ModuleStartUp.MiningProps.Fields(4).zoneLocation = OCRLocation
                    ElseIf myTextControl Is txtSimpleField5 Then
                        ModuleStartUp.MiningProps.Fields(5).zoneLocation = OCRLocation
                    End If

                    LanguageCode = OCRGetCharacterSet()

                    ' The mode is compared in lower case, so any casing of "tesseract" selects it.
                    ' Every other value goes to the Nicom path.
                    If OCRSettings.OCRMode.ToLower = "tesseract" Then
                        ' Sets the ROI to all zeros before reading the clip TIFF. This replaces
                        ' any anchor rectangle that the other branch set through GDSetOCRROI.
                        IRServices.GDSetOCRROI(0, 0, 0, 0)
                        ocrstring = IRServices.GDOcrClipboard(OcrTargetFile, 0, targnum, confidence, LanguageCode)
                    Else
                        ocrstring = IRServices.OCRNicomClipboard(OcrTargetFile, targnum, LanguageCode)
                    End If


                    ' Apply Regex for specific zones-
                    If myTextControl Is txtSimpleField1 Then
                        If ModuleStartUp.MiningProps.Fields(1).RegexRule <> "" Then
                            ocrstring = IRServices.GetRegexExpression(ModuleStartUp.MiningProps.Fields(1).RegexRule, ocrstring)
                        End If
                    ElseIf myTextControl Is txtSimpleField2 Then
                        If ModuleStartUp.MiningProps.Fields(2).RegexRule <> "" Then
                            ocrstring = IRServices.GetRegexExpression(ModuleStartUp.MiningProps.Fields(2).RegexRule, ocrstring)
                        End If
                    ElseIf myTextControl Is txtSimpleField3 Then
                        If ModuleStartUp.MiningProps.Fields(3).RegexRule <> "" Then
                            ocrstring = IRServices.GetRegexExpression(ModuleStartUp.MiningProps.Fields(3).RegexRule, ocrstring)
                        End If
                    ElseIf myTextControl Is txtSimpleField4 Then
                        If ModuleStartUp.MiningProps.Fields(4).RegexRule <> "" Then
                            ocrstring = IRServices.GetRegexExpression(ModuleStartUp.MiningProps.Fields(4).RegexRule, ocrstring)
                        End If
                    ElseIf myTextControl Is txtSimpleField5 Then
                        If ModuleStartUp.MiningProps.Fields(5).RegexRule <> "" Then
                            ocrstring = IRServices.GetRegexExpression(ModuleStartUp.MiningProps.Fields(5).RegexRule, ocrstring)
                        End If

                    End If

                    myTextControl.Text = ocrstring
                    ' Tag carries the same location string that was just stored in zoneLocation.
                    myTextControl.Tag = OCRLocation

                    ' targnum is the value read as the score after the OCR call. It stays 0 if the
                    ' call never sets it.
                    If targnum > 85 Then
                        myTextControl.BackColor = Color.LightGreen
                    ElseIf targnum > 75 Then
                        myTextControl.BackColor = Color.DarkOrange
                    Else
                        myTextControl.BackColor = Color.Red
                    End If

                    ' This test sets the colour in both branches, so it decides the final colour.
                    ' For example, targnum 80 with QAConfidence 90 turns orange above and then red
                    ' here.
                    If targnum > ModuleStartUp.MiningProps.QAConfidence Then
                        myTextControl.BackColor = Color.LightGreen
                    Else
                        myTextControl.BackColor = Color.Red
                    End If

                End If

                ' Leaving area-selection mode sends the next release to the Else branch rather
                ' than drawing another zone.
                gdviewerminingOverview.MouseMode = GdPicture14.ViewerMouseMode.ViewerMouseModeDefault

                Dim ZoneName As String = ""
                Dim iZone As Integer = 1

                'Find out which zone index, is the selected zone
                Do While iZone <= 5

                    ' The search stops at the first zone whose region is selected. With no
                    ' selected zone, iZone ends at 6 and the Else below leaves the sub.
                    If gdviewerminingOverview.GetRegionSelected(intRegionIDs(iZone)) Then
                        mvarSelectedRegion = intRegionIDs(iZone)
                        mvarselectedzone = iZone
                        Exit Do
                    End If
                    iZone += 1
                Loop


                If iZone = 1 Then
                    myTextControl = txtSimpleField1
                    zonelabel = lblField1Confidence
                ElseIf iZone = 2 Then
                    myTextControl = txtSimpleField2
                    zonelabel = lblField2Confidence

                ElseIf iZone = 3 Then
                    myTextControl = txtSimpleField3
                    zonelabel = lblField3Confidence

                ElseIf iZone = 4 Then
                    myTextControl = txtSimpleField4
                    zonelabel = lblfield4Confidence

                ElseIf iZone = 5 Then
                    myTextControl = txtSimpleField5
                    zonelabel = lblfield5Confidence

                Else
                    Exit Sub

                End If

                ' The text OCRRegion returns is not written to the text box here, so the box keeps
                ' the clip text. Only the label and colour come from ZoneConf.
                ocrstring = OCRRegion(gdviewerminingOverview.CurrentPage, iZone, ModuleStartUp.MiningProps.Fields(iZone), ZoneConf, False, ZoneName, False)

                ' A confidence of 0 hides the label and resets the box to white. For example, 92
                ' shows "92% Confidence " followed by the zone name.
                If ZoneConf > 0 Then
                    zonelabel.Visible = True
                    zonelabel.Text = ZoneConf.ToString & "% Confidence " & ZoneName
                    myTextControl.BackColor = GetTargetColor(ZoneConf)
                Else
                    zonelabel.Text = "No Zon OCR Data"
                    zonelabel.Visible = False
                    myTextControl.BackColor = Color.White
                End If

            Else

                ' Right-button releases and pan mode change nothing.
                If e.Button = MouseButtons.Right Or gdviewerminingOverview.MouseMode = GdPicture14.ViewerMouseMode.MouseModePan Then
                    Exit Sub
                End If

                ' With no regions on the viewer, a release in this mode changes nothing.
                If gdviewerminingOverview.RegionCount > 0 Then

                    gdviewerminingOverview.GetRectCoordinatesOnDocument(leftcoord, topcoord, rightcoord, bottomcoord)

                    pagewidthinch = gdviewerminingOverview.PageWidth
                    pageheightinch = gdviewerminingOverview.PageHeight

                    ScaledTop = topcoord / pageheightinch * _gdPictureImaging.GetHeight(mvarrenderpage)
                    ScaledLeft = leftcoord / pagewidthinch * _gdPictureImaging.GetWidth(mvarrenderpage)
                    ScaledBottom = bottomcoord / pageheightinch * _gdPictureImaging.GetHeight(mvarrenderpage)
                    ScaledRight = rightcoord / pagewidthinch * _gdPictureImaging.GetWidth(mvarrenderpage)
                    Dim ZoneName As String = ""

                    ' OCR Anchor - Store into Miningprops.AnchorROI
                    If mvarSelectedRegion = mvarAnchorROIRegion Then

                        ' The anchor rectangle is stored in the viewer's pixel measures and
                        ' becomes the OCR ROI two steps below.
                        ModuleStartUp.MiningProps.AnchorROI.X = gdviewerminingOverview.GetRegionLeftPixels(mvarAnchorROIRegion)
                        ModuleStartUp.MiningProps.AnchorROI.Y = gdviewerminingOverview.GetRegionTopPixels(mvarAnchorROIRegion)
                        ModuleStartUp.MiningProps.AnchorROI.Width = gdviewerminingOverview.GetRegionWidthPixels(mvarAnchorROIRegion)
                        ModuleStartUp.MiningProps.AnchorROI.Height = gdviewerminingOverview.GetRegionHeightPixels(mvarAnchorROIRegion)

                        popupNotification("OCRing for Zone Anchors")
                        ' DoEvents lets the notification paint before the OCR call blocks the UI
                        ' thread.
                        System.Windows.Forms.Application.DoEvents()

                        Dim targetdoc As Integer
                        Dim targetpage As Integer
                        Dim horizontalres As Integer = _gdPictureImaging.GetHorizontalResolution(mvarrenderpage)
                        Dim verticalres As Integer = _gdPictureImaging.GetVerticalResolution(mvarrenderpage)
                        Dim OCRChars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"

                        IRServices.GDSetOCRROI(ModuleStartUp.MiningProps.AnchorROI.X, ModuleStartUp.MiningProps.AnchorROI.Y, ModuleStartUp.MiningProps.AnchorROI.Width, ModuleStartUp.MiningProps.AnchorROI.Height)
                        IRServices.GDOcrClipboard("", mvarrenderpage, targetpage, targetdoc, OCRChars)

                        ' All regions are cleared before DisplayBoxes draws the anchor boxes. Its
                        ' return value becomes both the anchor region ID and the selected region,
                        ' so the next release with it still selected repeats this path.
                        gdviewerminingOverview.RemoveAllRegions()

                        mvarAnchorROIRegion = IRServices.DisplayBoxes(gdviewerminingOverview, horizontalres, verticalres, MiningProps.AnchorString)
                        mvarSelectedRegion = mvarAnchorROIRegion
                        Exit Sub
                    End If

                    Dim iZone As Integer = 1

                    'Find out which zone index, is the selected zone
                    Do While iZone <= 5

                        ' This is the same first-match zone search as in the area-selection
                        ' branch, with iZone reaching 6 when nothing is selected.
                        If gdviewerminingOverview.GetRegionSelected(intRegionIDs(iZone)) Then
                            mvarSelectedRegion = intRegionIDs(iZone)
                            mvarselectedzone = iZone
                            Exit Do
                        End If
                        iZone += 1
                    Loop


                    If iZone = 1 Then
                        zoneTextBox = txtSimpleField1
                        zonelabel = lblField1Confidence
                    ElseIf iZone = 2 Then
                        zoneTextBox = txtSimpleField2
                        zonelabel = lblField2Confidence

                    ElseIf iZone = 3 Then
                        zoneTextBox = txtSimpleField3
                        zonelabel = lblField3Confidence

                    ElseIf iZone = 4 Then
                        zoneTextBox = txtSimpleField4
                        zonelabel = lblfield4Confidence

                    ElseIf iZone = 5 Then
                        zoneTextBox = txtSimpleField5
                        zonelabel = lblfield5Confidence

                    Else
                        Exit Sub

                    End If

                    Dim i As Integer
                    ' i takes the confidence through the same argument slot that ZoneConf uses
                    ' above.
                    ocrstring = OCRRegion(gdviewerminingOverview.CurrentPage, iZone, ModuleStartUp.MiningProps.Fields(iZone), i, False, ZoneName, False)

                    If i > 0 Then
                        zonelabel.Visible = True
                        zonelabel.Text = i.ToString & "% Confidence " & ZoneName
                        zoneTextBox.BackColor = GetTargetColor(i)
                    Else
                        zonelabel.Text = "No Zon OCR Data"
                        zonelabel.Visible = False
                        zoneTextBox.BackColor = Color.White
                    End If

                    If Not IsNothing(zonelabel) Then
                        ' This replaces the "N% Confidence name" text set just above for any i,
                        ' including 0. The visibility chosen above stays as it was.
                        zonelabel.Text = "Confidence " & i.ToString & "%"
                    End If

                    If Not IsNothing(zoneTextBox) Then
                        zoneTextBox.Text = ocrstring
                        zoneTextBox.Tag = ModuleStartUp.MiningProps.Fields(iZone).zoneLocation

                        ' This ladder overrides the GetTargetColor colour. For example, i=80 with
                        ' QAConfidence 70 gives orange, and i=0 with QAConfidence 70 gives red
                        ' even though the block above set white.
                        If i > 85 Then
                            zoneTextBox.BackColor = Color.LightGreen
                        ElseIf i > ModuleStartUp.MiningProps.QAConfidence Then
                            zoneTextBox.BackColor = Color.DarkOrange
                        Else
                            zoneTextBox.BackColor = Color.Red
                        End If

                    End If

                End If

            End If
        Catch ex As Exception
            ' Any exception is reported only as a warning popup. Work done before it, such as
            ' region or zoneLocation changes, remains.
            popupWarning(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Paints the background of every occurrence of Word in the rich text box using String.IndexOf,
    ''' which is case-sensitive and culture-sensitive. Overlapping matches are found too, because
    ''' each new search starts one character after the last hit: "aa" in "aaa" is marked at 0 and at
    ''' 1.
    ''' </summary>
    Public Sub highlightWord(ByVal T As DevComponents.DotNetBar.Controls.RichTextBoxEx, ByVal Word As String, ByVal color1 As Color)
        Dim testString As String
        Dim stringCount As Integer = 0

        ' Set up a String to be the Text in the Textbox.
        testString = T.Text

        ' Set the starting position for the search to 0.
        Dim start As Integer = 0
        Dim finished As Boolean = False

        ' As long as the search did not reach the end of the string, execute the search.
        While (Not finished)

            ' Search the string for this specific word.
            Dim foundIndex As Integer = testString.IndexOf(Word, start)

            ' Test to see if the end of the string has been reached.
            If (foundIndex < 0) Then

                ' End of string, exit loop.
                finished = True
            Else

                ' Select the text to be highlighted.
                T.Select(foundIndex, Word.Length)
                ' Each match is selected first, so the colour applies only to that match's
                ' characters.
                T.SelectionBackColor = color1

                ' Add one to the start so the search begins after the first character of the last search.
                start = foundIndex + 1
            End If
        End While

        ' Reset record position and selection information. 
        T.Select(stringCount, 0)

    End Sub

    ''' <summary>
    ''' Stores the region's pixel position and size on ModCCP.CurrentDoc as Single ratios, each
    ''' divided by the viewer's page width or height.
    ''' </summary>
    Private Sub SetROI(ByVal RegionID As Integer)
        Dim regionleft As Integer
        Dim regiontop As Integer
        Dim regionwidth As Integer
        Dim regionheight As Integer

        regionleft = gdviewerminingOverview.GetRegionLeftPixels(RegionID)
        regiontop = gdviewerminingOverview.GetRegionTopPixels(RegionID)
        regionwidth = gdviewerminingOverview.GetRegionWidthPixels(RegionID)
        regionheight = gdviewerminingOverview.GetRegionHeightPixels(RegionID)

        ModCCP.CurrentDoc.ROILeft = CSng(regionleft / gdviewerminingOverview.PageWidth)
        ModCCP.CurrentDoc.ROITop = CSng(regiontop / gdviewerminingOverview.PageHeight)
        ModCCP.CurrentDoc.ROIWidth = CSng(regionwidth / gdviewerminingOverview.PageWidth)
        ModCCP.CurrentDoc.ROIHeight = CSng(regionheight / gdviewerminingOverview.PageHeight)

    End Sub

    ''' <summary>
    ''' Resize and move both recompute the zone's stored location through SetRegionControls.
    ''' </summary>
    Private Sub GdViewerMiningOverview_RegionResizedByUser(ByVal RegionID As Integer) Handles gdviewerminingOverview.RegionResizedByUser

        SetRegionControls(RegionID)

    End Sub

    Private Sub GdViewerMiningOverview_RegionMovedByUser(ByVal RegionID As Integer) Handles gdviewerminingOverview.RegionMovedByUser

        ' Anything that escapes SetRegionControls' own handler is dropped silently here.
        Try
            SetRegionControls(RegionID)
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the location string for a moved or resized region and stores it on the selected
    ''' zone's field. It also sets mvarSelectedRegion and mvarselectedzone, and returns the viewer
    ''' to default mouse mode.
    ''' </summary>
    Private Sub SetRegionControls(ByVal RegionID As Integer)

        Try
            gdviewerminingOverview.MouseMode = GdPicture14.ViewerMouseMode.ViewerMouseModeDefault

            Dim regionleft As Single
            Dim regiontop As Single
            Dim regionwidth As Single
            Dim regionheight As Single
            Dim leftcoord As Integer
            Dim topcoord As Integer
            Dim width As Integer
            Dim height As Integer
            Dim ocrlocation As String = ""
            Dim i As Integer
            Dim validzone As Boolean = False

            i = RegionID
            mvarSelectedRegion = RegionID
            'Find out which zone index, is the selected zone
            For i = 1 To 5

                If gdviewerminingOverview.GetRegionSelected(intRegionIDs(i)) Then
                    mvarselectedzone = i
                    validzone = True
                    Exit For
                End If
            Next

            ' The region's document measures are turned into image pixels using the image's size
            ' in inches. For example, a left of 2.0 on an 8.5-inch, 2550-pixel-wide image gives
            ' CInt(600) = 600.
            regionleft = gdviewerminingOverview.GetRegionLeft(RegionID)
            regiontop = gdviewerminingOverview.GetRegionTop(RegionID)
            regionwidth = gdviewerminingOverview.GetRegionWidth(RegionID)
            regionheight = gdviewerminingOverview.GetRegionHeight(RegionID)

            ' CInt rounds to the nearest integer, sending .5 to the even neighbour.
            leftcoord = CInt(regionleft / _gdPictureImaging.GetWidthInches(mvarrenderpage) * _gdPictureImaging.GetWidth(mvarrenderpage))
            topcoord = CInt(regiontop / _gdPictureImaging.GetHeightInches(mvarrenderpage) * _gdPictureImaging.GetHeight(mvarrenderpage))
            width = CInt(regionwidth / _gdPictureImaging.GetWidthInches(mvarrenderpage) * _gdPictureImaging.GetWidth(mvarrenderpage))
            height = CInt(regionheight / _gdPictureImaging.GetHeightInches(mvarrenderpage) * _gdPictureImaging.GetHeight(mvarrenderpage))

            If MiningProps.HasAnchorString Then
                'subtract anchor left and top 
                leftcoord = leftcoord - MiningProps.AnchorLeft
                ' Only left and top are moved by the anchor. Width and height keep their pixel
                ' sizes.
                topcoord = topcoord - MiningProps.AnchorTop
                ' This location is built as left:top:width:height; as in the mouse-up path, pages
                ' after the first append ":page".
                ocrlocation = "AOCR-" & ModuleStartUp.MiningProps.AnchorString & ":" & leftcoord.ToString & ":" & topcoord.ToString & ":" & width.ToString & ":" & height.ToString
                ' As in the other formats, the page suffix is added only for pages after the
                ' first.
                If intCurrentPage <> 1 Then ocrlocation = ocrlocation & ":" & intCurrentPage.ToString
            Else
                If intCurrentPage = 1 Then
                    ' The third and fourth fields here are width and height, while the mouse-up
                    ' path writes the right and bottom edges in those places.
                    ocrlocation = "OCR:" & leftcoord.ToString & ":" & topcoord.ToString & ":" & width.ToString & ":" & height.ToString
                Else
                    ocrlocation = "OCR:" & leftcoord.ToString & ":" & topcoord.ToString & ":" & width.ToString & ":" & height.ToString & ":" & intCurrentPage.ToString
                End If
            End If

            ' Only zoneLocation is updated. The text box's Tag and text keep what the last OCR
            ' wrote.
            If validzone Then
                ModuleStartUp.MiningProps.Fields(i).zoneLocation = ocrlocation
            End If

        Catch ex As Exception
            popupWarning(ex.Message)
        End Try

    End Sub

    Private Sub ChkOCRMining_CheckedChanged(sender As Object, e As EventArgs) Handles chkTextMining.CheckedChanged

        ' sender is read late-bound as the checkbox that raised the event. The extraction panel
        ' opens or closes to match the mining flag.
        ModuleStartUp.MiningProps.TextMining = sender.Checked
        exPanelTextExtraction.Expanded = sender.checked

    End Sub

    Private Sub ChkMineForBarcodes_CheckedChanged(sender As Object, e As EventArgs) Handles chkMineForBarcodes.CheckedChanged
        ' Mirrors the text-mining handler for barcodes: the flag and the panel's expanded state
        ' follow the checkbox.
        ModuleStartUp.MiningProps.BarcodeMining = sender.Checked
        exPanelBarcodeExtraction.Expanded = sender.checked
    End Sub

    ''' <summary>
    ''' Loads a profile .ini chosen by the user. Each section is turned into a database doc type, or
    ''' updates the current profile, and then its barcode settings are saved.
    ''' </summary>
    Private Sub BtnLoadProfile_Click(sender As Object, e As EventArgs) Handles btnLoadDTC.Click

        Dim newfile As String

        Try

            ' The dialog starts in the Settings folder under the executable's directory.
            ' Cancelling leaves the sub before anything is loaded.
            OpenFileDialog1.InitialDirectory = Application.StartupPath & "\Settings"
            OpenFileDialog1.FileName = ""
            OpenFileDialog1.Filter = IRSession.ProductName & " Load Profile Settings (ini)|*.ini"
            OpenFileDialog1.Multiselect = False
            If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
                newfile = OpenFileDialog1.FileName
                Me.Cursor = Cursors.Default
            Else
                Exit Sub
            End If

            Dim testGoodVariable As New StringCollection
            Dim i As String

            For Each i In ModuleStartUp.GetINISectionNames(newfile)

                ' Sections named "General" or starting with "<" skip creation and go to the update
                ' branch.
                If i <> "General" And Not (i.StartsWith("<")) Then '9.3.138
                    ModuleStartUp.OALoadSettings(i, newfile)
                    'Create the profile in the DB as well
                    If DBCreateProfileSettings(i, "", MiningProps) Then   'top level already created, so pass in empty string
                        Dim tmpnode As DevComponents.AdvTree.Node
                        Dim resultnode As DevComponents.AdvTree.Node
                        tmpnode = AdvTreeDocTypes.Nodes(0)
                        resultnode = New DevComponents.AdvTree.Node()
                        resultnode.Style = New DevComponents.DotNetBar.ElementStyle With {.BackColor = Color.Transparent}
                        resultnode.Text = i
                        resultnode.Tag = ""
                        resultnode.CheckBoxVisible = False
                        resultnode.DataKeyString = "DocType|0"
                        tmpnode.Nodes.Add(resultnode)
                    Else
                        popupNotification("  Problem creating new doc type")
                    End If
                    ' The button text changes whether or not creation succeeded.
                    btnDocTypeSaveProfile.Text = "Update DocType"
                Else
                    ' The update uses the profile name in the label and the sample path in the
                    ' browse button's Tag, not the section name.
                    DBUpdateProfileSettings(lblProfileName.Text, CStr(btnBrowseForSample.Tag), MiningProps)
                End If
                ' Save off Barcode Settings

                SaveBarcodeSettings(i)
                ' Barcode settings are saved and the doc types reloaded after every section,
                ' including those that took the update branch.
                reloadCurrentDBDocTypes()

            Next

        Catch exc As Exception
            ' An exception stops the loop. Sections handled before it stay loaded and saved.
            Me.Cursor = Cursors.Default
            MsgBox(exc.Message)
        End Try

    End Sub

    Private Sub chkAutoIndex_CheckedChanged(sender As Object, e As EventArgs) Handles chkAutoIndex.CheckedChanged
        ' Each index handler writes straight into IndexProps when its control changes, so no
        ' separate save step copies these values.
        ModuleStartUp.IndexProps.AutoIndex = chkAutoIndex.Checked
    End Sub

    Private Sub txtSQLServer_TextChanged(sender As Object, e As EventArgs) Handles txtTargetSQLServer.TextChanged
        ' This runs on every keystroke and stores the trimmed text each time.
        ModuleStartUp.IndexProps.indexSQLServer = Trim(txtTargetSQLServer.Text)
    End Sub

    Private Sub txtSQLDBName_TextChanged(sender As Object, e As EventArgs) Handles txtTargetSQLDBName.TextChanged
        ModuleStartUp.IndexProps.indexSQLDBName = Trim(txtTargetSQLDBName.Text)
    End Sub

    Private Sub txtTableName_TextChanged(sender As Object, e As EventArgs) Handles txtTargetTableName.TextChanged
        ModuleStartUp.IndexProps.indexTableName = Trim(txtTargetTableName.Text)
    End Sub

    Private Sub txtIndexAccessDB_TextChanged(sender As Object, e As EventArgs) Handles txtIndexAccessDB.TextChanged
        ModuleStartUp.IndexProps.IndexDBName = (Trim(txtIndexAccessDB.Text))
    End Sub

    Private Sub chkUseInternalProfiles_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseInternalProfiles.CheckedChanged
        ModuleStartUp.IndexProps.IndexUsingInternalProfiles = chkUseInternalProfiles.Checked
    End Sub

    Private Sub chkIndexSavetoDB_CheckedChanged(sender As Object, e As EventArgs) Handles chkIndexSavetoDB.CheckedChanged
        ModuleStartUp.IndexProps.SavetoDB = chkIndexSavetoDB.Checked
    End Sub

    Private Sub chkIndexSavetoXML_CheckedChanged(sender As Object, e As EventArgs) Handles chkIndexSavetoXML.CheckedChanged
        ModuleStartUp.IndexProps.SaveTOXML = chkIndexSavetoXML.Checked
    End Sub

    Private Sub ChkIndexSaveCSV_CheckedChanged(sender As Object, e As EventArgs) Handles chkIndexSaveCSV.CheckedChanged
        ModuleStartUp.IndexProps.SaveToCSV = chkIndexSaveCSV.Checked
    End Sub

End Class
