' Drives the zone OCR test panel and sample-page navigation on the main form. ProcessOCRTest
' clones the clipped zone image in mvarOCRClip into mvarOCRProcessed and applies the filters
' chosen by checkboxes and sliders. It then runs two OCR passes on that image, LanmeRix on a saved
' TIFF and Tesseract on the in-memory image, and filters each result through the optional regex.
' Each pass shows its text, a confidence color and a star rating. The threshold, sensitivity and
' adaptive handlers store their value in DocTypeProps.enhanceProps and rerun the test, while
' btnDocTypeNext_Click re-renders the next page into mvarrenderpage and runs barcode and text
' mining on it.
Imports System.IO
Imports DevComponents.Editors
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar.Controls
Imports GdPicture14

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' GdPicture image handle of the clipped zone under test; 0 means no clip, which makes
    ''' ProcessOCRTest clear both viewers and stop. This file only reads it.
    ''' </summary>
    Private mvarOCRClip As Integer
    ''' <summary>
    ''' Handle of the filtered clone made by ProcessOCRTest. The previous one is released before
    ''' each new clone, so one processed image is held at a time; 0 means none exists yet.
    ''' </summary>
    Private mvarOCRProcessed As Integer


    ''' <summary>
    ''' Launches the tile's Tag through the shell unless the tag is Nothing or equals "nolaunch" in
    ''' any casing. Access to sender is late-bound, so a sender without a Tag, or a failed launch,
    ''' ends in the empty Catch.
    ''' </summary>
    Private Sub MetroTilePanelSponsors_ItemClick(sender As Object, e As EventArgs)

        Try
            If IsNothing(sender.tag) = False Then
                If sender.tag.tolower <> "nolaunch" Then
                    Process.Start(sender.tag)
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Reruns the zone test with the current filter settings. The clone is taken from the untouched
    ''' clip on every run, so filters never stack across reruns. Binarization comes before line
    ''' removal, smoothing, despeckle and thickening, and both OCR engines read the same filtered
    ''' image. Any exception is logged and shown as a warning.
    ''' </summary>
    Private Sub ProcessOCRTest()

        Try

            Dim intZone As Integer = mvarselectedzone
            Dim strCharList As String = MiningProps.Fields(intZone).ocrChars
            ' The last five characters of a new GUID keep successive runs for the same zone from
            ' writing to the same file, giving a name of the form <zone>-<5 chars>.tif in the temp
            ' folder.
            Dim tempfilename As String = Temp_Path() & cmbZoneSelector.Text & "-" & Microsoft.VisualBasic.Right(Guid.NewGuid().ToString(), 5) & ".tif"

            ' Without a clip there is nothing to test: both viewers are cleared and the temp name
            ' built above goes unused.
            If mvarOCRClip = 0 Then
                GdViewerOCRImageProcessed.CloseDocument()
                GdViewerOCROriginal.CloseDocument()
                Exit Sub
            End If

            txtOCRLanmeRixResults.Text = ""
            txtOCRTesseractResults.Text = ""


            Dim nicomcontainer As Integer
            Dim docufiocrstring As String
            Dim docufirating As Single

            'create clone before any modifications happen
            GdViewerOCRImageProcessed.CloseDocument()
            ' Releasing the old processed image before the handle is replaced keeps repeated
            ' slider moves from piling up GdPicture images.
            If mvarOCRProcessed <> 0 Then _gdPictureImaging.ReleaseGdPictureImage(mvarOCRProcessed)
            nicomcontainer = _gdPictureImaging.CreateClonedGdPictureImage(mvarOCRClip)
            mvarOCRProcessed = nicomcontainer

            If _gdPictureImaging.IsBitonal(nicomcontainer) = False Then
                sldOCRThreshold.Enabled = True
            Else
                sldOCRThreshold.Enabled = True
            End If

            sldOCRSensitivity.Enabled = sldOCRThreshold.Enabled
            chkOCRAdaptive.Enabled = sldOCRThreshold.Enabled
            ' Sauvola binarization takes the sensitivity slider as a fraction (e.g. 35 becomes
            ' 0.35) and the threshold slider as is. Thickening also forces it, because the
            ' dilation used for thickening is a bitonal filter.
            If chkOCRAdaptive.Checked Or chkOCRZoneThicken.Checked Then
                _gdPictureImaging.ConvertTo1BppSauvola(nicomcontainer, sldOCRSensitivity.Value / 100.0F, sldOCRThreshold.Value, 3)
            End If
            Dim stat As GdPictureStatus
            If chkOCRZoneRemoveLines.Checked Then
                stat = _gdPictureImaging.RemoveLines(nicomcontainer, LineRemoveOrientation.Both, -1, 20, 40, 9, True)
            End If
            If chkOCRZoneSmooth.Checked Then
                stat = _gdPictureImaging.FxMedian(nicomcontainer, 1)
            End If

            ' The three despeckle filters run in this order, each working on the output of the one
            ' before.
            If chkOCRZoneDespeckle.Checked Then
                _gdPictureImaging.FxBitonalVigorousDespeckle(nicomcontainer, True)
                _gdPictureImaging.FxBitonalRemoveIsolatedDots8(nicomcontainer)
                _gdPictureImaging.FxBitonalDespeckleMore(nicomcontainer, True)
            End If

            If chkOCRZoneThicken.Checked Then
                stat = _gdPictureImaging.FxBitonalDilate4(nicomcontainer)
                stat = _gdPictureImaging.FxEdgeEnhance(nicomcontainer)
            End If

            IRServices.OCRDespeckle = False 'dont use the internal despeckle
            ' Garbage removal and auto-rotate come from the global OCRSettings, not from this
            ' panel. AutoRotate is read again after the Tesseract pass to decide whether the
            ' preview is turned.
            IRServices.OCRRemGarbage = OCRSettings.OCRRemUnderlines
            IRServices.AutoRotate = OCRSettings.OCRAutoRotate

            Dim ocrimageDPI As Boolean = True
            'save it once we are done and we are ready for confirmation. 
            _gdPictureImaging.SaveAsTIFF(nicomcontainer, tempfilename, TiffCompression.TiffCompressionAUTO)
            ' LanmeRix reads the TIFF from disk and writes its confidence into docufirating by
            ' reference. strCharList, the zone's ocrChars, limits the characters it may return.
            docufiocrstring = IRServices.OCRNicomClipboard(tempfilename, docufirating, strCharList)
            docufiocrstring = PrepareOCRString(docufiocrstring)
            rtbLanmeRixOCRTest.Text = docufiocrstring
            ' An invalid expression stops the test here. LanmeRix's raw text is left showing and
            ' the Tesseract pass never runs.
            If txtOCRSettingsRegex.Text <> "" Then
                If Not ValidateRegex(txtOCRSettingsRegex.Text) Then
                    popupWarning("The regular expression " & txtOCRSettingsRegex.Text & " is not a valid expression")
                    Exit Sub
                End If
                ' Regex extraction followed by cleanup may yield Nothing. That is normalized to an
                ' empty string, and an empty result zeroes the confidence so the color and stars
                ' show a failed read.
                docufiocrstring = IRWorkerClass.GetRegexExpression(txtOCRSettingsRegex.Text, docufiocrstring)
                docufiocrstring = IRWorkerClass.CleanupResults(docufiocrstring, False, "")
                If IsNothing(docufiocrstring) Then
                    docufiocrstring = ""
                End If
                If docufiocrstring = "" Then
                    docufirating = 0
                End If
            End If

            ' Spaces are removed only when the document type's zone setting asks for it; the
            ' length check skips empty results.
            If DocTypeProps.enhanceProps.zoneRemoveSpaces And docufiocrstring.Length > 0 Then
                docufiocrstring = Replace(docufiocrstring, " ", "")
            End If

            txtOCRLanmeRixResults.Text = docufiocrstring


            ' The confidence is used as a percentage. Stars are rating / 20 passed through CInt,
            ' e.g. 87.5 gives CInt(4.375) = 4 stars. CInt rounds halves to even, so a rating of 50
            ' gives 2.5, which becomes 2.
            Dim targetcolor As Color = GetTargetColor(CInt(docufirating))
            txtOCRLanmeRixResults.BackColor = targetcolor

            RatingStarNicom.RatingValue = CInt(docufirating / 20)
            RatingStarNicom.Text = "LanmeRix Confidence (" & docufirating.ToString() & "%) "

            Dim OCRText As String


            Dim OCRImageDPI2 As Boolean = True
            Dim OCRAngle2 As Integer = 0
            ' Clearing the region of interest makes Tesseract read the whole processed image.
            ' OCRAngle2 receives the detected orientation by reference.
            IRServices.GDSetOCRROI(0, 0, 0, 0)
            ' docufirating is reused for the Tesseract pass. The LanmeRix rating has already been
            ' shown above. This method only assigns docufirating through these engine calls and
            ' the zeroing on empty results.
            OCRText = IRServices.GDOcrClipboard("", nicomcontainer, docufirating, OCRAngle2, strCharList)

            OCRText = PrepareOCRString(OCRText)
            Dim temptext As String = ""
            rtbTessOCRTest.Text = OCRText
            ' No validation is needed here. Any invalid expression already ended the method in the
            ' LanmeRix block above.
            If txtOCRSettingsRegex.Text <> "" Then
                OCRText = IRWorkerClass.GetRegexExpression(txtOCRSettingsRegex.Text, OCRText)
                OCRText = IRWorkerClass.CleanupResults(OCRText, False, "")
                If IsNothing(OCRText) Then
                    OCRText = ""
                End If
                If OCRText = "" Then
                    docufirating = 0
                End If
            End If

            ' The detected angle is undone on the processed image, e.g. 90 detected leads to a 270
            ' rotation. This happens after both OCR passes, so it changes only what the preview
            ' viewer shows.
            If IRServices.AutoRotate = True Then
                If OCRAngle2 = 90 Then
                    _gdPictureImaging.Rotate(nicomcontainer, RotateFlipType.Rotate270FlipNone)
                ElseIf OCRAngle2 = 180 Then
                    _gdPictureImaging.Rotate(nicomcontainer, RotateFlipType.Rotate180FlipNone)
                ElseIf OCRAngle2 = 270 Then
                    _gdPictureImaging.Rotate(nicomcontainer, RotateFlipType.Rotate90FlipNone)
                End If
            End If

            If DocTypeProps.enhanceProps.zoneRemoveSpaces And OCRText.Length > 0 Then
                OCRText = Replace(OCRText, " ", "")
            End If

            txtOCRTesseractResults.Text = OCRText

            ' Same color and star mapping as the LanmeRix result above, now using the Tesseract
            ' confidence or the zero set on an empty regex result.
            Dim targetcolor2 As Color = GetTargetColor(CInt(docufirating))
            txtOCRTesseractResults.BackColor = targetcolor2

            RatingStarTesseract.RatingValue = CInt(docufirating / 20)
            RatingStarTesseract.Text = "Tesseract Confidence (" & docufirating.ToString() & "%) "


            ' The processed viewer zooms to the area shown in the original viewer so both panes
            ' show the same region. This is skipped when the original has no page or the processed
            ' display failed.
            GdViewerOCRImageProcessed.DisplayFromGdPictureImage(nicomcontainer)
            If GdViewerOCROriginal.PageWidth > 0 Then
                Dim left, top, width, height As Integer
                GdViewerOCROriginal.GetDisplayedArea(left, top, width, height)
                If GdViewerOCRImageProcessed.GetStat() = GdPictureStatus.OK Then
                    GdViewerOCRImageProcessed.ZoomArea(left, top, width, height)
                End If
            End If


        Catch ex As Exception
            WriteLog("ProcessOCRTest: " & ex.Message, 1)
            popupWarning("The zone test could not be completed: " & ex.Message)

        End Try


    End Sub

    ''' <summary>
    ''' Builds a character whitelist from the global OCR flags in a fixed order: digits, lowercase,
    ''' uppercase, punctuation and then the special characters, with Chr(34) adding the double
    ''' quote. Numeric plus upper gives "0123456789ABC...Z". Duplicates are kept, and with no flags
    ''' and no specials the result is empty.
    ''' </summary>
    Private Function OCRGetCharacterSet() As String

        Dim strChars As String = ""
        If OCRSettings.OCRisNumeric Then
            strChars = strChars & "0123456789"
        End If
        If OCRSettings.OCRisLower Then
            strChars = strChars & "abcdefghijklmnopqrstuvwxyz"
        End If
        If OCRSettings.OCRisUpper Then
            strChars = strChars & "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        End If
        If OCRSettings.OCRisOthers Then
            strChars = strChars & "!@#$%^&*()-_=+;:,.<>/?`~'" & Chr(34)
        End If

        If OCRSettings.OCRSpecialChars <> "" Then
            strChars = strChars & OCRSettings.OCRSpecialChars
        End If

        Return strChars

    End Function

    ''' <summary>
    ''' Opens the support mail link through the shell; a failed launch is only logged.
    ''' </summary>
    Private Sub btnEmailUs_Click(sender As Object, e As EventArgs) Handles btnEmailUs2.Click
        Try
            Dim strURL As String
            strURL = "mailto:support@helpdesk.example"

            If strURL.Length > 0 Then
                Process.Start(strURL)
            End If
        Catch ex As Exception
            WriteLog("tileRSSFeed_Click: " & ex.Message, 1)
        End Try
    End Sub

    ''' <summary>
    ''' This and the following checkbox handlers copy the control's state into an in-memory settings
    ''' object through late-bound sender.Checked; nothing is written to disk here.
    ''' </summary>
    Private Sub chkPageRotation_CheckedChanged(sender As Object, e As EventArgs) Handles chkSettingsAutoRotate.CheckedChanged
        DocTypeProps.enhanceProps.AutoRotate = sender.Checked
    End Sub

    Private Sub chkPageBlankPages_CheckedChanged(sender As Object, e As EventArgs) Handles chkSettingsRemoveBlankPages.CheckedChanged
        DocTypeProps.enhanceProps.RemoveBlankPages = sender.Checked
    End Sub

    Private Sub chkCreateSearchablePDF_CheckedChanged(sender As Object, e As EventArgs) Handles _
        chkCreateSearchablePDF.CheckedChanged
        MiningProps.SearchablePDF = sender.checked
    End Sub

    ''' <summary>
    ''' Split-every-N clears split-and-save when it is turned on. A counter of 0 is raised to 1;
    ''' that assignment fires ValueChanged, which copies 1 into DocTypeProps.SplitCount.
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
    ''' The QA folder box and browse button are enabled only while rejects go to QA.
    ''' </summary>
    Private Sub cboxRejectToQA_CheckedChanged(sender As Object, e As EventArgs) Handles cboxRejectToQA.CheckedChanged
        IRSession.RejectToQA = sender.checked
        btnBrowseQAFolder.Enabled = IRSession.RejectToQA
        txtQAFolder.Enabled = IRSession.RejectToQA
    End Sub

    ''' <summary>
    ''' The three option handlers act only when their button becomes checked, so the unchecking
    ''' event of the previous button changes nothing. Sequence sets (SequenceFileName True,
    ''' AppendToExisting False), Append sets the reverse, and Overwrite sets both False.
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
    ''' Clears the project and switches to the auditor tab, then fills the audit tree from the
    ''' privacy audit connection, filtered by the search text and the chosen date.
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
    ''' Lays out the five zone rows from the folder group width and the splitter position. Row 1 is
    ''' computed and rows 2 to 5 copy its widths and left edges. With SplitterDistance 500, the zone
    ''' button sits at 430, the regex button at 464, and the field width is 430 - 72 = 358.
    ''' </summary>
    Private Sub RepositionZoneUI()

        txtBarcodeExtraction.Width = gboxFolder.width - 20
        txtBarcodeType.Width = gboxFolder.Width - 286

        btnSetField1Zone.left = scDTBottom.SplitterDistance - 70
        btnEditZone1Regex.left = scDTBottom.SplitterDistance - 36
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
    ''' Each of these three handlers stores its value in the document type's enhance settings, then
    ''' reruns the test so the preview reflects it. The sliders react on MouseUp, so OCR runs once
    ''' per release and not for every drag step.
    ''' </summary>
    Private Sub chkOCRAdaptive_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRAdaptive.CheckedChanged
        DocTypeProps.enhanceProps.PerformAdaptiveBinarization = sender.checked
        ProcessOCRTest()
    End Sub

    Private Sub sldOCRThreshold_MouseUp(sender As Object, e As EventArgs) Handles sldOCRThreshold.MouseUp
        DocTypeProps.enhanceProps.AdvThreshold = sldOCRThreshold.Value
        ProcessOCRTest()
    End Sub

    Private Sub sldOCRSensitivity_MouseUp(sender As Object, e As EventArgs) Handles sldOCRSensitivity.MouseUp
        DocTypeProps.enhanceProps.AdvSensitivity = sldOCRSensitivity.Value
        ProcessOCRTest()
    End Sub

    ''' <summary>
    ''' Advances the page, stopping at PageCount, and replaces the render. PDFs are rendered at
    ''' IRSession.RenderDPI; other images select the page on the document image and clone it.
    ''' </summary>
    Private Sub btnDocTypeNext_Click(sender As Object, e As EventArgs) Handles btnDocTypeNext.Click
        btnDocTypePrevious.Enabled = True
        If intCurrentPage < CurrentDoc.PageCount Then
            intCurrentPage += 1
        End If
        ' No spaces are added, so page 3 of 10 shows "3of10".
        btnDocTypePage.Text = intCurrentPage.ToString & "of" & CurrentDoc.PageCount.ToString
        btnDocTypePage.Refresh()
        If CurrentDoc.isPDF Then
            _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)
            GDcurrentPDF.SelectPage(intCurrentPage)
            mvarrenderpage = GDcurrentPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True, 0)
        Else
            _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)
            _gdPictureImaging.SelectPage(CurrentDoc.GDImageID, intCurrentPage)
            mvarrenderpage = _gdPictureImaging.CreateClonedGdPictureImage(CurrentDoc.GDImageID)
        End If

        gdviewerminingOverview.DisplayFromGdPictureImage(mvarrenderpage)

        Dim intContainer As Integer

        ' For the blank-page ratio, color or greyscale renders are binarized on a clone first so
        ' only black and white pixels are counted; other renders are counted directly.
        If DocTypeProps.enhanceProps.RemoveBlankPages = True Then

            Dim BlackPixelsBefore As Double
            Dim whitepixels As Double
            If DocTypeProps.PDFColor = True Or DocTypeProps.PDFGreyscale = True Then
                intContainer = _gdPictureImaging.CreateClonedGdPictureImage(mvarrenderpage)
                _gdPictureImaging.ConvertTo1BppSauvola(intContainer, 0.35)
                whitepixels = _gdPictureImaging.CountColor(intContainer, Color.White)
                BlackPixelsBefore = _gdPictureImaging.CountColor(intContainer, Color.Black)
            Else
                whitepixels = _gdPictureImaging.CountColor(mvarrenderpage, Color.White)
                BlackPixelsBefore = _gdPictureImaging.CountColor(mvarrenderpage, Color.Black)
            End If

            If BlackPixelsBefore <= 0 Then
                BlackPixelsBefore = 1
            End If

            ' BPR = (white - black) / white * 100. For example, 900,000 white and 100,000 black
            ' give 88.89, and a nearly all-white page approaches 100.
            Dim ProcessingVal = ((whitepixels - BlackPixelsBefore) / whitepixels) * 100
            ribbonMiningViewer.Text = "Sample File Viewer " & "(BPR:" & ProcessingVal.ToString("##.##") & "%)"

            ribbonMiningViewer.Refresh()
        Else
            ribbonMiningViewer.Text = "Sample File Viewer"
        End If

        If (intCurrentPage < CurrentDoc.PageCount) Then
            btnDocTypeNext.enabled = True
        End If
        ' intContainer is created only in the color/greyscale branch; in the other cases it is
        ' still 0 here.
        _gdPictureImaging.ReleaseGdPictureImage(intContainer)

        ' This block sets the final state of the Next button from the page position, replacing the
        ' enable set just above.
        If (intCurrentPage = CurrentDoc.PageCount) Then
            btnDocTypeNext.enabled = False
            ribbonMiningViewer.Refresh()
        ElseIf intCurrentPage > CurrentDoc.PageCount Then
            intCurrentPage = CurrentDoc.PageCount
            btnDocTypeNext.enabled = False
        Else
            btnDocTypeNext.enabled = True


        End If

        Dim rndFile As String
        rndFile = Temp_Path() & Guid.NewGuid().ToString & ".tif"

        ' The viewer is fitted to height and scrolled to the top for the new page.
        gdviewerminingOverview.SetZoomHeightViewer()
        gdviewerminingOverview.SetVScrollBarPosition(0)
        Dim results As Integer
        ' Barcode mining reads a temp TIFF of the current render. Page slot 1 is cleared first so
        ' values from an earlier page cannot show, and the file is deleted after reading.
        ' DocTypeProps is reloaded from the mining document type here, replacing the in-memory
        ' values set by the handlers above.
        If MiningProps.BarcodeMining Then
            _gdPictureImaging.SaveAsTIFF(mvarrenderpage, rndFile, TiffCompression.TiffCompressionAUTO)
            DocTypeProps = LoadProcessingSettings(MiningProps.DocumentType)
            'process page
            IRServices.PageConfidence(1) = ""
            IRServices(1) = ""
            IRServices.PageBarcodeType(1) = ""
            results = IRServices.ReadBarcodes(rndFile, 1, 1)
            File.Delete(rndFile)
            txtBarcodeConfidence.Text = IRServices.PageConfidence(1)
            txtBarcodeExtraction.Text = IRServices(1)
            txtBarcodeType.Text = IRServices.PageBarcodeType(1)
            displayBarcodeRegionsinViewerFromGDImage(mvarrenderpage, IRServices.PageBarcodePositions(1), IRServices.PageConfidence(1), gdviewerminingOverview)
        End If

        ' With auto-rotate on, orientation is detected on the render using an uppercase-and-digit
        ' whitelist. The angle stays 0 if the OCR engine reports an error. The render is turned
        ' back by the detected angle and a notification is shown before the page's OCR zones are
        ' loaded.
        If MiningProps.TextMining Then
            If DocTypeProps.enhanceProps.AutoRotate = True Then
                Dim OCRAngle As Integer = 0
                _document.ImageId = mvarrenderpage
                SetOcrParameters("ABCDEFGHIJKLMNOPQRSTUVWXYZ1234567890")
                If _gdPictureOcr.GetStat() = GdPictureStatus.OK Then
                    OCRAngle = _gdPictureOcr.GetOrientation()
                End If

                If OCRAngle = 90 Then
                    _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate270FlipNone)
                    popupNotification("   Rotated page " & intCurrentPage.ToString() & " 90 degrees")
                ElseIf OCRAngle = 180 Then
                    _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate180FlipNone)
                    popupNotification("   Rotated page " & intCurrentPage.ToString() & " 180 degrees")
                ElseIf OCRAngle = 270 Then
                    _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate90FlipNone)
                    popupNotification("   Rotated Page " & intCurrentPage.ToString() & " 270 degrees")

                End If
            End If

            LoadOCRZones(MiningProps, intCurrentPage)
        End If

    End Sub

End Class
