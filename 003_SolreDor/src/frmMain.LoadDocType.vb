' Loads a document-type profile chosen in the tree into the main form, then lets the user save it
' back. LoadDocType reads the profile's INI and database settings into MiningProps and
' DocTypeProps and opens the sample image or PDF as a page-1 GdPicture image in mvarrenderpage. It
' can then straighten that page, OCR an anchor word, read barcodes and OCR up to five field zones.
' LoadOCRZones fills the five field text boxes and confidence labels through OCRRegion. The save
' handler copies the form controls back into MiningProps and DocTypeProps and writes them to INI
' and database. It adds a tree node under the root when ProfileExists finds no first-level node
' with the same name.
Imports DevComponents.DotNetBar
Imports System.IO
Imports GdPicture14
Imports System.Drawing.Drawing2D
Imports DevComponents.AdvTree
Imports SolreDor.EldaDorLib


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


#Region "Load  Document Types"
    ''' <summary>
    ''' Loads a doc type profile into the window: the INI and database settings, the sample image or
    ''' PDF, then optional auto-rotation, anchor OCR, barcode reading and zone OCR. Any exception is
    ''' shown to the user after the cursor is reset.
    ''' </summary>
    Private Sub LoadDocType(ByVal strDocType As String)
        ' The status, profile labels and viewer Tag are set to the doc type name before the tree
        ' selection is checked, so they change even when nothing else is loaded.
        Try
            tsStatusLabel1.Text = "DocType: " & strDocType
            lblProfile.Text = "Profile: " & strDocType
            lblProfileName.Text = strDocType
            ' The viewer's Tag holds the doc type name as a plain string.
            gdviewerminingOverview.Tag = strDocType
            ' A WinForms ComboBox raises SelectedIndexChanged here only if the index was not
            ' already 0, and this happens before any zones are loaded for the new profile.
            cmbZoneSelector.SelectedIndex = 0
            ' With no selected node, only the labels above change.
            If IsNothing(AdvTreeDocTypes.SelectedNode) Then
            Else
                ' The match is case-insensitive on the node's key, so a node created by the save
                ' handler with DataKeyString "DocType|0" takes this branch.
                If AdvTreeDocTypes.SelectedNode.DataKeyString.ToLower.Contains("doctype") Then
                    '   this is the doc type level node
                    CLearZones()
                    ' The wait cursor is restored near the end of this branch, or by the Catch
                    ' block if anything throws.
                    Cursor = Cursors.WaitCursor
                    Dim strINIFile As String = ""
                    Dim cWidth, cHeight As Integer
                    Dim vertRes, horzRes As Integer
                    Dim Anchoryoffset As Integer

                    ' App_Path must end with a separator; with doc type "Invoice" this builds
                    ' App_Path followed by "settings\Invoice.ini".
                    strINIFile = ModCCP.App_Path & "settings\" & strDocType & ".ini"

                    '  Load the  ini file
                    LoadAppSettings(strINIFile)

                    ' INI settings load first, then database settings into MiningProps, and only
                    ' then the UI. DocTypeProps is loaded from MiningProps.DocumentType, so this
                    ' call must come before LoadProcessingSettings.
                    LoadProfileDBSettings(strDocType, MiningProps)

                    LoadAppSettingsUI()

                    LoadDocTypeUI(MiningProps)
                    ' set the processing properties
                    DocTypeProps = LoadProcessingSettings(MiningProps.DocumentType)
                    LoadProcessingSettingsUI()

                    ' Mining is the default tab; a profile with a workflow name switches to the ID
                    ' Inspector tab below instead.
                    TabControlSettings.SelectedTab = TabSettingsMining

                    ' This only collapses the barcode panel; once a sample is loaded, its expanded
                    ' state is set again from BarcodeMining.
                    If MiningProps.BarcodeMining = False Then
                        exPanelBarcodeExtraction.Expanded = False
                    End If

                    ' A nonempty workflow name rebuilds the privacy controls in
                    ' gboxIDentitySettings for that workflow.
                    If Not MiningProps.WorkflowName = "" Then
                        dbBuildPrivacyUI(gboxIDentitySettings, MiningProps.WorkflowName)
                        cmbPrivacyWorkflow.Text = MiningProps.WorkflowName
                        TabControlSettings.SelectedTab = TabSettingsIDInspector
                    End If

                    ' panels should be set
                    exPanelTextExtraction.Expanded = MiningProps.TextMining


                    ' only want one node open at a time
                    If AdvTreeDocTypes.SelectedNode.Expanded Then
                        ' Each click toggles the doc-type node between expanded and collapsed.
                        AdvTreeDocTypes.SelectedNode.Collapse()
                    Else
                        AdvTreeDocTypes.SelectedNode.Expand()
                    End If

                    ' the full path of the sample file 
                    Dim strSampleFile As String = AdvTreeDocTypes.SelectedNode.Tag
                    ' The sample path in effect is MiningProps.SampleFile. Putting it on the
                    ' browse button's Tag lets the save handler write it back into
                    ' MiningProps.SampleFile.
                    strSampleFile = MiningProps.SampleFile
                    btnBrowseForSample.Tag = strSampleFile

                    ' The previous document and any drawn regions are cleared before the new
                    ' sample is shown, so old zone boxes never overlay the new page.
                    If Not IsNothing(gdviewerminingOverview) Then
                        gdviewerminingOverview.CloseDocument()
                        gdviewerminingOverview.RemoveAllRegions()
                    End If

                    ' Both paging buttons start disabled; Next is re-enabled only when the sample
                    ' has more than one page.
                    btnDocTypePrevious.Enabled = False
                    btnDocTypeNext.Enabled = False



                    ' Without a sample file on disk, no image is loaded and the barcode and zone
                    ' OCR steps are skipped; only a notification is shown.
                    If IO.File.Exists(strSampleFile) Then
                        ' This strSampleFile will be the active file from now on
                        CurrentDoc.FileName = strSampleFile
                        lblSampleFile.Text = IO.Path.GetFileName(strSampleFile)
                        ' The images held from the previous load are released before their handles
                        ' are overwritten below.
                        _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)
                        _gdPictureImaging.ReleaseGdPictureImage(CurrentDoc.GDImageID)

                        ' The extension is upper-cased so ".tif" and ".Tif" both match. Any
                        ' extension other than the listed image types and ".PDF" matches no case.
                        Dim ext As String = IO.Path.GetExtension(strSampleFile).ToUpper
                        Select Case ext
                            Case ".JPG", ".JPEG", ".PNG", ".TIF", ".TIFF"
                                ' For a multi-page TIFF, GetPageCount reports its frames. Page 1
                                ' is selected before the clone is taken into mvarrenderpage.
                                CurrentDoc.GDImageID = _gdPictureImaging.CreateGdPictureImageFromFile(strSampleFile)
                                CurrentDoc.Pagecount = _gdPictureImaging.GetPageCount(CurrentDoc.GDImageID)
                                CurrentDoc.isPDF = False
                                _gdPictureImaging.SelectPage(CurrentDoc.GDImageID, 1)
                                mvarrenderpage = _gdPictureImaging.CreateClonedGdPictureImage(currentdoc.gdimageid)


                                ' must create an ID and clone image from original
                                Dim grender As Integer = _gdPictureImaging.CreateClonedGdPictureImage(CurrentDoc.GDImageID)

                                ' Auto-rotate OCRs the page orientation on a full-area clone held
                                ' in _document.ImageId, which is discarded and closed once the
                                ' rotation is applied.
                                If DocTypeProps.enhanceProps.AutoRotate Then
                                    Dim iRotation As Integer = 0
                                    ' The OCR ROI is reset to zero size before the orientation
                                    ' pass, and the character set is limited to upper-case
                                    ' letters, digits and the period.
                                    _gdPictureOcr.SetROI(0, 0, 0, 0)
                                    SetOcrParameters("ABCDEFGHIJKLMNOPQRSTUVWXYZ1234567890.")
                                    Dim width As Integer = _gdPictureImaging.GetWidth(mvarrenderpage)
                                    Dim height As Integer = _gdPictureImaging.GetHeight(mvarrenderpage)
                                    _document.ImageId = _gdPictureImaging.CreateClonedGdPictureImageArea(mvarrenderpage, 0, 0, width, height)

                                    _gdPictureOcr.SetImage(_document.ImageId)

                                    ' The orientation is read only when the OCR status is OK;
                                    ' otherwise iRotation stays 0 and the page is left as it is.
                                    If _gdPictureOcr.GetStat() = GdPictureStatus.OK Then
                                        iRotation = _gdPictureOcr.GetOrientation()
                                    End If

                                    ' Each rotation undoes the detected one. A reported 90 is
                                    ' rotated 270 degrees clockwise, and a reported 270 is rotated
                                    ' 90 clockwise, so each pair sums to 360. Any other value
                                    ' leaves the page untouched.
                                    If iRotation = 90 Then
                                        _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate270FlipNone)
                                        popupNotification("   Rotated page 1 90 degrees")
                                    ElseIf iRotation = 180 Then
                                        _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate180FlipNone)
                                        popupNotification("   Rotated page 1 180 degrees")
                                    ElseIf iRotation = 270 Then
                                        _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate90FlipNone)
                                        popupNotification("   Rotated Page 1 270 degrees")
                                    End If
                                    _document.DiscardOcrResult()
                                    _document.Close()
                                End If

                                ' Width and height are read after any rotation, so a 90 or 270
                                ' turn swaps them for the anchor ROI computed below.
                                cWidth = _gdPictureImaging.GetWidth(mvarrenderpage)
                                cHeight = _gdPictureImaging.GetHeight(mvarrenderpage)
                                vertRes = _gdPictureImaging.GetHorizontalResolution(mvarrenderpage)
                                horzRes = _gdPictureImaging.GetVerticalResolution(mvarrenderpage)

                                ' Only field 1's zone location decides anchor OCR. Fields is
                                ' indexed from 1, and a location starting with "aocr" in any case
                                ' marks an anchor zone. A Nothing location throws and ends up in
                                ' the Catch block.
                                Dim zonestring As String = MiningProps.Fields(1).zoneLocation
                                If zonestring.ToLower.StartsWith("aocr") Then
                                    MiningProps.HasAnchorString = True
                                    MiningProps.AnchorString = GetAnchorString(zonestring)
                                    txtAnchorWord.Text = MiningProps.AnchorString
                                    txtAnchorWord.Visible = True


                                    ' HasAnchorString was just set to True, so this block always
                                    ' runs once the "aocr" prefix matched.
                                    If MiningProps.HasAnchorString Then
                                        popupNotification("OCRing for Zone Anchor Word")
                                        Dim strValidCharacters As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"
                                        ' need to ocr for the anchor word here
                                        If MiningProps.AnchorROI.Width = 0 Then
                                            MiningProps.AnchorROI.X = 0
                                            MiningProps.AnchorROI.Y = 0
                                            MiningProps.AnchorROI.Width = cWidth / 3
                                            MiningProps.AnchorROI.Height = cHeight / 5
                                        End If


                                        ' The ROI is set on IRServices before GDOcrClipboard runs
                                        ' over mvarrenderpage, limited to upper- and lower-case
                                        ' letters.
                                        IRServices.GDSetOCRROI(MiningProps.AnchorROI.X, MiningProps.AnchorROI.Y, MiningProps.AnchorROI.Width, MiningProps.AnchorROI.Height)
                                        Anchoryoffset = 0
                                        Dim AnchorString As String = IRServices.GDOcrClipboard("", mvarrenderpage, Anchoryoffset, 0, strValidCharacters)
                                    End If
                                End If
                            ' A PDF is rendered rather than opened as an image, so mvarrenderpage
                            ' here is the raster of page 1 only.
                            Case ".PDF"

                                ' this is a PDF and we need to render that to a tiff first
                                ' this kicks out temp folder PDF2TIF.tif file
                                Dim strOutfile As String = Temp_Path() & "PDF2TIF.tif"
                                Dim success As Boolean = False
                                GDcurrentPDF.CloseDocument()
                                If IsNothing(GDcurrentPDF) Then
                                    GDcurrentPDF = New GdPicturePDF
                                End If

                                ' The second argument False is passed to LoadFromFile, and page 1
                                ' is selected before the page count is stored.
                                success = GDcurrentPDF.LoadFromFile(strSampleFile, False)
                                GDcurrentPDF.SelectPage(1)
                                ' store the PDF info here so that we can display it after everything is loaded
                                currentdoc.pagecount = GDcurrentPDF.GetPageCount
                                CurrentDoc.isPDF = True
                                ' The page is rendered at IRSession.RenderDPI; at 300 DPI a US
                                ' Letter page (8.5 by 11 inches) gives 2550x3300 pixels.
                                mvarrenderpage = GDcurrentPDF.RenderPageToGdPictureImage(IRSession.RenderDPI)


                                ' This is the same orientation pass as in the image branch, with
                                ' the same rotation mapping and cleanup.
                                If DocTypeProps.enhanceProps.AutoRotate Then
                                    Dim iRotation As Integer = 0
                                    _gdPictureOcr.SetROI(0, 0, 0, 0)
                                    SetOcrParameters("ABCDEFGHIJKLMNOPQRSTUVWXYZ1234567890.")
                                    Dim width As Integer = _gdPictureImaging.GetWidth(mvarrenderpage)
                                    Dim height As Integer = _gdPictureImaging.GetHeight(mvarrenderpage)
                                    _document.ImageId = _gdPictureImaging.CreateClonedGdPictureImageArea(mvarrenderpage, 0, 0, width, height)

                                    _gdPictureOcr.SetImage(_document.ImageId)

                                    If _gdPictureOcr.GetStat() = GdPictureStatus.OK Then
                                        iRotation = _gdPictureOcr.GetOrientation()
                                    End If

                                    If iRotation = 90 Then
                                        _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate270FlipNone)
                                        popupNotification("   Rotated page 1 90 degrees")
                                    ElseIf iRotation = 180 Then
                                        _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate180FlipNone)
                                        popupNotification("   Rotated page 1 180 degrees")
                                    ElseIf iRotation = 270 Then
                                        _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate90FlipNone)
                                        popupNotification("   Rotated Page 1 270 degrees")
                                    End If
                                    _document.DiscardOcrResult()
                                    _document.Close()
                                End If

                                ' now we need to mine for an anchor word in the zones
                                ' this only reads page 1 as it is mostly used to capture second page
                                _gdPictureImaging.SelectPage(mvarrenderpage, 1)
                                cWidth = _gdPictureImaging.GetWidth(mvarrenderpage)
                                cHeight = _gdPictureImaging.GetHeight(mvarrenderpage)
                                vertRes = _gdPictureImaging.GetHorizontalResolution(mvarrenderpage)
                                horzRes = _gdPictureImaging.GetVerticalResolution(mvarrenderpage)
                                Dim zonestring As String = MiningProps.Fields(1).zoneLocation


                                If zonestring.ToLower.StartsWith("aocr") Then
                                    MiningProps.HasAnchorString = True
                                    MiningProps.AnchorString = GetAnchorString(zonestring)
                                    txtAnchorWord.Text = MiningProps.AnchorString
                                    txtAnchorWord.Visible = True


                                    If MiningProps.HasAnchorString Then
                                        popupNotification("OCRing for Zone Anchor Word")
                                        Dim strValidCharacters As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"
                                        ' need to ocr for the anchor word here
                                        MiningProps.AnchorROI.X = 0
                                        MiningProps.AnchorROI.Y = cHeight / 5
                                        MiningProps.AnchorROI.Width = cWidth / 3
                                        MiningProps.AnchorROI.Height = cHeight / 4

                                        IRServices.GDSetOCRROI(MiningProps.AnchorROI.X, MiningProps.AnchorROI.Y, MiningProps.AnchorROI.Width, MiningProps.AnchorROI.Height)
                                        Anchoryoffset = 0
                                        Dim AnchorString As String = IRServices.GDOcrClipboard("", mvarrenderpage, Anchoryoffset, 0, strValidCharacters)
                                    End If
                                End If

                        End Select


                        ' Both branches leave mvarrenderpage holding page 1, after any rotation,
                        ' and that image is what the overview viewer shows.
                        gdviewerminingOverview.DisplayFromGdPictureImage(mvarrenderpage)
                        gdviewerminingOverview.DisplayPage(1)
                        gdviewerminingOverview.SetZoomWidthViewer()
                        gdviewerminingOverview.SetVScrollBarPosition(0)
                        ' The page label is built as "1of" plus the page count, for example "1of3"
                        ' for a three-page TIFF.
                        If CurrentDoc.Pagecount > 1 Then
                            btnDocTypeNext.Enabled = True

                        End If
                        btnDocTypePage.Text = "1of" & CurrentDoc.Pagecount.ToString
                        btnDocTypePage.Refresh()


                        ' HasAnchorString can come from the loaded settings or from the "aocr"
                        ' check above, and the boxes are drawn using the resolutions read from the
                        ' page.
                        If MiningProps.HasAnchorString Then
                            mvarAnchorROIRegion = IRServices.DisplayBoxes(gdviewerminingOverview, horzRes, vertRes, MiningProps.AnchorString)
                        End If

                        ' The before-enhancement viewer shows the same page. The thresholded image
                        ' is released and recloned so it starts as an unaltered copy of the
                        ' rendered page.
                        GdViewerEnhanceBefore.DisplayFromGdPictureImage(mvarrenderpage)
                        GdViewerEnhanceBefore.SetZoomWidthViewer()
                        GdViewerEnhanceBefore.SetVScrollBarPosition(0)
                        _gdPictureImaging.ReleaseGdPictureImage(m_thresholdedimage)
                        m_thresholdedimage = _gdPictureImaging.CreateClonedGdPictureImage(mvarrenderpage)

                        ' The panels are set again here so they match the loaded profile now that
                        ' a sample page exists.
                        exPanelBarcodeExtraction.Expanded = MiningProps.BarcodeMining
                        exPanelTextExtraction.Expanded = MiningProps.TextMining

                        ' Barcodes are read from a temporary CCITT Group 4 TIFF of the page. The
                        ' GUID makes the name unique per call, and the file is deleted as soon as
                        ' ReadBarcodes returns.
                        If MiningProps.BarcodeMining Then
                            Dim MiningResult As Integer
                            Dim tiffilepath As String = Temp_Path() & "\" & Guid.NewGuid().ToString() & ".tif"
                            _gdPictureImaging.SaveAsTIFF(mvarrenderpage, tiffilepath, TiffCompression.TiffCompressionCCITT4)
                            MiningResult = IRServices.ReadBarcodes(tiffilepath, 1, 1)
                            IO.File.Delete(tiffilepath)
                            '       clean up form items and prepare for extraction
                            '       now read the pages and display the required data
                            '       Make sure the user controls have the right information and that account for empty strings

                            txtBarcodeConfidence.Text = IRServices.PageConfidence(1)
                            ' Results are read back from IRServices with page index 1, matching
                            ' the single page written to the temporary TIFF.
                            txtBarcodeExtraction.Text = IRServices.PageExtraction(1)
                            txtBarcodeType.Text = IRServices.PageBarcodeType(1)

                            ' displaying the zones in the gd viewer from displayfromGdPictureximage
                            displayBarcodeRegionsinViewerFromGDImage(mvarrenderpage, IRServices.PageBarcodePositions(1), IRServices.PageConfidence(1), gdviewerminingOverview)
                        End If

                        ' SetOCRProperties runs before LoadOCRZones so the zone OCR uses this
                        ' profile's OCR settings.
                        If MiningProps.TextMining Then
                            ' set the zones and the OCR properties to read
                            SetOCRProperties()
                            LoadOCRZones(MiningProps, 1)
                            ' need to kick the zone selector over
                            If cmbZoneSelector.SelectedIndex = 0 Then
                                cmbZoneSelector_SelectedIndexChanged(cmbZoneSelector, Nothing)
                            Else
                                cmbZoneSelector.SelectedIndex = 0
                            End If

                        End If
                    Else
                        ' The message names the doc type so the user knows which profile lacks a
                        ' sample.
                        popupNotification("DocType (" & strDocType & ") has no sample document.  Please select one")
                    End If

                    ' The button reads "Update DocType" after every doc-type load, whether or not
                    ' a sample was found.
                    btnDocTypeSaveProfile.Text = "Update DocType"
                    Dim strDocTypePath As String = ""
                    Cursor = DefaultCursor

                Else
                    ' this is the document node
                    If AdvTreeDocTypes.SelectedNode.DataKeyString.ToLower.Contains("document") Then
                        ' For a document node, the field at index 1 of the pipe-separated
                        ' DataKeyString is converted to an integer only when it is numeric.
                        Dim strDocument As String = GetDataKey(AdvTreeDocTypes.SelectedNode.DataKeyString, 1, "|")
                        Dim iNumber As Integer
                        If IsNumeric(strDocument) Then
                            iNumber = CInt(strDocument)
                        End If

                    End If
                End If
            End If
        Catch ex As Exception
            ' The cursor is reset here because an exception skips the reset at the end of the
            ' doc-type branch.
            Cursor = DefaultCursor
            popupWarning(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' OCRs up to five field zones on the given page and fills the matching text boxes and
    ''' confidence labels. inProps.Fields must hold entries 1 through 5.
    ''' </summary>
    Private Sub LoadOCRZones(inProps As MiningDef, ByVal currentpage As Integer)
        Dim intConfidence As Integer = 0
        Dim selText As String = ""
        ' GDOCRResults starts as "DocNative", is passed into OCRRegion with intConfidence, and is
        ' appended to the confidence label text.
        Dim GDOCRResults As String = "DocNative"
        Dim lblConf As DevComponents.DotNetBar.LabelX = Nothing
        Dim txtbox As DevComponents.DotNetBar.Controls.TextBoxX = Nothing

        ' Each field text box carries its zone location string in its Tag.
        txtSimpleField5.Tag = inProps.Fields(5).zoneLocation
        txtSimpleField4.Tag = inProps.Fields(4).zoneLocation
        txtSimpleField3.Tag = inProps.Fields(3).zoneLocation
        txtSimpleField2.Tag = inProps.Fields(2).zoneLocation
        txtSimpleField1.Tag = inProps.Fields(1).zoneLocation

        ' The QA confidence is applied to the input only when it is numeric; otherwise the input
        ' keeps its current value.
        If IsNumeric(inProps.QAConfidence) Then
            intExtractionConfidence.Value = inProps.QAConfidence
        End If

        ' The fields run from 5 down to 1, and each index picks its own confidence label and text
        ' box.
        For i As Integer = 5 To 1 Step -1

            If i = 5 Then
                lblConf = lblfield5Confidence
                txtbox = txtSimpleField5
            ElseIf i = 4 Then
                lblConf = lblfield4Confidence
                txtbox = txtSimpleField4
            ElseIf i = 3 Then
                lblConf = lblField3Confidence
                txtbox = txtSimpleField3
            ElseIf i = 2 Then
                lblConf = lblField2Confidence
                txtbox = txtSimpleField2
            ElseIf i = 1 Then
                lblConf = lblField1Confidence
                txtbox = txtSimpleField1
            End If
            ' try to get the confidence
            ' this should only happen if i is > 0
            ' could be trimming the results as needed
            selText = ""
            ' An empty zone location skips OCR and leaves the label as it was, but the text box is
            ' still cleared below.
            If inProps.Fields(i).zoneLocation <> "" Then
                selText = OCRRegion(currentpage, i, inProps.Fields(i), intConfidence, False, GDOCRResults, True)
                ' A positive confidence shows text such as "87% Confidence DocNative" and colours
                ' the box through GetTargetColor; a confidence of 0 or less hides the label and
                ' whitens the box.
                If intConfidence > 0 Then
                    lblConf.Visible = True
                    lblConf.Text = intConfidence.ToString & "% Confidence " & GDOCRResults
                    txtbox.BackColor = GetTargetColor(intConfidence)
                Else
                    lblConf.Text = "No Zone OCR Data"
                    lblConf.Visible = False
                    txtbox.BackColor = Color.White
                End If
            End If
            ' The text is assigned on every pass, so a field without a zone always ends up empty.
            txtbox.Text = selText
        Next
    End Sub
    ''' <summary>
    ''' Normalises OCR text by removing one leading pipe, turning each CR LF into a space and
    ''' trimming. With containsCheck, "" is returned unless ContainsString occurs in any case; for
    ''' example "|Total" CR LF "Due " checked for "due" gives "Total Due".
    ''' </summary>
    Private Function dfCleanupResults(ByVal inString As String, ByVal containsCheck As Boolean, ByVal ContainsString As String) As String
        Dim strReturn As String

        Try
            ' Only one leading pipe is removed, so "||A" becomes "|A".
            If Strings.Left(inString, 1) = "|" Then
                inString = Strings.Right(inString, inString.Length - 1)

            End If
            inString = inString.Replace(vbNewLine, " ")
            If Strings.Left(inString, 1) = vbNewLine Then
                inString = Strings.Right(inString, inString.Length - 1)

            End If
            inString = Trim(inString)
            If containsCheck Then
                If inString.ToLower.Contains(ContainsString.ToLower) Then
                    strReturn = inString
                Else
                    strReturn = ""

                End If
            Else
                strReturn = inString
            End If

        Catch ex As Exception
            strReturn = inString
        End Try

        Return strReturn

    End Function

#End Region

    ''' <summary>
    ''' Copies the form into the profile objects, saves the settings, validates the folders, then
    ''' creates or updates the database profile and refreshes the tree.
    ''' </summary>
    Private Sub btnDocTypeSaveProfile_Click(sender As Object, e As EventArgs) Handles btnSaveDocType.Click
        Try
            ' Top-to-bottom maps to 1, left-to-right to 2 and right-to-left to 3. If no option is
            ' checked, the previous SearchOrder is written to the Barcodes section of the default
            ' INI.
            If optTB.Checked Then
                DocTypeProps.SearchOrder = 1
            End If
            If optLR.Checked Then
                DocTypeProps.SearchOrder = 2
            End If
            If optRL.Checked Then
                DocTypeProps.SearchOrder = 3
            End If
            SaveINISetting(DefaultiniFile, "Barcodes", "SearchOrder", DocTypeProps.SearchOrder)



            ' MiningProps.SampleFile comes from the browse button's Tag, which LoadDocType set
            ' from the loaded profile.
            MiningProps.FolderString = txtDocTypeFolderName.Text
            MiningProps.FileRenameString = txtDocTypeFileName.Text
            MiningProps.BarcodeMining = chkMineForBarcodes.Checked
            MiningProps.TextMining = chkTextMining.Checked
            MiningProps.DestinationFolder = txtDocTypeDestFolder.Text
            MiningProps.SourceFolder = txtDocTypeSourceFolder.Text
            MiningProps.AnchorString = txtAnchorWord.Text
            MiningProps.HasAnchorString = chkShowAnchors.Checked
            MiningProps.QAConfidence = intExtractionConfidence.Value
            MiningProps.BackupFolder = txtBackupFolder.Text
            MiningProps.MoveToBackup = chkBackupDocType.Checked
            MiningProps.SampleFile = btnBrowseForSample.Tag
            MiningProps.SplitFiles = chkSplitandSave.Checked
            MiningProps.SearchablePDF = chkCreateSearchablePDF.Checked
            DocTypeProps.RemoveCSVHeader = chkSupressCSVColumns.Checked
            DocTypeProps.TwoPagesExpected = chkExpect2Pages.Checked
            DocTypeProps.CoverPage = chkDuplicateCoverPage.Checked
            DocTypeProps.CloudSourceSelected = chkSourceCloud.Checked
            DocTypeProps.CloudDestSelected = chkDestCloud.Checked
            DocTypeProps.PDFSaveIsMono = chkPDFISMono.Checked
            ' Settings are saved before the folder checks below, so they are written even when a
            ' warning follows.
            SaveSettings(IRSession.SelectedProfileName)

            ' Only the first missing folder is reported: source, then destination, then backup
            ' when MoveToBackup is on. A failed check skips the database write and the tree
            ' refresh.
            If MiningProps.SourceFolder = "" Then
                popupWarning("Please set up the Source Folder location")
            ElseIf MiningProps.DestinationFolder = "" Then
                popupWarning("Please set up the Destination Folder location")
            ElseIf MiningProps.MoveToBackup = True And MiningProps.BackupFolder = "" Then
                popupWarning("Please set up the Backup Folder location")

            Else
                ' Whether the profile is created or updated depends on the tree's node names,
                ' compared case-insensitively, not on the database.
                If ProfileExists(MiningProps.DocumentType) = False Then
                    Dim bDBExists As Boolean = DBCreateProfileSettings(MiningProps.DocumentType, btnBrowseForSample.Tag, MiningProps)
                    If bDBExists Then
                        ' The new node goes under the first root node and gets DataKeyString
                        ' "DocType|0", which LoadDocType recognises as a doc-type node. Its text
                        ' is the profile name without any extension.
                        Dim ncell As New Cell
                        Dim rNode As Node = AdvTreeDocTypes.Nodes.Item(0)
                        Dim newNode As New Node
                        newNode.Style = AdvTreeDocTypes.Styles.Item(0)
                        ncell = New Cell
                        newNode.CellPartLayout = DevComponents.AdvTree.eCellPartLayout.Default
                        ncell.Images.Image = My.Resources.memo80
                        newNode.Text = Path.GetFileNameWithoutExtension(lblProfileName.Text)
                        newNode.Tag = ""
                        newNode.CellPartLayout = DevComponents.AdvTree.eCellPartLayout.Default
                        newNode.CheckBoxVisible = False
                        newNode.DataKeyString = "DocType|0"
                        newNode.Cells.Add(ncell)
                        rNode.Nodes.Add(newNode)
                    Else
                        ' When creating the database profile fails, the user is told and no node
                        ' is added, but the code below still runs.
                        popupNotification("  Problem creating new doc type")
                    End If
                    btnDocTypeSaveProfile.Text = "Update DocType"
                Else
                    DBUpdateProfileSettings(MiningProps.DocumentType, btnBrowseForSample.Tag, MiningProps)
                End If
                ' Barcode settings, profile reload and the tree refresh run after both the create
                ' and the update paths; privacy settings are saved before the toast.
                SaveBarcodeSettings(MiningProps.DocumentType)
                LoadProfileSettings()
                reloadCurrentDBDocTypes()
                dbSavePrivacySettings(gboxIDentitySettings)
                ' The toast shows for 3000 milliseconds at the top centre of the form.
                ToastNotification.Show(Me,
                      "Settings Saved: ",
                      My.Resources._513_light_bulb, 3000, eToastGlowColor.Blue, eToastPosition.TopCenter)
            End If
        Catch ex As Exception
            popupWarning(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Searches only the first-level children of the tree's first root node, comparing names
    ''' case-insensitively, so "invoice" matches "Invoice". If the tree has no root node, the
    ''' exception is shown in a message box and False is returned.
    ''' </summary>
    Private Function ProfileExists(Inprofile As String) As Boolean
        Dim blnReturn As Boolean = False
        Try
            For Each node As Node In AdvTreeDocTypes.Nodes(0).Nodes

                If node.Text.ToLower = Inprofile.ToLower Then
                    blnReturn = True
                    Exit For
                End If
            Next
            Return blnReturn
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try

    End Function
End Class
