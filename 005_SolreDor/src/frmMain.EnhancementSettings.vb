' Event handlers on the main form behind the document-type sample viewer, the enhancement and
' stamping settings, the OCR zone tester and the dashboard tiles. Most handlers copy a control's
' value into the shared DocTypeProps, IndexProps or IRSession settings. Enhancement options then
' call dfLoadEnhancementResults so the preview re-renders, and OCR zone options call
' ProcessOCRTest. Page navigation renders the chosen page into the shared handle mvarRenderPage,
' measures its blank ratio, and runs barcode or text mining on it. The viewer handlers copy one
' viewer's displayed area onto its paired viewer so that both panes show the same region.
Imports GdPicture14


Imports SautinSoft

Imports System.Drawing.Imaging

Imports System.IO

Imports nsoftware.IPWorksSSH

Imports nsoftware.CloudStorage

Imports System.Math

Imports System.Net.Mail

Imports System.Data.OleDb

Imports System.Security.Cryptography

Imports System.ServiceProcess


Imports DevComponents.DotNetBar.Controls

Imports DevComponents.Editors

Imports DevComponents.AdvTree

Imports DevComponents.DotNetBar

Imports GdPicture14.SaveSvgOptions
Imports System.Management


Imports System.Data.SqlClient

Imports RestSharp

Imports Newtonsoft.Json

Imports nsoftware.IPWorksZip

Imports SolreDor.EldaDorLib

Imports Ghostscript.NET

Imports Ghostscript.NET.Rasterizer

Imports Newtonsoft.Json.Linq
Imports System.Runtime.InteropServices
Imports System.Threading.Thread
Imports DevComponents.DotNetBar.SuperGrid
Imports DevComponents.Editors.DateTimeAdv
Imports DevComponents.Tree
Imports DevComponents.TreeGX
Imports SolreDor.frmtestPostViewer
Imports SolreDor.ModuleStartUp
Imports Microsoft.CSharp
Imports System.IO.Compression
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows.Media
Imports DevComponents.DotNetBar.Rendering
Imports DevComponents.Rendering

Imports System.Printing


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


#Region "Private Variables  and Declarations"






    ''' <summary>
    ''' Steps back one page of CurrentDoc and redraws the mining viewer. It then shows the
    ''' blank-page ratio and reruns whichever of barcode and text mining MiningProps has enabled on
    ''' the new page.
    ''' </summary>
    Private Sub btnDocTypePrevious_Click(sender As Object, e As EventArgs) Handles btnDocTypePrevious.Click
        'Display the prior page in the Document Type Viewer
        Try


            Dim BlankRatio As Double
            Dim PageRatio As Double
            Dim totalpixels As Double
            Dim totalBLacks As Double
            Dim blankpixels As Double
            Dim blankRemoveRatio As Double
            Dim filedetails As String
            Dim imageTemp As Integer

            ' The counter stays at 1 or above, so clicking on page 1 only re-renders page 1.
            If intCurrentPage > 1 Then
                intCurrentPage -= 1
            End If

            btnDocTypePage.Text = intCurrentPage.ToString & "of" & CurrentDoc.Pagecount.ToString
            btnDocTypePage.Refresh()
            If CurrentDoc.isPDF = True Then
                ' The previous render is released before mvarRenderPage gets a new handle, so each
                ' click keeps only one page image alive. PDFs are rasterised at the session DPI;
                ' other documents are cloned from the selected page of the loaded multipage image.
                _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)
                GDcurrentPDF.SelectPage(intCurrentPage)
                mvarRenderPage = GDcurrentPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True)
            Else
                _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)
                _gdPictureImaging.SelectPage(CurrentDoc.GDImageID, intCurrentPage)
                mvarrenderpage = _gdPictureImaging.CreateClonedGdPictureImage(CurrentDoc.GDImageID)
            End If

            gdviewerminingOverview.DisplayFromGdPictureImage(mvarrenderpage)

            'Display the ratios of pixels
            If DocTypeProps.enhanceProps.RemoveBlankPages = True Then

                ' Colour and greyscale output is first binarised on a throwaway clone, so that
                ' White and Black counts cover every pixel. Otherwise the rendered page itself is
                ' counted.
                If DocTypeProps.PDFColor = True Or DocTypeProps.PDFGreyscale = True Then
                    imageTemp = _gdPictureImaging.CreateClonedGdPictureImage(mvarRenderPage)
                    _gdPictureImaging.ConvertTo1BppSauvola(imageTemp, 0.35)
                    blankpixels = _gdPictureImaging.CountColor(imageTemp, System.Drawing.Color.White)
                    totalBLacks = _gdPictureImaging.CountColor(imageTemp, System.Drawing.Color.Black)
                Else
                    blankpixels = _gdPictureImaging.CountColor(mvarRenderPage, System.Drawing.Color.White)
                    totalBLacks = _gdPictureImaging.CountColor(mvarRenderPage, System.Drawing.Color.Black)
                End If


                ' A page with no black pixels is counted as having one, which keeps the
                ' subtraction below defined.
                If totalBLacks <= 0 Then totalBLacks = 1

                ' The percentage by which white outnumbers black, relative to white. For example,
                ' 900 white and 100 black gives (900-100)/900*100 = 88.89, shown as "BPR:88.89%".
                blankRemoveRatio = (blankpixels - totalBLacks) / blankpixels * 100
                ribbonMiningViewer.Text = "Sample File Viewer (BPR:" & blankRemoveRatio.ToString("##.##") & "%)"
                ribbonMiningViewer.Refresh()
            Else
                ribbonMiningViewer.Text = "Sample File Viewer"
            End If

            'Close the imagetemp image
            _gdPictureImaging.ReleaseGdPictureImage(imageTemp)

            'enable next button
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

            ' The barcode reader works from a file. A new GUID name keeps one click's TIFF from
            ' overwriting another's; the file is deleted once read.
            Dim barcodefile As String = Temp_Path() & Guid.NewGuid().ToString & ".tif"
            ' The reader works from the saved file and reads page 1 only. Slot 1 of the IRServices
            ' page arrays is cleared first, so a page with no barcode shows empty boxes rather
            ' than the last page's result.
            If MiningProps.BarcodeMining = True Then

                _gdPictureImaging.SaveAsTIFF(mvarrenderpage, barcodefile, TiffCompression.TiffCompressionAUTO)
                ' Settings are reloaded for the mined document type and pushed to the UI before
                ' reading, so any unsaved edits in the settings controls are replaced.
                DocTypeProps = LoadProcessingSettings(MiningProps.DocumentType)
                LoadProcessingSettingsUI()

                IRServices.PageConfidence(1) = ""
                IRServices.Page(1) = ""
                IRServices.PageBarcodeType(1) = ""
                IRServices.ReadBarcodes(barcodefile, 1, 1)
                File.Delete(barcodefile)
                txtBarcodeConfidence.Text = IRServices.PageConfidence(1)
                txtBarcodeExtraction.Text = IRServices.Page(1)
                txtBarcodeType.Text = IRServices.PageBarcodeType(1)

                ' Draws the detected barcode rectangles over the page in the mining viewer, using
                ' the positions and confidence from the read.
                displayBarcodeRegionsinViewerFromGDImage(mvarrenderpage,
                                                         IRServices.PageBarcodePositions(1),
                                                         IRServices.PageConfidence(1),
                                                         gdviewerminingOverview)

                filedetails = "Confidence:" & IRServices.PageConfidence(1) & vbCrLf &
                                            "Barcode:" & IRServices.Page(1) & vbCrLf &
                                            "BarcodeType:" & IRServices.PageBarcodeType(1) & vbCrLf &
                                            "MiningMethod:" & "Barcode"


            End If


            If MiningProps.TextMining = True Then
                SetOCRProperties()

                ' Orientation detection runs on _document.ImageId, so the render handle is
                ' assigned first. The character set is limited to uppercase letters and digits for
                ' this pass.
                If DocTypeProps.enhanceProps.AutoRotate = True Then
                    Dim pageorientation As Integer = 0
                    _document.ImageId = mvarrenderpage
                    SetOcrParameters("ABCDEFGHIJKLMNOPQRSTUVWXYZ1234567890")
                    ' pageorientation is read only when the OCR status is OK. Otherwise it stays 0
                    ' and the page is not rotated.
                    If _gdPictureOCR.GetStat = GdPictureStatus.OK Then
                        pageorientation = _gdPictureOCR.GetOrientation
                    End If
                    ' Each detected angle is undone by rotating the opposite way, so 90 becomes
                    ' Rotate270 and 270 becomes Rotate90. Any other value leaves the page as it
                    ' is.
                    If pageorientation = 90 Then
                        _gdPictureImaging.Rotate(mvarrenderpage, System.Drawing.RotateFlipType.Rotate270FlipNone)

                        popupNotification("   Rotated page " & intCurrentPage.ToString & " 90 degrees")
                    ElseIf pageorientation = 180 Then
                        _gdPictureImaging.Rotate(mvarrenderpage, System.Drawing.RotateFlipType.Rotate180FlipNone)

                        popupNotification("   Rotated page " & intCurrentPage.ToString & " 180 degrees")
                    ElseIf pageorientation = 270 Then
                        _gdPictureImaging.Rotate(mvarrenderpage, System.Drawing.RotateFlipType.Rotate90FlipNone)

                        popupNotification("   Rotated Page " & intCurrentPage.ToString & " 270 degrees")
                    End If


                End If
                ' Zones are loaded after any rotation, so they apply to the upright page.
                LoadOCRZones(MiningProps, intCurrentPage)


            End If
        Catch ex As Exception
            ' Errors are logged at level 1 and shown to the user. Steps already done, such as the
            ' new page and the button states, are kept.
            ModuleComm.WriteLog("btnDocTypePrevious_Click: " & ex.Message, 1)
            popupWarning(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Prepares _gdPictureOCR to read the image in _document.ImageId, so callers must set that id
    ''' first. Both dictionaries stay unloaded, so recognition rests on the character set and the
    ''' small non-dictionary penalties.
    ''' </summary>
    Private Sub SetOcrParameters(charSet As String)
        ' Set the parameters and properties
        'Set up OCR controls
        _gdPictureOCR.SetImage(_document.ImageId)
        _gdPictureOCR.Context = OCRContext.OCRContextDocument

        'increase readability
        _gdPictureOCR.EnableVigorousDespeckle = True


        _gdPictureOCR.LanguageModelPenaltyNonDictWords = 0.15F
        _gdPictureOCR.LanguageModelPenaltyNonFreqDictWords = 0.1F

        ' Language data is read from the "ocr" folder under the application path.
        _gdPictureOCR.ResourceFolder = App_Path() & "ocr"

        _gdPictureOCR.LoadMainDictionary = False

        _gdPictureOCR.LoadFreqWordsDictionary = False

        _gdPictureOCR.EnableOrientationDetection = True
        _gdPictureOCR.EnableSkewDetection = True
        _gdPictureOCR.EnablePreprocessing = False

        ' Dictionaries are reset before English is added, so languages do not pile up over
        ' repeated calls.
        _gdPictureOCR.ResetSelectedDictionaries()
        _gdPictureOCR.AddLanguage(OCRLanguage.OCRLanguageEnglish)


        ' Restricts recognition to the given characters, for example only "A"–"Z" and digits for
        ' the orientation pass.
        _gdPictureOCR.CharacterSet = charSet

        'We will spot only printed text (not handwriting characters)
        _gdPictureOCR.OCRMode = OCRMode.OCRModeText
    End Sub

    Private Sub txtIndexFileNaming_TextChanged(sender As Object, e As EventArgs) Handles txtIndexFileNaming.TextChanged
        ' Updated on every keystroke, so IndexProps always holds the current pattern.
        IndexProps.fileRenameString = CType(txtIndexFileNaming, TextBox).Text

    End Sub


    Private Sub txtBookmarkLayout_TextChanged_1(sender As Object, e As EventArgs) Handles txtBookmarkLayout.TextChanged

        DocTypeProps.bookmarkLayout = txtBookmarkLayout.Text

    End Sub


    ''' <summary>
    ''' Refreshes the dashboard tiles with row counts from the privacy audit database. Each tile is
    ''' written as font-size markup with the count inside.
    ''' </summary>
    Private Sub UpdateTileCounts()

        Try

            Dim thisds As DataSet
            Dim thiscount As Integer

            Dim sourceString As String

            Dim sql As String = "SELECT count(ID) as SearchCount FROM DocsProcessed WHERE STATUS='QC' "

            ' Appended to every query. It is empty here, so each count covers the whole table.
            Dim whereclause = ""

            sourceString = sql + whereclause
            thisds = getDataSet(sourceString, strPrivacyAuditConn, IRSession.AuditDBType)
            ' Only the first query stops the refresh when it returns no table. Every later query
            ' shows 0 instead.
            If thisds.Tables.Count = 0 Then Exit Sub
            thiscount = CInt(thisds.Tables(0).Rows(0).Item("SearchCount"))

            mtQA.Text = "<br/><b><font size=" & Chr(34) & "+8" & Chr(34) & "> " & thiscount.ToString & "</font><br/></b>"


            thisds = getDataSet("SELECT count(ID) as SearchCount FROM DocsProcessed WHERE STATUS='Completed' " + whereclause, strPrivacyAuditConn, IRSession.AuditDBType)
            thiscount = 0
            If thisds.Tables.Count <> 0 Then thiscount = CInt(thisds.Tables(0).Rows(0).Item("SearchCount"))
            ' The Processed tile combines two counts: Completed files on the first line and Split
            ' documents below it.
            mtProcessed.Text = "<b><font size=" & Chr(34) & "+6" & Chr(34) & "> " & thiscount.ToString & " Files</font></b>"
            thisds = getDataSet("SELECT count(ID) as SearchCount FROM DocsProcessed WHERE STATUS='Split' " + whereclause, strPrivacyAuditConn, IRSession.AuditDBType)
            thiscount = 0
            If thisds.Tables.Count <> 0 Then thiscount = CInt(thisds.Tables(0).Rows(0).Item("SearchCount"))
            mtProcessed.Text += "<br/><b><font size=" & Chr(34) & "+5" & Chr(34) & "> " & thiscount.ToString & " Splits</font></b>"

            ' LIKE counts any status that contains "Rejected", not only an exact match.
            thisds = getDataSet("SELECT count(ID) as SearchCount FROM DocsProcessed WHERE STATUS LIKE '%Rejected%' " + whereclause, strPrivacyAuditConn, IRSession.AuditDBType)
            thiscount = 0
            If thisds.Tables.Count <> 0 Then thiscount = CInt(thisds.Tables(0).Rows(0).Item("SearchCount"))
            mtRejects.Text = "<br/><b><font size=" & Chr(34) & "+8" & Chr(34) & "> " & thiscount.ToString & "</font><br/></b>"

            thisds = getDataSet("SELECT count(ID) as SearchCount FROM DocsProcessed WHERE STATUS='Pending' " + whereclause, strPrivacyAuditConn, IRSession.AuditDBType)
            thiscount = 0
            If thisds.Tables.Count <> 0 Then thiscount = CInt(thisds.Tables(0).Rows(0).Item("SearchCount"))
            mtPendingTasks.Text = "<br/><b><font size=" & Chr(34) & "+8" & Chr(34) & "> " & thiscount.ToString & "</font><br/></b>"

            thisds = getDataSet("SELECT count(ID) as SearchCount FROM FileInfractions  " + whereclause, strPrivacyAuditConn, IRSession.AuditDBType)
            thiscount = 0
            If thisds.Tables.Count <> 0 Then thiscount = CInt(thisds.Tables(0).Rows(0).Item("SearchCount"))
            mtPrivacyAudit.Text = "<br/><b><font size=" & Chr(34) & "+4" & Chr(34) & "> " & thiscount.ToString & " Files</font><br/></b>"

        Catch ex As Exception

        End Try

    End Sub

    Private Sub intInputBatchWatchDelay_ValueChanged(sender As Object, e As EventArgs) Handles intInputBatchWatchDelay.ValueChanged

        IRSession.TimerWatchDelay = intInputBatchWatchDelay.Value

    End Sub

    Private Sub intSettingsSmoothingKernel_ValueChanged(sender As Object, e As EventArgs) Handles intSettingsSmoothingKernel.ValueChanged

        ' Like the other enhancement toggles, this stores the value and re-renders the preview
        ' straight away.
        DocTypeProps.enhanceProps.AdvSmoothKernel = sender.value
        dfLoadEnhancementResults()

    End Sub

    Private Sub chkSettingsDeskew_CheckedChanged(sender As Object, e As EventArgs) Handles chkSettingsDeskew.CheckedChanged
        DocTypeProps.enhanceProps.StraightenPage = sender.checked
        dfLoadEnhancementResults()


    End Sub

    Private Sub chkSettingsDespeckle_CheckedChanged(sender As Object, e As EventArgs) Handles chkSettingsDespeckle.CheckedChanged

        DocTypeProps.enhanceProps.RemoveSpeckles = sender.checked
        dfLoadEnhancementResults()

    End Sub

    Private Sub chkPerformAdaptiveCleanup_CheckedChanged(sender As Object, e As EventArgs) Handles chkPerformAdaptiveCleanup.CheckedChanged

        DocTypeProps.enhanceProps.PerformAdaptiveBinarization = sender.checked
        dfLoadEnhancementResults()

    End Sub

    ''' <summary>
    ''' Only the stored value and the label change while the slider moves. The preview re-render
    ''' waits for the MouseUp handler below, so dragging does not rerun enhancement on every step.
    ''' </summary>
    Private Sub sldSettingsDespeckleStrength_ValueChanged(sender As Object, e As EventArgs) Handles sldSettingsDespeckleStrength.ValueChanged


        DocTypeProps.enhanceProps.DespeckleStrength = sldSettingsDespeckleStrength.Value
        lblDespeckleKernel.Text = "Strength:" & DocTypeProps.enhanceProps.DespeckleStrength.ToString

    End Sub


    ''' <summary>
    ''' The control value is in tenths of a percent. For example, 985 is stored as BlankRatio 985
    ''' and shown as "more than 98.5% white."
    ''' </summary>
    Private Sub IntegerInput1_ValueChanged(sender As Object, e As EventArgs) Handles intSettingsBlankPageRatio.ValueChanged

        Dim myvalue As Double
        DocTypeProps.enhanceProps.BlankRatio = intSettingsBlankPageRatio.Value
        myvalue = sender.value
        myvalue = myvalue / 10
        chkSettingsRemoveBlankPages.Text = "Remove Blank Pages" & Chr(13) & Chr(10) & "more than " & myvalue.ToString("###.#") & "% white."

    End Sub

    Private Sub chkPerformDynamicBinarization_CheckedChanged(sender As Object, e As EventArgs) Handles chkPerformDynamicBinarization.CheckedChanged

        DocTypeProps.enhanceProps.PerformAdaptiveBinarization = sender.checked
        dfLoadEnhancementResults()

    End Sub

    Private Sub chkSettingsSimpleThresholding_CheckedChanged(sender As Object, e As EventArgs) Handles chkSettingsSimpleThresholding.CheckedChanged
        ' Simple thresholding replaces the adjustable method, so the sensitivity slider is greyed
        ' out while it is checked.
        sldSettingsSensitivity.Enabled = Not sender.checked
        DocTypeProps.enhanceProps.SimpleThresholding = sender.checked
        dfLoadEnhancementResults()

    End Sub

    Private Sub chkSettingsStampFiles_CheckedChanged(sender As Object, e As EventArgs) Handles chkSettingsStampFiles.CheckedChanged
        DocTypeProps.StampBarcodes = sender.checked

    End Sub

    ''' <summary>
    ''' Completes the despeckle slider change by rendering the result once the mouse is released.
    ''' </summary>
    Private Sub sldSettingsDespeckleStrength_MouseUp(sender As Object, e As MouseEventArgs) Handles sldSettingsDespeckleStrength.MouseUp
        dfLoadEnhancementResults()

    End Sub

    Private Sub chkSettingsStampShowText_CheckedChanged(sender As Object, e As EventArgs) Handles chkSettingsStampShowText.CheckedChanged
        DocTypeProps.StampShowText = sender.checked

    End Sub

    Private Sub chkSettingsDisplayVertical_CheckedChanged_1(sender As Object, e As EventArgs) Handles chkSettingsDisplayVertical.CheckedChanged
        DocTypeProps.StampVertical = sender.checked

    End Sub

    ''' <summary>
    ''' Maps the list position to the stamp symbology name. Index 3, and any other value including
    ''' -1 for no selection, selects "QRcode".
    ''' </summary>
    Private Sub cmbSettingsStampEncoding_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbSettingsStampEncoding.SelectedIndexChanged
        If cmbSettingsStampEncoding.SelectedIndex = 0 Then
            DocTypeProps.StampEncoding = "Code128"
        ElseIf cmbSettingsStampEncoding.SelectedIndex = 1 Then
            DocTypeProps.StampEncoding = "Code39"
        ElseIf cmbSettingsStampEncoding.SelectedIndex = 2 Then
            DocTypeProps.StampEncoding = "Text"
        Else

            DocTypeProps.StampEncoding = "QRcode"
        End If

    End Sub

    Private Sub intInputSettingsStampYPosition_ValueChanged(sender As Object, e As EventArgs) Handles intInputSettingsStampYPosition.ValueChanged

        DocTypeProps.StampYpos = sender.value

    End Sub

    Private Sub intInputSettingsStampxPosition_ValueChanged(sender As Object, e As EventArgs) Handles intInputSettingsStampXPosition.ValueChanged
        DocTypeProps.StampXpos = sender.value

    End Sub

    Private Sub txtSeparatorScript_TextChanged_1(sender As Object, e As EventArgs) Handles txtSeparatorScript.TextChanged
        DocTypeProps.SeparatorSCript = txtSeparatorScript.Text

    End Sub

    ''' <summary>
    ''' Copies the area shown in the before-enhancement viewer onto the after viewer, so both panes
    ''' show the same region. GetDisplayedArea fills the four corners by reference.
    ''' </summary>
    Private Sub GdViewerEnhanceBefore_MouseUp(sender As Object, e As MouseEventArgs) Handles GdViewerEnhanceBefore.MouseUp
        Dim rectX1 As Integer
        Dim rectX2 As Integer
        Dim rectY1 As Integer
        Dim rectY2 As Integer

        GdViewerEnhanceBefore.GetDisplayedArea(rectX1, rectY1, rectX2, rectY2)
        GdViewerEnhanceAfter.ZoomArea(rectX1, rectY1, rectX2, rectY2)

    End Sub

    Private Sub chkSettingsThicken_CheckedChanged(sender As Object, e As EventArgs) Handles chkSettingsThicken.CheckedChanged
        DocTypeProps.enhanceProps.ZoneThickenCharacters = sender.checked
        dfLoadEnhancementResults()

    End Sub

    Private Sub chkSettingsSmoothEdges_CheckedChanged(sender As Object, e As EventArgs) Handles chkSettingsSmoothEdges.CheckedChanged
        DocTypeProps.enhanceProps.ZoneSmoothEdges = sender.checked
        dfLoadEnhancementResults()

    End Sub

    ''' <summary>
    ''' Fills the script box with a filename token. Its TextChanged handler then stores the token in
    ''' DocTypeProps.SeparatorSCript. Any other index leaves the text unchanged.
    ''' </summary>
    Private Sub cmbStampingScript_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbStampingScript.SelectedIndexChanged
        Select Case cmbStampingScript.SelectedIndex
            Case 0
                txtSeparatorScript.Text = "%filename"
            Case 1
                txtSeparatorScript.Text = "%fullpath"
            Case 2
                txtSeparatorScript.Text = "%filepath"
        End Select

    End Sub

    ''' <summary>
    ''' Any click on the main tab control switches to the Help tab.
    ''' </summary>
    Private Sub tabMain_Click(sender As Object, e As EventArgs) Handles tabMain.Click

        Me.tabMain.SelectedTab = Me.TabItemHelp
    End Sub

    Private Sub GdViewerEnhanceBefore_AfterZoomChange() Handles GdViewerEnhanceBefore.AfterZoomChange
        Dim rectX1 As Integer
        Dim rectX2 As Integer
        Dim rectY1 As Integer
        Dim rectY2 As Integer

        GdViewerEnhanceBefore.GetDisplayedArea(rectX1, rectY1, rectX2, rectY2)
        GdViewerEnhanceAfter.ZoomArea(rectX1, rectY1, rectX2, rectY2)

    End Sub

    ''' <summary>
    ''' The chosen folder goes to the text box, the session and QCFolder together. Cancel leaves all
    ''' three unchanged.
    ''' </summary>
    Private Sub btnBrowseQAFolder_Click(sender As Object, e As EventArgs) Handles btnBrowseQAFolder.Click

        Dim result As DialogResult = Me.FolderBrowserDialog1.ShowDialog()


        If (result = System.Windows.Forms.DialogResult.OK) Then
            txtQAFolder.Text = Me.FolderBrowserDialog1.SelectedPath
            IRSession.QAFolder = txtQAFolder.Text
            QCFolder = IRSession.QAFolder
        End If

        Return

    End Sub

    ''' <summary>
    ''' Loads the selected OCR zone. It crops that zone from m_currentImage, shows the crop and runs
    ''' the OCR test on it.
    ''' </summary>
    Private Sub cmbZoneSelector_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbZoneSelector.SelectedIndexChanged
        Try
            ' Zones in MiningProps.Fields are numbered from 1, so list index 0 is zone 1.
            Dim currentZone As Integer = cmbZoneSelector.SelectedIndex + 1
            Dim currentPage As Integer = 1

            mvarSelectedZone = currentZone
            If IsNothing(MiningProps.Fields) Then Exit Sub
            If Not IsNothing(MiningProps.Fields(currentZone).zoneLocation) Then

                Dim zonelocation As String = MiningProps.Fields(currentZone).zoneLocation
                Dim zonex As Integer
                Dim zoney As Integer
                Dim zoneh As Integer
                Dim zonew As Integer
                ' Parses the stored location string into the rectangle and the page it sits on.
                GetZoneLocations(zonelocation, zonex, zoney, zoneh, zonew, currentPage)
                txtOCRSettingsRegex.Text = MiningProps.Fields(currentZone).RegexRule

                ' When the zone sits on a different page from the one selected, anchors are reset
                ' and the location is parsed again before that page is selected.
                If currentPage <> _gdPictureImaging.GetSelectedPage(m_currentImage) Then

                    locGetAnchorPoint(MiningProps, MiningProps.Fields(currentZone).zoneLocation, m_currentImage)

                    'update zone location to the new page.
                    GetZoneLocations(zonelocation, zonex, zoney, zoneh, zonew, currentPage)
                    _gdPictureImaging.SelectPage(m_currentImage, currentPage)
                Else
                    _gdPictureImaging.SelectPage(m_currentImage, currentPage)
                End If

                ' The previous clip is released before a new one replaces it. The clip is also
                ' saved as a CCITT4 TIFF named ocrClip.tif under the application path.
                _gdPictureImaging.ReleaseGdPictureImage(mvarOcrClip)
                mvarOcrClip = _gdPictureImaging.CreateClonedGdPictureImageArea(m_currentImage, zonex, zoney, zoneh, zonew)
                _gdPictureImaging.SaveAsTIFF(mvarOcrClip, (App_Path() & "\ocrClip.tif"), TiffCompression.TiffCompressionCCITT4)

                GdViewerOCROriginal.DisplayFromGdPictureImage(mvarOcrClip)
                GdViewerOCROriginal.SetZoomFitViewer()
            End If


            ' Runs even when the zone has no location, and then tests the clip that was already
            ' loaded.
            ProcessOCRTest()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Zones whose location string does not start with "aocr" (any case) get their anchor offsets
    ''' zeroed. Zones that do start with it keep their current anchors.
    ''' </summary>
    Private Sub locGetAnchorPoint(ByRef inMiningProp As MiningDef, zone1string As String, ImageID As Integer)
        Try


            Dim timerSub = New Stopwatch
            Dim zone1 As Scripting.zoneRegex

            If zone1string.ToLower.StartsWith("aocr") = False Then
                inMiningProp.AnchorLeft = 0
                inMiningProp.AnchorTop = 0
            End If

        Catch ex As Exception
        End Try
    End Sub

    Private Sub chkPreserveProperties_CheckedChanged(sender As Object, e As EventArgs) Handles chkPreserveProperties.CheckedChanged
        IndexProps.PreserveIndexValues = sender.checked


    End Sub

    ''' <summary>
    ''' Mirrors zoom changes in the original OCR clip onto the processed clip, but only while the
    ''' processed viewer reports an OK status.
    ''' </summary>
    Private Sub GdViewerOCROriginal_AfterZoomChange() Handles GdViewerOCROriginal.AfterZoomChange

        Dim rectX1 As Integer
        Dim rectX2 As Integer
        Dim rectY1 As Integer
        Dim rectY2 As Integer

        Try

            GdViewerOCROriginal.GetDisplayedArea(rectX1, rectY1, rectX2, rectY2)
            If GdViewerOCRImageProcessed.GetStat() = GdPictureStatus.OK Then
                GdViewerOCRImageProcessed.ZoomArea(rectX1, rectY1, rectX2, rectY2)
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub GdViewerOCROriginal_ScrollViewer() Handles GdViewerOCROriginal.ScrollViewer
        Dim rectX1 As Integer
        Dim rectX2 As Integer
        Dim rectY1 As Integer
        Dim rectY2 As Integer

        Try

            GdViewerOCROriginal.GetDisplayedArea(rectX1, rectY1, rectX2, rectY2)
            If GdViewerOCRImageProcessed.GetStat() = GdPictureStatus.OK Then
                GdViewerOCRImageProcessed.ZoomArea(rectX1, rectY1, rectX2, rectY2)
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub GdViewerOCRImageProcessed_ScrollViewer() Handles GdViewerOCRImageProcessed.ScrollViewer
        Dim rectX1 As Integer
        Dim rectX2 As Integer
        Dim rectY1 As Integer
        Dim rectY2 As Integer

        Try

            GdViewerOCRImageProcessed.GetDisplayedArea(rectX1, rectY1, rectX2, rectY2)
            If GdViewerOCROriginal.GetStat() = GdPictureStatus.OK Then


            End If
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' The value is stored as BlankPageSize and shown in tenths. For example, 950 appears as "more
    ''' than 95white."
    ''' </summary>
    Private Sub intInputBlankPageRatio_ValueChanged(sender As Object, e As EventArgs)

        Dim invalue As Single = sender.value
        DocTypeProps.enhanceProps.BlankPageSize = invalue
        Dim myvalue As Double

        myvalue = sender.value
        myvalue = myvalue / 10
        chkSettingsRemoveBlankPages.Text = "Remove Blank Pages" & Chr(13) & Chr(10) & "more than " & myvalue.ToString("###.#") & "white."
    End Sub

    Private Sub chkSupressCSVColumns_CheckedChanged(sender As Object, e As EventArgs) Handles chkSupressCSVColumns.CheckedChanged
        DocTypeProps.RemoveCSVHeader = sender.checked
    End Sub

    Private Sub chkSaveCSVFrequency_SelectedIndexChanged(sender As Object, e As EventArgs) Handles chkSaveCSVFrequency.SelectedIndexChanged
        ' The list position itself is stored as the save frequency. It is -1 when nothing is
        ' selected.
        DocTypeProps.SaveCSVFrequency = CType(chkSaveCSVFrequency, ComboBox).SelectedIndex

    End Sub

    ''' <summary>
    ''' Removes the selected zone rectangle from the mining viewer. It also clears the matching
    ''' field's location, characters and regex rule, and blanks its form controls.
    ''' </summary>
    Private Sub btnDocTypeDeleteZone_Click(sender As Object, e As EventArgs) Handles btnDocTypeDeleteZone.Click

        Dim zoneIndex As Integer

        Dim regionExists As Boolean
        Dim regionID As Integer
        zoneIndex = 1
        regionExists = False
        'Determine which rectangle is clicked on

        regionExists = False
        ' Exit For leaves zoneIndex on the first selected region among zones 1 to 5. If none is
        ' selected, the loop ends with regionExists False and the handler returns before zoneIndex
        ' is used.
        For zoneIndex = 1 To 5

            regionExists = gdviewerminingOverview.GetRegionSelected(intRegionIDs(zoneIndex))
            If regionExists = True Then Exit For
        Next
        If regionExists = True Then
            gdviewerminingOverview.RemoveRegionByID(intRegionIDs(zoneIndex))
            MiningProps.Fields(zoneIndex).zoneLocation = ""
            MiningProps.Fields(zoneIndex).ocrChars = ""
            MiningProps.Fields(zoneIndex).RegexRule = ""

        End If
        ' The delete button is disabled whether or not a zone was removed.
        btnDocTypeDeleteZone.Enabled = False
        If regionExists = False Then Exit Sub

        Select Case zoneIndex
            Case 1
                txtSimpleField1.Tag = ""
                lblZone1Regex.Text = ""
            Case 2
                txtSimpleField2.Tag = ""
                lblZone2Regex.Text = ""
            Case 3
                txtSimpleField3.Tag = ""
                lblZone3Regex.Text = ""
            Case 4
                txtSimpleField4.Tag = ""
                lblZone4Regex.Text = ""
            Case 5
                txtSimpleField5.Tag = ""
                lblZone5Regex.Text = ""
        End Select


        MiningProps.Fields(zoneIndex).zoneLocation = ""

    End Sub


    Private Sub chkOCRThickenCharacters_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRThickenCharacters.CheckedChanged


        ' Stores the thicken option and reruns the zone OCR test at once, so the result reflects
        ' it.
        DocTypeProps.enhanceProps.ZoneThickenCharacters = chkOCRThickenCharacters.Checked

        ProcessOCRTest()


    End Sub

    Private Sub chkOCRRemoveGridLines_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRZoneRemoveLines.CheckedChanged

        ' The option is kept in both the OCR settings and the document-type enhancement settings.
        OCRSettings.OCRRemoveGridLines = sender.Checked
        DocTypeProps.enhanceProps.ZoneRemoveLines = sender.Checked

        ProcessOCRTest()


    End Sub

    Private Sub chkExpandOCRTest_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRZoneThicken.CheckedChanged
        DocTypeProps.enhanceProps.ZoneThickenCharacters = chkOCRZoneThicken.Checked
        ProcessOCRTest()
    End Sub

    ''' <summary>
    ''' Bound to Click rather than CheckedChanged, and it does not re-render the preview.
    ''' </summary>
    Private Sub chkSettingsAutoCrop_Click(sender As Object, e As EventArgs) Handles chkSettingsAutoCrop.Click
        DocTypeProps.enhanceProps.AutoCrop = sender.checked
    End Sub

#End Region

End Class
