' Event handlers for the main form's document-type and mining screens. They step the sample viewer
' back one page, measure how blank the page is, read barcodes and detect orientation for OCR, and
' fill the dashboard tiles with counts from the audit database. Most settings controls write
' straight into the shared DocTypeProps, IndexProps or IRSession objects, and many then re-run
' dfLoadEnhancementResults or ProcessOCRTest so the preview shows the new value. Paired GdViewer
' controls are kept on the same displayed area by copying one viewer's visible rectangle into the
' other. The page handle mvarrenderpage and the OCR clip handle mvarOCRClip are shared across
' handlers and are released before each is replaced.
Imports GdPicture14

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Moves the sample viewer back one page and re-renders it into mvarrenderpage. If blank-page
    ''' removal is on, it shows the page's blank ratio, then updates the navigation buttons and,
    ''' depending on MiningProps, runs barcode reading and OCR orientation on the new page. Any
    ''' exception is logged and shown as a warning popup rather than thrown.
    ''' </summary>
    Private Sub btnDocTypePrevious_Click(sender As Object, e As EventArgs) Handles btnDocTypePrevious.Click
        Try
            Dim whitePixels As Double
            Dim blackPixels As Double
            Dim maskClone As Integer
            Dim BlankPageRatio As Double

            ' The page number never drops below 1, so a click on page 1 simply re-renders page 1.
            If intCurrentPage > 1 Then
                intCurrentPage -= 1
            End If
            ' No spaces are added around "of", so page 3 of 10 reads "3of10".
            btnDocTypePage.Text = intCurrentPage.ToString & "of" & CurrentDoc.Pagecount.ToString
            btnDocTypePage.Refresh()
            ' PDFs are rasterised at the session's RenderDPI, while image documents select the
            ' page in the multipage GdPicture image and clone it, so mvarrenderpage is always a
            ' standalone image that this form owns.
            If CurrentDoc.isPDF Then
                ' The previous render is released before the handle is overwritten, so each page
                ' change frees the old image instead of leaking it.
                _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)
                GDcurrentPDF.SelectPage(intCurrentPage)
                mvarrenderpage = GDcurrentPDF.RenderPageToGdPictureImage(CSng(IRSession.RenderDPI), True, 0)
            Else

                _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)
                _gdPictureImaging.SelectPage(CurrentDoc.GDImageID, intCurrentPage)
                mvarrenderpage = _gdPictureImaging.CreateClonedGdPictureImage(CurrentDoc.GDImageID)
            End If


            gdviewerminingOverview.DisplayFromGdPictureImage(mvarrenderpage)
            ' The ratio is only computed and shown in the ribbon title when blank-page removal is
            ' enabled for the document type; otherwise the title reverts to the plain text.
            If DocTypeProps.enhanceProps.RemoveBlankPages = True Then
                If DocTypeProps.PDFColor = True Or DocTypeProps.PDFGreyscale = True Then

                    maskClone = _gdPictureImaging.CreateClonedGdPictureImage(mvarrenderpage)
                    ' Colour and greyscale pages are binarised on a clone with the Sauvola method
                    ' (factor 0.35) so white and black can be counted without altering the
                    ' displayed page.
                    _gdPictureImaging.ConvertTo1BppSauvola(maskClone, CSng(0.35))

                    whitePixels = _gdPictureImaging.CountColor(maskClone, Color.White)
                    blackPixels = _gdPictureImaging.CountColor(maskClone, Color.Black)

                Else
                    whitePixels = _gdPictureImaging.CountColor(maskClone, Color.White)
                    blackPixels = _gdPictureImaging.CountColor(maskClone, Color.Black)
                End If
                ' Black is floored at 1 so a page with no black pixels still gives a finite ratio.
                If blackPixels <= 0 Then blackPixels = 1
                ' Percentage by which white outnumbers black relative to white, e.g. 9000 white
                ' and 1000 black gives (8000 / 9000) * 100 = 88.89, shown as "BPR:88.89%".
                BlankPageRatio = ((whitePixels - blackPixels) / whitePixels) * 100
                ribbonMiningViewer.Text = "Sample File Viewer (BPR:" & BlankPageRatio.ToString("##.##") & "%)"
                ribbonMiningViewer.Refresh()
            Else
                ribbonMiningViewer.Text = "Sample File Viewer"
            End If


            _gdPictureImaging.ReleaseGdPictureImage(maskClone)

            ' Next is re-enabled whenever this is not the last page, and Previous is disabled only
            ' on page 1, so both buttons match the new position.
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


            Dim BarcodeGeneration As Integer

            Dim tmpPath As String

            ' A GUID file name in the temp folder gives each page save its own file, which is
            ' deleted once the barcodes have been read.
            tmpPath = Temp_Path() & System.Guid.NewGuid.ToString & ".tif"
            If MiningProps.BarcodeMining = True Then

                ' The barcode reader works on a file path, so the rendered page is written to TIFF
                ' first. The processing settings for the mining document type are then reloaded,
                ' which replaces the in-memory DocTypeProps and refreshes the settings UI.
                _gdPictureImaging.SaveAsTIFF(mvarrenderpage, tmpPath)
                'if file is a doctype set up processing props from saved DocType
                DocTypeProps = ModuleStartUp.LoadProcessingSettings(MiningProps.DocumentType)
                'Loads the DocTypeProps to UI
                LoadProcessingSettingsUI()


                ' Result slot 1 is cleared before reading so that values from an earlier page are
                ' not shown if this page yields no barcode.
                IRServices.PageConfidence(1) = ""
                IRServices(1) = ""
                IRServices.PageBarcodeType(1) = ""

                BarcodeGeneration = IRServices.ReadBarcodes(tmpPath, 1, 1)
                IO.File.Delete(tmpPath)
                txtBarcodeConfidence.Text = IRServices.PageConfidence(1)
                txtBarcodeExtraction.Text = IRServices(1)
                txtBarcodeType.Text = IRServices.PageBarcodeType(1)

                ' The barcode positions and confidence from slot 1 are drawn as regions over the
                ' rendered page in the overview viewer.
                displayBarcodeRegionsinViewerFromGDImage(mvarrenderpage, IRServices.PageBarcodePositions(1), IRServices.PageConfidence(1), gdviewerminingOverview)

            End If
            If MiningProps.TextMining = True Then
                Dim mvarrotaion As Integer = 0

                SetOCRProperties()

                ' Orientation is detected on the rendered page itself by pointing the shared OCR
                ' document at mvarrenderpage before SetOcrParameters hands that image to the OCR
                ' engine.
                If DocTypeProps.enhanceProps.AutoRotate = True Then
                    _document.ImageId = mvarrenderpage
                    ' Restricting the character set to uppercase letters and digits narrows what
                    ' the engine tries to recognise during orientation detection.
                    SetOcrParameters("ABCDEFGHIJKLMNOPQRSTUVWXYZ1234567890")
                    If _gdPictureOcr.GetStat = GdPictureStatus.OK Then mvarrotaion = _gdPictureOcr.GetOrientation()
                    ' Each detected orientation is undone with the opposite rotation, e.g. a page
                    ' detected at 90 degrees is turned Rotate270FlipNone (270 clockwise), which
                    ' brings it back upright. Any other value, including the default 0 when the
                    ' OCR status is not OK, leaves the page untouched.
                    If mvarrotaion = 90 Then
                        _gdPictureImaging.Rotate(mvarrenderpage, Drawing.RotateFlipType.Rotate270FlipNone)
                        popupNotification("   Rotated page " & intCurrentPage.ToString & " 90 degrees")
                    ElseIf mvarrotaion = 180 Then
                        _gdPictureImaging.Rotate(mvarrenderpage, Drawing.RotateFlipType.Rotate180FlipNone)
                        popupNotification("   Rotated page " & intCurrentPage.ToString & " 180 degrees")

                    ElseIf mvarrotaion = 270 Then
                        _gdPictureImaging.Rotate(mvarrenderpage, Drawing.RotateFlipType.Rotate90FlipNone)
                        popupNotification("   Rotated Page " & intCurrentPage.ToString & " 270 degrees")
                    End If

                End If

                ' OCR zones are loaded for the page now being shown, after any rotation has been
                ' applied.
                LoadOCRZones(MiningProps, intCurrentPage)


            End If

        Catch ex As Exception
            WriteLog("btnDocTypePrevious_Click: " & ex.Message, 1)
            popupWarning(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Configures the shared OCR engine for the image in _document.ImageId, so callers must set
    ''' that id first. It uses document context, vigorous despeckle, English only, text-line mode,
    ''' orientation and skew detection on, built-in preprocessing off and resources from the
    ''' application's "ocr" folder. The engine is restricted to the given character set.
    ''' </summary>
    Private Sub SetOcrParameters(ByVal charSet As String)

        _gdPictureOcr.SetImage(_document.ImageId)

        _gdPictureOcr.Context = GdPicture14.OCRContext.OCRContextDocument
        _gdPictureOcr.EnableVigorousDespeckle = True
        _gdPictureOcr.LanguageModelPenaltyNonDictWords = 0.15F
        _gdPictureOcr.LanguageModelPenaltyNonFreqDictWords = 0.1F
        _gdPictureOcr.ResourceFolder = App_Path() & "ocr"
        ' Neither the main nor the frequent-words dictionary is loaded, so the non-dictionary
        ' penalties of 0.15 and 0.1 set above are applied without a word list to compare against.
        _gdPictureOcr.LoadMainDictionary = False
        _gdPictureOcr.LoadFreqWordsDictionary = False
        _gdPictureOcr.EnableOrientationDetection = True
        _gdPictureOcr.EnableSkewDetection = True
        _gdPictureOcr.EnablePreprocessing = False

        ' Clearing the selected dictionaries first makes English the only language, however the
        ' engine was configured before.
        _gdPictureOcr.ResetSelectedDictionaries()
        _gdPictureOcr.AddLanguage(OCRLanguage.OCRLanguageEnglish)
        _gdPictureOcr.CharacterSet = charSet
        _gdPictureOcr.OCRMode = OCRMode.OCRModeTextLine


    End Sub
    Private Sub txtIndexFileNaming_TextChanged(sender As Object, e As EventArgs) Handles txtIndexFileNaming.TextChanged
        IndexProps.fileRenameString = txtIndexFileNaming.Text
    End Sub

    Private Sub txtBookmarkLayout_TextChanged_1(sender As Object, e As EventArgs) Handles txtBookmarkLayout.TextChanged
        DocTypeProps.bookmarkLayout = txtBookmarkLayout.Text
    End Sub


    ''' <summary>
    ''' Fills the dashboard tiles with record counts from the audit database: QC for the QA tile,
    ''' Completed plus Split for the processed tile, any status containing "Rejected", Pending, and
    ''' all FileInfractions rows. Each count is embedded in HTML-style markup for the tile text. All
    ''' exceptions are swallowed, so a failed query leaves the later tiles showing their old text.
    ''' </summary>
    Private Sub UpdateTileCounts()
        Try


            ' strSortingWhere is appended to every query but stays empty here, so each count
            ' covers the whole table.
            Dim dsSortingCount As New DataSet
            Dim mvarSplitCount As Integer
            Dim drSortingRow As DataRow

            Dim strSQLSortingCount As String
            strSQLSortingCount = "SELECT count(ID) as SearchCount FROM DocsProcessed WHERE STATUS='QC' "
            Dim strSortingWhere As String
            strSortingWhere = ""
            strSQLSortingCount = strSQLSortingCount & strSortingWhere
            dsSortingCount = ModDB.getDataSet(strSQLSortingCount, ModDB.strPrivacyAuditConn, IRSession.AuditDBType)

            ' If the first query returns no table, the method leaves before updating any tile;
            ' later queries instead fall back to a count of 0.
            If dsSortingCount.Tables.Count = 0 Then
                Exit Sub
            End If
            ' A COUNT query always returns exactly one row, which is why Rows(0) is read without a
            ' row check.
            drSortingRow = dsSortingCount.Tables(0).Rows(0)
            mvarSplitCount = drSortingRow("SearchCount")
            mtQA.Text = "<br/><b><font size=" & Chr(34) & "+8" & Chr(34) & "> " & mvarSplitCount.ToString & "</font><br/></b>"

            strSQLSortingCount = "SELECT count(ID) as SearchCount FROM DocsProcessed WHERE STATUS='Completed' "
            strSQLSortingCount = strSQLSortingCount & strSortingWhere
            dsSortingCount = ModDB.getDataSet(strSQLSortingCount, ModDB.strPrivacyAuditConn, IRSession.AuditDBType)
            mvarSplitCount = 0
            If dsSortingCount.Tables.Count <> 0 Then
                drSortingRow = dsSortingCount.Tables(0).Rows(0)
                mvarSplitCount = drSortingRow("SearchCount")
            End If
            ' The processed tile is built in two steps: Completed files here, then a second line
            ' for Split records appended below.
            mtProcessed.Text = "<b><font size=" & Chr(34) & "+6" & Chr(34) & "> " & mvarSplitCount.ToString & " Files</font></b>"

            strSQLSortingCount = "SELECT count(ID) as SearchCount FROM DocsProcessed WHERE STATUS='Split' "
            strSQLSortingCount = strSQLSortingCount & strSortingWhere
            dsSortingCount = ModDB.getDataSet(strSQLSortingCount, ModDB.strPrivacyAuditConn, IRSession.AuditDBType)
            mvarSplitCount = 0
            If dsSortingCount.Tables.Count <> 0 Then
                drSortingRow = dsSortingCount.Tables(0).Rows(0)
                mvarSplitCount = drSortingRow("SearchCount")
            End If
            mtProcessed.Text = mtProcessed.Text & "<br/><b><font size=" & Chr(34) & "+5" & Chr(34) & "> " & mvarSplitCount.ToString & " Splits</font></b>"

            ' LIKE with wildcards on both sides counts any status that contains "Rejected"
            ' anywhere, not just an exact match.
            strSQLSortingCount = "SELECT count(ID) as SearchCount FROM DocsProcessed WHERE STATUS LIKE '%Rejected%' "
            strSQLSortingCount = strSQLSortingCount & strSortingWhere
            dsSortingCount = ModDB.getDataSet(strSQLSortingCount, ModDB.strPrivacyAuditConn, IRSession.AuditDBType)
            mvarSplitCount = 0
            If dsSortingCount.Tables.Count <> 0 Then
                drSortingRow = dsSortingCount.Tables(0).Rows(0)
                mvarSplitCount = drSortingRow("SearchCount")
            End If
            mtRejects.Text = "<br/><b><font size=" & Chr(34) & "+8" & Chr(34) & "> " & mvarSplitCount.ToString & "</font><br/></b>"

            strSQLSortingCount = "SELECT count(ID) as SearchCount FROM DocsProcessed WHERE STATUS='Pending' "
            strSQLSortingCount = strSQLSortingCount & strSortingWhere
            dsSortingCount = ModDB.getDataSet(strSQLSortingCount, ModDB.strPrivacyAuditConn, IRSession.AuditDBType)
            mvarSplitCount = 0
            If dsSortingCount.Tables.Count <> 0 Then
                drSortingRow = dsSortingCount.Tables(0).Rows(0)
                mvarSplitCount = drSortingRow("SearchCount")
            End If
            mtPendingTasks.Text = "<br/><b><font size=" & Chr(34) & "+8" & Chr(34) & "> " & mvarSplitCount.ToString & "</font><br/></b>"

            ' Infractions are counted over the whole FileInfractions table, with no status filter.
            strSQLSortingCount = "SELECT count(ID) as SearchCount FROM FileInfractions  "
            strSQLSortingCount = strSQLSortingCount & strSortingWhere
            dsSortingCount = ModDB.getDataSet(strSQLSortingCount, ModDB.strPrivacyAuditConn, IRSession.AuditDBType)
            mvarSplitCount = 0
            If dsSortingCount.Tables.Count <> 0 Then
                drSortingRow = dsSortingCount.Tables(0).Rows(0)
                mvarSplitCount = drSortingRow("SearchCount")
            End If
            mtPrivacyAudit.Text = "<br/><b><font size=" & Chr(34) & "+4" & Chr(34) & "> " & mvarSplitCount.ToString & " Files</font><br/></b>"
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The batch-watch timer delay is stored on the session directly from the input control.
    ''' </summary>
    Private Sub intInputBatchWatchDelay_ValueChanged(sender As Object, e As EventArgs) Handles intInputBatchWatchDelay.ValueChanged
        IRSession.TimerWatchDelay = intInputBatchWatchDelay.Value

    End Sub

    ''' <summary>
    ''' The enhancement handlers below share one pattern: write the control's value into
    ''' DocTypeProps.enhanceProps, then call dfLoadEnhancementResults to refresh the preview. sender
    ''' is late-bound, so .value and .checked are resolved at run time.
    ''' </summary>
    Private Sub intSettingsSmoothingKernel_ValueChanged(sender As Object, e As EventArgs) Handles intSettingsSmoothingKernel.ValueChanged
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
    ''' Only the property and the label change here; the preview is re-run by the slider's MouseUp
    ''' handler, not on each value step.
    ''' </summary>
    Private Sub sldSettingsDespeckleStrength_ValueChanged(sender As Object, e As EventArgs) Handles sldSettingsDespeckleStrength.ValueChanged
        DocTypeProps.enhanceProps.DespeckleStrength = sldSettingsDespeckleStrength.Value
        lblDespeckleKernel.Text = "Strength:" & DocTypeProps.enhanceProps.DespeckleStrength.ToString
    End Sub


    ''' <summary>
    ''' The control holds the ratio in tenths of a percent, e.g. a value of 955 is stored as
    ''' BlankRatio 955 and shown as "more than 95.5% white.".
    ''' </summary>
    Private Sub IntegerInput1_ValueChanged(sender As Object, e As EventArgs) Handles intSettingsBlankPageRatio.ValueChanged
        DocTypeProps.enhanceProps.BlankRatio = intSettingsBlankPageRatio.Value
        Dim BlankRatio As Double = sender.value
        BlankRatio = BlankRatio / 10
        chkSettingsRemoveBlankPages.Text = "Remove Blank Pages" & vbCrLf & "more than " & BlankRatio.ToString("###.#") & "% white."

    End Sub

    ''' <summary>
    ''' This handler and chkPerformAdaptiveCleanup write the same PerformAdaptiveBinarization flag,
    ''' so whichever box changed last decides its value.
    ''' </summary>
    Private Sub chkPerformDynamicBinarization_CheckedChanged(sender As Object, e As EventArgs) Handles chkPerformDynamicBinarization.CheckedChanged
        DocTypeProps.enhanceProps.PerformAdaptiveBinarization = sender.checked
        dfLoadEnhancementResults()
    End Sub

    Private Sub chkSettingsSimpleThresholding_CheckedChanged(sender As Object, e As EventArgs) Handles chkSettingsSimpleThresholding.CheckedChanged
        ' The sensitivity slider is disabled whenever simple thresholding is checked and enabled
        ' again when it is cleared.
        sldSettingsSensitivity.Enabled = (Not sender.checked)
        DocTypeProps.enhanceProps.SimpleThresholding = sender.checked
        dfLoadEnhancementResults()
    End Sub

    Private Sub chkSettingsStampFiles_CheckedChanged(sender As Object, e As EventArgs) Handles chkSettingsStampFiles.CheckedChanged
        DocTypeProps.StampBarcodes = sender.checked
    End Sub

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
    ''' Indexes 0 to 2 map to Code128, Code39 and Text; any other index, including -1 when nothing
    ''' is selected, stores "QRcode".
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
    ''' Copies the before-viewer's visible rectangle into the after-viewer so both enhancement
    ''' previews show the same region.
    ''' </summary>
    Private Sub GdViewerEnhanceBefore_MouseUp(sender As Object, e As MouseEventArgs) Handles GdViewerEnhanceBefore.MouseUp
        Dim mvartop As Integer
        Dim mvarleft As Integer
        Dim mvarwidth As Integer
        Dim mvarheight As Integer
        GdViewerEnhanceBefore.GetDisplayedArea(mvarleft, mvartop, mvarwidth, mvarheight)
        GdViewerEnhanceAfter.ZoomArea(mvarleft, mvartop, mvarwidth, mvarheight)
    End Sub


    ''' <summary>
    ''' ZoneThickenCharacters is also written by chkOCRThickenCharacters and chkOCRZoneThicken, so
    ''' the last of these boxes changed wins.
    ''' </summary>
    Private Sub chkSettingsThicken_CheckedChanged(sender As Object, e As EventArgs) Handles chkSettingsThicken.CheckedChanged
        DocTypeProps.enhanceProps.ZoneThickenCharacters = sender.checked
        dfLoadEnhancementResults()
    End Sub

    Private Sub chkSettingsSmoothEdges_CheckedChanged(sender As Object, e As EventArgs) Handles chkSettingsSmoothEdges.CheckedChanged
        DocTypeProps.enhanceProps.ZoneSmoothEdges = sender.checked
        dfLoadEnhancementResults()
    End Sub

    ''' <summary>
    ''' Picks a preset placeholder for the separator script. Setting the text box fires its
    ''' TextChanged handler, which stores the value in DocTypeProps.SeparatorSCript. Indexes outside
    ''' 0 to 2 leave the text unchanged.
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
    ''' Any click on the main tab strip switches the selection to the Help tab.
    ''' </summary>
    Private Sub tabMain_Click(sender As Object, e As EventArgs) Handles tabMain.Click
        tabMain.SelectedTab = TabItemHelp
    End Sub


    ''' <summary>
    ''' Keeps the after-viewer on the same displayed area as the before-viewer whenever the
    ''' before-viewer's zoom changes.
    ''' </summary>
    Private Sub GdViewerEnhanceBefore_AfterZoomChange() Handles GdViewerEnhanceBefore.AfterZoomChange
        Dim mvartop As Integer
        Dim mvarleft As Integer
        Dim mvarwidth As Integer
        Dim mvarheight As Integer
        GdViewerEnhanceBefore.GetDisplayedArea(mvarleft, mvartop, mvarwidth, mvarheight)
        GdViewerEnhanceAfter.ZoomArea(mvarleft, mvartop, mvarwidth, mvarheight)

    End Sub


    ''' <summary>
    ''' A confirmed folder choice is written to the text box, the session's QAFolder and QCFolder;
    ''' cancelling changes nothing.
    ''' </summary>
    Private Sub btnBrowseQAFolder_Click(sender As Object, e As EventArgs) Handles btnBrowseQAFolder.Click
        If FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then
            txtQAFolder.Text = FolderBrowserDialog1.SelectedPath
            IRSession.QAFolder = txtQAFolder.Text
            QCFolder = IRSession.QAFolder
        End If
    End Sub

    ''' <summary>
    ''' Shows the selected OCR zone: it parses the zone's location string, moves the working image
    ''' to the zone's page, and clips that area into mvarOCRClip for display. It then runs
    ''' ProcessOCRTest. Exceptions are swallowed.
    ''' </summary>
    Private Sub cmbZoneSelector_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbZoneSelector.SelectedIndexChanged
        Try

            Dim zoneLeft As Integer
            Dim zoneTop As Integer
            Dim zoneWidth As Integer
            Dim zoneheight As Integer
            Dim pageNum As Integer



            ' Combo indexes are 0-based while MiningProps.Fields is addressed from 1, so index 0
            ' selects field 1.
            Dim Field As Integer = cmbZoneSelector.SelectedIndex + 1
            pageNum = 1
            ' mvarselectedzone is updated before the null checks, so it holds the new field even
            ' when the method exits early.
            mvarselectedzone = Field


            ' Without any fields there is nothing to display, and the method leaves before
            ' ProcessOCRTest runs.
            If IsNothing(MiningProps.Fields) Then Exit Sub

            If IsNothing(MiningProps.Fields(Field).zoneLocation) = False Then

                Dim zoneString As String = MiningProps.Fields(Field).zoneLocation
                GetZoneLocations(zoneString, zoneLeft, zoneTop, zoneWidth, zoneheight, pageNum)
                txtOCRSettingsRegex.Text = (MiningProps.Fields(Field).RegexRule)

                ' When the zone lies on a different page from the one selected, the anchor point
                ' is recomputed and the zone string parsed again before that page is selected.
                If Not pageNum = _gdPictureImaging.GetSelectedPage(m_currentImage) Then
                    locGetAnchorPoint(MiningProps, MiningProps.Fields(Field).zoneLocation, m_currentImage)
                    GetZoneLocations(zoneString, zoneLeft, zoneTop, zoneWidth, zoneheight, pageNum)
                    _gdPictureImaging.SelectPage(m_currentImage, pageNum)
                Else
                    _gdPictureImaging.SelectPage(m_currentImage, pageNum)
                End If

                ' The previous clip is released before the handle is replaced, so repeated
                ' selections do not accumulate images.
                _gdPictureImaging.ReleaseGdPictureImage(mvarOCRClip)

                mvarOCRClip = _gdPictureImaging.CreateClonedGdPictureImageArea(m_currentImage, zoneLeft, zoneTop, zoneWidth, zoneheight)
                ' The clip is also written to ocrClip.tif in the application folder as a CCITT
                ' Group 4 TIFF.
                _gdPictureImaging.SaveAsTIFF(mvarOCRClip, App_Path() & "\ocrClip.tif", TiffCompression.TiffCompressionCCITT4)
                GdViewerOCROriginal.DisplayFromGdPictureImage(mvarOCRClip)
                GdViewerOCROriginal.SetZoomFitViewer()

            End If

            ' The OCR test runs even when the selected field has no zone location, provided Fields
            ' exists.
            ProcessOCRTest()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' For zone strings that do not begin with "aocr" (case-insensitive), the anchor offsets on the
    ''' passed MiningDef are reset to zero. Any exception is swallowed.
    ''' </summary>
    Private Sub locGetAnchorPoint(ByRef inMiningProp As MiningDef, zone1string As String, ImageID As Integer)
        Try
            Dim anchorLeft As Integer = 0
            Dim AnchorTop As Integer = 0
            Dim stopwatchocr As New System.Diagnostics.Stopwatch
            Dim mvarocrtextline As String = ""
            If zone1string.ToLower.StartsWith("aocr") Then


            Else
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
    ''' Mirrors the original OCR viewer's zoom onto the processed viewer, but only when the
    ''' processed viewer reports an OK status, so an empty viewer is left alone. Errors are ignored.
    ''' </summary>
    Private Sub GdViewerOCROriginal_AfterZoomChange() Handles GdViewerOCROriginal.AfterZoomChange
        Dim mvartop As Integer
        Dim mvarleft As Integer
        Dim mvarwidth As Integer
        Dim mvarheight As Integer
        Try
            GdViewerOCROriginal.GetDisplayedArea(mvarleft, mvartop, mvarwidth, mvarheight)
            If GdViewerOCRImageProcessed.GetStat = GdPictureStatus.OK Then
                GdViewerOCRImageProcessed.ZoomArea(mvarleft, mvartop, mvarwidth, mvarheight)

            End If

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Same area mirroring as the zoom handler, triggered when the original OCR viewer scrolls.
    ''' </summary>
    Private Sub GdViewerOCROriginal_ScrollViewer() Handles GdViewerOCROriginal.ScrollViewer
        Dim mvartop As Integer
        Dim mvarleft As Integer
        Dim mvarwidth As Integer
        Dim mvarheight As Integer
        Try
            GdViewerOCROriginal.GetDisplayedArea(mvarleft, mvartop, mvarwidth, mvarheight)
            If GdViewerOCRImageProcessed.GetStat = GdPictureStatus.OK Then
                GdViewerOCRImageProcessed.ZoomArea(mvarleft, mvartop, mvarwidth, mvarheight)

            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub GdViewerOCRImageProcessed_ScrollViewer() Handles GdViewerOCRImageProcessed.ScrollViewer
        Dim mvartop As Integer
        Dim mvarleft As Integer
        Dim mvarwidth As Integer
        Dim mvarheight As Integer
        Try
            GdViewerOCRImageProcessed.GetDisplayedArea(mvarleft, mvartop, mvarwidth, mvarheight)
            If GdViewerOCROriginal.GetStat = GdPictureStatus.OK Then
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub intInputBlankPageRatio_ValueChanged(sender As Object, e As EventArgs)
        DocTypeProps.enhanceProps.BlankPageSize = CSng(sender.value)
        Dim BlankRatio As Double = sender.value
        BlankRatio = BlankRatio / 10
        chkSettingsRemoveBlankPages.Text = "Remove Blank Pages" & vbCrLf & "more than " & BlankRatio.ToString("###.#") & "white."
    End Sub


    ''' <summary>
    ''' Checking the box sets RemoveCSVHeader on the document type.
    ''' </summary>
    Private Sub chkSupressCSVColumns_CheckedChanged(sender As Object, e As EventArgs) Handles chkSupressCSVColumns.CheckedChanged
        DocTypeProps.RemoveCSVHeader = sender.checked
    End Sub

    ''' <summary>
    ''' The combo's index itself is stored as the CSV save frequency, so the item order in the list
    ''' defines what each value means.
    ''' </summary>
    Private Sub chkSaveCSVFrequency_SelectedIndexChanged(sender As Object, e As EventArgs) Handles chkSaveCSVFrequency.SelectedIndexChanged
        DocTypeProps.SaveCSVFrequency = chkSaveCSVFrequency.SelectedIndex
    End Sub

    ''' <summary>
    ''' Removes the first selected zone region from the overview viewer and clears that field's
    ''' location, OCR characters and regex, together with the matching text box tag and regex label.
    ''' The delete button is disabled afterwards whether or not a zone was found.
    ''' </summary>
    Private Sub btnDocTypeDeleteZone_Click(sender As Object, e As EventArgs) Handles btnDocTypeDeleteZone.Click
        Dim intSelectedZone As Integer = 1
        Dim blnzoneselected As Boolean
        ' Regions 1 to 5 are checked in order and the loop stops at the first selected one; if
        ' none is selected the counter ends at 6, but the flag stays False, so nothing is removed.
        Do

            blnzoneselected = gdviewerminingOverview.GetRegionSelected(intRegionIDs(intSelectedZone))
            If blnzoneselected Then Exit Do
            intSelectedZone += 1
        Loop Until intSelectedZone > 5
        If blnzoneselected Then

            gdviewerminingOverview.RemoveRegionByID(intRegionIDs(intSelectedZone))
            MiningProps.Fields(intSelectedZone).zoneLocation = ""
            MiningProps.Fields(intSelectedZone).ocrChars = ""
            MiningProps.Fields(intSelectedZone).RegexRule = ""

        End If
        btnDocTypeDeleteZone.Enabled = False
        If Not blnzoneselected Then Exit Sub

        Select Case intSelectedZone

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

        MiningProps.Fields(intSelectedZone).zoneLocation = ""
    End Sub

    ''' <summary>
    ''' Writes the shared ZoneThickenCharacters flag and re-runs the OCR test so the processed clip
    ''' reflects it.
    ''' </summary>
    Private Sub chkOCRThickenCharacters_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRThickenCharacters.CheckedChanged
        DocTypeProps.enhanceProps.ZoneThickenCharacters = chkOCRThickenCharacters.Checked
        ProcessOCRTest()
    End Sub

    ''' <summary>
    ''' The grid-line choice is stored in both OCRSettings and the document type's enhancement
    ''' settings before the OCR test is re-run.
    ''' </summary>
    Private Sub chkOCRRemoveGridLines_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRZoneRemoveLines.CheckedChanged
        OCRSettings.OCRRemoveGridLines = sender.Checked
        DocTypeProps.enhanceProps.ZoneRemoveLines = sender.Checked
        ProcessOCRTest()
    End Sub

    Private Sub chkExpandOCRTest_CheckedChanged(sender As Object, e As EventArgs) Handles chkOCRZoneThicken.CheckedChanged
        DocTypeProps.enhanceProps.ZoneThickenCharacters = chkOCRZoneThicken.Checked
        ProcessOCRTest()

    End Sub


End Class
