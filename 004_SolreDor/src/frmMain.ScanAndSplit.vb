Imports System.ComponentModel
Imports System.IO

Imports System.Xml.Serialization

Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Rendering
Imports DevComponents.DotNetBar.Controls
Imports DevComponents.DotNetBar.Docking

Imports GdPicture14
Imports DevComponents.Tree
Imports DevComponents.Editors
Imports SolreDor.EldaDorLib

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private m_splitTifPath As String = ""
    Private m_splitPageCount As Integer



#Region "Scanning Routines"


    Private Sub BtnDocScan_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDocScan.Click
        Dim iPages As Integer
        Try
            Me.Cursor = Cursors.WaitCursor
            popupNotification("Starting Document Scanner")
            Dim strRet As String = GetScannedFile()

            ' This handler is also invoked with the insert buttons as sender. Only the scan button
            ' itself clears blnIndexingTree.
            If sender Is btnDocScan Then
                blnIndexingTree = False
            Else : blnIndexingTree = True
            End If

            If strRet <> "" Then
                Dim ext As String
                Dim docType As String = ""
                ext = Temp_Path() & Path.GetFileNameWithoutExtension(strRet) & ".pdf"
                CurrentDoc.DocPassword = ""
                CurrentDoc.BookMarkCount = 0
                If OpenFileDialog1.FileName <> "" Then MyLastFolder = System.IO.Path.GetDirectoryName(OpenFileDialog1.FileName)


                'Insert image into flex doc as a new document
                Select Case Path.GetExtension(strRet).ToUpper

                    ' Bitmaps are converted to a PDF in the temp folder at the session render DPI.
                    ' strRet then points at that PDF, so the rest of the routine only ever loads
                    ' PDFs.
                    Case ".TIF", ".TIFF", ".JPG", ".JPEG", ".PNG" ' Convert bitmaps to pdf prior to inserting into the flex doc
                        docType = "image"
                        Me.Cursor = Cursors.WaitCursor
                        IRServices.ConvertImageToPDF(strRet, ext, IRSession.RenderDPI, iPages)
                        strRet = ext
                    Case ".PDF"
                        Dim gdPDF As New GdPicture14.GdPicturePDF()
                        gdPDF.LoadFromFile(strRet, False)
                        gdPDF.GetStat()
                        ' For an encrypted PDF the insert is abandoned unless the password prompt
                        ' succeeds.
                        If gdPDF.IsEncrypted() AndAlso Not GetPassword3Tries(gdPDF) Then
                            Me.Cursor = Cursors.Default
                            Exit Sub
                        End If
                        docType = GetDocType(gdPDF)
                        gdPDF.CloseDocument()
                        gdPDF.Dispose()
                        Me.Cursor = Cursors.WaitCursor
                    ' Other extensions keep docType empty and are loaded as scanned.
                    Case Else

                End Select

                '*****beginning of new insert logic
                If sender Is btnDocInsertBefore Then
                    LoadFiletoPages(strRet, docType, selectedPage)
                    AddNewTreeItem(strRet, docType)
                Else : If sender Is btnDocInsertAfter Then
                        LoadFiletoPages(strRet, docType, selectedPage + 1)
                        AddNewTreeItem(strRet, docType)
                    Else
                        LoadFiletoPages(strRet, docType, 0)
                        AddNewTreeItem(strRet, docType)
                    End If
                End If
                tabMain.SelectedTab = TabItemPages2
                ExpandMenuPanel()
                refreshSizerLimit()
                DocumentChanged = True
            End If
            Me.Cursor = Cursors.Default
        Catch ex As Exception
            ' A failure restores the cursor and shows the error.
            Me.Cursor = Cursors.Default
            MsgBox(ex.Message)
        End Try


    End Sub

    Private Function GetScannedFile() As String ' called by scanbutton_click  to preview and select pages to image & add to current PDF file
        Dim vPageCount As Integer
        'needs a non-modal form here, but for the time being this will work just fine
        Dim iPages As Integer = 0
        Dim pgImage As Integer

        ' Logging only covers scanner initialisation. It is stopped before acquisition starts.
        If ScannerProps.TwainLogging Then _gdPictureImaging.TwainLogStart(App_Path() & "EldaDor_twain.log")
        If Not initScanner() Then
            popupWarning("Problem initializing the scanner")
            Return ""
        End If

        _gdPictureImaging.TwainLogStop()

        Dim gImage As Integer
        Dim DestinationFile As String = "[date]-[Time]"
        DestinationFile = GetOutputString(DestinationFile, "", "", "", False, "1")
        ' The expanded date can contain "/", which would turn the name into a subfolder path.
        DestinationFile = Temp_Path() & "\" & Replace(DestinationFile, "/", "")
        ' Rollback JPEGs share the scan's base name with a per-page suffix, for example
        ' Rollback\<name>-pg2.jpg.
        Dim RollbackBasepath As String = App_Path() & "Rollback" & "\" & Path.GetFileNameWithoutExtension(DestinationFile)

        ' "gray" and "grey" are both accepted, and the radio button writes "grey". Rollback scans
        ' 8-bit gray so the gray JPEG copies keep detail, and each page is then converted to 1 bpp
        ' for the TIFF. Any unknown mode scans 1-bit black and white.
        If ScannerProps.Mode = "color" Then
            _gdPictureImaging.TwainSetPixelType(GdPicture14.TwainPixelType.TWPT_RGB)
            _gdPictureImaging.TwainSetBitDepth(8)
        ElseIf ScannerProps.Mode = "gray" Or ScannerProps.Mode = "grey" Then
            _gdPictureImaging.TwainSetPixelType(GdPicture14.TwainPixelType.TWPT_GRAY)
            _gdPictureImaging.TwainSetBitDepth(8)
        ElseIf ScannerProps.Mode = "rollback" Then
            _gdPictureImaging.TwainSetPixelType(GdPicture14.TwainPixelType.TWPT_GRAY)
            _gdPictureImaging.TwainSetBitDepth(8)
        Else
            _gdPictureImaging.TwainSetPixelType(TwainPixelType.TWPT_BW)

            _gdPictureImaging.TwainSetBitDepth(1)
        End If

        _gdPictureImaging.TwainSetResolution(ScannerProps.ScanResolution)

        _gdPictureImaging.TwainSetAutoFeed(True)

        _gdPictureImaging.TwainSetAutoScan(True)
        ' Every format except "jpg" is scanned to TIFF. PDF and OCR output are produced later from
        ' that TIFF.
        If ScannerProps.Format = "pdf" Then
            DestinationFile = DestinationFile & ".tif"
        Else
            If ScannerProps.Format = "ocr" Then
                DestinationFile = DestinationFile & ".tif"
            Else
                If ScannerProps.Format = "jpg" Then
                    DestinationFile = DestinationFile & ".jpg"
                Else
                    DestinationFile = DestinationFile & ".tif"
                End If

            End If

        End If
        If ScannerProps.Duplex Then
            _gdPictureImaging.TwainEnableDuplex(True)
        Else
            _gdPictureImaging.TwainEnableDuplex(False)
        End If

        _gdPictureImaging.TwainSetIndicators(False)
        ' With an empty hopper nothing is acquired. The caller treats the empty string as "no
        ' scan" and inserts nothing.
        If Not (_gdPictureImaging.TwainIsFeederLoaded) Then
            popupWarning("Warning, no paper detected in the input hopper")
            Return ""
        End If
        If _gdPictureImaging.TwainIsDeviceOnline Then
            ' Under the TWAIN state model, states above 5 mean the source still holds transfers.
            ' The loop acquires pages until the feeder is exhausted.
            Do
                Try
                    'Scan the image
                    gImage = _gdPictureImaging.TwainAcquireToGdPictureImage(Me.Handle)

                    WriteLog("Acquired Image as " & gImage.ToString, 1)
                    If _gdPictureImaging.GetBitDepth(gImage) = 2 Then
                        _gdPictureImaging.CropWhiteBorders(gImage, 99, 0)
                    End If
                    ' An image ID of 0 means the transfer produced nothing. The whole scan is
                    ' abandoned.
                    If gImage = 0 Then
                        If iPages > 0 Then
                            _gdPictureImaging.TiffCloseMultiPageFile(pgImage)
                            _gdPictureImaging.ReleaseGdPictureImage(pgImage)
                            If m_currentImage = pgImage Then m_currentImage = 0
                        End If
                        Return ""
                    End If

                    'Test the number of pages being scanned against pages to accept before deciding to save it...
                    iPages = iPages + 1
                    ' The first page's image handle becomes the multipage file handle. Every later
                    ' page is appended to pgImage, and the file stays open until
                    ' TiffCloseMultiPageFile.
                    If iPages = 1 Then
                        pgImage = gImage
                        'If the first page, then save the image as a TIFF
                        If ScannerProps.Mode = "grey" Or ScannerProps.Mode = "gray" Then
                            _gdPictureImaging.TiffSaveAsMultiPageFile(pgImage, DestinationFile)
                        ElseIf ScannerProps.Mode = "color" Then
                            If ScannerProps.Format = "jpg" Then
                                _gdPictureImaging.SaveAsJPEG(pgImage, DestinationFile, 80)
                            Else
                                _gdPictureImaging.TiffSaveAsMultiPageFile(pgImage, DestinationFile)
                            End If
                            m_currentImage = pgImage

                        ElseIf ScannerProps.Mode = "rollback" Then
                            'Save page to the rollback directory
                            _gdPictureImaging.SaveAsJPEG(pgImage, RollbackBasepath & "-pg" & iPages & ".jpg", 80)
                            _gdPictureImaging.ConvertTo1Bpp(pgImage)
                            gImage = _gdPictureImaging.CreateClonedGdPictureImage(pgImage)
                            m_currentImage = _gdPictureImaging.TiffSaveAsMultiPageFile(pgImage, DestinationFile)
                        Else
                            If ScannerProps.RemoveBlankPages Then
                                Dim colorWhite As Color = Color.White
                                Dim colorBlack As Color = Color.Black
                                Dim totalWhitePixels As Double = _gdPictureImaging.CountColor(gImage, colorWhite)
                                Dim totalBlackPixels As Double = _gdPictureImaging.CountColor(gImage, colorBlack)
                                ' This is the white to black pixel ratio, for example 990,000 /
                                ' 10,000 = 99. The page is kept only when the ratio is below
                                ' BlankPageSize. With no black pixels the ratio is Infinity or
                                ' NaN, the comparison is False, and the page is dropped.
                                Dim pixelRatio = totalWhitePixels / totalBlackPixels
                                If pixelRatio < ScannerProps.BlankPageSize Then
                                    _gdPictureImaging.TiffSaveAsMultiPageFile(pgImage, DestinationFile)
                                Else
                                    iPages = 0
                                    _gdPictureImaging.ReleaseGdPictureImage(pgImage)
                                End If
                            Else
                                _gdPictureImaging.TiffSaveAsMultiPageFile(pgImage, DestinationFile)
                            End If
                        End If
                    Else
                        'Append to the multi-page image document
                        If ScannerProps.Mode = "grey" Or ScannerProps.Mode = "gray" Then
                            _gdPictureImaging.TiffAddToMultiPageFile(pgImage, gImage)
                            _gdPictureImaging.ReleaseGdPictureImage(gImage)

                        ElseIf ScannerProps.Mode = "color" Then
                            If ScannerProps.Format = "jpg" Then
                                _gdPictureImaging.SaveAsJPEG(gImage, RollbackBasepath & "-pg" & iPages & ".jpg")
                            Else
                                _gdPictureImaging.TiffAddToMultiPageFile(pgImage, gImage)

                            End If
                            _gdPictureImaging.ReleaseGdPictureImage(gImage)

                        ElseIf ScannerProps.Mode = "rollback" Then

                            _gdPictureImaging.SaveAsJPEG(gImage, RollbackBasepath & "-pg" & iPages & ".jpg")
                            _gdPictureImaging.ConvertTo1Bpp(gImage)
                            _gdPictureImaging.TiffAppendPageFromGdPictureImage(pgImage, gImage)
                            _gdPictureImaging.ReleaseGdPictureImage(gImage)
                        Else
                            If ScannerProps.RemoveBlankPages Then
                                Dim colorWhite As Color = Color.White
                                Dim colorBlack As Color = Color.Black
                                Dim totalWhitePixels As Double = _gdPictureImaging.CountColor(gImage, colorWhite)
                                Dim totalBlackPixels As Double = _gdPictureImaging.CountColor(gImage, colorBlack)
                                Dim pixelRatio = totalWhitePixels / totalBlackPixels
                                ' Appended pages are tested against a fixed ratio of 100, not
                                ' BlankPageSize.
                                If pixelRatio < 100 Then
                                    _gdPictureImaging.TiffAddToMultiPageFile(pgImage, gImage)
                                End If
                            Else
                                _gdPictureImaging.TiffAddToMultiPageFile(pgImage, gImage)
                            End If

                            'Release the image object
                            _gdPictureImaging.ReleaseGdPictureImage(gImage)

                        End If
                    End If

                Catch ex As Exception
                    popupWarning("Twain StartScan error: " & ex.Message)
                End Try
            Loop While _gdPictureImaging.TwainGetState > 5

        Else
            popupWarning("Scanner is not online")
            Return ""
        End If

        ' After a TWAIN error the open multipage file and the source are closed before reporting.
        If _gdPictureImaging.TwainGetState = TwainStatus.TWAIN_ERROR Then
            _gdPictureImaging.TiffCloseMultiPageFile(pgImage)
            _gdPictureImaging.TwainCloseSource()
            popupWarning("Twain Error")
        End If

        ' Returning "" here keeps a partial or jammed batch out of the document.
        If _gdPictureImaging.GetStat = GdPicture14.GdPictureStatus.TwainError Then
            WriteLog("The twain driver has reported an error/jam " & _gdPictureImaging.TwainGetState().ToString(), 1)
            Return ""
        End If


        'finished scanning all available pages, close the multipage tiff
        _gdPictureImaging.TiffCloseMultiPageFile(pgImage)

        ' The finished TIFF is reopened only to log its page count. The path is returned even when
        ' this load gives 0.
        m_currentImage = _gdPictureImaging.TiffCreateMultiPageFromFile(DestinationFile, True)

        If m_currentImage = 0 Then
            WriteLog(DestinationFile & " " & " was not created ", 1)
        Else

            WriteLog(DestinationFile & " loaded as ImageID " & m_currentImage.ToString & " with (" & _gdPictureImaging.GetPageCount(m_currentImage).ToString & ") pages", 1)
        End If

        Return DestinationFile
    End Function


    Private Sub loadScanners()
        Try
            cmbScanners.Items.Clear()
            Dim iSources As Integer = _gdPictureImaging.TwainGetSourceCount(Me.Handle)
            For k As Integer = 1 To iSources
                cmbScanners.Items.Add(_gdPictureImaging.TwainGetSourceName(Me.Handle, k))
            Next
            If cmbScanners.Items.Count > 0 AndAlso ScannerProps.TwainSource < cmbScanners.Items.Count Then
                ' The saved source index is used as a 0-based combo index, while TWAIN source
                ' numbers start at 1; one past the list is not applied. Setting it raises
                ' SelectedIndexChanged, which writes the index and name back.
                cmbScanners.SelectedIndex = ScannerProps.TwainSource
            End If

        Catch ex As Exception
            MsgBox(ex.Message)

        End Try
    End Sub

    Private Sub CmbScanners_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbScanners.SelectedIndexChanged
        ScannerProps.TwainSource = cmbScanners.SelectedIndex
        ScannerProps.TwainSourceName = cmbScanners.Items(ScannerProps.TwainSource)
    End Sub


    Private Sub CmbDuplex_CheckedChanged(sender As Object, e As EventArgs) Handles chkDuplex.CheckedChanged
        ScannerProps.Duplex = chkDuplex.Checked
    End Sub

    Private Sub RButtonColor_CheckedChanged(sender As Object, e As EventArgs) Handles rButtonColor.CheckedChanged
        ' CheckedChanged also fires on the button being unchecked. Only the newly checked one sets
        ' the mode.
        If sender.Checked Then
            ScannerProps.Mode = "color"
        End If
    End Sub

    Private Sub RButtonGreyscale_CheckedChanged(sender As Object, e As EventArgs) Handles rButtonGreyscale.CheckedChanged
        If sender.Checked Then
            ScannerProps.Mode = "grey"
        End If
    End Sub

    Private Sub RButtonBW_CheckedChanged(sender As Object, e As EventArgs) Handles rButtonBW.CheckedChanged
        If sender.Checked Then
            ScannerProps.Mode = "bw"
        End If
    End Sub

#End Region
#Region "Splitting"

    Private Sub btnZoomSplits_Click(sender As Object, e As EventArgs) Handles btnZoomSplits.Click
        ' Zoom in is 1.25 and zoom out is 0.75, so they are not inverses: in then out leaves
        ' 0.9375 of the start.
        TreeGXSplit.Zoom *= 1.25
    End Sub

    Private Sub btnZoomOutSplits_Click(sender As Object, e As EventArgs) Handles btnZoomOutSplits.Click
        TreeGXSplit.Zoom *= 0.75
    End Sub

    Private Sub RibbonTabSplit_Click(sender As Object, e As EventArgs) Handles RibbonTabSplit.Click
        Try
            ExpandMenuPanel()
            DisableAnimations()

            TabControlLeft.SelectedTab = TabItemSplit
            tabMain.SelectedTab = TabItemPages2

        Catch ex As Exception

        End Try

    End Sub

    Private Sub btnProcessSplits_Click(sender As Object, e As EventArgs) Handles btnProcessSplits.Click
        Dim autoSplit As Boolean = True
        Dim strTifPath As String
        Dim strPDFPath As String
        Dim autoDetectPageCount As Integer
        ' mine for barcodes and separators ie 2 blank pages on input will create 3 stacks
        Try

            ' GUID names keep runs from overwriting each other's files in the temp folder.
            strTifPath = Temp_Path() & Guid.NewGuid.ToString & ".tif"
            strPDFPath = Temp_Path() & Guid.NewGuid.ToString & ".pdf"

            Dim ClipOCR As String = Temp_Path() & Guid.NewGuid.ToString & "ICRClipFile" & ".tif"

            ' Classification replaces splitting entirely. No barcode or OCR mining runs when it is
            ' enabled.
            If IRSession.ClassifyDocTypes Then ClassifyCurrentDocument() : Exit Sub

            If Not MiningProps.BarcodeMining And Not MiningProps.TextMining And Not IRSession.ClassifyDocTypes Then
                ToastNotification.ToastBackColor = Color.Red
                ToastNotification.Show(Me, "Both Text or Barcode Mining are not enabled.  Please check your settings.", My.Resources._513_light_bulb, 6000, eToastGlowColor.Blue, eToastPosition.BottomCenter)
                Exit Sub
            End If

            ' Loaded documents are the children of the first root node.
            If TreeGXDocs.Nodes(0).Nodes.Count = 0 Then
                popupWarning("Please load a document before proceeding.")
                Exit Sub

            End If
            'pass pdf save preferences to EldaDor
            IRServices.PDFSaveIsMono = IRSession.PDFSaveIsMono
            IRServices.pdfGreyscale = IRSession.PDFGreyscale
            IRServices.PDFColor = IRSession.PDFColor

            CPBarcodes.IsRunning = True
            panelProgress.Visible = True

            Me.Cursor = Cursors.WaitCursor

            ' Rendering happens only on the first run or after the document changed.
            If Not DocumentRendered Or DocumentChanged Then
                DocumentRendered = True
                ' A defined ROI means only that clip is rendered, and the clip becomes the input
                ' for both barcode and OCR reading. autoSplit is always True, so without an ROI
                ' the full document is always saved and converted.
                If CurrentDoc.ROIWidth > 0 And CurrentDoc.ROIHeight > 0 And (MiningProps.TextMining Or MiningProps.BarcodeMining) Then
                    lblPanelProgress.Text = "Extracting Clip Region"
                    ' DoEvents repaints the status label before the long blocking call.
                    Application.DoEvents()
                    IRServices.CreateOCRClipfromPDF(GDcurrentPDF, ClipOCR, CurrentDoc.ROILeft, CurrentDoc.ROITop, CurrentDoc.ROIWidth, CurrentDoc.ROIHeight, pbarPanelProgress)

                    strTifPath = ClipOCR

                ElseIf MiningProps.BarcodeMining Or autoSplit Then

                    gdSaveToPDF(strPDFPath, GDcurrentPDF, ThumbPages2, False, 0)

                    ' The returned page count is used as the last page for both barcode reading
                    ' and OCR zones.
                    autoDetectPageCount = IRServices.ConvertPDF2TIF(strPDFPath, strTifPath, True, tsProgressBar, lblPanelProgress)
                End If
                m_splitTifPath = strTifPath
                m_splitPageCount = autoDetectPageCount
            Else
                strTifPath = m_splitTifPath
                autoDetectPageCount = m_splitPageCount
            End If


            If MiningProps.BarcodeMining Then
                lblPanelProgress.Text = "Reading Barcodes"
                Application.DoEvents()
                ' With no barcodes found the run stops before OCR, but auto-separate is still
                ' switched on.
                If IRServices.ReadBarcodes(strTifPath, 1, autoDetectPageCount, tsProgressBar) = 0 Then
                    ToastNotification.ToastBackColor = Color.Tomato
                    ToastNotification.Show(Me, "No Barcodes were found, Please select proper barcode Settings ", My.Resources._513_light_bulb, 6000, eToastGlowColor.Blue, eToastPosition.BottomCenter)
                    closeFlyouts()

                    panelProgress.Visible = False
                    CPBarcodes.IsRunning = False
                    IRSession.isAutoSeparate = True
                    Me.Cursor = Cursors.Default
                    Exit Sub
                End If
            End If

            IRSession.isAutoSeparate = True
            ' read OCR Text
            If MiningProps.TextMining Then
                lblPanelProgress.Text = "Mining OCR Zones"
                Application.DoEvents()
                SetOCRProperties()
                ' The check ignores case. Any mode other than "tesseract" uses the default OCR
                ' engine.
                If OCRSettings.OCRMode.ToLower <> "tesseract" Then
                    ' Mining zones are the three fields at indices 1 to 3.
                    IRServices.ReadOCRMiningZones(strTifPath, autoDetectPageCount, MiningProps.Fields(1).zoneLocation, MiningProps.Fields(2).zoneLocation, MiningProps.Fields(3).zoneLocation, pbarPanelProgress)
                Else : IRServices.ReadOCRTessMiningZones(strTifPath, autoDetectPageCount, MiningProps.Fields(1).zoneLocation, MiningProps.Fields(2).zoneLocation, MiningProps.Fields(3).zoneLocation, pbarPanelProgress)
                End If

            End If

            ' The split tree is rebuilt from the open PDF's page count, not from the TIFF's.
            RegenDataMining(GDcurrentPDF.GetPageCount)
            btnSaveSplits.Enabled = True
            btnSendSplitstoCloudAI.Enabled = True

            TabControlLeft.SelectedTab = TabItemSplit
            TreeGXSplit.Nodes(0).ExpandAll()

            Me.Cursor = Cursors.Default
        Catch ex As Exception
            Me.Cursor = Cursors.Default
            panelProgress.Visible = False
            CPBarcodes.IsRunning = False
            popupWarning(ex.Message)
        End Try

    End Sub

#End Region
#Region "ADR Classification"

    Private Function ClassifyCurrentDocument() As Boolean
        Try
            ' An upper bound of 10 gives 11 slots, one per template, indexed by template position
            ' minus one.
            Dim arrConfidence As Double() = New Double(10) {}
            ' myDocs is filled from index 1. After the page loop this is one more than the number
            ' of matched pages, for example 4 after three matches, and that value goes to
            ' RegenFileClassification.
            Dim insertCount = 1 ' begin document insertion


            Using openDlg As OpenFileDialog = New OpenFileDialog
                openDlg.Filter = "ADR config | *.dat"
                If openDlg.ShowDialog(Me) = DialogResult.OK Then

                    ' Create a new template config
                    _gdPictureImaging.ADRStartNewTemplateConfig()
                    Dim bRes As Boolean = _gdPictureImaging.ADRLoadTemplateConfig(openDlg.FileName)
                    If bRes Then
                        popupNotification("Classification File: " & Path.GetFileNameWithoutExtension(openDlg.FileName) & ": loaded")
                    Else
                        popupWarning("Error loading template config. Status: " & _gdPictureImaging.GetStat.ToString)
                    End If

                End If

            End Using


            ' This runs even when the dialog was cancelled or the load failed, so the tree and the
            ' matching use whatever templates are loaded at that moment.
            reloadCurrentDocTypes()

            ' Pages are 1-based, so with the maximum set to the page count, Value = i stays in
            ' range.
            pbarPanelProgress.Maximum = GDcurrentPDF.GetPageCount()
            panelProgress.Visible = True


            For i As Integer = 1 To GDcurrentPDF.GetPageCount()
                Dim gdImage As Integer
                Dim templateFound As Integer
                Dim secondTemplateID As Integer
                Dim templateTAG As String
                Dim score As Double
                Dim secondMatchName As String = ""
                Dim highestScore As Double = 0
                pbarPanelProgress.Value = i
                GDcurrentPDF.SelectPage(i)

                ' Each page is rendered at 200 DPI for matching, whatever the session render DPI
                ' is.
                gdImage = GDcurrentPDF.RenderPageToGdPictureImage(200, True)
                templateFound = _gdPictureImaging.ADRGetCloserTemplateForGdPictureImage(gdImage)
                ' A template ID of 0 means no match. Any other ID counts as True here.
                If templateFound Then
                    templateTAG = _gdPictureImaging.ADRGetTemplateTag(templateFound)
                    score = System.Math.Round(_gdPictureImaging.ADRGetLastConfidence(), 2)
                    Dim tmpMatchName = ""
                    'Mutliple confidences should be reported for document types with a score of 65% or higher. Other possible matches
                    'would be stored in a variable representing the second confidence level (between 65% and the highest confidence)
                    Dim templateCount As Integer = _gdPictureImaging.ADRGetTemplateCount
                    If templateCount >= arrConfidence.Length Then ReDim Preserve arrConfidence(templateCount)
                    Dim iTemplates As Integer
                    ' Every loaded template is scored against the same page. The highest score,
                    ' not the first closer template, decides the document type recorded for the
                    ' page.
                    For iTemplates = 1 To templateCount

                        Dim iTemplateID As Integer = _gdPictureImaging.ADRGetTemplateID(iTemplates)
                        templateTAG = _gdPictureImaging.ADRGetTemplateTag(iTemplateID)
                        score = System.Math.Round(_gdPictureImaging.ADRGetLastConfidenceFromTemplate(iTemplateID), 2)
                        secondMatchName &= "Accuracy: " & score.ToString & " Template: " & templateTAG & " (" & iTemplateID.ToString & ")" & vbCr
                        If score > highestScore Then
                            highestScore = score
                            tmpMatchName = templateTAG
                            secondTemplateID = iTemplateID
                        End If
                        arrConfidence(iTemplates - 1) = score

                    Next

                    ' After a For loop in VB the counter is one past its upper bound, so
                    ' iTemplates here is templateCount + 1, for example 4 when three templates are
                    ' loaded.
                    Dim mean As Double = StandardDeviation(arrConfidence, iTemplates)
                    Dim Proximity = GetProximity(arrConfidence, iTemplates, highestScore)
                    ' A near tie between templates (proximity of 5 or less) with a best score
                    ' under 85 sets the ID to 99999. That is the Tag of the "NotClassified" node
                    ' built in reloadCurrentDocTypes, so the two values must stay the same.
                    If Proximity <= 5 And highestScore < 85 Then secondTemplateID = 99999
                    myDocs(insertCount).DocType = tmpMatchName
                    myDocs(insertCount).DocTypeProximity = Proximity
                    myDocs(insertCount).DocTypeScore = highestScore
                    myDocs(insertCount).DocTypeTemplateID = secondTemplateID
                    myDocs(insertCount).StartPage = i
                    insertCount = insertCount + 1

                Else
                    'An error occured during the process

                    MessageBox.Show("Error during template matching. Status: " & _gdPictureImaging.GetStat.ToString, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

                End If
                ' The rendered page is released on every pass, matched or not, so page images do
                ' not build up over a long document.
                _gdPictureImaging.ReleaseGdPictureImage(gdImage)

            Next

            popupNotification("Document Type Classification Completed.")

            RegenFileClassification(insertCount)

            panelProgress.Visible = False
            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub reloadCurrentDocTypes()
        Try
            Dim gTotalTemplates As Integer = _gdPictureImaging.ADRGetTemplateCount

            Dim adrNode As Node

            Dim istdRoot As Node = TreeGXSplit.Nodes(0)

            ' Clearing first keeps repeated loads from duplicating template nodes.
            istdRoot.Nodes.Clear()

            Dim MyCell As New DevComponents.Tree.Cell
            Dim MyImages As New DevComponents.Tree.Cell

            MyCell.Images.Image = My.Resources.FileSplitting

            istdRoot.Text = "Classification Types"
            istdRoot.CellPartLayout = DevComponents.Tree.eCellPartLayout.Vertical

            Dim pageCount As Integer
            'Load in the available templates from the ADR template container
            If gTotalTemplates > 0 Then

                For i = 1 To gTotalTemplates

                    ' The template position (1-based) differs from the template ID. The node Tag
                    ' stores the ID.
                    Dim currentTemplate As Integer = _gdPictureImaging.ADRGetTemplateID(i)
                    Dim TemplateTAG = _gdPictureImaging.ADRGetTemplateTag(currentTemplate)
                    'Optional: The number of training images can be retrieved using the following code:

                    pageCount = _gdPictureImaging.ADRGetTemplateImageCount(currentTemplate)
                    adrNode = New DevComponents.Tree.Node

                    ' Nodes reuse the document tree's first style.
                    adrNode.Style = TreeGXDocs.Styles(0)
                    MyCell = New DevComponents.Tree.Cell
                    MyImages = New DevComponents.Tree.Cell

                    adrNode.CellPartLayout = DevComponents.Tree.eCellPartLayout.Vertical

                    MyCell.Images.Image = My.Resources.PDF64
                    adrNode.Text = System.IO.Path.GetFileNameWithoutExtension(TemplateTAG)
                    adrNode.Tag = currentTemplate.ToString
                    ' The "doctype|" prefix is part of the node key format.
                    adrNode.DataKeyString = "doctype|" & adrNode.Text

                    adrNode.CellPartLayout = DevComponents.Tree.eCellPartLayout.Vertical
                    adrNode.CheckBoxVisible = False
                    adrNode.Cells.Add(MyCell)
                    MyImages.Text = pageCount.ToString & " samples"
                    adrNode.Cells.Add(MyImages)
                    istdRoot.Nodes.Add(adrNode)

                Next

                'add an unclassified department type
                adrNode = New DevComponents.Tree.Node

                adrNode.Style = TreeGXDocs.Styles(0)
                MyCell = New DevComponents.Tree.Cell
                MyImages = New DevComponents.Tree.Cell

                adrNode.CellPartLayout = DevComponents.Tree.eCellPartLayout.Vertical

                MyCell.Images.Image = My.Resources._213_warning2
                adrNode.Text = "NotClassified"
                ' 99999 is the template ID that ClassifyCurrentDocument assigns to ambiguous
                ' pages. Change both places together.
                adrNode.Tag = "99999"
                adrNode.DataKeyString = "doctype|" & adrNode.Text

                adrNode.CellPartLayout = DevComponents.Tree.eCellPartLayout.Vertical
                adrNode.CheckBoxVisible = False
                adrNode.Cells.Add(MyCell)
                MyImages.Text = ""
                adrNode.Cells.Add(MyImages)
                istdRoot.Nodes.Add(adrNode)

            Else
                ' With no templates loaded, no "NotClassified" node is added either.
                popupWarning("No template available!")
            End If

            TreeGXSplit.Nodes(0).Expand()
            Application.DoEvents()
        Catch ex As Exception

        End Try
    End Sub


#End Region

End Class
