' Drives the zone OCR test panel and the page-by-page sample viewer of the main form.
' ProcessOCRTest clones the selected zone clip into mvarOCRProcessed and filters it according to
' the checkboxes and sliders. It then runs the LanmeRix engine on a saved TIFF and Tesseract on
' the image ID, and shows text, a confidence colour and stars for each. The previous and next
' buttons render one page into mvarrenderpage and report a blank-page ratio; when mining is on,
' they also read barcodes and reload OCR zones for that page. SetOcrParameters reads
' _document.ImageId, so callers set that ID before asking for orientation. The remaining handlers
' copy control values straight into the shared ModuleStartUp settings, and the slider and adaptive
' handlers re-run the test.
Imports System.IO
Imports SolreDor.WindowsAuditEntries
Imports SolreDor.ImageRampLib
Imports RestSharp
Imports Newtonsoft.Json
Imports GdPicture14
Imports DevComponents.DotNetBar.Controls
Imports DevComponents.DotNetBar
Imports SautinSoft.Document


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' ID of the filtered clone shown in the processed viewer, with 0 meaning none yet. Each
    ''' ProcessOCRTest run releases the previous ID before cloning a new one, so repeated runs do
    ''' not pile up processed copies.
    ''' </summary>
    Private mvarOCRProcessed As Integer

    ''' <summary>
    ''' Runs both OCR engines on a filtered copy of the selected zone clip and shows text,
    ''' confidence and the processed image. Any exception is logged and shown, and a failure can
    ''' leave the panels partly updated.
    ''' </summary>
    Private Sub ProcessOCRTest()
        Dim tmpRotate As Integer
        Dim tmpConf As Single
        Dim tmpTesOCR As String
        Dim tmpLanmeRixOCR As String
        Dim zoneIndex As Integer
        Dim chrList As String
        Dim tmpImageID As Integer
        Dim tmpImgPath As String
        Dim tmpBackColor As Color
        Dim areaLeft As Integer
        Dim areaTop As Integer
        Dim areaRight As Integer
        Dim areaBottom As Integer

        Try

            zoneIndex = mvarSelectedZone
            chrList = ModuleStartUp.MiningProps.Fields(zoneIndex).ocrChars
            ' The temp name is the zone selector's text plus the last five characters of a new
            ' GUID, for example Invoice-3f9a2.tif, so repeated runs get different files.
            tmpImgPath = ModCCP.Temp_Path & cmbZoneSelector.Text & "-" & Strings.Right(Guid.NewGuid.ToString, 5) & ".tif"
            ' An mvarOCRClip of 0 means there is no clip to test. Both viewers are emptied and the
            ' method returns before the result boxes are cleared, so they keep their previous
            ' text.
            If mvarOCRClip = 0 Then
                GdViewerOCRImageProcessed.CloseDocument()
                GdViewerOCROriginal.CloseDocument()
                Return
            End If

            txtOCRLanmeRixResults.Text = ""
            txtOCRTesseractResults.Text = ""

            GdViewerOCRImageProcessed.CloseDocument()
            ' The old processed image is released only after the viewer has closed it, and only
            ' when an ID is held.
            If mvarOCRProcessed <> 0 Then _gdPictureImaging.ReleaseGdPictureImage(mvarOCRProcessed)
            tmpImageID = _gdPictureImaging.CreateClonedGdPictureImage(mvarOCRClip)
            mvarOCRProcessed = tmpImageID

            If _gdPictureImaging.IsBitonal(tmpImageID) Then
                Me.sldOCRThreshold.Enabled = True
            Else
                Me.sldOCRThreshold.Enabled = True
            End If

            sldOCRSensitivity.Enabled = sldOCRThreshold.Enabled
            Me.chkOCRAdaptive.Enabled = sldOCRThreshold.Enabled

            ' Checking thicken also triggers Sauvola binarization, so the dilation further down
            ' works on a 1-bit image. The sensitivity slider is divided by 100, so a slider value
            ' of 35 is passed as 0.35.
            If chkOCRAdaptive.Checked Or chkOCRZoneThicken.Checked Then
                _gdPictureImaging.ConvertTo1BppSauvola(tmpImageID, CSng(Me.sldOCRSensitivity.Value / 100), Me.sldOCRThreshold.Value, 3)
            End If

            If Me.chkOCRZoneRemoveLines.Checked Then
                _gdPictureImaging.RemoveLines(tmpImageID, LineRemoveOrientation.All, -1, 20, 40, 9, True)
            End If

            If Me.chkOCRZoneSmooth.Checked Then
                _gdPictureImaging.FxMedian(tmpImageID, 1)
            End If

            ' The three bitonal cleanup passes run one after another on the same image, each
            ' working on the previous pass's output.
            If Me.chkOCRZoneDespeckle.Checked Then
                _gdPictureImaging.FxBitonalVigorousDespeckle(tmpImageID, True)
                _gdPictureImaging.FxBitonalRemoveIsolatedDots8(tmpImageID)
                _gdPictureImaging.FxBitonalDespeckleMore(tmpImageID, True)
            End If

            If Me.chkOCRZoneThicken.Checked Then
                _gdPictureImaging.FxBitonalDilate4(tmpImageID)
                _gdPictureImaging.FxEdgeEnhance(tmpImageID)
            End If

            ' These shared IRServices flags are read by the engine calls below, so they are set
            ' from the saved OCR settings before either engine runs.
            IRServices.OCRDespeckle = False
            IRServices.OCRRemGarbage = ModCCP.OCRSettings.OCRRemUnderlines
            IRServices.AutoRotate = ModCCP.OCRSettings.OCRAutoRotate

            ' The LanmeRix engine reads a file, so the save must follow every filter; Tesseract
            ' further down takes the image ID directly.
            _gdPictureImaging.SaveAsTIFF(tmpImageID, tmpImgPath, TiffCompression.TiffCompressionAUTO)

            ' tmpConf, used further down as the LanmeRix confidence, is filled by this call.
            ' chrList limits recognition to the characters stored for the selected zone.
            tmpLanmeRixOCR = IRServices.OCRNicomClipboard(tmpImgPath, tmpConf, chrList)
            tmpLanmeRixOCR = PrepareOCRString(tmpLanmeRixOCR)
            ' The rich text box gets the prepared text before any regex filtering, so the raw read
            ' and the filtered result can be compared side by side.
            rtbLanmeRixOCRTest.Text = tmpLanmeRixOCR

            ' An invalid expression shows a warning and leaves the method. The Tesseract result
            ' box then stays blank, because it was cleared above.
            If Me.txtOCRSettingsRegex.Text <> "" Then
                If Not ValidateRegex(Me.txtOCRSettingsRegex.Text) Then
                    popupWarning("The regular expression " & Me.txtOCRSettingsRegex.Text & " is not a valid expression")
                    Exit Sub
                End If
                tmpLanmeRixOCR = IRWorkerClass.GetRegexExpression(Me.txtOCRSettingsRegex.Text, tmpLanmeRixOCR)
                tmpLanmeRixOCR = IRWorkerClass.CleanupResults(tmpLanmeRixOCR, False, "")
                If IsNothing(tmpLanmeRixOCR) Then tmpLanmeRixOCR = ""
                ' If the expression leaves nothing, the confidence is forced to 0. The colour and
                ' stars then show a failed read rather than the engine's own score.
                If tmpLanmeRixOCR = "" Then tmpConf = 0
            End If

            ' When zoneRemoveSpaces is on, every space is removed, so "12 34 5" becomes "12345".
            If ModuleStartUp.DocTypeProps.enhanceProps.zoneRemoveSpaces And tmpLanmeRixOCR.Length > 0 Then
                tmpLanmeRixOCR = Replace(tmpLanmeRixOCR, " ", "")
            End If
            txtOCRLanmeRixResults.Text = tmpLanmeRixOCR
            tmpBackColor = GetTargetColor(tmpConf)
            txtOCRLanmeRixResults.BackColor = tmpBackColor
            ' Stars are the confidence divided by 20 and converted with CInt, which rounds halves
            ' to even. 87 gives 4.35, which becomes 4; 90 gives 4.5, which becomes 4; 70 gives
            ' 3.5, which becomes 4.
            RatingStarNicom.RatingValue = CInt(tmpConf / 20)
            RatingStarNicom.Text = "LanmeRix Confidence (" & tmpConf.ToString & "%) "

            IRServices.GDSetOCRROI(0, 0, 0, 0)
            ' The Tesseract call writes into the same tmpConf the LanmeRix result used, so the
            ' LanmeRix colour and stars must be set before this line.
            tmpTesOCR = IRServices.GDOcrClipboard("", tmpImageID, tmpConf, tmpRotate, chrList)
            tmpTesOCR = PrepareOCRString(tmpTesOCR)
            rtbTessOCRTest.Text = tmpTesOCR

            ' The expression was already checked for the LanmeRix pass, and an invalid one exits
            ' before this point, so it is not checked again.
            If Me.txtOCRSettingsRegex.Text <> "" Then
                tmpTesOCR = IRWorkerClass.GetRegexExpression(Me.txtOCRSettingsRegex.Text, tmpTesOCR)
                tmpTesOCR = IRWorkerClass.CleanupResults(tmpTesOCR, False, "")
                If IsNothing(tmpTesOCR) Then tmpTesOCR = ""
                If tmpTesOCR = "" Then tmpConf = 0
            End If

            ' The detected rotation is undone with the complementary turn: 90 is paired with
            ' Rotate270, 270 with Rotate90, and 180 with itself. Any other value leaves the image
            ' as it is.
            If IRServices.AutoRotate Then
                If tmpRotate = 90 Then
                    _gdPictureImaging.Rotate(tmpImageID, RotateFlipType.Rotate270FlipNone)
                ElseIf tmpRotate = 180 Then
                    _gdPictureImaging.Rotate(tmpImageID, RotateFlipType.Rotate180FlipNone)
                ElseIf tmpRotate = 270 Then
                    _gdPictureImaging.Rotate(tmpImageID, RotateFlipType.Rotate90FlipNone)
                End If
            End If

            If ModuleStartUp.DocTypeProps.enhanceProps.zoneRemoveSpaces And tmpTesOCR.Length > 0 Then
                tmpTesOCR = Replace(tmpTesOCR, " ", "")
            End If

            txtOCRTesseractResults.Text = tmpTesOCR

            tmpBackColor = GetTargetColor(tmpConf)
            txtOCRTesseractResults.BackColor = tmpBackColor
            RatingStarTesseract.RatingValue = CInt(tmpConf / 20)
            RatingStarTesseract.Text = "Tesseract Confidence (" & tmpConf.ToString & "%) "

            ' The processed viewer shows the filtered, possibly rotated image, not the TIFF that
            ' was given to LanmeRix before rotation.
            GdViewerOCRImageProcessed.DisplayFromGdPictureImage(tmpImageID)
            ' When the original viewer holds a page, its visible rectangle is copied to the
            ' processed viewer, so both panes show the same region. The zoom is applied only if
            ' displaying the processed image succeeded.
            If GdViewerOCROriginal.PageWidth > 0 Then

                GdViewerOCROriginal.GetDisplayedArea(areaLeft, areaTop, areaRight, areaBottom)
                If GdViewerOCRImageProcessed.GetStat() = GdPictureStatus.OK Then GdViewerOCRImageProcessed.ZoomArea(areaLeft, areaTop, areaRight, areaBottom)
            End If

        Catch ex As Exception
            WriteLog("ProcessOCRTest: " & ex.Message, 1)
            popupWarning("The zone test could not be completed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the allowed character string by appending groups in a fixed order: digits, lower
    ''' case, upper case, punctuation (ending with a double quote), then any special characters. For
    ''' example, digits plus upper case give a 36-character string. With no options set and no
    ''' special characters, the result is empty. Duplicates between the groups and the special
    ''' characters are not removed.
    ''' </summary>
    Private Function OCRGetCharacterSet() As String
        Dim tmpString As String = ""

        If ModCCP.OCRSettings.OCRisNumeric Then tmpString = tmpString & "0123456789"
        If ModCCP.OCRSettings.OCRisLower Then tmpString = tmpString & "abcdefghijklmnopqrstuvwxyz"
        If ModCCP.OCRSettings.OCRisUpper Then tmpString = tmpString & "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        If ModCCP.OCRSettings.OCRisOthers Then tmpString = tmpString & "!@#$%^&*()-_=+;:,.<>/?`~'" & Chr(34)
        If ModCCP.OCRSettings.OCRSpecialChars <> "" Then tmpString = tmpString & ModCCP.OCRSettings.OCRSpecialChars

        Return tmpString

    End Function

    ''' <summary>
    ''' Passes a mailto link to Process.Start, which hands it to the default mail handler. Any
    ''' failure is only logged.
    ''' </summary>
    Private Sub btnEmailUs_Click(sender As Object, e As EventArgs) Handles btnEmailUs.Click
        Try

            Dim link As String

            link = "mailto:support@vendor.example"

            If link.Length > 0 Then
                System.Diagnostics.Process.Start(link)
            End If

        Catch ex As Exception
            WriteLog("tileRSSFeed_Click: " & ex.Message, 1)
        End Try
    End Sub

    ''' <summary>
    ''' These checkbox handlers read Checked from sender through late binding and write it straight
    ''' into the shared settings objects. Nothing is saved here.
    ''' </summary>
    Private Sub chkPageRotation_CheckedChanged(sender As Object, e As EventArgs) Handles chkSettingsAutoRotate.CheckedChanged
        ModuleStartUp.DocTypeProps.enhanceProps.AutoRotate = sender.Checked
    End Sub

    Private Sub chkPageBlankPages_CheckedChanged(sender As Object, e As EventArgs) Handles chkSettingsRemoveBlankPages.CheckedChanged
        ModuleStartUp.DocTypeProps.enhanceProps.RemoveBlankPages = sender.Checked
    End Sub

    Private Sub chkCreateSearchablePDF_CheckedChanged(sender As Object, e As EventArgs) Handles chkCreateSearchablePDF.CheckedChanged
        ModuleStartUp.MiningProps.SearchablePDF = sender.checked
    End Sub

    Private Sub chkSplitEveryN_CheckedChanged(sender As Object, e As EventArgs) Handles chkSplitEveryN.CheckedChanged
        ModuleStartUp.DocTypeProps.SplitEveryN = sender.checked
    End Sub

    ''' <summary>
    ''' The split page count follows every value change of the counter.
    ''' </summary>
    Private Sub intSplitPageCounter_ValueChanged(sender As Object, e As EventArgs) Handles intSplitPageCounter.ValueChanged
        ModuleStartUp.DocTypeProps.SplitCount = intSplitPageCounter.Value
    End Sub


    ''' <summary>
    ''' Clears the current project and switches to the auditor tab before the tree is filled. The
    ''' search text and date currently in the auditor controls filter the infractions that are
    ''' loaded.
    ''' </summary>
    Private Sub mtPrivacyAudit_Click(sender As Object, e As EventArgs) Handles mtPrivacyAudit.Click

        Call ClearProject()
        tabMain.SelectedTab = tabItemAuditor
        CollapseMenuPanel()
        DisableAnimations()

        ModDB.FillNodeWithPrivacyInfractions(AdvTreeAuditUsers, ModDB.strPrivacyAuditConn, txtAuditSearch.Text, DateInputAuditor.Value)
    End Sub

    ''' <summary>
    ''' All field rows are laid out from the splitter position, and rows 2 to 5 copy row 1. With a
    ''' SplitterDistance of 400, the text boxes become 250 wide, the zone buttons move to 330 and
    ''' the regex buttons to 364.
    ''' </summary>
    Private Sub scDTBottom_SplitterMoved(sender As Object, e As SplitterEventArgs) Handles scDTBottom.SplitterMoved
        txtBarcodeExtraction.Width = gboxFolder.Width - 20
        txtBarcodeType.Width = gboxFolder.Width - 286

        Me.txtSimpleField1.Width = scDTBottom.SplitterDistance - 150
        Me.lblField1Confidence.Left = Me.txtSimpleField1.Left
        Me.btnSetField1Zone.Left = scDTBottom.SplitterDistance - 70
        Me.btnEditZone1Regex.Left = scDTBottom.SplitterDistance - 36

        Me.txtSimpleField2.Width = txtSimpleField1.Width
        Me.txtSimpleField3.Width = txtSimpleField1.Width
        Me.txtSimpleField4.Width = txtSimpleField1.Width
        Me.txtSimpleField5.Width = txtSimpleField1.Width

        Me.lblField2Confidence.Left = lblField1Confidence.Left
        Me.lblField3Confidence.Left = lblField1Confidence.Left
        Me.lblfield4Confidence.Left = lblField1Confidence.Left
        Me.lblfield5Confidence.Left = lblField1Confidence.Left

        Me.btnSetField2Zone.Left = btnSetField1Zone.Left
        Me.btnSetField3Zone.Left = btnSetField1Zone.Left
        Me.btnSetField4Zone.Left = btnSetField1Zone.Left
        Me.btnSetField5Zone.Left = btnSetField1Zone.Left

        Me.btnEditZone2Regex.Left = btnEditZone1Regex.Left
        Me.btnEditZone3Regex.Left = btnEditZone1Regex.Left
        Me.btnEditZone4Regex.Left = btnEditZone1Regex.Left
        Me.btnEditZone5Regex.Left = btnEditZone1Regex.Left

    End Sub
    ''' <summary>
    ''' The setting is stored first and the test then re-runs, so the preview reflects the new
    ''' choice at once.
    ''' </summary>
    Private Sub chkOCRAdaptive_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRAdaptive.CheckedChanged
        ModuleStartUp.DocTypeProps.enhanceProps.PerformAdaptiveBinarization = sender.checked
        ProcessOCRTest()
    End Sub

    ''' <summary>
    ''' Using MouseUp instead of a value change means the test runs once when the slider is
    ''' released, not at every step of a drag.
    ''' </summary>
    Private Sub sldOCRThreshold_MouseUp(sender As Object, e As EventArgs) Handles sldOCRThreshold.MouseUp
        ModuleStartUp.DocTypeProps.enhanceProps.AdvThreshold = sldOCRThreshold.Value
        ProcessOCRTest()
    End Sub

    Private Sub sldOCRSensitivity_MouseUp(sender As Object, e As EventArgs) Handles sldOCRSensitivity.MouseUp
        ModuleStartUp.DocTypeProps.enhanceProps.AdvSensitivity = sldOCRSensitivity.Value
        ProcessOCRTest()
    End Sub

    ''' <summary>
    ''' Moves the sample viewer one page forward. It renders the page, optionally reports the
    ''' blank-page ratio, and, depending on the mining flags, reads barcodes, corrects orientation
    ''' and reloads OCR zones.
    ''' </summary>
    Private Sub btnDocTypeNext_Click(sender As Object, e As EventArgs) Handles btnDocTypeNext.Click
        Dim tmpPercentBlank As Double
        Dim tmpTotal As Double
        Dim tmpWhite As Double
        Dim imageID As Integer
        Dim tmpConf As String
        Dim tmpText As String
        Dim tmpPath As String

        btnDocTypePrevious.Enabled = True

        ' The page number never goes past Pagecount. The label then reads, for example, "3of10".
        If intCurrentPage < ModCCP.CurrentDoc.Pagecount Then intCurrentPage += 1
        btnDocTypePage.Text = intCurrentPage.ToString & "of" & ModCCP.CurrentDoc.Pagecount.ToString
        btnDocTypePage.Refresh()

        ' PDFs are rendered at the session DPI from the selected page. Other images have their
        ' page selected on the document image and a clone taken. In both cases the previous render
        ' is released first, because mvarrenderpage is replaced.
        If ModCCP.CurrentDoc.isPDF Then
            _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)
            GDcurrentPDF.SelectPage(intCurrentPage)
            mvarrenderpage = GDcurrentPDF.RenderPageToGdPictureImage(ModCCP.IRSession.RenderDPI, True, 0)
        Else
            _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)
            _gdPictureImaging.SelectPage(ModCCP.CurrentDoc.GDImageID, intCurrentPage)
            mvarrenderpage = _gdPictureImaging.CreateClonedGdPictureImage(ModCCP.CurrentDoc.GDImageID)
        End If

        gdviewerminingOverview.DisplayFromGdPictureImage(mvarrenderpage)
        ' For colour or greyscale sessions, a clone is binarized with a 0.35 sensitivity so that
        ' the white and black counts are taken from a 1-bit image. Otherwise the rendered page is
        ' counted as it is.
        If ModuleStartUp.DocTypeProps.enhanceProps.RemoveBlankPages Then
            If ModCCP.IRSession.PDFColor Or ModCCP.IRSession.PDFGreyscale Then
                imageID = _gdPictureImaging.CreateClonedGdPictureImage(mvarrenderpage)
                _gdPictureImaging.ConvertTo1BppSauvola(imageID, 0.35F)
                tmpWhite = _gdPictureImaging.CountColor(imageID, Color.White)
                tmpTotal = _gdPictureImaging.CountColor(imageID, Color.Black)
            Else
                tmpWhite = _gdPictureImaging.CountColor(mvarrenderpage, Color.White)
                tmpTotal = _gdPictureImaging.CountColor(mvarrenderpage, Color.Black)
            End If

            If tmpTotal <= 0 Then tmpTotal = 1
            ' The ratio is (white minus black) divided by white, times 100. For example, 900 white
            ' and 100 black pixels give 800 / 900 × 100 = 88.89. A black count of 0 is raised to 1
            ' first.
            tmpPercentBlank = (tmpWhite - tmpTotal) / tmpWhite * 100
            ribbonMiningViewer.Text = "Sample File Viewer (BPR:" & tmpPercentBlank.ToString("##.##") & "%)"
            ribbonMiningViewer.Refresh()
        Else
            ribbonMiningViewer.Text = "Sample File Viewer"
        End If
        If intCurrentPage < ModCCP.CurrentDoc.Pagecount Then btnDocTypeNext.Enabled = True
        _gdPictureImaging.ReleaseGdPictureImage(imageID)
        ' Next is disabled on the last page. If the page count is somehow exceeded, the page
        ' number is clamped back to Pagecount.
        If intCurrentPage = CurrentDoc.Pagecount Then
            btnDocTypeNext.Enabled = False
            ribbonMiningViewer.Refresh()
        ElseIf intCurrentPage > CurrentDoc.Pagecount Then
            intCurrentPage = CurrentDoc.Pagecount
            btnDocTypeNext.Enabled = False
        Else
            btnDocTypeNext.Enabled = True
        End If

        tmpPath = ModCCP.Temp_Path & Guid.NewGuid.ToString & ".tif"
        gdviewerminingOverview.SetZoomHeightViewer()
        gdviewerminingOverview.SetVScrollBarPosition(0)
        ' Barcodes are read from a temporary TIFF of the current render, and the file is deleted
        ' right after the read.
        If ModuleStartUp.MiningProps.BarcodeMining Then
            _gdPictureImaging.SaveAsTIFF(mvarrenderpage, tmpPath, TiffCompression.TiffCompressionAUTO)
            ' This replaces the whole DocTypeProps object with the saved settings for the document
            ' type. Values written into it by the settings handlers in this file are replaced as
            ' well.
            ModuleStartUp.DocTypeProps = ModuleStartUp.LoadProcessingSettings(ModuleStartUp.MiningProps.DocumentType)
            ' Slot 1 is cleared before the read, so if nothing is found the boxes show empty
            ' values rather than the previous page's results.
            IRServices.PageConfidence(1) = ""
            IRServices.PageText(1) = ""
            IRServices.PageBarcodeType(1) = ""
            IRServices.ReadBarcodes(tmpPath, 1, 1, tsProgressBar)
            File.Delete(tmpPath)
            tmpConf = IRServices.PageConfidence(1)
            tmpText = IRServices.PageText(1)
            txtBarcodeConfidence.Text = tmpConf
            txtBarcodeExtraction.Text = tmpText
            txtBarcodeType.Text = IRServices.PageBarcodeType(1)
            displayBarcodeRegionsinViewerFromGDImage(mvarrenderpage, IRServices.PageBarcodePositions(1), IRServices.PageConfidence(1), gdviewerminingOverview)

        End If
        If ModuleStartUp.MiningProps.TextMining Then

            ' _document.ImageId must hold the current render before SetOcrParameters is called,
            ' because that method loads its image from this ID. Orientation is detected with only
            ' upper-case letters and digits allowed, and stays 0 if the OCR status is not OK.
            If ModuleStartUp.DocTypeProps.enhanceProps.AutoRotate Then
                Dim tmpOrientation = 0
                _document.ImageId = mvarrenderpage
                SetOcrParameters("ABCDEFGHIJKLMNOPQRSTUVWXYZ1234567890")
                If _gdPictureOcr.GetStat = GdPictureStatus.OK Then
                    tmpOrientation = _gdPictureOcr.GetOrientation
                End If

                ' The same complementary turns as in the OCR test are applied to the rendered page
                ' itself, and a notification reports the detected angle.
                If tmpOrientation = 90 Then
                    _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate270FlipNone)
                    popupNotification("   Rotated page " & intCurrentPage.ToString & " 90 degrees")
                ElseIf tmpOrientation = 180 Then
                    _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate180FlipNone)
                    popupNotification("   Rotated page " & intCurrentPage.ToString & " 180 degrees")
                ElseIf tmpOrientation = 270 Then
                    _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate90FlipNone)
                    popupNotification("   Rotated Page " & intCurrentPage.ToString & " 270 degrees")
                End If
            End If
            ' The zones are loaded after any rotation, so they apply to the upright page.
            LoadOCRZones(ModuleStartUp.MiningProps, intCurrentPage)
        End If
    End Sub

    ''' <summary>
    ''' Moves back one page in the same way as the next button, with a few differences. Errors are
    ''' logged and shown, LoadBarcodeUI runs after the settings are reloaded, and SetOCRProperties
    ''' runs before text mining.
    ''' </summary>
    Private Sub btnDocTypePrevious_Click(sender As Object, e As EventArgs) Handles btnDocTypePrevious.Click

        Try

            Dim tmpPercentBlank As Double
            Dim tmpTotal As Double
            Dim tmpWhite As Double
            Dim imageID As Integer
            Dim tmpConf As String
            Dim tmpText As String
            Dim tmpPath As String

            ' The page number never drops below 1.
            If intCurrentPage > 1 Then intCurrentPage -= 1
            btnDocTypePage.Text = intCurrentPage.ToString & "of" & ModCCP.CurrentDoc.Pagecount.ToString
            btnDocTypePage.Refresh()

            If ModCCP.CurrentDoc.isPDF Then
                _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)
                GDcurrentPDF.SelectPage(intCurrentPage)
                mvarrenderpage = GDcurrentPDF.RenderPageToGdPictureImage(ModCCP.IRSession.RenderDPI, True, 0)
            Else
                _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)
                _gdPictureImaging.SelectPage(ModCCP.CurrentDoc.GDImageID, intCurrentPage)
                mvarrenderpage = _gdPictureImaging.CreateClonedGdPictureImage(ModCCP.CurrentDoc.GDImageID)
            End If

            gdviewerminingOverview.DisplayFromGdPictureImage(mvarrenderpage)

            If ModuleStartUp.DocTypeProps.enhanceProps.RemoveBlankPages Then
                If ModCCP.IRSession.PDFColor Or ModCCP.IRSession.PDFGreyscale Then
                    imageID = _gdPictureImaging.CreateClonedGdPictureImage(mvarrenderpage)
                    _gdPictureImaging.ConvertTo1BppSauvola(imageID, 0.35F)
                    tmpWhite = _gdPictureImaging.CountColor(imageID, Color.White)
                    tmpTotal = _gdPictureImaging.CountColor(imageID, Color.Black)
                Else
                    tmpWhite = _gdPictureImaging.CountColor(mvarrenderpage, Color.White)
                    tmpTotal = _gdPictureImaging.CountColor(mvarrenderpage, Color.Black)
                End If
                If tmpTotal <= 0 Then tmpTotal = 1
                tmpPercentBlank = (tmpWhite - tmpTotal) / tmpWhite * 100
                ribbonMiningViewer.Text = "Sample File Viewer (BPR:" & tmpPercentBlank.ToString("##.##") & "%)"
                ribbonMiningViewer.Refresh()
            Else
                ribbonMiningViewer.Text = "Sample File Viewer"
            End If
            _gdPictureImaging.ReleaseGdPictureImage(imageID)
            ' Next is re-enabled whenever there is a later page. Previous is disabled only on page
            ' 1.
            If intCurrentPage < CurrentDoc.Pagecount Then
                btnDocTypeNext.Enabled = True
                ribbonMiningViewer.Refresh()
            End If

            If intCurrentPage = 1 Then
                btnDocTypePrevious.Enabled = False
                ribbonMiningViewer.Refresh()
            Else
                btnDocTypePrevious.Enabled = True
            End If

            gdviewerminingOverview.SetZoomHeightViewer()
            gdviewerminingOverview.SetVScrollBarPosition(0)
            tmpPath = ModCCP.Temp_Path & Guid.NewGuid.ToString & ".tif"
            If ModuleStartUp.MiningProps.BarcodeMining Then
                _gdPictureImaging.SaveAsTIFF(mvarrenderpage, tmpPath, TiffCompression.TiffCompressionAUTO)
                ModuleStartUp.DocTypeProps = ModuleStartUp.LoadProcessingSettings(ModuleStartUp.MiningProps.DocumentType)
                ' The barcode controls are refreshed from the DocTypeProps that were just
                ' reloaded.
                LoadBarcodeUI()
                IRServices.PageConfidence(1) = ""
                IRServices.PageText(1) = ""
                IRServices.PageBarcodeType(1) = ""
                IRServices.ReadBarcodes(tmpPath, 1, 1, tsProgressBar)
                File.Delete(tmpPath)
                tmpConf = IRServices.PageConfidence(1)
                tmpText = IRServices.PageText(1)
                txtBarcodeConfidence.Text = tmpConf
                txtBarcodeExtraction.Text = tmpText
                txtBarcodeType.Text = IRServices.PageBarcodeType(1)
                displayBarcodeRegionsinViewerFromGDImage(mvarrenderpage, IRServices.PageBarcodePositions(1), IRServices.PageConfidence(1), gdviewerminingOverview)
            End If
            If ModuleStartUp.MiningProps.TextMining Then
                SetOCRProperties()

                If ModuleStartUp.DocTypeProps.enhanceProps.AutoRotate Then
                    Dim tmpOrientation = 0
                    _document.ImageId = mvarrenderpage
                    SetOcrParameters("ABCDEFGHIJKLMNOPQRSTUVWXYZ1234567890")
                    If _gdPictureOcr.GetStat = GdPictureStatus.OK Then
                        tmpOrientation = _gdPictureOcr.GetOrientation
                    End If

                    If tmpOrientation = 90 Then
                        _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate270FlipNone)
                        popupNotification("   Rotated page " & intCurrentPage.ToString & " 90 degrees")
                    ElseIf tmpOrientation = 180 Then
                        _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate180FlipNone)
                        popupNotification("   Rotated page " & intCurrentPage.ToString & " 180 degrees")
                    ElseIf tmpOrientation = 270 Then
                        _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate90FlipNone)
                        popupNotification("   Rotated Page " & intCurrentPage.ToString & " 270 degrees")
                    End If
                End If
                LoadOCRZones(ModuleStartUp.MiningProps, intCurrentPage)
            End If

        Catch ex As Exception
            WriteLog("btnDocTypePrevious_Click: " & ex.Message, 1)
            popupWarning(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Configures the shared _gdPictureOcr instance for the image whose ID is held in
    ''' _document.ImageId. Callers then read GetStat and GetOrientation. The charSet argument
    ''' replaces any earlier character set.
    ''' </summary>
    Private Sub SetOcrParameters(ByVal charSet As String)

        'setup image
        _gdPictureOcr.SetImage(_document.ImageId)
        _gdPictureOcr.Context = OCRContext.OCRContextDocument

        'enable vigorous despeckling for bitonal images for better quality
        _gdPictureOcr.EnableVigorousDespeckle = True

        'make the OCR engine more "relaxed" to found words
        _gdPictureOcr.LanguageModelPenaltyNonDictWords = 0.15F
        _gdPictureOcr.LanguageModelPenaltyNonFreqDictWords = 0.1F

        'specify the location of language files
        _gdPictureOcr.ResourceFolder = ModCCP.App_Path & "ocr"

        'disable "Main dictionary" and "Frequently used words" dictionaries
        _gdPictureOcr.LoadMainDictionary = False
        _gdPictureOcr.LoadFreqWordsDictionary = False

        'enable page orientation and skew detection
        _gdPictureOcr.EnableOrientationDetection = True
        _gdPictureOcr.EnableSkewDetection = True
        _gdPictureOcr.EnablePreprocessing = False

        'reset custom dictionary list
        _gdPictureOcr.ResetSelectedDictionaries()

        'add English for scanning by default
        _gdPictureOcr.AddLanguage(OCRLanguage.OCRLanguageEnglish)

        'select OCR characters
        _gdPictureOcr.CharacterSet = charSet
        _gdPictureOcr.OCRMode = OCRMode.OCRModeRecognizer

    End Sub

    ''' <summary>
    ''' Each keystroke writes the naming pattern into the index settings; no validation is done
    ''' here.
    ''' </summary>
    Private Sub txtIndexFileNaming_TextChanged(sender As Object, e As EventArgs) Handles txtIndexFileNaming.TextChanged
        ModuleStartUp.IndexProps.fileRenameString = txtIndexFileNaming.Text
    End Sub

    ''' <summary>
    ''' Like the handler above, this copies every change of the bookmark layout text into the
    ''' document type settings.
    ''' </summary>
    Private Sub txtBookmarkLayout_TextChanged_1(sender As Object, e As EventArgs) Handles txtBookmarkLayout.TextChanged

        ModuleStartUp.DocTypeProps.bookmarkLayout = txtBookmarkLayout.Text

    End Sub

End Class
