' Backs the zone-test, page-navigation and settings controls of the main form. ProcessOCRTest
' copies the selected zone clip and runs the checked clean-up filters on the copy. It then reads
' the copy with the LanmeRix engine and with Tesseract, and shows each engine's text, confidence
' colour and star rating side by side. The checkbox, option and slider handlers write straight
' into the shared settings objects DocTypeProps, MiningProps and IRSession, and the OCR controls
' also rerun the test. btnDocTypeNext_Click moves to the next page, renders it, and reruns
' blank-page measurement, barcode reading, orientation correction and zone loading for that page.
Imports System.ComponentModel
Imports System.IO
Imports System.Drawing.Color
Imports nsoftware
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports System.IO.Compression
Imports IRecGN
Imports VB = Microsoft.VisualBasic
Imports SolreDor.ImageRampLib
Imports System.Net.Mail
Imports System.ServiceProcess
Imports RestSharp
Imports Newtonsoft.Json
Imports GdPicture14
Imports SautinSoft.Document
Imports SolreDor.Ocr
Imports Microsoft.SharePoint.Client
Imports System.Security
Imports Microsoft.SharePoint


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each tile's Tag holds the target passed to Process.Start. A Tag of "nolaunch", in any letter
    ''' case, leaves the tile inert. Any failure to launch is swallowed silently. The late-bound
    ''' sender.tag access needs Option Strict Off.
    ''' </summary>
    Private Sub MetroTilePanelSponsors_ItemClick(sender As Object, e As EventArgs)
        Try
            If IsNothing(sender.tag) = False Then
                If sender.tag.tolower <> "nolaunch" Then
                    System.Diagnostics.Process.Start(sender.tag)
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Holds the GdPicture image id of the last processed zone copy, so the next test can release
    ''' it. Zero means no copy exists yet.
    ''' </summary>
    Private mvarOCRProcessed As Integer

    ''' <summary>
    ''' Each call works on a fresh clone of mvarOCRClip, so the original clip is never altered and
    ''' filter changes never stack across runs. Both engines read that same processed clone. For
    ''' each engine the raw text goes to its rich-text box, and the regex-filtered, space-stripped
    ''' text goes to its result box.
    ''' </summary>
    Private Sub ProcessOCRTest()
        Try
            Dim intGDClone As Integer
            Dim fltConfidence As Single
            Dim sLanmeRixText As String
            Dim intTesseractAngle As Integer
            Dim intzoneid As Integer = mvarselectedzone
            Dim POCRChars As String = MiningProps.Fields(intzoneid).ocrChars
            ' The temp name combines the zone selector text, a dash and the last five characters
            ' of a new GUID, e.g. "Invoice-3f9a1.tif", so repeated tests don't collide on one
            ' file.
            Dim imageFileName As String = Temp_Path() & cmbZoneSelector.Text & "-" & Strings.Right(Guid.NewGuid.ToString(), 5) & ".tif"

            ' With no clip loaded there is nothing to test, and both viewers are simply cleared.
            If mvarOCRClip = 0 Then
                GdViewerOCRImageProcessed.CloseDocument()
                GdViewerOCROriginal.CloseDocument()
            Else
                txtOCRLanmeRixResults.Text = ""
                txtOCRTesseractResults.Text = ""

                GdViewerOCRImageProcessed.CloseDocument()
                ' The previous processed image is released before a new clone replaces it;
                ' otherwise every slider move would leave another image allocated.
                If mvarOCRProcessed <> 0 Then _gdPictureImaging.ReleaseGdPictureImage(mvarOCRProcessed)
                intGDClone = _gdPictureImaging.CreateClonedGdPictureImage(mvarOCRClip)
                mvarOCRProcessed = intGDClone
                If Not _gdPictureImaging.IsBitonal(intGDClone) Then

                    sldOCRThreshold.Enabled = True
                Else

                    sldOCRThreshold.Enabled = True
                End If
                sldOCRSensitivity.Enabled = sldOCRThreshold.Enabled
                chkOCRAdaptive.Enabled = sldOCRThreshold.Enabled


                ' Thickening also forces Sauvola binarization, so dilation and edge enhancement
                ' run on the 1-bpp result. Sensitivity is scaled from the slider, e.g. 35 becomes
                ' 0.35.
                If chkOCRAdaptive.Checked Or chkOCRZoneThicken.Checked = True Then
                    'convert to bitonal
                    _gdPictureImaging.ConvertTo1BppSauvola(intGDClone, CType(sldOCRSensitivity.Value / 100, Single), sldOCRThreshold.Value, 3)

                End If
                If chkOCRZoneRemoveLines.Checked Then
                    _gdPictureImaging.RemoveLines(intGDClone, LineRemoveOrientation.LineRemoveBoth)
                End If
                If chkOCRZoneSmooth.Checked Then
                    _gdPictureImaging.FxMedian(intGDClone, 1)
                End If

                ' Three despeckle passes run in this fixed order on the same image; each works on
                ' the output of the one before.
                If chkOCRZoneDespeckle.Checked Then
                    _gdPictureImaging.FxBitonalVigorousDespeckle(intGDClone)
                    _gdPictureImaging.FxBitonalRemoveIsolatedDots8(intGDClone)
                    _gdPictureImaging.FxBitonalDespeckleMore(intGDClone)
                End If

                If chkOCRZoneThicken.Checked Then
                    _gdPictureImaging.FxBitonalDilate4(intGDClone)
                    _gdPictureImaging.FxEdgeEnhance(intGDClone)
                End If

                'test nicom ocr
                IRServices.OCRDespeckle = False
                ' These IRServices properties are shared state read by the OCR calls below, so
                ' they must be set before those calls.
                IRServices.OCRRemGarbage = OCRSettings.OCRRemUnderlines
                IRServices.AutoRotate = OCRSettings.OCRAutoRotate

                ' The LanmeRix engine reads from a file, so the processed clone is saved first;
                ' the Tesseract pass below takes the image id directly.
                _gdPictureImaging.SaveAsTIFF(intGDClone, imageFileName, TiffCompression.TiffCompressionAUTO)

                ' The confidence shown for LanmeRix is whatever fltConfidence holds after this
                ' call.
                sLanmeRixText = IRServices.OCRNicomClipboard(imageFileName, fltConfidence, POCRChars)
                sLanmeRixText = PrepareOCRString(sLanmeRixText)

                rtbLanmeRixOCRTest.Text = sLanmeRixText

                ' The regex is validated only once, here. An invalid pattern stops the whole test
                ' before Tesseract runs, leaving the LanmeRix raw text shown and both result boxes
                ' empty.
                If txtOCRSettingsRegex.Text <> "" Then
                    If Not ValidateRegex(txtOCRSettingsRegex.Text) Then
                        popupWarning("The regular expression " + txtOCRSettingsRegex.Text + " is not a valid expression")
                        Return
                    End If
                    sLanmeRixText = IRWorkerClass.GetRegexExpression(txtOCRSettingsRegex.Text, sLanmeRixText)
                    sLanmeRixText = IRWorkerClass.CleanupResults(sLanmeRixText, False, "")
                    If IsNothing(sLanmeRixText) Then
                        sLanmeRixText = ""
                    End If
                    ' A regex that matches nothing forces confidence to 0, so the result box gets
                    ' the zero-confidence colour and no stars.
                    If sLanmeRixText = "" Then
                        fltConfidence = 0
                    End If
                End If


                ' And (not AndAlso) evaluates both sides, so sLanmeRixText must not be Nothing
                ' here.
                If DocTypeProps.enhanceProps.zoneRemoveSpaces And sLanmeRixText.Length > 0 Then
                    sLanmeRixText = Replace(sLanmeRixText, " ", "")
                End If

                txtOCRLanmeRixResults.Text = sLanmeRixText
                Dim pColor1 = GetTargetColor(CInt(fltConfidence))
                txtOCRLanmeRixResults.BackColor = pColor1

                ' Stars are confidence divided by 20 and rounded by CInt, which rounds halves to
                ' even: 87 gives 4.35 → 4 and 70 gives 3.5 → 4, but 90 gives 4.5 → 4.
                RatingStarNicom.RatingValue = CInt(fltConfidence / 20)
                RatingStarNicom.Text = "LanmeRix Confidence (" & fltConfidence.ToString & "%) "

                ' The region is set to all zeros before the second engine reads the in-memory
                ' clone by image id.
                IRServices.GDSetOCRROI(0, 0, 0, 0)
                ' The text and confidence variables are reused for Tesseract. The LanmeRix values
                ' were already written to the controls, so overwriting them loses nothing.
                sLanmeRixText = IRServices.GDOcrClipboard("", intGDClone, fltConfidence, intTesseractAngle, POCRChars)
                sLanmeRixText = PrepareOCRString(sLanmeRixText)

                rtbTessOCRTest.Text = sLanmeRixText
                If txtOCRSettingsRegex.Text <> "" Then
                    sLanmeRixText = IRWorkerClass.GetRegexExpression(txtOCRSettingsRegex.Text, sLanmeRixText)
                    sLanmeRixText = IRWorkerClass.CleanupResults(sLanmeRixText, False, "")
                    If IsNothing(sLanmeRixText) Then
                        sLanmeRixText = ""
                    End If
                    If sLanmeRixText = "" Then
                        fltConfidence = 0
                    End If
                End If
                ' Each detected angle is undone by the opposite turn: a page read at 90 is rotated
                ' 270, and one at 270 is rotated 90. Rotation happens after reading, so it changes
                ' only the displayed image.
                If IRServices.AutoRotate = True Then
                    If intTesseractAngle = 90 Then
                        _gdPictureImaging.Rotate(intGDClone, RotateFlipType.Rotate270FlipNone)
                    ElseIf intTesseractAngle = 180 Then
                        _gdPictureImaging.Rotate(intGDClone, RotateFlipType.Rotate180FlipNone)
                    ElseIf intTesseractAngle = 270 Then
                        _gdPictureImaging.Rotate(intGDClone, RotateFlipType.Rotate90FlipNone)
                    End If
                End If
                If DocTypeProps.enhanceProps.zoneRemoveSpaces And sLanmeRixText.Length > 0 Then
                    sLanmeRixText = Replace(sLanmeRixText, " ", "")
                End If

                txtOCRTesseractResults.Text = sLanmeRixText
                pColor1 = GetTargetColor(CInt(fltConfidence))
                txtOCRTesseractResults.BackColor = pColor1

                RatingStarTesseract.RatingValue = CInt(fltConfidence / 20)
                RatingStarTesseract.Text = "Tesseract Confidence (" & fltConfidence.ToString & "%) "

                GdViewerOCRImageProcessed.DisplayFromGdPictureImage(intGDClone)
                Dim Y1, X1, Y2, X2 As Integer

                ' The processed view is zoomed to the area shown in the original viewer, so the
                ' two images line up. This happens only when an original is loaded and the
                ' processed display succeeded.
                If GdViewerOCROriginal.PageWidth > 0 Then
                    GdViewerOCROriginal.GetDisplayedArea(X1, Y1, X2, Y2)

                    If GdViewerOCRImageProcessed.GetStat = GdPictureStatus.OK Then
                        GdViewerOCRImageProcessed.ZoomArea(X1, Y1, X2, Y2)
                    End If
                End If
            End If
        Catch ex As Exception
            ModuleComm.WriteLog("ProcessOCRTest: " & ex.Message, 1)
            popupWarning("The zone test could not be completed: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the allowed-character list from the OCR settings in a fixed order: digits, lower
    ''' case, upper case, punctuation including both quote marks, then any special characters. For
    ''' example, numeric plus upper case gives 36 characters. All flags off with no special
    ''' characters gives an empty string.
    ''' </summary>
    Private Function OCRGetCharacterSet() As String
        Dim strOCRCharSet As String = ""

        If OCRSettings.OCRisNumeric Then
            strOCRCharSet = strOCRCharSet + "0123456789"
        End If

        If OCRSettings.OCRisLower Then
            strOCRCharSet = strOCRCharSet + "abcdefghijklmnopqrstuvwxyz"
        End If

        If OCRSettings.OCRisUpper Then
            strOCRCharSet = strOCRCharSet + "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        End If

        If OCRSettings.OCRisOthers Then
            strOCRCharSet = strOCRCharSet + "!@#$%^&*()-_=+;:,.<>/?`~" + "'" + ChrW(34)
        End If

        If OCRSettings.OCRSpecialChars <> "" Then
            strOCRCharSet = strOCRCharSet + OCRSettings.OCRSpecialChars
        End If

        Return strOCRCharSet
    End Function


    ''' <summary>
    ''' Opens a mailto: URI, which hands the address to the system's default mail handler.
    ''' </summary>
    Private Sub btnEmailUs_Click(sender As Object, e As EventArgs) Handles btnEmailUs2.Click
        Try
            Dim sSupportEmailAddress As String = "mailto:support@lanmerix.com"
            If sSupportEmailAddress.Length > 0 Then System.Diagnostics.Process.Start(sSupportEmailAddress)

        Catch ex As Exception
            ModuleComm.WriteLog("tileRSSFeed_Click: " & ex.Message, 1)
        End Try
    End Sub

    ''' <summary>
    ''' These checkbox handlers copy the checked state straight into the settings objects; nothing
    ''' else reads the controls.
    ''' </summary>
    Private Sub chkPageRotation_CheckedChanged(sender As Object, e As EventArgs) Handles chkSettingsAutoRotate.CheckedChanged
        DocTypeProps.enhanceProps.AutoRotate = sender.Checked
    End Sub

    Private Sub chkPageBlankPages_CheckedChanged(sender As Object, e As EventArgs) Handles chkSettingsRemoveBlankPages.CheckedChanged
        DocTypeProps.enhanceProps.RemoveBlankPages = sender.Checked
    End Sub

    Private Sub chkCreateSearchablePDF_CheckedChanged(sender As Object, e As EventArgs) Handles chkCreateSearchablePDF.CheckedChanged
        MiningProps.SearchablePDF = sender.checked

    End Sub

    ''' <summary>
    ''' Splitting every N pages turns off split-and-save, and the page count is raised from 0 to 1
    ''' so the split size is never zero.
    ''' </summary>
    Private Sub chkSplitEveryN_CheckedChanged(sender As Object, e As EventArgs) Handles chkSplitEveryN.CheckedChanged
        DocTypeProps.SplitEveryN = sender.checked
        If chkSplitEveryN.Checked = True Then
            chkSplitandSave.Checked = False
            If intSplitPageCounter.Value = 0 Then
                intSplitPageCounter.Value = 1
            End If
        End If

    End Sub
    ''' <summary>
    ''' Every change to the counter, including the raise to 1 above, is copied into SplitCount.
    ''' </summary>
    Private Sub intSplitPageCounter_ValueChanged(sender As Object, e As EventArgs) Handles intSplitPageCounter.ValueChanged
        DocTypeProps.SplitCount = intSplitPageCounter.Value

    End Sub

    Private Sub cboxRejectToDest_CheckedChanged(sender As Object, e As EventArgs) Handles cboxRejectToDest.CheckedChanged
        IRSession.RejectToDest = sender.checked
    End Sub

    Private Sub ccboxRejectToSource_CheckedChanged(sender As Object, e As EventArgs) Handles cboxRejectToSource.CheckedChanged
        IRSession.RejectToSource = sender.checked

    End Sub

    ''' <summary>
    ''' The QA folder controls are enabled only while rejects are routed to QA.
    ''' </summary>
    Private Sub cboxRejectToQA_CheckedChanged(sender As Object, e As EventArgs) Handles cboxRejectToQA.CheckedChanged
        IRSession.RejectToQA = sender.checked
        btnBrowseQAFolder.Enabled = IRSession.RejectToQA
        txtQAFolder.Enabled = IRSession.RejectToQA
    End Sub

    ''' <summary>
    ''' Three option buttons map onto two flags: sequence sets (Sequence=True, Append=False), append
    ''' sets (False, True) and overwrite sets both False. CheckedChanged also fires on uncheck, so
    ''' each handler acts only when its button becomes checked.
    ''' </summary>
    Private Sub optSequence_CheckedChanged_1(sender As Object, e As EventArgs) Handles optSequence.CheckedChanged
        If optSequence.Checked = True Then
            DocTypeProps.SequenceFileName = True
            DocTypeProps.AppendToExisting = False
        End If
    End Sub

    Private Sub optAppend_CheckedChanged_1(sender As Object, e As EventArgs) Handles optAppend.CheckedChanged
        If optAppend.Checked = True Then
            DocTypeProps.AppendToExisting = True
            DocTypeProps.SequenceFileName = False
        End If
    End Sub

    Private Sub optOverwrite_CheckedChanged_1(sender As Object, e As EventArgs) Handles optOverwrite.CheckedChanged
        If optOverwrite.Checked = True Then
            DocTypeProps.AppendToExisting = False
            DocTypeProps.SequenceFileName = False
        End If
    End Sub

    ''' <summary>
    ''' Clears the project, switches to the auditor tab and fills the tree with privacy infractions,
    ''' filtered by the search text and the selected date.
    ''' </summary>
    Private Sub mtPrivacyAudit_Click(sender As Object, e As EventArgs) Handles mtPrivacyAudit.Click
        CLearProject()
        tabMain.SelectedTab = tabAuditor
        CollapseMenuPanel()
        DisableAnimations()
        FillNOdeWithPrivacyInfractions(AdvTreeAuditUsers, strPrivacyAuditConn, txtAuditSearch.Text, DateInputAuditor.Value)
    End Sub

    Private Sub scDTBottom_SplitterMoved(sender As Object, e As SplitterEventArgs) Handles scDTBottom.SplitterMoved
        RepositionZoneUI()
    End Sub
    ''' <summary>
    ''' Lays out the field rows from the splitter position. With SplitterDistance 500, the zone
    ''' buttons sit at 430, the regex buttons at 464 and the text boxes are 358 wide. Rows 2 to 5
    ''' copy row 1.
    ''' </summary>
    Private Sub RepositionZoneUI()

        txtBarcodeExtraction.Width = gboxFolder.Width - 20
        txtBarcodeType.Width = gboxFolder.Width - 286

        btnSetField1Zone.Left = scDTBottom.SplitterDistance - 70
        btnEditZone1Regex.Left = scDTBottom.SplitterDistance - 36

        ' Reads field 1's button position, which is set just above.
        txtSimpleField1.Width = btnSetField1Zone.Left - 72
        lblField1Confidence.Left = txtSimpleField1.Left
        txtSimpleField2.Width = txtSimpleField1.Width
        txtSimpleField3.Width = txtSimpleField1.Width
        txtSimpleField4.Width = txtSimpleField1.Width
        txtSimpleField5.Width = txtSimpleField1.Width


        lblField2Confidence.Left = lblField1Confidence.Left
        lblField3Confidence.Left = lblField1Confidence.Left
        lblfield4Confidence.Left = lblField1Confidence.Left
        lblfield5Confidence.Left = lblField1Confidence.Left

        btnSetField2Zone.Left = btnSetField1Zone.Left
        btnSetField3Zone.Left = btnSetField1Zone.Left
        btnSetField4Zone.Left = btnSetField1Zone.Left
        btnSetField5Zone.Left = btnSetField1Zone.Left

        btnEditZone2Regex.Left = btnEditZone1Regex.Left
        btnEditZone3Regex.Left = btnEditZone1Regex.Left
        btnEditZone4Regex.Left = btnEditZone1Regex.Left
        btnEditZone5Regex.Left = btnEditZone1Regex.Left


    End Sub

    ''' <summary>
    ''' Each OCR control stores its value in the document-type settings and then reruns the zone
    ''' test.
    ''' </summary>
    Private Sub chkOCRAdaptive_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRAdaptive.CheckedChanged
        DocTypeProps.enhanceProps.PerformAdaptiveBinarization = sender.checked
        ProcessOCRTest()
    End Sub

    ''' <summary>
    ''' The sliders react on MouseUp, so the test runs once on release instead of at every
    ''' intermediate value.
    ''' </summary>
    Private Sub sldOCRThreshold_MouseUp(sender As Object, e As EventArgs) Handles sldOCRThreshold.MouseUp
        DocTypeProps.enhanceProps.AdvThreshold = sldOCRThreshold.Value
        ProcessOCRTest()
    End Sub

    Private Sub sldOCRSensitivity_MouseUp(sender As Object, e As EventArgs) Handles sldOCRSensitivity.MouseUp
        DocTypeProps.enhanceProps.AdvSensitivity = sldOCRSensitivity.Value
        ProcessOCRTest()
    End Sub

    ''' <summary>
    ''' Advances one page, and at the last page stays on it. Before rendering the new page it
    ''' releases the previous render in mvarrenderpage.
    ''' </summary>
    Private Sub btnDocTypeNext_Click(sender As Object, e As EventArgs) Handles btnDocTypeNext.Click
        Dim dblFGPixelCount As Double
        Dim dblBGPixelCount As Double
        Dim newGDScaledImage As Integer
        Dim InkPercentage As Double
        Dim strTemp As String

        btnDocTypePrevious.Enabled = True
        If intCurrentPage < CurrentDoc.Pagecount Then intCurrentPage += 1

        btnDocTypePage.Text = intCurrentPage.ToString + "of" + CurrentDoc.Pagecount.ToString
        btnDocTypePage.Refresh()

        ' PDF pages are rendered at the session DPI. Other images have their frame selected and
        ' cloned, so later rotation doesn't alter CurrentDoc's image.
        If CurrentDoc.isPDF Then

            _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)
            GDcurrentPDF.SelectPage(intCurrentPage)
            mvarrenderpage = GDcurrentPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True)
        Else
            _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)
            _gdPictureImaging.SelectPage(CurrentDoc.GDImageID, intCurrentPage)

            mvarrenderpage = _gdPictureImaging.CreateClonedGdPictureImage(CurrentDoc.GDImageID)
        End If
        gdviewerminingOverview.DisplayFromGdPictureImage(mvarrenderpage)

        ' The blank-page percentage compares white and black pixel counts. Colour and greyscale
        ' pages are first binarized on a temporary clone, while other pages are counted directly.
        If DocTypeProps.enhanceProps.RemoveBlankPages Then
            If DocTypeProps.PDFColor Or DocTypeProps.PDFGreyscale Then
                newGDScaledImage = _gdPictureImaging.CreateClonedGdPictureImage(mvarrenderpage)

                _gdPictureImaging.ConvertTo1BppSauvola(newGDScaledImage, 0.35)
                dblFGPixelCount = _gdPictureImaging.CountColor(newGDScaledImage, White)
                dblBGPixelCount = _gdPictureImaging.CountColor(newGDScaledImage, Black)

            Else
                dblFGPixelCount = _gdPictureImaging.CountColor(mvarrenderpage, White)
                dblBGPixelCount = _gdPictureImaging.CountColor(mvarrenderpage, Black)

            End If

            If dblBGPixelCount <= 0 Then
                dblBGPixelCount = 1
            End If
            ' With 900 white and 100 black pixels, (900−100)/900×100 gives 88.89. The "##.##"
            ' format drops trailing zeros, so 50 shows as "50".
            InkPercentage = (dblFGPixelCount - dblBGPixelCount) / dblFGPixelCount * 100


            ribbonMiningViewer.Text = "Sample File Viewer (BPR:" + InkPercentage.ToString("##.##") + "%)"
            ribbonMiningViewer.Refresh()
        Else
            ribbonMiningViewer.Text = "Sample File Viewer"

        End If

        If intCurrentPage < CurrentDoc.Pagecount Then
            btnDocTypeNext.Enabled = True
        End If
        _gdPictureImaging.ReleaseGdPictureImage(newGDScaledImage)
        ' The Next button is disabled on the last page, and a page number past the end is pulled
        ' back to the page count.
        If intCurrentPage = CurrentDoc.Pagecount Then
            btnDocTypeNext.Enabled = False
            ribbonMiningViewer.Refresh()
        ElseIf intCurrentPage > CurrentDoc.Pagecount Then
            intCurrentPage = CurrentDoc.Pagecount
            btnDocTypeNext.Enabled = False

        Else
            btnDocTypeNext.Enabled = True


        End If
        'render to file
        strTemp = Temp_Path() & Guid.NewGuid.ToString & ".tif"
        gdviewerminingOverview.SetZoomHeightViewer()
        gdviewerminingOverview.SetVScrollBarPosition(0)

        ' ReadBarcodes takes a file path, so the page is saved to a temp TIFF and deleted
        ' afterwards. Slot 1 is cleared first, so stale results from the previous page are never
        ' shown.
        If MiningProps.BarcodeMining = True Then
            _gdPictureImaging.SaveAsTIFF(mvarrenderpage, strTemp, TiffCompression.TiffCompressionAUTO)
            ' This replaces DocTypeProps with settings loaded for the mining document type, so the
            ' AutoRotate check below reads the loaded values.
            DocTypeProps = LoadProcessingSettings(MiningProps.DocumentType)
            IRServices.PageConfidence(1) = ""
            IRServices.PageExtraction(1) = ""
            IRServices.PageBarcodeType(1) = ""
            IRServices.ReadBarcodes(strTemp, 1, 1)
            File.Delete(strTemp)
            txtBarcodeConfidence.Text = IRServices.PageConfidence(1)
            txtBarcodeExtraction.Text = IRServices.PageExtraction(1)
            txtBarcodeType.Text = IRServices.PageBarcodeType(1)

            displayBarcodeRegionsinViewerFromGDImage(mvarrenderpage, IRServices.PageBarcodePositions(1), IRServices.PageConfidence(1), gdviewerminingOverview)
        End If
        ' Orientation is detected with an upper-case-and-digits character set, and the rendered
        ' page is turned back to upright before its OCR zones are loaded.
        If MiningProps.TextMining = True Then
            If DocTypeProps.enhanceProps.AutoRotate Then
                Dim intAngle As Integer = 0

                _document.ImageId = mvarrenderpage
                SetOcrParameters("ABCDEFGHIJKLMNOPQRSTUVWXYZ1234567890")

                If _gdPictureOcr.GetStat = GdPictureStatus.OK Then
                    intAngle = _gdPictureOcr.GetOrientation
                End If


                If intAngle = 90 Then

                    _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate270FlipNone)
                    popupNotification("   Rotated page " + intCurrentPage.ToString + " 90 degrees")

                ElseIf intAngle = 180 Then
                    _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate180FlipNone)
                    popupNotification("   Rotated page " + intCurrentPage.ToString + " 180 degrees")
                ElseIf intAngle = 270 Then
                    _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate90FlipNone)
                    popupNotification("   Rotated Page " + intCurrentPage.ToString + " 270 degrees")
                End If
            End If


            ' Zones are loaded against the rendered page after any rotation above, so they line up
            ' with the upright image.
            LoadOCRZones(MiningProps, intCurrentPage)

        End If

    End Sub


End Class
