' Loads a document-type profile into the settings screens, shows its sample file, and saves edits
' back. LoadDocType fills MiningProps and DocTypeProps and opens the first page of the sample
' image or PDF into the shared render image mvarrenderpage. It can straighten that page by OCR
' orientation, look for an anchor word, read barcodes and pass the page to LoadOCRZones for
' per-field OCR. btnDocTypeSaveProfile_Click copies the controls back into MiningProps and
' DocTypeProps, then creates or updates the profile according to the save button caption, which
' LoadDocType sets to "Update DocType". Form-level fields such as CurrentDoc, mvarrenderpage and
' m_thresholdedimage carry state between these steps.
Imports Newtonsoft.Json
Imports RestSharp
Imports Newtonsoft.Json.Linq
Imports System.IO
Imports System.Runtime.InteropServices.Marshal
Imports DevComponents.DotNetBar
Imports SoftekBarcodeNet
Imports System.Data.SqlClient

Imports SolreDor.EldaDorLib.EldaDorAPI
Imports GdPicture14
Imports DevComponents.AdvTree
Imports SautinSoft.Document
Imports DevComponents.DotNetBar.Controls
Imports nsoftware.CloudStorage
Imports Microsoft.SharePoint.Client
Imports SolreDor.Ocr


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Document Profile"

    ''' <summary>
    ''' The full load path runs only when the selected tree node's data key contains "doctype". A
    ''' "document" key only has its second pipe field parsed. The profile label, viewer tag and zone
    ''' selector are set first, so they change even when no node is selected.
    ''' </summary>
    Private Sub LoadDocType(ByVal strDocType As String)

        Try

            'Populate UI
            lblProfileName.Text = strDocType
            GdViewerMiningOverview.Tag = strDocType
            cmbZoneSelector.SelectedIndex = 0

            ' With no selected node the method stops here, after the label and viewer tag have
            ' already been updated.
            If IsNothing(AdvTreeDocTypes.SelectedNode) Then Exit Sub

            Dim profileinfo As String
            ' This is a case-insensitive substring match, so keys such as "DocType|0", which the
            ' save handler gives new nodes, take this path.
            If AdvTreeDocTypes.SelectedNode.DataKeyString.ToLower.Contains("doctype") Then
                ' ReDim without Preserve drops the previous profile's field definitions. Indexes 0
                ' to 10 exist afterwards, so Fields(1) to Fields(5), read later here and in
                ' LoadOCRZones, are valid.
                ReDim MiningProps.Fields(10)
                ClearZones()    'Sets the zones to blank because file meta data sits on the node

                'Everything gets reloaded to be sure that the info is fresh
                Me.Cursor = Cursors.WaitCursor

                ' MiningProps must be filled before the next steps, because LoadProcessingSettings
                ' reads MiningProps.DocumentType and the sample, workflow and field values are
                ' read below.
                LoadProfileDBSettings(strDocType, MiningProps)

                'Populate document type fields
                'Extraction
                LoadDocTypeUI(MiningProps)

                DocTypeProps = LoadProcessingSettings(MiningProps.DocumentType)

                'Barcode
                LoadBarcodeUI()
                ' The mining tab is the default; it is replaced by the identity tab when the
                ' profile names a workflow.
                TabControlSettings.SelectedTab = TabSettingsMining

                Dim pagecount As Integer
                Dim imageWidth As Integer
                Dim imageHeight As Integer
                Dim imageHorizontalResolution As Integer
                Dim imageVerticalResolution As Integer

                'Set up File Metadata
                If MiningProps.BarcodeMining = False Then exPanelBarcodeExtraction.Expanded = False
                If MiningProps.WorkflowName <> "" Then

                    dbBuildPrivacyUI(gboxIDentitySettings, MiningProps.WorkflowName)
                    cmbPrivacyWorkflow.Text = MiningProps.WorkflowName
                    TabControlSettings.SelectedTab = TabSettingsIDInspector
                End If
                exPanelTextExtraction.Expanded = MiningProps.TextMining

                '2. Click event to show sample doctype sample file
                If AdvTreeDocTypes.SelectedNode.Expanded = True Then
                    AdvTreeDocTypes.SelectedNode.Collapse()
                Else
                    AdvTreeDocTypes.SelectedNode.Expand()
                End If

                profileinfo = AdvTreeDocTypes.SelectedNode.Tag

                ' Load sample file if selected
                profileinfo = MiningProps.SampleFile
                ' The sample path is kept on the browse button's Tag; the save handler copies it
                ' back into MiningProps.SampleFile.
                btnBrowseForSample.Tag = profileinfo
                ' The viewer is emptied and paging is disabled before loading. Next is re-enabled
                ' only when the sample has more than one page.
                GdViewerMiningOverview.CloseDocument()
                GdViewerMiningOverview.RemoveAllRegions()
                btnDocTypePrevious.Enabled = False
                btnDocTypeNext.Enabled = False

                ' A missing sample file skips all rendering, barcode reading and OCR, and shows
                ' the notification in the Else branch.
                If IO.File.Exists(profileinfo) = True Then
                    CurrentDoc.FileName = profileinfo
                    lblSampleFile.Text = Path.GetFileName(profileinfo)
                    ' The previous render and source images are released before new ones are
                    ' created, so repeated loads do not pile up GdPicture image handles.
                    _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)
                    _gdPictureImaging.ReleaseGdPictureImage(CurrentDoc.GDImageID)
                    ' The extension is compared upper-cased, so ".tif" and ".TIF" both match. Only
                    ' these image types and PDF create a new image.
                    Select Case IO.Path.GetExtension(profileinfo).ToUpper

                        Case ".JPG", ".JPEG", ".PNG", ".TIF", ".TIFF"
                            CurrentDoc.GDImageID = _gdPictureImaging.CreateGdPictureImageFromFile(profileinfo)

                            pagecount = _gdPictureImaging.GetPageCount(CurrentDoc.GDImageID)
                            CurrentDoc.isPDF = False

                            ' Page 1 is cloned into mvarrenderpage. Rotation, display, barcode and
                            ' OCR work on the clone, and CurrentDoc.GDImageID stays as loaded.
                            _gdPictureImaging.SelectPage(CurrentDoc.GDImageID, 1)
                            mvarrenderpage = _gdPictureImaging.CreateClonedGdPictureImage(CurrentDoc.GDImageID)

                            'in case of autorotate
                            If DocTypeProps.enhanceProps.AutoRotate = True Then
                                Dim orientation As Integer = 0
                                'Set OCR Zones
                                _gdPictureOcr.SetROI(0, 0, 0, 0)

                                SetOcrParameters("ABCDEFGHIJKLMNOPQRSTUVWXYZ1234567890.")
                                Dim cwidth As Integer = _gdPictureImaging.GetWidth(mvarrenderpage)
                                Dim cheight As Integer = _gdPictureImaging.GetHeight(mvarrenderpage)
                                _document.ImageId = _gdPictureImaging.CreateClonedGdPictureImageArea(mvarrenderpage, 0, 0, cwidth, cheight)
                                _gdPictureOcr.SetImage(_document.ImageId)

                                ' The page is turned back against the detected orientation. A
                                ' detected 90 is undone with a 270 rotation, and 270 with a 90.
                                ' Any other value, including the default 0 when OCR status is not
                                ' OK, leaves the page as it is.
                                If _gdPictureOcr.GetStat = GdPictureStatus.OK Then orientation = _gdPictureOcr.GetOrientation                  ' Reads the orientation of the sample image.
                                If orientation = 90 Then
                                    _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate270FlipNone)
                                    popupNotification("   Rotated page 1 90 degrees")
                                ElseIf orientation = 180 Then
                                    _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate180FlipNone)
                                    popupNotification("   Rotated page 1 180 degrees")
                                ElseIf orientation = 270 Then
                                    _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate90FlipNone)
                                    popupNotification("   Rotated Page 1 270 degrees")
                                End If

                                ' The orientation OCR result is discarded and the working document
                                ' closed once the angle has been read.
                                _document.DiscardOcrResult()
                                _document.Close()

                            End If


                            ' Size and resolution are read after any rotation, so they describe
                            ' the page as displayed. They size the default anchor area and the
                            ' anchor box display.
                            imageWidth = _gdPictureImaging.GetWidth(mvarrenderpage)
                            imageHeight = _gdPictureImaging.GetHeight(mvarrenderpage)

                            imageHorizontalResolution = _gdPictureImaging.GetHorizontalResolution(mvarrenderpage)
                            imageVerticalResolution = _gdPictureImaging.GetVerticalResolution(mvarrenderpage)

                            ' Anchor handling depends only on field 1's zone location starting
                            ' with "aocr", in any letter case.
                            Dim ZoneAnchorInfo As String = MiningProps.Fields(1).zoneLocation
                            If ZoneAnchorInfo.ToLower.StartsWith("aocr") Then
                                MiningProps.HasAnchorString = True
                                MiningProps.AnchorString = GetAnchorString(ZoneAnchorInfo)
                                txtAnchorWord.Text = MiningProps.AnchorString
                                txtAnchorWord.Visible = True
                                If MiningProps.HasAnchorString = True Then
                                    popupNotification("OCRing for Zone Anchor Word")
                                    Dim strocrFullpage As String
                                    Dim lyiAnchorX As Integer
                                    Dim lyiAnchorY As Integer
                                    Dim strAllowableOCRChars As String
                                    strAllowableOCRChars = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"
                                    ' A default anchor area is used only when no width is stored:
                                    ' the top-left third of the width and fifth of the height. For
                                    ' example, a 2550x3300 page gives X 0, Y 0, width 850, height
                                    ' 660.
                                    If MiningProps.AnchorROI.Width = 0 Then
                                        MiningProps.AnchorROI.X = 0
                                        MiningProps.AnchorROI.Y = 0
                                        MiningProps.AnchorROI.Width = imageWidth / 3
                                        MiningProps.AnchorROI.Height = imageHeight / 5
                                    End If
                                    IRServices.GDSetOCRROI(MiningProps.AnchorROI.X, MiningProps.AnchorROI.Y, MiningProps.AnchorROI.Width, MiningProps.AnchorROI.Height)
                                    ' The anchor area of the render page is OCRed, limited to
                                    ' letters.
                                    strocrFullpage = IRServices.GDOcrClipboard("", mvarrenderpage, lyiAnchorX, lyiAnchorY, strAllowableOCRChars)
                                End If
                            End If
                        Case ".PDF"

                            Dim strInfilePDF As String
                            ' The temp TIFF path built here is not referenced again in this
                            ' branch.
                            strInfilePDF = Temp_Path() & "PDF2TIF.tif"
                            GDcurrentPDF.CloseDocument()
                            If IsNothing(GDcurrentPDF) Then GDcurrentPDF = New GdPicturePDF
                            GDcurrentPDF.LoadFromFile(profileinfo, False)

                            GDcurrentPDF.SelectPage(1)
                            ' Only the PDF branch stores the page count on CurrentDoc.
                            pagecount = GDcurrentPDF.GetPageCount
                            CurrentDoc.Pagecount = pagecount
                            CurrentDoc.isPDF = True

                            ' Page 1 is rendered at the session DPI into mvarrenderpage, which
                            ' then goes through the same rotation and anchor steps as image files.
                            mvarrenderpage = GDcurrentPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True, 0)

                            If DocTypeProps.enhanceProps.AutoRotate = True Then
                                Dim orientation As Integer = 0

                                'Set OCR Zones
                                _gdPictureOcr.SetROI(0, 0, 0, 0)

                                SetOcrParameters("ABCDEFGHIJKLMNOPQRSTUVWXYZ1234567890.")
                                Dim cwidth As Integer = _gdPictureImaging.GetWidth(mvarrenderpage)
                                Dim cheight As Integer = _gdPictureImaging.GetHeight(mvarrenderpage)
                                _document.ImageId = _gdPictureImaging.CreateClonedGdPictureImageArea(mvarrenderpage, 0, 0, cwidth, cheight)
                                _gdPictureOcr.SetImage(_document.ImageId)

                                If _gdPictureOcr.GetStat = GdPictureStatus.OK Then orientation = _gdPictureOcr.GetOrientation                  ' Reads the orientation of the sample image.
                                If orientation = 90 Then
                                    _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate270FlipNone)
                                    popupNotification("   Rotated page 1 90 degrees")
                                ElseIf orientation = 180 Then
                                    _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate180FlipNone)
                                    popupNotification("   Rotated page 1 180 degrees")
                                ElseIf orientation = 270 Then
                                    _gdPictureImaging.Rotate(mvarrenderpage, RotateFlipType.Rotate90FlipNone)
                                    popupNotification("   Rotated Page 1 270 degrees")
                                End If

                                _document.DiscardOcrResult()
                                _document.Close()

                            End If


                            _gdPictureImaging.SelectPage(mvarrenderpage, 1)
                            imageWidth = _gdPictureImaging.GetWidth(mvarrenderpage)
                            imageHeight = _gdPictureImaging.GetHeight(mvarrenderpage)

                            imageHorizontalResolution = _gdPictureImaging.GetHorizontalResolution(mvarrenderpage)
                            imageVerticalResolution = _gdPictureImaging.GetVerticalResolution(mvarrenderpage)

                            Dim ZoneAnchorInfo As String = MiningProps.Fields(1).zoneLocation
                            If ZoneAnchorInfo.ToLower.StartsWith("aocr") Then
                                MiningProps.HasAnchorString = True
                                MiningProps.AnchorString = GetAnchorString(ZoneAnchorInfo)
                                txtAnchorWord.Text = MiningProps.AnchorString
                                txtAnchorWord.Visible = True
                                If MiningProps.HasAnchorString = True Then
                                    popupNotification("OCRing for Zone Anchor Word")
                                    Dim strocrFullpage As String
                                    Dim lyiAnchorX As Integer
                                    Dim lyiAnchorY As Integer
                                    Dim strAllowableOCRChars As String
                                    strAllowableOCRChars = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"
                                    ' Unlike the image branch, any stored anchor area is always
                                    ' overwritten. The new band starts a fifth of the way down and
                                    ' is a third wide and a quarter tall. For example, 2550x3300
                                    ' gives X 0, Y 660, width 850, height 825.
                                    MiningProps.AnchorROI.X = 0
                                    MiningProps.AnchorROI.Y = imageHeight / 5
                                    MiningProps.AnchorROI.Width = imageWidth / 3
                                    MiningProps.AnchorROI.Height = imageHeight / 4
                                    IRServices.GDSetOCRROI(MiningProps.AnchorROI.X, MiningProps.AnchorROI.Y, MiningProps.AnchorROI.Width, MiningProps.AnchorROI.Height)
                                    strocrFullpage = IRServices.GDOcrClipboard("", mvarrenderpage, lyiAnchorX, lyiAnchorY, strAllowableOCRChars)
                                End If
                            End If
                    End Select
                    ' The render page is shown from page 1, fitted to width and scrolled to the
                    ' top.
                    GdViewerMiningOverview.DisplayFromGdPictureImage(mvarrenderpage)
                    GdViewerMiningOverview.DisplayPage(1)
                    GdViewerMiningOverview.SetZoomWidthViewer()
                    GdViewerMiningOverview.SetVScrollBarPosition(0)

                    If pagecount > 1 Then
                        btnDocTypeNext.Enabled = True
                    End If

                    ' The caption has no spaces, for example "1of3".
                    btnDocTypePage.Text = "1of" & pagecount.ToString
                    btnDocTypePage.Refresh()

                    If MiningProps.HasAnchorString Then

                        ' Anchor boxes for the anchor word are drawn in the overview using the
                        ' page's DPI. The returned region is kept in mvarAnchorROIRegion.
                        mvarAnchorROIRegion = IRServices.DisplayBoxes(GdViewerMiningOverview, imageHorizontalResolution, imageVerticalResolution, MiningProps.AnchorString)
                    End If

                    ' The same page is shown in the enhancement "before" viewer.
                    ' m_thresholdedimage is released and replaced by a fresh clone, so it starts
                    ' from the unprocessed page.
                    GdViewerEnhanceBefore.DisplayFromGdPictureImage(mvarrenderpage)
                    GdViewerEnhanceBefore.SetZoomWidthViewer()
                    GdViewerEnhanceBefore.SetVScrollBarPosition(0)
                    _gdPictureImaging.ReleaseGdPictureImage(m_thresholdedimage)
                    m_thresholdedimage = _gdPictureImaging.CreateClonedGdPictureImage(mvarrenderpage)
                    ' The panels are set again to match the flags. The earlier line only collapsed
                    ' the barcode panel and never expanded it.
                    exPanelBarcodeExtraction.Expanded = MiningProps.BarcodeMining
                    exPanelTextExtraction.Expanded = MiningProps.TextMining

                    If MiningProps.BarcodeMining Then

                        ' Barcode reading works on a file, so the page is saved to a temp TIFF
                        ' with a GUID name to avoid collisions. Results are then read back for
                        ' page 1.
                        Dim barcodeFile As String = Temp_Path() + Guid.NewGuid().ToString() + ".tif"
                        _gdPictureImaging.SaveAsTIFF(mvarrenderpage, barcodeFile, TiffCompression.TiffCompressionAUTO)

                        'Return Items
                        IRServices.ReadBarcodes(barcodeFile, 1, 1, tsProgressBar)
                        ' The temp file is deleted right after reading. If ReadBarcodes throws,
                        ' this line is skipped and the catch block runs.
                        IO.File.Delete(barcodeFile)
                        txtBarcodeConfidence.Text = IRServices.PageConfidence(1)
                        txtBarcodeExtraction.Text = IRServices(1)
                        txtBarcodeType.Text = IRServices.PageBarcodeType(1)

                        displayBarcodeRegionsinViewerFromGDImage(mvarrenderpage, IRServices.PageBarcodePositions(1), IRServices.PageConfidence(1), GdViewerMiningOverview)
                    End If

                    If MiningProps.TextMining Then

                        SetOCRProperties()

                        ' Zone OCR always runs on page 1 of the sample.
                        LoadOCRZones(MiningProps, 1)


                        ' Setting SelectedIndex to the value it already has raises no
                        ' SelectedIndexChanged, so the handler is called directly when the index
                        ' is already 0. The method set index 0 at the start, so that branch is the
                        ' usual one.
                        If cmbZoneSelector.SelectedIndex = 0 Then
                            cmbZoneSelector_SelectedIndexChanged(cmbZoneSelector, Nothing)
                        Else
                            cmbZoneSelector.SelectedIndex = 0
                        End If

                    End If

                Else
                    popupNotification("DocType (" & strDocType & ") has no sample document.  Please select one")
                End If

                ' This caption makes the next save update the loaded profile instead of creating a
                ' new one.
                btnDocTypeSaveProfile.Text = "Update DocType"
                ' The cursor is restored on both the sample and no-sample paths; the catch block
                ' restores it on errors.
                Me.Cursor = Me.DefaultCursor

                Exit Sub
            End If

            If AdvTreeDocTypes.SelectedNode.DataKeyString.ToLower.Contains("document") Then
                ' The value taken is whatever GetDataKey returns for index 1 of the pipe-delimited
                ' key; only a numeric value is converted before the method exits.
                profileinfo = GetDataKey(AdvTreeDocTypes.SelectedNode.DataKeyString, 1, "|")
                If IsNumeric(profileinfo) = True Then
                    Dim cSF As Integer = CInt(profileinfo)
                    Exit Sub
                End If
            End If

        Catch ex As Exception
            ' The wait cursor is reset and the error shown.
            Me.Cursor = Me.DefaultCursor
            popupWarning(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Fields are processed from 5 down to 1. Each text box stores its zone location in Tag, is
    ''' paired with its confidence label, and receives OCRRegion's text for the given page. After
    ''' each call, ziConf and wf are read for the label and color, so their shown values are
    ''' whatever they hold when OCRRegion returns.
    ''' </summary>
    Private Sub LoadOCRZones(ByVal inProps As MiningDef, ByVal currentpage As Integer)
        Dim ziConf As Integer = 0

        Dim wf As String = "DocNative"
        Dim strFieldName As String

        Dim lblField As LabelX = Nothing
        Dim txtField As TextBoxX = Nothing

        'Load zone definitions
        Me.txtSimpleField5.Tag = inProps.Fields(5).zoneLocation
        Me.txtSimpleField4.Tag = inProps.Fields(4).zoneLocation
        Me.txtSimpleField3.Tag = inProps.Fields(3).zoneLocation
        Me.txtSimpleField2.Tag = inProps.Fields(2).zoneLocation
        Me.txtSimpleField1.Tag = inProps.Fields(1).zoneLocation

        'Update UI
        If IsNumeric(inProps.QAConfidence) = True Then intExtractionConfidence.Value = inProps.QAConfidence

        For i = 5 To 1 Step -1

            If i = 5 Then
                lblField = Me.lblfield5Confidence
                txtField = Me.txtSimpleField5
            ElseIf i = 4 Then
                lblField = Me.lblfield4Confidence
                txtField = Me.txtSimpleField4
            ElseIf i = 3 Then
                lblField = Me.lblField3Confidence
                txtField = Me.txtSimpleField3
            ElseIf i = 2 Then
                lblField = Me.lblField2Confidence
                txtField = Me.txtSimpleField2
            ElseIf i = 1 Then
                lblField = Me.lblField1Confidence
                txtField = Me.txtSimpleField1
            End If


            strFieldName = OCRRegion(currentpage, i, inProps.Fields(i), ziConf, False, wf, True)

            ' A positive confidence shows text such as "87% Confidence DocNative" and colors the
            ' box with GetTargetColor. Zero hides the label and resets the box to white.
            If ziConf > 0 Then
                lblField.Visible = True
                lblField.Text = ziConf.ToString & "% Confidence " & wf
                txtField.BackColor = GetTargetColor(ziConf)
            Else
                lblField.Text = "No Zone OCR Data"
                lblField.Visible = False
                txtField.BackColor = System.Drawing.Color.White
            End If

            txtField.Text = strFieldName

        Next

    End Sub

    ''' <summary>
    ''' One leading pipe is removed, line breaks become spaces and the result is trimmed. With
    ''' containsCheck, the text is returned only if it contains ContainsString, ignoring case;
    ''' otherwise "" is returned. For example, "|Invoice" &amp; vbCrLf &amp; "No 12" becomes
    ''' "Invoice No 12", which is kept for "invoice" and gives "" for "total". A Nothing input fails
    ''' at Replace, and the catch returns it unchanged.
    ''' </summary>
    Private Function dfCleanupResults(ByVal inString As String, ByVal containsCheck As Boolean, ByVal ContainsString As String) As String
        Try
            If Strings.Left(inString, 1) = "|" Then inString = Strings.Right(inString, inString.Length - 1)
            inString = inString.Replace(vbCrLf, " ")
            If Strings.Left(inString, 1) = vbCrLf Then inString = Strings.Right(inString, inString.Length - 1)

            inString = Trim(inString)

            If containsCheck = True Then
                If inString.ToLower.Contains(ContainsString.ToLower) = True Then
                    Return inString
                Else
                    Return ""
                End If
            Else
                Return inString
            End If
        Catch ex As Exception
            Return inString
        End Try

    End Function

    ''' <summary>
    ''' UI values are copied into MiningProps and DocTypeProps and the settings file is saved. The
    ''' backup folder is then checked, and the profile is created or updated. Barcode and identity
    ''' settings are saved last and a toast confirms it.
    ''' </summary>
    Private Sub btnDocTypeSaveProfile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveDocType.Click
        Try

            'Get fields from Mining props structure
            'Populate document type fields
            'Folder and filenaming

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
            IRSession.BackupFolder = txtBackupFolder.Text
            MiningProps.MoveToBackup = chkBackupDocType.Checked
            ' This is the path LoadDocType or the browse step left on the button's Tag.
            MiningProps.SampleFile = btnBrowseForSample.Tag
            MiningProps.SplitFiles = chkSplitandSave.Checked
            MiningProps.SearchablePDF = chkCreateSearchablePDF.Checked

            'DocProcessing Props
            DocTypeProps.RemoveCSVHeader = chkSupressCSVColumns.Checked
            DocTypeProps.TwoPagesExpected = chkExpect2Pages.Checked
            DocTypeProps.CoverPage = chkDuplicateCoverPage.Checked

            'Save XML settings
            SaveSettings(DefaultiniFile)


            '2. All other settings
            If MiningProps.MoveToBackup = True And MiningProps.BackupFolder = "" Then
                ' Leaving here skips the profile, barcode and identity saves.
                popupWarning("Please set up the Backup Folder location")
                Exit Sub
            End If



            ' The caption btnCreateNew sets ("Save DocType") takes the create path; a loaded
            ' profile ("Update DocType") is updated.
            If btnDocTypeSaveProfile.Text.ToLower.Contains("save") Then
                ' After a successful create, a node is added under the first root node. Its key
                ' "DocType|0" sends a later selection through LoadDocType's doctype path, and its
                ' text is the profile label without extension.
                If DBCreateProfileSettings(MiningProps.DocumentType, btnBrowseForSample.Tag, MiningProps) = True Then

                    'Add to DocType list
                    Dim docnode As Node
                    Dim DocCell As Cell = New Cell()
                    Dim docnodeRoot As Node

                    docnodeRoot = AdvTreeDocTypes.Nodes(0)
                    docnode = New Node()
                    docnode.Style = AdvTreeDocTypes.Styles(0)
                    DocCell = New Cell()
                    docnode.CellPartLayout = eCellPartLayout.Vertical
                    DocCell.Images.Image = My.Resources.memo80
                    docnode.Text = IO.Path.GetFileNameWithoutExtension(lblProfileName.Text)
                    docnode.Tag = ""
                    docnode.CellPartLayout = eCellPartLayout.Vertical
                    docnode.CheckBoxVisible = False
                    docnode.DataKeyString = "DocType|0"
                    docnode.Cells.Add(DocCell)
                    docnodeRoot.Nodes.Add(docnode)

                Else
                    popupNotification("  Problem creating new doc type")
                End If

                ' The caption changes even when creation failed, so the next click takes the
                ' update path.
                btnDocTypeSaveProfile.Text = "Update DocType"
            Else

                DBUpdateProfileSettings(MiningProps.DocumentType, btnBrowseForSample.Tag, MiningProps)
            End If

            ' Barcode and identity settings are saved on both the create and update paths,
            ' including after a failed create.
            SaveBarcodeSettings(MiningProps.DocumentType)

            'Save Identity Settings
            dbSavePrivacySettings(gboxIDentitySettings)

            ' The confirmation toast stays up for 3000 milliseconds, centered on the form.
            ToastNotification.Show(Me, "Settings Saved: ",
                                   My.Resources._513_light_bulb, 3000,
                                   eToastGlowColor.Green,
                                   eToastPosition.MiddleCenter)

        Catch ex As Exception
            popupWarning(ex.Message)
        End Try
    End Sub


#End Region
End Class
