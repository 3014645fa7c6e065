' Loads a document-type profile into the settings form and saves it back. When a profile node is
' chosen in the tree, settings are read from the profile's INI file and the database into the
' shared MiningProps and DocTypeProps, and the tabs are filled from them. Page 1 of the profile's
' sample image or PDF is then rendered into mvarrenderpage, optionally auto-rotated using the OCR
' orientation result, searched for an anchor word, shown in the viewers, read for barcodes, and
' OCR'd zone by zone. The save handler copies the controls back into the same two objects, checks
' the folder settings, and then creates or updates the profile depending on whether ProfileExists
' finds its name in the tree.
Option Explicit On

Imports System.IO
Imports GdPicture14
Imports SolreDor.EldaDorLib
Imports Newtonsoft.Json
Imports RestSharp
Imports System.Data.SqlClient
Imports KellermanSoftware.NetSftpClient
Imports System.IO.MemoryMappedFiles
Imports KellermanSoftware.NetFtpClient
Imports QlmLicense
Imports Microsoft.VisualBasic.FileIO
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private Sub LoadDocType(strDocType As String)
        Try

            ' These labels and the viewer Tag are set before the selection check, so they show
            ' strDocType even when the method exits because no tree node is selected.
            tsStatusLabel1.Text = "DocType: " & strDocType
            lblProfile.Text = "Profile: " & strDocType

            lblProfileName.Text = strDocType

            gdviewerminingOverview.Tag = strDocType

            ' The zone selector is set back to its first entry here. The text-mining step near the
            ' end relies on it still being at index 0 when it decides how to refresh the zone
            ' display.
            cmbZoneSelector.SelectedIndex = 0


            ' With no selected node there is nothing to classify, so only the labels above change.
            If IsNothing(AdvTreeDocTypes.SelectedNode) Then Exit Sub
            ' The node key is matched case-insensitively. Nodes created by the save handler get
            ' the key "DocType|0", so they take this branch; keys containing "document" take the
            ' import branch below.
            If AdvTreeDocTypes.SelectedNode.DataKeyString.ToLower.Contains("doctype") Then
                'CLEAR OUT ANY SAMPLE PDF DOC IN VIEWER AND ZONES
                Call CLearZones()
                ' The wait cursor is restored at the end of this branch, or in the Catch block if
                ' a step throws.
                Me.Cursor = Cursors.WaitCursor
                ' The INI path is built from the profile name. For example, "Invoices" becomes
                ' <app path>settings\Invoices.ini.
                LoadAppSettings(App_Path() & "settings\" & strDocType & ".ini")
                ' The database settings fill MiningProps, and every UI load step after this reads
                ' from it, so this call must come first.
                LoadProfileDBSettings(strDocType, MiningProps)

                LoadAppSettingsUI()

                LoadDocTypeUI(MiningProps)
                ' DocTypeProps is replaced with the processing settings keyed by
                ' MiningProps.DocumentType. This depends on the database load above having set
                ' that value.
                DocTypeProps = LoadProcessingSettings(MiningProps.DocumentType)
                LoadProcessingSettingsUI()
                ' The Mining tab is the default. It is replaced by the ID Inspector tab when the
                ' profile names a privacy workflow.
                TabControlSettings.SelectedTab = TabSettingsMining
                ' The barcode panel is collapsed here when barcodes are off. When a sample loads,
                ' the panel is set again to match BarcodeMining.
                If MiningProps.BarcodeMining = False Then
                    exPanelBarcodeExtraction.Expanded = False
                End If
                ' An empty workflow name skips building the privacy UI, so the group box keeps
                ' whatever it held before.
                If MiningProps.WorkflowName <> "" Then
                    Call dbBuildPrivacyUI(gboxIDentitySettings, MiningProps.WorkflowName)
                    cmbPrivacyWorkflow.text = MiningProps.WorkflowName
                    TabControlSettings.SelectedTab = TabSettingsIDInspector
                End If
                exPanelTextExtraction.Expanded = MiningProps.TextMining
                ' Each load flips the expanded state of the selected node.
                If AdvTreeDocTypes.SelectedNode.Expanded = True Then
                    AdvTreeDocTypes.SelectedNode.Collapse()
                Else
                    AdvTreeDocTypes.SelectedNode.Expand()
                End If
                Dim strSampleFile As String
                strSampleFile = AdvTreeDocTypes.SelectedNode.Tag
                ' The path actually used is the profile's stored SampleFile, which replaces the
                ' node Tag value read just above.
                strSampleFile = MiningProps.SampleFile

                ' The browse button's Tag carries the sample path. The save handler writes it back
                ' into MiningProps.SampleFile and passes it to the database create and update
                ' calls.
                btnBrowseForSample.Tag = strSampleFile

                ' This also removes the regions drawn for the previous profile, such as anchor
                ' boxes and barcode regions, before the new page is shown.
                If IsNothing(gdviewerminingOverview) = False Then
                    '12-17-2021 force release of the image 'otherwise a new page cannot be selected
                    gdviewerminingOverview.CloseDocument()
                    gdviewerminingOverview.RemoveAllRegions()
                End If
                ' Previous stays disabled because page 1 is always shown first. Next is enabled
                ' further down only when there is more than one page.
                btnDocTypePrevious.Enabled = False
                btnDocTypeNext.Enabled = False
                ' When the sample file is missing, the viewers are not reloaded and the user is
                ' asked to pick a sample instead.
                If File.Exists(strSampleFile) Then
                    CurrentDoc.FileName = strSampleFile
                    lblSampleFile.Text = Path.GetFileName(strSampleFile)

                    ' The previous render page and source image are released before their handles
                    ' are overwritten. Without this, the old GdPicture images would stay
                    ' allocated.
                    _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)
                    _gdPictureImaging.ReleaseGdPictureImage(CurrentDoc.GDImageID)

                    Dim strExt As String = Path.GetExtension(strSampleFile)
                    Dim PageCount As Integer
                    Dim screenDPIx, screenDPIy As Integer
                    ' The extension is compared in upper case, so ".Tif" also matches. Other
                    ' extensions match no case, which leaves PageCount and both DPI values at 0,
                    ' and the page label then reads "1of0".
                    Select Case strExt.ToUpper
                        Case ".JPG", ".JPEG", ".PNG", ".TIF", ".TIFF"

                            Dim currentpage As Integer = 1

                            Dim pwidth, pheight As Integer
                            Dim dpix, dpiy As Single

                            ' A multi-page TIFF loads as a single image, and GetPageCount reports
                            ' its number of frames.
                            CurrentDoc.GDImageID = _gdPictureImaging.CreateGdPictureImageFromFile(strSampleFile)
                            PageCount = _gdPictureImaging.GetPageCount(CurrentDoc.GDImageID)
                            CurrentDoc.isPDF = False

                            ' Page 1 is selected before cloning so that the clone holds the first
                            ' page.
                            _gdPictureImaging.SelectPage(CurrentDoc.GDImageID, 1)

                            ' Rotation and display act on this clone, so CurrentDoc.GDImageID
                            ' keeps the page as it was loaded.
                            mvarrenderpage = _gdPictureImaging.CreateClonedGdPictureImage(CurrentDoc.GDImageID)
                            'note when we rotate the image,  we do it on the viewed image and have to re-get the DPI
                            'and the image width and height
                            If DocTypeProps.enhanceProps.AutoRotate = True Then

                                Dim intRotation As Integer = 0
                                Dim width As Integer
                                Dim height As Integer
                                Dim intResult As Integer
                                ' The OCR region is reset before the orientation check, and OCR is
                                ' restricted to upper-case letters, digits and the period.
                                _gdPictureOcr.SetROI(0, 0, 0, 0)
                                SetOcrParameters("ABCDEFGHIJKLMNOPQRSTUVWXYZ1234567890.")
                                width = _gdPictureImaging.GetWidth(mvarrenderpage)
                                height = _gdPictureImaging.GetHeight(mvarrenderpage)
                                ' A full-size copy, from (0,0) to width by height, is handed to
                                ' OCR so that closing the OCR document afterwards does not touch
                                ' the render page.
                                _document.ImageId = _gdPictureImaging.CreateClonedGdPictureImageArea(mvarrenderpage, 0, 0, width, height)
                                'ROI region

                                _gdPictureOcr.SetImage(_document.ImageId)

                                ' If the OCR status is not OK, intRotation stays 0 and the page is
                                ' left as it is.
                                If _gdPictureOcr.GetStat = GdPictureStatus.OK Then
                                    intRotation = _gdPictureOcr.GetOrientation()
                                End If
                                ' Each detected angle is undone with its complement to 360
                                ' degrees. For example, a detected 90 is corrected with Rotate270,
                                ' giving a full turn.
                                If intRotation = 90 Then
                                    _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate270FlipNone)
                                    popupNotification("   Rotated page 1 90 degrees")
                                ElseIf intRotation = 180 Then
                                    _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate180FlipNone)
                                    popupNotification("   Rotated page 1 180 degrees")
                                ElseIf intRotation = 270 Then
                                    _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate90FlipNone)
                                    popupNotification("   Rotated Page 1 270 degrees")
                                End If
                                ' The OCR result and document are closed after every orientation
                                ' check, so the next check starts from a clean state.
                                _document.DiscardOcrResult()
                                _document.Close()
                            End If


                            ' Width, height and resolution are read after rotation because a 90 or
                            ' 270 degree turn swaps the width and height.
                            pwidth = _gdPictureImaging.GetWidth(mvarrenderpage)
                            pheight = _gdPictureImaging.GetHeight(mvarrenderpage)
                            screenDPIx = _gdPictureImaging.GetHorizontalResolution(mvarrenderpage)
                            screenDPIy = _gdPictureImaging.GetVerticalResolution(mvarrenderpage)

                            'zone location aocr1(the work zone) has an anchor word
                            Dim work As String
                            ' Field 1 is the work zone. A location beginning with "aocr", in any
                            ' letter case, means the zone is placed relative to an anchor word.
                            work = MiningProps.Fields(1).zoneLocation
                            If work.ToLower.StartsWith("aocr") Then
                                MiningProps.HasAnchorString = True
                                MiningProps.AnchorString = GetAnchorString(work)
                                txtAnchorWord.Text = MiningProps.AnchorString
                                txtAnchorWord.Visible = True
                                If MiningProps.HasAnchorString = True Then
                                    Dim x As Integer
                                    Dim y As Integer
                                    Dim strallchars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"
                                    popupNotification("OCRing for Zone Anchor Word")

                                    ' A stored anchor region with a nonzero width is kept.
                                    ' Otherwise the default is the top-left third of the width and
                                    ' fifth of the height; a 2550x3300 page gives a region of
                                    ' 850x660 at (0,0).
                                    If MiningProps.AnchorROI.Width = 0 Then
                                        MiningProps.AnchorROI.X = 0
                                        MiningProps.AnchorROI.Y = 0
                                        MiningProps.AnchorROI.Width = pwidth / 3
                                        MiningProps.AnchorROI.Height = pheight / 5
                                    End If
                                    Call IRServices.GDSetOCRROI(MiningProps.AnchorROI.X, MiningProps.AnchorROI.Y, MiningProps.AnchorROI.Width, MiningProps.AnchorROI.Height)
                                    ' The anchor search OCR uses letters only, with no digits.
                                    Dim strAnchorString As String = IRServices.GDOcrClipboard("", mvarrenderpage, x, y, strallchars)
                                End If
                            End If

                        Case ".PDF"
                            'first we have to clear any sample that is in progress or the application will crash

                            Dim strTempFile As String = Temp_Path() & "PDF2TIF.tif"

                            ' The shared PDF object is reused across loads and is closed before
                            ' the next sample is loaded into it.
                            GDcurrentPDF.CloseDocument()
                            If IsNothing(GDcurrentPDF) = True Then
                                GDcurrentPDF = New GdPicture14.GdPicturePDF
                            End If
                            GDcurrentPDF.LoadFromFile(strSampleFile, False)
                            GDcurrentPDF.SelectPage(1)

                            Dim currentpage As Integer = 1
                            ' The PDF page count is stored on CurrentDoc together with the PDF
                            ' flag.
                            PageCount = GDcurrentPDF.GetPageCount
                            Dim pwidth, pheight As Integer
                            Dim dpix, dpiy, pixelszingrid As Single
                            CurrentDoc.Pagecount = PageCount
                            CurrentDoc.isPDF = True

                            ' Only page 1 is rendered, at IRSession.RenderDPI. All later steps
                            ' work on this rendered image, not on the PDF.
                            mvarrenderpage = GDcurrentPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True, 0)

                            'note when we rotate the image,  we do it on the viewed image and have to re-get the DPI
                            'and the image width and height
                            If DocTypeProps.enhanceProps.AutoRotate = True Then

                                Dim intRotation As Integer = 0
                                Dim width As Integer
                                Dim height As Integer
                                Dim intResult As Integer
                                _gdPictureOcr.SetROI(0, 0, 0, 0)
                                SetOcrParameters("ABCDEFGHIJKLMNOPQRSTUVWXYZ1234567890.")
                                width = _gdPictureImaging.GetWidth(mvarrenderpage)
                                height = _gdPictureImaging.GetHeight(mvarrenderpage)
                                _document.ImageId = _gdPictureImaging.CreateClonedGdPictureImageArea(mvarrenderpage, 0, 0, width, height)
                                'ROI region

                                _gdPictureOcr.SetImage(_document.ImageId)

                                If _gdPictureOcr.GetStat = GdPictureStatus.OK Then
                                    intRotation = _gdPictureOcr.GetOrientation()
                                End If
                                If intRotation = 90 Then
                                    _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate270FlipNone)
                                    popupNotification("   Rotated page 1 90 degrees")
                                ElseIf intRotation = 180 Then
                                    _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate180FlipNone)
                                    popupNotification("   Rotated page 1 180 degrees")
                                ElseIf intRotation = 270 Then
                                    _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate90FlipNone)
                                    popupNotification("   Rotated Page 1 270 degrees")
                                End If
                                _document.DiscardOcrResult()
                                _document.Close()
                            End If

                            ' The size and resolution are read after any rotation, for the same
                            ' width and height swap as in the image branch.
                            _gdPictureImaging.SelectPage(mvarrenderpage, 1)
                            pwidth = _gdPictureImaging.GetWidth(mvarrenderpage)
                            pheight = _gdPictureImaging.GetHeight(mvarrenderpage)

                            screenDPIx = _gdPictureImaging.GetHorizontalResolution(mvarrenderpage)
                            screenDPIy = _gdPictureImaging.GetVerticalResolution(mvarrenderpage)

                            'zone location aocr1(the work zone) has an anchor word
                            Dim work As String
                            work = MiningProps.Fields(1).zoneLocation
                            ' The anchor handling matches the image branch, except for how the
                            ' search region is chosen.
                            If work.ToLower.StartsWith("aocr") Then
                                MiningProps.HasAnchorString = True
                                MiningProps.AnchorString = GetAnchorString(work)
                                txtAnchorWord.Text = MiningProps.AnchorString
                                txtAnchorWord.Visible = True

                                If MiningProps.HasAnchorString = True Then
                                    Dim x As Integer
                                    Dim y As Integer
                                    Dim strallchars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"
                                    popupNotification("OCRing for Zone Anchor Word")

                                    ' For PDFs the anchor region is always recomputed and any
                                    ' stored one is ignored. It starts one fifth of the way down
                                    ' and is a third wide and a quarter high; a 2550x3300 page
                                    ' gives Y=660, Width=850 and Height=825.
                                    MiningProps.AnchorROI.X = 0
                                    MiningProps.AnchorROI.Y = pheight / 5
                                    MiningProps.AnchorROI.Width = pwidth / 3
                                    MiningProps.AnchorROI.Height = pheight / 4
                                    Call IRServices.GDSetOCRROI(MiningProps.AnchorROI.X, MiningProps.AnchorROI.Y, MiningProps.AnchorROI.Width, MiningProps.AnchorROI.Height)
                                    Dim strAnchorString As String = IRServices.GDOcrClipboard("", mvarrenderpage, x, y, strallchars)
                                End If
                            End If
                    End Select

                    ' Both branches end here with the (possibly rotated) page 1 in mvarrenderpage.
                    ' It is shown fitted to the viewer width and scrolled to the top.
                    GdViewerMiningOverview.DisplayFromGdPictureImage(mvarrenderpage)
                    GdViewerMiningOverview.DisplayPage(1)
                    gdviewerminingOverview.SetZoomWidthViewer()
                    GdViewerMiningOverview.SetVScrollBarPosition(0)
                    Dim isPDFFile As Boolean = CBool(Path.GetExtension(strSampleFile).ToLower = ".pdf")

                    ' For a single-page sample, both navigation buttons stay disabled.
                    If PageCount > 1 Then
                        btnDocTypeNext.Enabled = True
                    End If


                    ' The label has no spaces; three pages reads "1of3".
                    btnDocTypePage.Text = "1of" & PageCount.ToString
                    btnDocTypePage.Refresh()

                    If MiningProps.HasAnchorString Then
                        ' The screen DPI read above is passed in to place the anchor boxes. The
                        ' returned region is kept in mvarAnchorROIRegion.
                        mvarAnchorROIRegion = IRServices.DisplayBoxes(GdViewerMiningOverview, screenDPIx, screenDPIy, MiningProps.AnchorString)
                    End If
                    'DISPLAY ENHANCE SAMPLE
                    gdViewerEnhanceBefore.DisplayFromGdPictureImage(mvarrenderpage)
                    GdViewerEnhanceBefore.SetZoomWidthViewer()
                    GdViewerEnhanceBefore.SetVScrollBarPosition(0)
                    ' The old thresholded image is released and replaced with a fresh copy of the
                    ' page, so enhancement work starts from the unaltered render.
                    _gdPictureImaging.ReleaseGdPictureImage(m_thresholdedimage)
                    m_thresholdedimage = _gdPictureImaging.CreateClonedGdPictureImage(mvarrenderpage)
                    exPanelBarcodeExtraction.Expanded = MiningProps.BarcodeMining
                    exPanelTextExtraction.Expanded = MiningProps.TextMining
                    If MiningProps.BarcodeMining Then

                        ' The barcode reader takes a file name, so the page is written to a temp
                        ' TIFF with a GUID name so that names never collide. The file is deleted
                        ' once the page has been read.
                        Dim sFilename As String = Temp_Path() & System.Guid.NewGuid.ToString & ".tif"

                        _gdPictureImaging.SaveAsTIFF(mvarrenderpage, sFilename, TiffCompression.TiffCompressionAUTO)
                        IRServices.ReadBarcodes(sFilename, 1, 1)
                        IO.File.Delete(sFilename)
                        ' Only page 1 is read, so all results are taken from index 1.
                        Me.txtBarcodeConfidence.Text = IRServices.PageConfidence(1)
                        txtBarcodeExtraction.Text = IRServices.PageBarcode(1)
                        Me.txtBarcodeType.Text = IRServices.PageBarcodeType(1)

                        displayBarcodeRegionsinViewerFromGDImage(mvarrenderpage, IRServices.PageBarcodePositions(1), IRServices.PageConfidence(1), gdviewerminingOverview)
                    End If

                    If MiningProps.TextMining Then

                        ' The OCR properties are set before the zones are OCR'd.
                        SetOCRProperties()
                        LoadOCRZones(MiningProps, 1)
                        ' Setting SelectedIndex to the value it already has raises no change
                        ' event. In that case the handler is called directly, so the zone display
                        ' is always refreshed.
                        If cmbZoneSelector.SelectedIndex = 0 Then
                            cmbZoneSelector_SelectedIndexChanged(cmbZoneSelector, Nothing)
                        Else
                            cmbZoneSelector.SelectedIndex = 0
                        End If

                    End If
                Else

                    popupNotification("DocType (" & strDocType & ") has no sample document.  Please select one")

                End If
                ' The caption changes whether or not a sample was found, because the profile now
                ' exists.
                btnDocTypeSaveProfile.Text = "Update DocType"
                Me.Cursor = DefaultCursor

            ElseIf AdvTreeDocTypes.SelectedNode.DataKeyString.ToLower.Contains("document") Then

                ' The record id is the second "|"-separated part of the node key. A part that is
                ' not numeric is skipped before CInt can fail on it.
                Dim ID2 As String = GetDataKey(AdvTreeDocTypes.SelectedNode.DataKeyString, 1, "|")
                If IsNumeric(ID2) Then
                    Dim importDocID As Integer = CInt(ID2)


                End If
            End If
        Catch ex As Exception
            ' The cursor is restored and the error shown.
            Me.Cursor = DefaultCursor
            popupWarning(ex.Message)
        End Try


    End Sub
    ''' <summary>
    ''' Puts each of the five zone locations on its text box Tag, applies the stored QA confidence,
    ''' then OCRs every zone that has a location on the given page. Each zone's text, confidence
    ''' label and colour are shown in its matching controls.
    ''' </summary>
    Private Sub LoadOCRZones(inProps As MiningDef, currentpage As Integer)
        Dim intConfidence As Integer = 0
        Dim strOCRString As String = ""
        Dim strMode As String = "DocNative"
        Dim lblResults As DevComponents.DotNetBar.LabelX = Nothing
        Dim txtResults As DevComponents.DotNetBar.Controls.TextBoxX = Nothing

        ' Fields are indexed 1 to 5. Each text box Tag keeps its raw zone location string.
        txtSimpleField5.Tag = inProps.Fields(5).zoneLocation
        txtSimpleField4.Tag = inProps.Fields(4).zoneLocation
        txtSimpleField3.Tag = inProps.Fields(3).zoneLocation
        txtSimpleField2.Tag = inProps.Fields(2).zoneLocation
        txtSimpleField1.Tag = inProps.Fields(1).zoneLocation

        ' QAConfidence is applied only when it is numeric; otherwise the control keeps its current
        ' value.
        If IsNumeric(inProps.QAConfidence) = True Then
            intExtractionConfidence.Value = inProps.QAConfidence
        End If
        ' The loop runs from 5 down to 1. For each index it first picks the confidence label and
        ' text box that belong to that field.
        For i = 5 To 1 Step -1
            If i = 5 Then
                lblResults = lblfield5Confidence
                txtResults = txtSimpleField5
            ElseIf i = 4 Then
                lblResults = lblfield4Confidence
                txtResults = txtSimpleField4
            ElseIf i = 3 Then
                lblResults = lblField3Confidence
                txtResults = txtSimpleField3
            ElseIf i = 2 Then
                lblResults = lblField2Confidence
                txtResults = txtSimpleField2
            ElseIf i = 1 Then
                lblResults = lblField1Confidence
                txtResults = txtSimpleField1
            End If
            ' The result is cleared on every pass, so a zone with no location ends with an empty
            ' text box.
            strOCRString = ""
            ' A zone with no location is not OCR'd, and its label and background colour are left
            ' unchanged.
            If Not inProps.Fields(i).zoneLocation = "" Then

                ' intConfidence and strMode are read after the call. strMode starts as "DocNative"
                ' and ends up in the label text.
                strOCRString = OCRRegion(currentpage, i, inProps.Fields(i), intConfidence, False, strMode, True)

                ' A positive confidence shows a label such as "87% Confidence DocNative" and a
                ' background colour from GetTargetColor(87). Zero or less hides the label and sets
                ' the box to white.
                If intConfidence > 0 Then
                    lblResults.Visible = True
                    lblResults.Text = intConfidence.ToString & "% Confidence " & strMode

                    txtResults.BackColor = GetTargetColor(intConfidence)
                Else
                    lblResults.Text = "No Zone OCR Data"
                    lblResults.Visible = False
                    txtResults.BackColor = Color.White
                End If
            End If
            ' The text is always written, including an empty result.
            txtResults.Text = strOCRString

        Next
    End Sub
    ''' <summary>
    ''' Strips one leading pipe, turns each CR-LF into a space and trims the result. With
    ''' containsCheck set, the cleaned text is returned only if it contains ContainsString, ignoring
    ''' case; otherwise an empty string is returned. For example, "|Total" &amp; vbCrLf &amp; "Due 5
    ''' " becomes "Total Due 5", which is kept when the check string is "due".
    ''' </summary>
    Private Function dfCleanupResults(inString As String, containsCheck As Boolean, ContainsString As String) As String
        'cleanup the string

        Try

            ' Only one leading pipe is removed; "||A" becomes "|A". An empty input skips this
            ' step.
            If Strings.Left(inString, 1) = "|" Then
                inString = Strings.Right(inString, inString.Length - 1)
            End If
            inString = inString.Replace(vbCrLf, " ")
            If Strings.Left(inString, 1) = vbCrLf Then
                inString = Strings.Right(inString, inString.Length - 1)
            End If
            inString = Trim(inString)
            If containsCheck = True Then
                If inString.ToLower.Contains(ContainsString.ToLower) Then

                    dfCleanupResults = inString
                Else
                    dfCleanupResults = ""
                End If
            Else
                dfCleanupResults = inString
            End If
        Catch ex As Exception
            ' On an exception, the input is returned as modified so far. For example, when
            ' containsCheck is set and ContainsString is Nothing, the cleaned text comes back
            ' unchecked.
            dfCleanupResults = inString
        End Try



    End Function
    Private Sub btnDocTypeSaveProfile_Click(sender As Object, e As EventArgs) Handles btnSaveDocType.Click

        Try

            ' Search order is 1 for top-bottom, 2 for left-right and 3 for right-left. If none is
            ' checked, the previous value is kept. The value is written to the INI file before the
            ' folder checks run.
            If optTB.Checked = True Then
                DocTypeProps.SearchOrder = 1
            End If
            If optLR.Checked = True Then
                DocTypeProps.SearchOrder = 2
            End If
            If optRL.Checked = True Then
                DocTypeProps.SearchOrder = 3
            End If
            SaveINISetting(DefaultiniFile, "Barcodes", "SearchOrder", DocTypeProps.SearchOrder)

            ' start with Profile tab.  check text  boxes to make sure they have data
            MiningProps.FolderString = txtDocTypeFolderName.Text
            ' Copies the profile tab's naming and mining options into MiningProps.
            MiningProps.FileRenameString = txtDocTypeFileName.Text
            MiningProps.BarcodeMining = chkMineForBarcodes.Checked
            MiningProps.TextMining = chkTextMining.Checked

            ' start with Ocr tab.  300, use anchor words, font
            MiningProps.DestinationFolder = txtDocTypeDestFolder.Text
            MiningProps.SourceFolder = txtDocTypeSourceFolder.Text
            MiningProps.AnchorString = txtAnchorWord.Text
            MiningProps.HasAnchorString = chkShowAnchors.Checked
            MiningProps.QAConfidence = intExtractionConfidence.Value
            MiningProps.BackupFolder = txtBackupFolder.Text
            MiningProps.MoveToBackup = chkBackupDocType.Checked
            ' The sample path comes from the browse button Tag, which LoadDocType set from the
            ' profile.
            MiningProps.SampleFile = btnBrowseForSample.Tag
            MiningProps.SplitFiles = chkSplitandSave.Checked
            MiningProps.SearchablePDF = chkCreateSearchablePDF.Checked
            DocTypeProps.RemoveCSVHeader = chkSupressCSVColumns.Checked
            DocTypeProps.TwoPagesExpected = chkExpect2Pages.Checked
            DocTypeProps.CoverPage = chkDuplicateCoverPage.Checked
            DocTypeProps.CloudSourceSelected = chkSourceCloud.Checked
            DocTypeProps.CloudDestSelected = chkDestCloud.Checked
            DocTypeProps.PDFSaveIsMono = chkPDFISMono.Checked
            ' Settings are saved under the selected profile name before the folder checks, so they
            ' are kept even when a warning follows.
            SaveSettings(IRSession.SelectedProfileName)
            ' Only the first missing folder is reported, in the order source, destination, then
            ' backup. The backup folder is required only when moving to backup is on. Nothing
            ' reaches the database until all checks pass.
            If MiningProps.SourceFolder = "" Then
                popupWarning("Please set up the Source Folder location")
            ElseIf MiningProps.DestinationFolder = "" Then
                popupWarning("Please set up the Destination Folder location")
            ElseIf MiningProps.MoveToBackup = True And MiningProps.BackupFolder = "" Then

                popupWarning("Please set up the Backup Folder location")
            Else
                ' When the document type is not among the tree's profile names, a new profile is
                ' created; otherwise the existing one is updated.
                If ProfileExists(MiningProps.DocumentType) = False Then
                    ' A node is added to the tree only when the database create succeeds.
                    If DBCreateProfileSettings(MiningProps.DocumentType, btnBrowseForSample.Tag, MiningProps) Then
                        Dim Cell1 As New Cell
                        Dim Node1 As Node
                        Dim Node2 As Node = AdvTreeDocTypes.Nodes(0)
                        Node1 = New Node
                        Node1.Style = AdvTreeDocTypes.Styles(0)
                        Cell1 = New Cell

                        Node1.CellPartLayout = eCellPartLayout.Vertical

                        Cell1.Images.Image = My.Resources.memo80

                        ' The node text drops any extension from the label; "Invoices.ini" becomes
                        ' "Invoices", and a name without a dot stays the same.
                        Node1.Text = Path.GetFileNameWithoutExtension(lblProfileName.Text)
                        Node1.Tag = ""
                        Node1.CellPartLayout = eCellPartLayout.Vertical
                        Node1.CheckBoxVisible = False
                        ' This key makes a later click on the node take the "doctype" branch of
                        ' LoadDocType.
                        Node1.DataKeyString = "DocType" & "|" & "0"
                        Node1.Cells.Add(Cell1)
                        Node2.Nodes.Add(Node1)
                    Else
                        popupNotification("  Problem creating new doc type")
                    End If

                    ' The caption switches to update mode after the create attempt, whether or not
                    ' it succeeded.
                    btnDocTypeSaveProfile.Text = "Update DocType"
                Else

                    DBUpdateProfileSettings(MiningProps.DocumentType, btnBrowseForSample.Tag, MiningProps)

                End If
                ' Runs after both create and update. Privacy settings are saved before the 3000 ms
                ' toast.
                SaveBarcodeSettings(MiningProps.DocumentType)
                ' The profile and document-type lists are reloaded after the barcode settings are
                ' saved, so they include a newly created profile.
                LoadProfileSettings()
                reloadCurrentDBDocTypes()
                dbSavePrivacySettings(gboxIDentitySettings)
                ' The toast is shown for 3000 ms, green and centred on the form.
                ToastNotification.Show(Me, "Settings Saved: ", My.Resources._513_light_bulb, 3000, eToastGlowColor.Green, eToastPosition.MiddleCenter)
            End If


        Catch ex As Exception
            popupWarning(ex.Message)

        End Try

    End Sub
    ''' <summary>
    ''' Looks only at the direct children of the first root node and compares their text to the
    ''' profile name, ignoring case. Any exception shows a message box and returns False, which
    ''' sends the save handler down the create path.
    ''' </summary>
    Private Function ProfileExists(Inprofile As String) As Boolean
        Try


            For Each crownode As Node In AdvTreeDocTypes.Nodes(0).Nodes
                If crownode.Text.ToLower = Inprofile.ToLower Then Return True
            Next
            Return False
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function

End Class
