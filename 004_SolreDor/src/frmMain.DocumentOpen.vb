' Opens a user-chosen document in the main form and builds bitonal previews for the enhancement
' settings. Opening converts Word, RTF, HTML or image files to a temporary PDF, then loads it into
' GDcurrentPDF, the viewer and the thumbnail strip. It also records a recent entry and adds a tree
' node whose DataKeyString and Tag carry the file's metadata and path. dfLoadAdaptiveResults
' rebuilds the shared m_thresholdedimage from m_currentImage, and dfLoadEnhancementResults filters
' a clone of it beside the original at the same zoom area. The remaining handlers switch ribbon
' tabs, panels and tree zoom, and jump from a tree node to its first matching thumbnail page.
Imports System.Data.SqlClient
Imports Newtonsoft
Imports DevComponents.DotNetBar
Imports System.IO
Imports GdPicture14
Imports Newtonsoft.Json.Linq
Imports System.Threading
Imports DevComponents.Tree
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports SolreDor.ModCCP
Imports System.Net.Http
Imports RestSharp
Imports System.Drawing
Imports System.Net.Mail

Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Builds the after-enhancement preview from a clone of m_thresholdedimage, so the shared image
    ''' is never changed by these filters. The handle shown last time is kept in a Static variable
    ''' and released only after the new clone exists.
    ''' </summary>
    Private Sub dfLoadEnhancementResults()
        Try

            ' With no sample file there is nothing to load when m_thresholdedimage has not been
            ' created yet, so the preview is skipped.
            If MiningProps.SampleFile = "" Then
                Exit Sub

            End If

            ' A handle of 0 means no thresholded image exists; the sample file is then loaded once
            ' and reused by later calls until dfLoadAdaptiveResults replaces it.
            If m_thresholdedimage = 0 Then
                m_thresholdedimage = _gdPictureImaging.CreateGdPictureImageFromFile(MiningProps.SampleFile)
                _gdPictureImaging.GetStat()
            End If
            Me.Cursor = Cursors.WaitCursor
            Dim gdImage As Integer
            ' Static keeps this handle alive between calls, which is what lets each run free the
            ' preview produced by the one before.
            Static previewImage As Integer
            ' Every filter below works on this clone, so repeated calls never stack effects on the
            ' source image.
            gdImage = _gdPictureImaging.CreateClonedGdPictureImage(m_thresholdedimage)

            ' Adaptive cleanup picks Bradley when simple thresholding is checked and Sauvola
            ' otherwise; without adaptive cleanup ConvertTo1BppAT is used. Only the Sauvola call
            ' takes sensitivity and kernel.
            If chkPerformAdaptiveCleanup.Checked Then

                If chkSettingsSimpleThresholding.Checked Then
                    _gdPictureImaging.ConvertTo1BppBradley(gdImage, sldSettingsThreshold.Value)
                Else

                    ' The sensitivity slider is passed as a fraction: a slider value of 34 becomes
                    ' 0.34, while threshold and smoothing kernel are passed unchanged.
                    _gdPictureImaging.ConvertTo1BppSauvola(gdImage, sldSettingsSensitivity.Value / 100, sldSettingsThreshold.Value, intSettingsSmoothingKernel.Value)
                End If
            Else
                _gdPictureImaging.ConvertTo1BppAT(gdImage, sldSettingsThreshold.Value)

            End If


            If chkSettingsSmoothEdges.Checked Then
            End If

            ' The advanced text-block despeckle runs first at the slider strength, then the
            ' vigorous pass cleans what remains.
            If chkSettingsDespeckle.Checked Then
                _gdPictureImaging.FxBitonalDespeckleAdvanced(gdImage, DespeckleType.TypeTextBlock, Me.sldSettingsDespeckleStrength.Value)
                _gdPictureImaging.FxBitonalVigorousDespeckle(gdImage, True)
            End If

            ' Deskew and then dilation follow binarization and despeckle in this fixed order, each
            ' only when its box is checked.
            If chkSettingsDeskew.Checked Then
                _gdPictureImaging.AutoDeskew(gdImage)
            End If

            If chkSettingsThicken.Checked Then
                _gdPictureImaging.FxBitonalDilate8(gdImage)

            End If


            ' The viewer is cleared before the old preview handle is released, so it is not left
            ' displaying an image that has been freed.
            GdViewerEnhanceAfter.Clear()
            If previewImage <> 0 Then
                _gdPictureImaging.ReleaseGdPictureImage(previewImage)
            End If
            ' previewImage takes ownership of the new handle; a 0 handle is stored too and is
            ' skipped by the release check on the next call.
            previewImage = gdImage
            If gdImage > 0 Then
                Dim dX As Integer
                Dim dY As Integer
                Dim dw As Integer
                Dim dh As Integer
                GdViewerEnhanceAfter.DisplayFromGdPictureImage(gdImage)
                ' The visible area of the before viewer is copied to the after viewer, so both
                ' show the same region at the same zoom for comparison.
                GdViewerEnhanceBefore.GetDisplayedArea(dX, dY, dw, dh)
                GdViewerEnhanceAfter.ZoomArea(dX, dY, dw, dh)
                GdViewerEnhanceAfter.Refresh()

            End If
            Me.Cursor = Cursors.Default
        Catch ex As Exception
            ' Any imaging error becomes a warning popup instead of an exception, and the cursor is
            ' restored on this path as well.
            popupWarning("Warning " & ex.Message)
            Me.Cursor = Cursors.Default
        End Try

    End Sub

    Private Sub cmbSKewTolerance_ValueChanged(sender As Object, e As EventArgs) Handles cmbSKewTolerance.ValueChanged
        ' DocTypeProps.SkewTolerance follows the control on every value change, so the profile
        ' never holds a stale tolerance.
        DocTypeProps.SkewTolerance = Convert.ToInt32(cmbSKewTolerance.Value)
    End Sub

    Private Sub AdvTreeRoot_NodeClick(sender As Object, e As EventArgs) Handles AdvTreeRoot.NodeClick
        Me.lblProfileName.Text = "None Selected"
    End Sub

    Private Sub ChkMineForBarcodes_CheckedChanged(sender As Object, e As CheckBoxChangeEventArgs) Handles chkMineForBarcodes.CheckedChanged
        ' The mining settings tab is brought forward whenever this box changes, whether it was
        ' checked or unchecked.
        TabControlSettings.SelectedTab = TabSettingsMining
    End Sub

    Private Sub RibbonTabHelp_Click(sender As Object, e As EventArgs) Handles RibbonTabHelp.Click
        tabMain.SelectedTab = TabItemHelp
        ' The main split container is moved down to start just below the ribbon.
        scMain.Top = RibbonControlMain.Height
    End Sub

    Private Sub ChkOCRMining_CheckedChanged(sender As Object, e As CheckBoxChangeEventArgs) Handles chkTextMining.CheckedChanged
        TabControlSettings.SelectedTab = TabSettingsMining
    End Sub

    Private Sub RibbonTabPrivacy_Click(sender As Object, e As EventArgs) Handles RibbonTabPrivacy.Click
        Me.tabMain.SelectedTab = TabItemAnnotations
        ' The audit tree is refilled from the privacy audit connection each time the tab is
        ' clicked, filtered by the current search text and the auditor date.
        ModDB.FillNodeWithPrivacyInfractions(Me.AdvTreeAuditUsers, ModDB.strPrivacyAuditConn, Me.txtAuditSearch.Text, Me.DateInputAuditor.Value)
        Me.TabControlLeft.SelectedTab = TabItemPrivacy
        scMain.Panel1Collapsed = False
    End Sub

    Private Sub RibbonTabBookmarks_Click(sender As Object, e As EventArgs) Handles RibbonTabBookmarks.Click

        ' The same splitter distance of 105 is used by the file and home handlers below.
        scHome.SplitterDistance = 105
        TabControlLeft.SelectedTab = TabLeftBookmarks
    End Sub


    Private Sub RibbonBarHelp_ItemClick(sender As Object, e As EventArgs) Handles RibbonBarHelp.ItemClick

    End Sub


    ''' <summary>
    ''' Rebuilds m_thresholdedimage from m_currentImage, binarizes and optionally despeckles and
    ''' dilates it, writes it to a temporary file and shows the estimated size saving.
    ''' dfLoadEnhancementResults later clones the image left here.
    ''' </summary>
    Private Sub dfLoadAdaptiveResults()
        Try
            Dim finfo As FileInfo
            Dim FileName As String = Temp_Path() & "OriginalPage.jpg"
            ' A selectedPage of 0 is treated as page 1.
            If selectedPage = 0 Then
                selectedPage = 1
            End If
            ' The old handle is released before being replaced; a nonzero value means this form
            ' owns an image there.
            If m_thresholdedimage <> 0 Then
                _gdPictureImaging.ReleaseGdPictureImage(m_thresholdedimage)
            End If
            m_thresholdedimage = _gdPictureImaging.CreateClonedGdPictureImage(m_currentImage)
            ' A failed clone leaves m_thresholdedimage at 0, so a later dfLoadEnhancementResults
            ' falls back to loading the sample file.
            If m_thresholdedimage = 0 Then
                _gdPictureImaging.GetStat()
                _gdPictureImaging.GetWidth(m_currentImage)
                _gdPictureImaging.GetHeight(m_currentImage)
                Exit Sub

            End If

            Cursor = Cursors.WaitCursor
            ' Here Sauvola is the default and ConvertTo1BppAT is used when simple thresholding is
            ' checked; Bradley is not used in this method.
            If Not chkSettingsSimpleThresholding.Checked Then
                _gdPictureImaging.ConvertTo1BppSauvola(m_thresholdedimage, sldSettingsSensitivity.Value / 100, sldSettingsThreshold.Value, intSettingsSmoothingKernel.Value)
            Else


                _gdPictureImaging.ConvertTo1BppAT(m_thresholdedimage, sldSettingsThreshold.Value)

            End If
            If chkSettingsDespeckle.Checked Then
                ' Strength comes from DocTypeProps.enhanceProps rather than from the despeckle
                ' slider used by the preview.
                _gdPictureImaging.FxBitonalDespeckleAdvanced(m_thresholdedimage, DespeckleType.TypeTextBlock, DocTypeProps.enhanceProps.DespeckleStrength)
            End If


            If chkSettingsThicken.Checked Then
                _gdPictureImaging.FxBitonalDilate8(m_thresholdedimage)
            End If

            ' The thresholded page is written with CCITT Group 4 compression to the temporary file
            ' whose size is measured below.
            _gdPictureImaging.SaveAsTIFF(m_thresholdedimage, FileName, TiffCompression.TiffCompressionCCITT4)
            Dim k As Integer
            k = _gdPictureImaging.CountUniqueColors(m_thresholdedimage)
            If k > 1000 Then
                k = k / 1000
            End If
            finfo = New FileInfo(FileName)
            Dim newsize As Long
            ' Size in KB plus 40, rounded to Long: a 163,000-byte file gives 159.18 + 40 = 199.
            ' With OriginalPageSize 1000 the gauge then shows (1000 - 199) * 100 / 1000, about 80
            ' percent saved.
            newsize = ((finfo.Length / 1024) + 40)
            CircProgThreshold.Value = ((OriginalPageSize - newsize) * 100) / OriginalPageSize

            Cursor = Cursors.Default
        Catch ex As Exception
            popupWarning("Warning " + ex.Message)
            Cursor = Cursors.Default
        End Try
    End Sub
    ''' <summary>
    ''' Asks for one document, clears the current project and loads the file. Non-PDF input is first
    ''' converted to a temporary PDF; with barcode mining on, every page is also rendered to a TIFF
    ''' named after the document GUID.
    ''' </summary>
    Private Sub btnDocsOpenFile_Click(sender As Object, e As EventArgs) Handles btnDocsOpenFile.Click
        Try
            ' The starting folder is the last one used, then the session inbox folder, then the
            ' project folder.
            If Not IsNothing(MyLastFolder) Then
                OpenFileDialog1.InitialDirectory = MyLastFolder
            Else
                If Not IsNothing(ModCCP.IRSession.inBoxFolder) Then
                    OpenFileDialog1.InitialDirectory = ModCCP.IRSession.inBoxFolder
                Else
                    OpenFileDialog1.InitialDirectory = ProjectFolder
                End If


            End If
            ' When pending changes exist, Cancel leaves before anything is cleared or the dialog
            ' is shown.
            If DocumentChanged Then
                Dim lb = ModuleComm.ShowMessage("You have pending changes, Merge your changes or select OK to continue without saving.", False, True, True)
                If lb = vbCancel Then
                    Exit Sub
                End If
            End If

            OpenFileDialog1.FileName = ""
            DisableAnimations()
            OpenFileDialog1.Filter = " Documents (pdf, tif, jpg, png, rtf, docx)|*.pdf; *.png; *.jpg; *.jpeg;*.tif; *.tiff;*.docx; *.rtf"
            OpenFileDialog1.Multiselect = False
            Me.exPanelSizing.Visible = False
            Me.btnPageAnnotate.Enabled = False
            If OpenFileDialog1.ShowDialog = DialogResult.OK Then

                ' The project is cleared only after a file is chosen, so cancelling the dialog
                ' keeps the current work.
                ClearProject()

                Dim strFile As String
                strFile = OpenFileDialog1.FileName
                OpenFileDialog1.InitialDirectory = System.IO.Path.GetDirectoryName(strFile)
                MyLastFolder = System.IO.Path.GetDirectoryName(OpenFileDialog1.FileName)
                tabMain.SelectedTab = TabItemPages2
                scMain.Panel1Collapsed = False
                Application.DoEvents()
                CurrentDoc.FileName = strFile
                CurrentDoc.DocTitle = System.IO.Path.GetFileNameWithoutExtension(strFile)


                Dim strType As String
                Dim pagecount As Integer
                ' Converted files go to the temp folder under the source's base name, and strFile
                ' is pointed at the result so the rest of the method always works on a PDF; PDF
                ' input matches no case and passes through unchanged.
                Dim tempPDFName As String = Temp_Path() & System.IO.Path.GetFileNameWithoutExtension(strFile) & ".pdf"
                ' Upper-casing the extension makes .Docx, .docx and .DOCX match the same case.
                Select Case Path.GetExtension(strFile).ToUpper()
                    Case ".DOCX", ".DOC", ".RTF"
                        strType = "text"
                        Me.Cursor = Cursors.WaitCursor
                        IRServices.ConvertRTFDocxtoPDF(strFile, tempPDFName)
                        strFile = tempPDFName
                    Case ".HTML", ".HTM"
                        Me.Cursor = Cursors.WaitCursor
                        IRServices.ConvertHTMLtoPDF(strFile, tempPDFName)
                        strFile = tempPDFName


                    Case ".TIF", ".TIFF", ".JPG", ".JPEG", ".PNG"
                        strType = "image"
                        Me.Cursor = Cursors.WaitCursor
                        IRServices.ConvertImageToPDF(strFile, tempPDFName, IRSession.RenderDPI, pagecount)
                        strFile = tempPDFName
                End Select
                tempPDFName = Path.ChangeExtension(strFile, ".pdf")

                btnPageAnnotate.Enabled = True
                Cursor = Cursors.AppStarting
                ' GDcurrentPDF is reset before OpenPDFFile loads strFile, and the project name
                ' comes from the base name of the file actually loaded.
                GDcurrentPDF.NewPDF()
                CurrentUser.CurrentProject = System.IO.Path.GetFileNameWithoutExtension(strFile)
                ' If the PDF cannot be opened, the project is cleared again so nothing half-loaded
                ' stays on screen.
                If OpenPDFFile(strFile) Then
                    tabMain.SelectedTab = TabItemPages2
                    AddtoMostRecents(CurrentUser.CurrentProject, strFile)

                    ' The tree icon type comes from GetDocType on the loaded PDF, replacing any
                    ' value set in the conversion branch.
                    strType = GetDocType(GDcurrentPDF)
                    AddNewTreeItem(strFile, strType)
                    tabMain.SelectedTab = TabItemPages2

                    InfoClick()
                    GdViewer1.DisplayFromGdPicturePDF(GDcurrentPDF)
                    ThumbPages2.LoadFromGdPicturePDF(GDcurrentPDF)

                    Dim sPage As Integer
                    sPage = 1
                    ' Saved thumbnail tags are restored starting from page 1, then every thumbnail
                    ' gets its position-based label.
                    LoadPDFThumbTags(sPage)
                    RenumberPages()
                    blnDocTypeChangesMade = True

                    ' TotalDocCOunt becomes the fifth field of each DataKeyString written by
                    ' AddNewTreeItem.
                    TotalDocCOunt = 1

                Else
                    ClearProject()
                End If


                Cursor = Cursors.Default
                refreshSizerLimit()
                Me.btnDocumentsShowTree.Visible = True
                Me.tsFileName.Text = System.IO.Path.GetFileName(strFile)
                CurrentDoc.SplitNumber = 1
                CurrentDoc.IsBarcodeExtracted = False

                ' The loaded PDF is saved to a GUID-named temp file and converted page by page to
                ' a TIFF stored as CurrentDoc.ActiveImage, with progress in the status bar.
                ' DoEvents and the short sleeps let the popups and labels repaint during the long
                ' conversion.
                If MiningProps.BarcodeMining Then
                    GDcurrentPDF.SelectPage(1)
                    Dim strImage As String = Temp_Path() & CurrentDoc.GUIID.ToString & ".tif"
                    Dim tempPDFFullPath As String = Temp_Path() & CurrentDoc.GUIID.ToString & ".pdf"
                    Me.Cursor = Cursors.WaitCursor
                    GDcurrentPDF.SaveToFile(tempPDFFullPath)

                    popupWarning("Please wait while we render pages ")
                    Application.DoEvents()
                    Thread.Sleep(200)
                    CurrentDoc.ActiveImage = strImage
                    tsDBIndex.Visible = True
                    tsDBIndex.Text = "Rendering Pages"

                    tsProgressBar.Visible = True
                    IRServices.ConvertPDF2TIF(tempPDFFullPath, CurrentDoc.ActiveImage, True, tsProgressBar, lblPanelProgress)
                    Thread.Sleep(200)

                    popupNotification("Rendering Pages Completed")
                    Application.DoEvents()

                    _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)
                    tsDBIndex.Visible = False
                    Application.DoEvents()
                    Dim sz As New Size
                    ' Thumbnails are enlarged by 10 percent on each run of this branch: 100 by 140
                    ' becomes 110 by 154.
                    sz.Width = ThumbPages2.ThumbnailSize.Width * 1.1
                    sz.Height = ThumbPages2.ThumbnailSize.Height * 1.1
                    ThumbPages2.ThumbnailSize = sz

                    tsProgressBar.Visible = False
                    Me.Cursor = Cursors.Default


                End If

            End If
        Catch ex As Exception
            ' Any failure while opening resets the cursor and shows the message in a box.
            Me.Cursor = Cursors.Default
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the PDF at newPath and makes a first-page thumbnail bitmap, or a lock-marked title
    ''' image for encrypted files. Any error is swallowed without a message or log entry.
    ''' </summary>
    Private Sub AddtoMostRecents(NewName As String, newPath As String)
        Try

            Dim Picturepdf As New GdPicturePDF
            Dim BitmapImage As Bitmap
            Dim myImageThumb As Integer
            Dim VImage As New GdPictureImaging
            Dim vheight As Single
            Dim vwidth As Single


            If File.Exists(newPath) Then

                If Picturepdf.LoadFromFile(newPath) = GdPictureStatus.OK Then 'open PDF file


                    'we make a Thumbnail of the first page

                    vwidth = Picturepdf.GetPageWidth()
                    vheight = Picturepdf.GetPageHeight()


                    ' Encrypted documents get the stock title image with a lock icon drawn at (80,
                    ' 40) instead of a page thumbnail.
                    If Picturepdf.IsEncrypted Then
                        BitmapImage = New Bitmap(My.Resources.ProjectTitle200)
                        Dim gr_dest As Graphics = Graphics.FromImage(BitmapImage)
                        Dim lock As New Bitmap(My.Resources.lock48)
                        gr_dest.DrawImage(lock, 80, 40)
                        lock = Nothing
                    Else
                        ' Only a page wider than tall counts as landscape (180 by 140); square and
                        ' portrait pages get 120 by 140.
                        If vwidth > vheight Then
                            myImageThumb = Picturepdf.CreateThumbnailHQ(180, 140, Color.Wheat)
                        Else
                            myImageThumb = Picturepdf.CreateThumbnailHQ(120, 140, Color.Wheat)
                        End If

                        ' A new GUID name per call keeps each thumbnail in its own file, so it
                        ' cannot clash with a file still held open by an earlier Image.FromFile.
                        Dim imagename As String = Guid.NewGuid.ToString()
                        If VImage.SaveAsPNG(myImageThumb, Temp_Path() & "/thumbnail" & imagename & ".png") <> GdPictureStatus.OK Then
                            VImage.SaveAsPNG(myImageThumb, Temp_Path() & "/thumbnail" & imagename & ".png")

                            BitmapImage = CType(Image.FromFile(Temp_Path() & "/thumbnail" & imagename & ".png"), Bitmap)
                        Else

                            BitmapImage = CType(Image.FromFile(Temp_Path() & "/thumbnail" & imagename & ".png"), Bitmap)

                        End If
                        VImage.ReleaseGdPictureImage(myImageThumb)

                    End If

                End If

                ' The document is closed whether or not it loaded, as long as the file existed.
                Picturepdf.CloseDocument()


                VImage.Dispose()
                If BitmapImage IsNot Nothing Then BitmapImage.Dispose()

            End If
        Catch ex As Exception


        End Try
    End Sub

    ''' <summary>
    ''' Adds one node under the first root of TreeGXDocs for the file, holding its thumbnail, a type
    ''' icon cell, a page-count cell and a pipe-delimited DataKeyString of pages, size in KB, last
    ''' write time, pages again and TotalDocCOunt. The node's Tag keeps the full path.
    ''' </summary>
    Private Sub AddNewTreeItem(fileName As String, strtype As String)
        Try

            Dim Picturepdf As New GdPicturePDF
            Dim myImageThumb As Integer
            Dim Ext As String
            Dim Pic2 As Integer
            Dim VImage As New GdPictureImaging
            Dim a As Integer
            Dim myDocsRoot As DevComponents.Tree.Node
            Dim myDocNode As DevComponents.Tree.Node

            Dim mydocImage As DevComponents.Tree.Cell
            Dim myDocText As DevComponents.Tree.Cell

            blnDocTypeChangesMade = True
            myDocsRoot = Me.TreeGXDocs.Nodes(0)
            myDocsRoot.Expanded = True
            myDocsRoot.Image = My.Resources._144_adobe

            myDocNode = New DevComponents.Tree.Node
            mydocImage = New DevComponents.Tree.Cell
            myDocText = New DevComponents.Tree.Cell


            mydocImage.Images.Image = My.Resources._144_adobe

            myDocNode.Text = Path.GetFileNameWithoutExtension(fileName)
            ' Names over 15 characters are cut and marked: "QuarterlyReportFinal" becomes
            ' "QuarterlyReport..".
            If myDocNode.Text.Length > 15 Then
                myDocNode.Text = Microsoft.VisualBasic.Left(myDocNode.Text, 15) & ".."
            End If

            myDocNode.CellPartLayout = eCellPartLayout.ImageTextControl


            myDocNode.CheckBoxVisible = False
            Ext = Path.GetExtension(fileName)
            ' Only this PDF test lower-cases the extension; the image and memo tests below match
            ' the extension as written.
            If (Ext.ToLower.Contains("pdf")) Then
                If Picturepdf.LoadFromFile(fileName) = GdPictureStatus.OK Then 'open PDF file

                    Dim finfo As FileInfo = New FileInfo(fileName)
                    Dim inDocsize As Integer
                    ' Size in whole KB, rounded: 1,600 bytes gives 1.5625, stored as 2.
                    inDocsize = (finfo.Length / 1024)
                    Dim LastModifiedDate As DateTime
                    LastModifiedDate = finfo.LastWriteTime
                    ' For an encrypted PDF a stored password is applied directly; without one the
                    ' user gets three tries, and failing them leaves without adding any node.
                    If Picturepdf.IsEncrypted Then
                        If CurrentDoc.DocPassword.Length = 0 Then
                            If GetPassword3Tries(Picturepdf) Then
                            Else
                                Picturepdf.Dispose()
                                VImage.Dispose()
                                Exit Sub
                            End If

                        Else
                            Picturepdf.SetPassword(CurrentDoc.DocPassword)
                        End If
                    End If

                    a = Picturepdf.GetPageCount()
                    Picturepdf.GetStat()
                    ' An unrecognized type keeps the generic PDF icon set on the image cell
                    ' earlier.
                    If strtype = "pdfimage" Then
                        mydocImage.Images.Image = My.Resources.imagePDF
                    ElseIf strtype = "pdftext" Then
                        mydocImage.Images.Image = My.Resources.textPDF
                    ElseIf strtype = "pdfocr" Then
                        mydocImage.Images.Image = My.Resources.searchablePDF
                    ElseIf strtype = "text" Then
                        mydocImage.Images.Image = My.Resources._143_word
                    ElseIf strtype = "image" Then
                        mydocImage.Images.Image = My.Resources._114_camera
                    End If
                    myImageThumb = Picturepdf.CreateThumbnailHQ(80, 100, Color.Wheat)
                    Picturepdf.GetStat()
                    ' The thumbnail reaches a Bitmap by way of the clipboard, so whatever the user
                    ' had copied is replaced.
                    VImage.CopyToClipboard(myImageThumb)
                    Dim bm As Bitmap = New Bitmap(Clipboard.GetImage)
                    VImage.ReleaseGdPictureImage(myImageThumb)
                    ' A lock overlay is drawn at (0, 6) for password-protected documents and a
                    ' bookmark overlay at (0, 60) when the document has bookmarks.
                    If CurrentDoc.DocPassword.Length > 0 Then
                        Dim gr_dest As Graphics = Graphics.FromImage(bm)
                        Dim lock As New Bitmap(My.Resources._045_lock)
                        gr_dest.DrawImage(lock, 0, 6)
                        gr_dest.Dispose()
                        lock = Nothing
                    End If
                    If CurrentDoc.BookMarkCount > 0 Then
                        Dim gr_dest As Graphics = Graphics.FromImage(bm)
                        Dim Bookmarks As New Bitmap(My.Resources._32_bookmark)
                        gr_dest.DrawImage(Bookmarks, 0, 60)
                        gr_dest.Dispose()
                        Bookmarks = Nothing
                    End If
                    myDocNode.Style = Me.TreeGXDocs.Styles(1)
                    ' A 12-page, 300 KB file with TotalDocCOunt 1 gives "12|300|<last write
                    ' time>|12|1|".
                    myDocNode.DataKeyString = a.ToString & "|" & inDocsize.ToString & "|" & LastModifiedDate.ToString & "|" & a.ToString & "|" & TotalDocCOunt.ToString & "|"

                    myDocNode.Cells.Add(mydocImage)
                    myDocText.Text = a.ToString
                    myDocNode.Cells.Add(myDocText)


                    myDocNode.Style = Me.TreeGXDocs.Styles(1)
                    myDocNode.Image = bm
                    myDocNode.Tag = fileName
                End If

            ElseIf Ext.Contains("tif") Or Ext.Contains("jpg") Or Ext.Contains("jpeg") Or Ext.Contains("png") Then
                GdPicture14.GdPictureDocumentUtilities.ReleaseAllGdPictureImages()
                Pic2 = VImage.CreateGdPictureImageFromFile(fileName)
                VImage.SelectPage(Pic2, 1)

                Dim newCell As DevComponents.Tree.Cell
                newCell = New DevComponents.Tree.Cell
                newCell.Images.Image = My.Resources._114_camera

                ' If thumbnailing fails, the clipboard gets a light-bulb placeholder and the error
                ' is logged, and the node is still added with what was set so far.
                Try
                    myImageThumb = VImage.CreateThumbnailHQ(Pic2, 80, 100, Color.Wheat)
                    Dim finfo As FileInfo = New FileInfo(fileName)
                    Dim intSize As Integer = finfo.Length / 1024
                    Dim creationDate1 As DateTime = finfo.LastWriteTime

                    a = VImage.GetPageCount(Pic2)


                    VImage.CopyToClipboard(myImageThumb)
                    myDocNode.Style = Me.TreeGXDocs.Styles(1)
                    myDocNode.DataKeyString = a.ToString & "|" & intSize.ToString & "|" & creationDate1.ToString & "|" & a.ToString & "|" & TotalDocCOunt.ToString & "|"
                    myDocNode.Style = Me.TreeGXDocs.Styles(1)
                    myDocNode.Image = Clipboard.GetImage
                    myDocNode.Tag = fileName


                    myDocText.Text = a.ToString
                    myDocNode.CellPartLayout = eCellPartLayout.ImageTextControl
                    myDocNode.Cells.Add(newCell)
                    myDocNode.Cells.Add(myDocText)
                    myDocNode.Tag = fileName

                Catch ex As Exception
                    Clipboard.Clear()
                    Clipboard.SetImage(My.Resources._513_light_bulb)
                    WriteLog("AddNewTreeItem:" + ex.Message, 1)
                End Try
            ElseIf Ext.Contains(".memo") Then
                Dim newCell As DevComponents.Tree.Cell
                newCell = New DevComponents.Tree.Cell
                newCell.Images.Image = My.Resources._001_doc
                a = 1
                Dim intSize As Integer = 1
                Dim creationdate As Date = Now
                myDocNode.Style = Me.TreeGXDocs.Styles(1)
                myDocNode.DataKeyString = "1" & "|" & intSize & "|" & creationdate.ToString & "|" & a.ToString & "|" & TotalDocCOunt.ToString & "|"
                myDocNode.Style = Me.TreeGXDocs.Styles(1)
                myDocNode.Image = My.Resources.memo80
                myDocNode.Tag = fileName


                myDocText.Text = a.ToString
                myDocNode.CellPartLayout = eCellPartLayout.ImageTextControl
                myDocNode.Cells.Add(newCell)
                myDocNode.Cells.Add(myDocText)
                myDocNode.Tag = fileName

            End If

            ' The node is added for any extension, including ones no branch matched, and for a PDF
            ' that failed to load; only the failed-password exit skips it.
            Picturepdf.Dispose()
            VImage.Dispose()
            myDocsRoot.Nodes.Add(myDocNode)
            myDocsRoot.ExpandAll()
        Catch ex As Exception
            WriteLog("AddNewTreeItem:" + ex.Message, 1)


        End Try
    End Sub

    ''' <summary>
    ''' Copies saved tags from strthumbTags, indexed by 1-based page, onto the 0-based thumbnail
    ''' items from StartPage to the last page; empty entries leave that item's tag as it was.
    ''' </summary>
    Private Sub LoadPDFThumbTags(ByRef StartPage As Integer)
        Dim intpage As Integer

        intpage = StartPage
        For x As Integer = intpage To GDcurrentPDF.GetPageCount
            If Not IsNothing(strthumbTags(x)) Then
                ThumbPages2.SetItemTag(x - 1, strthumbTags(x))
            End If
        Next

    End Sub
    ''' <summary>
    ''' Labels come from each thumbnail's position, so item 0 is always "Page 1" whatever its tag
    ''' holds.
    ''' </summary>
    Private Sub RenumberPages()

        For i As Integer = 1 To ThumbPages2.ItemCount
            ThumbPages2.SetItemText(i - 1, "Page " & i.ToString)
        Next

    End Sub

    ''' <summary>
    ''' Opens the documents tree and page view, setting the tree button to offer hiding it.
    ''' </summary>
    Private Sub RibbonTabFileIO_Click(sender As Object, e As EventArgs) Handles RibbonTabFileIO.Click
        scHome.SplitterDistance = 105
        HideMenuPanel()
        Me.TabControlLeft.SelectedTab = TabItemDocuments
        scMain.Panel1Collapsed = False
        btnDocumentsShowTree.Text = "Hide"
        btnDocumentsShowTree.Tooltip = "Hide the Document Structure Tree"
        Me.tabMain.SelectedTab = TabItemPages2

    End Sub

    ''' <summary>
    ''' All four home buttons return to the file ribbon tab with the same layout as the file tab
    ''' handler.
    ''' </summary>
    Private Sub btnPrivacyHome_Click(sender As Object, e As EventArgs) Handles btnPrivacyHome.Click, btnQCHome.Click, btnSettingsHome.Click, btnAnnotationsHome.Click
        scHome.SplitterDistance = 105
        HideMenuPanel()
        RibbonControlMain.SelectedRibbonTabItem = RibbonTabFileIO
        TabControlLeft.SelectedTab = TabItemDocuments
        scMain.Panel1Collapsed = False
        btnDocumentsShowTree.Text = "Hide"
        btnDocumentsShowTree.Tooltip = "Hide the Document Structure Tree"
        Me.tabMain.SelectedTab = TabItemPages2
    End Sub

    Private Sub RibbonTabItemAnnotations_Click(sender As Object, e As EventArgs) Handles RibbonTabAnnotations.Click
        HideMenuPanel()
        Me.tabMain.SelectedTab = TabItemAnnotations
        Me.TabControlLeft.SelectedTab = TabItemDocuments
        ' Unlike the file and home handlers, the annotations tab sets the tree button to Show.
        btnDocumentsShowTree.Text = "Show"
    End Sub

    Private Sub btnDocZoomOut_Click(sender As Object, e As EventArgs) Handles btnDocZoomOut.Click, btnDocsTreeGXZoomOut.Click, btnDocTreeZOut.Click, btnAnnotateTreeout.Click, btnPagesTreeOut.Click
        ' Zoom out and zoom in are not inverses: 0.75 then 1.25 leaves 0.9375 of the starting
        ' zoom.
        TreeGXDocs.Zoom = TreeGXDocs.Zoom * 0.75

    End Sub

    Private Sub btnDocZoomIn_Click(sender As Object, e As EventArgs) Handles btnDocZoomIn.Click, btnDocsTreeGXZoomIN.Click, btnDocTreeZIn.Click, btnAnnotateTreeIn.Click, btnPagesTreeIn.Click
        TreeGXDocs.Zoom = TreeGXDocs.Zoom * 1.25

    End Sub

    ''' <summary>
    ''' Looks for the first thumbnail whose tag's field 3 equals the node's 1-based position, e.g.
    ''' "3" for the third node, and shows that page. If none matches, only the tab switch happens.
    ''' </summary>
    Private Sub TreeGXDocs_NodeDoubleClick(sender As Object, e As TreeGXNodeMouseEventArgs) Handles TreeGXDocs.NodeDoubleClick
        If TreeGXDocs.SelectedNode.DataKeyString Is Nothing Then
            ' A node without a DataKeyString closes the structure flyout, but the search below
            ' still runs.
            FlyStructure.Close()
        End If
        tabMain.SelectedTab = TabItemAnnotations
        Dim strTag As String
        Dim strDocIndex As String
        Dim intDocIndex As Integer = TreeGXDocs.SelectedNode.Index + 1
        strDocIndex = intDocIndex.ToString
        For l As Integer = 0 To ThumbPages2.ItemCount - 1
            strTag = ThumbPages2.GetItemTag(l)
            If GetDataKey(strTag, 3, "|") = strDocIndex Then
                ' Thumbnail items are 0-based while viewer pages are 1-based, hence the added one.
                GdViewer1.DisplayPage(l + 1)
                Exit Sub
            End If
        Next
    End Sub

End Class
