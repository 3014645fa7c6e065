' Builds a working PDF project from files on disk and lets the user save and view it. A folder
' import passes each top-level file to AddFile2DocTree, which adds a tree node with a thumbnail, a
' type icon and a page count. When thumbnails are requested, it also calls PublishTreeDocument,
' which clones that file's pages onto the end of the shared GDcurrentPDF and records a tag for
' each new page. Shared form state links the steps: GDcurrentPDF, CurrentDoc, TotalDocCOunt,
' TotalFileSize, myDocs, strthumbTags and intCurrentPage. The save handlers write GDcurrentPDF
' through gdSaveToPDF, and the zoom and pan handlers only switch the viewer's mode.
Imports System.IO
Imports System.Drawing.Imaging
Imports GdPicture14

Imports Microsoft.VisualBasic.Compatibility
Imports System.ComponentModel
Imports DevComponents.Tree
Imports System.Data.SqlClient
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports SolreDor.EldaDorLib
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports SolreDor.QLM


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Animations are switched off before the new project is built; StartupNewProject does all of
    ''' the work.
    ''' </summary>
    Private Sub btnDocsNew_Click(ByVal sender As System.Object, e As System.EventArgs) Handles btnDocsNew2.Click
        DisableAnimations()
        StartupNewProject()
    End Sub

    ''' <summary>
    ''' An empty name from GetNewProject stops here with a message and leaves the open project
    ''' untouched. Any exception is swallowed, so a failure partway leaves the UI in whatever state
    ''' it had reached.
    ''' </summary>
    Private Sub StartupNewProject()
        Try
            Dim myNewProject As String = ""

            myNewProject = GetNewProject()

            If myNewProject.Length = 0 Then
                MsgBox("There was a problem creating a new project")
            Else
                ClearProject()
                ' ClearProject runs first, then the shared working document is reset, so the tree,
                ' viewer and thumbnails all start from an empty project.
                Me.GDcurrentPDF.NewPDF()
                SetupUI(True, False, False)
                exPanelSizing.Visible = False
                CurrentUser.CurrentProject = myNewProject
                CollapseMenuPanel()
                ' The root node shows the project name until a folder import renames it to "Doc
                ' Structure".
                TreeGXDocs.Nodes(0).Text = CurrentUser.CurrentProject
                tabMain.SelectedTab = TabItemPages2
                Me.TreeGXDocs.Refresh()
                ' The thumbnail strip is reloaded from the now-empty document so that it matches.
                ThumbPages2.LoadFromGdPicturePDF(Me.GDcurrentPDF)
            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Cancelling the folder dialog restores the cursor and returns before any document state
    ''' changes. Errors thrown by LoadDocumentStructure end up in this handler's Catch.
    ''' </summary>
    Private Sub btnLoadFolderToStructure_Click(ByVal sender As System.Object, e As System.EventArgs) Handles btnImportFolder.Click
        Try
            Dim SourceFolder As String
            blnIndexingTree = False

            Using browseFolder1 As New FolderBrowserDialog
                Me.Cursor = Cursors.WaitCursor
                browseFolder1.Description = IRSession.ProductName & " Folder Import"
                If browseFolder1.ShowDialog = DialogResult.OK Then
                    SourceFolder = browseFolder1.SelectedPath

                    ' Passing True makes each file's pages get appended to GDcurrentPDF, not only
                    ' listed in the tree.
                    LoadDocumentStructure(browseFolder1.SelectedPath, True)
                    DocumentChanged = True

                    'Ready the project name
                    Dim x = SourceFolder.Split("\")

                    ' The auto-save needs pages and an authorized user; And evaluates both sides.
                    ' For a project named Case1 the file is ProjectFolder\Case1.pdf.
                    If GDcurrentPDF.GetPageCount > 0 And CurrentUser.Authorized Then
                        gdSaveToPDF(ProjectFolder & "\" & CurrentUser.CurrentProject & ".pdf", GDcurrentPDF, Me.ThumbPages2, False, 0)
                        ' A plain Save then writes the project file, not the last imported one.
                        CurrentDoc.FileName = ProjectFolder & "\" & CurrentUser.CurrentProject & ".pdf"
                        DesktopAlert.PlaySound = False
                        DesktopAlert.Show("Auto Save Completed.", ChrW(61445).ToString, eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.Default,
                                          eAlertPosition.BottomRight, 7, Me._RunningAlertId, AddressOf AlertClicked)
                        ' The flag is cleared only after an auto-save; otherwise it stays True, so
                        ' the next Save prompts about pending changes.
                        DocumentChanged = False
                    End If

                Else
                    Me.Cursor = Cursors.Default
                    Exit Sub
                End If
            End Using
            ' These steps run for every confirmed folder, even one that yielded no pages.
            tabMain.SelectedTab = TabItemPages2
            setupSizer()
            CurrentDoc.SplitNumber = 1
            ' The viewer and thumbnails are refreshed from GDcurrentPDF only after all files have
            ' been cloned into it.
            Me.GdViewer1.DisplayFromGdPicturePDF(GDcurrentPDF)
            Me.ThumbPages2.LoadFromGdPicturePDF(GDcurrentPDF)
            LoadPDFThumbTags(1)

            Me.TreeGXDocs.Refresh()
            Me.Cursor = Cursors.Default

        Catch ex As Exception
            MsgBox("Error loading this folder: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Lists the folder's files with GetFiles and hands each one, in the order returned, to
    ''' AddFile2DocTree. New nodes go under the existing root, which is not cleared here, so
    ''' repeated imports accumulate.
    ''' </summary>
    Private Sub LoadDocumentStructure(ByVal SourceFolder As String, ByVal renderThumbs As Boolean)
        Dim strEntry As String
        Dim fileArray As String()

        Try
            ExpandMenuPanel()
            'We add files to the Folder/Documents
            Dim rootNode As Node

            ' Subfolders are not walked; only files directly inside SourceFolder are returned.
            fileArray = IO.Directory.GetFiles(SourceFolder, "*.*")


            rootNode = TreeGXDocs.Nodes(0)
            rootNode.Text = "Doc Structure"
            rootNode.Expanded = True
            rootNode.Image = My.Resources._001_doc


            WriteDebug("LoadDocStructure:" & SourceFolder, 1)

            For Each strEntry In fileArray
                AddFile2DocTree(strEntry, renderThumbs, Me.TreeGXDocs)
            Next

            Me.Cursor = Cursors.Default

        Catch ex As Exception
            ' Rethrowing keeps the original exception, so the caller's message box reports the
            ' real cause.
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Picks a branch by testing whether the lower-cased extension contains a substring, so ".docx"
    ''' takes the "doc" branch and ".tiff" the "tif" branch. Thumbnails pass through the clipboard:
    ''' each branch copies an image there and then reads node.Image back with Clipboard.GetImage, so
    ''' the clipboard's earlier content is replaced. Exceptions are reported per file, and the
    ''' caller's loop goes on to the next file.
    ''' </summary>
    Private Sub AddFile2DocTree(ByVal inFile As String, ByVal renderThumbs As Boolean, ByVal inTree As TreeGX)
        Dim strExt As String
        Dim strFile As String
        Dim tmpFile As String
        Dim imgDoc As Integer
        Dim SizeofCurrent As Double
        Dim szF As Integer
        Dim Dc As Integer
        Dim PgCount As Integer

        Dim thisnode As Node
        Dim DocParent As Node
        Dim dtModified As DateTime

        Try
            strFile = inFile
            Dim MyPDF As New GdPicture14.GdPicturePDF
            Dim imregular As New GdPicture14.GdPictureImaging
            thisnode = New Node
            Dim cCurrentBmp As Bitmap = Nothing
            Dim strType As String = ""

            thisnode.Text = Path.GetFileNameWithoutExtension(inFile)
            ' Long names are cut to 14 characters plus "..", e.g. "QuarterlyReport2020" becomes
            ' "QuarterlyRepor..".
            If thisnode.Text.Length > 14 Then thisnode.Text = Strings.Left(thisnode.Text, 14) & ".."
            thisnode.CellPartLayout = eCellPartLayout.TextBottom
            thisnode.CheckBoxVisible = False

            ' For a missing file the size stays 0 and dtModified keeps the default DateTime, and
            ' both still go into the node's key string.
            If File.Exists(inFile) Then
                Dim f As FileInfo = New FileInfo(inFile)
                SizeofCurrent = f.Length / 1024
                ' CInt rounds to the nearest even integer at .5: 2560 bytes is 2.5 KB and becomes
                ' 2, while 3584 bytes is 3.5 KB and becomes 4.
                szF = CInt(SizeofCurrent)
                dtModified = f.LastWriteTime
            End If

            strExt = Path.GetExtension(inFile).ToLower
            DocParent = inTree.Nodes(0)

            If strExt.ToLower.Contains("pdf") Then
                Dim CellIcon As New Cell
                Dim Pgcell As New Cell

                CellIcon.Images.Image = My.Resources._144_adobe

                If MyPDF.LoadFromFile(inFile, False) = GdPicture14.GdPictureStatus.OK Then
                    MyPDF.GetStat()
                    ' Because the password is emptied just before, an encrypted file always goes
                    ' through GetPassword3Tries.
                    CurrentDoc.DocPassword = ""
                    If MyPDF.IsEncrypted Then
                        If CurrentDoc.DocPassword.Length = 0 Then
                            GetPassword3Tries(MyPDF)
                        Else
                            MyPDF.SetPassword(CurrentDoc.DocPassword)
                        End If
                    End If

                    PgCount = MyPDF.GetPageCount
                    ' The type string picks the icon ("pdftext", "pdfocr", anything else treated
                    ' as an image PDF). It is also the last field of DataKeyString and is passed
                    ' on to PublishTreeDocument.
                    strType = GetDocType(MyPDF)
                    WriteDebug("   " & Path.GetFileName(strFile) & "|" & MyPDF.GetProducer & "|" & strType & "|" & PgCount.ToString, 2)
                    If strType = "pdftext" Then
                        CellIcon.Images.Image = My.Resources.textPDF
                    ElseIf strType = "pdfocr" Then
                        CellIcon.Images.Image = My.Resources.searchablePDF
                    Else
                        CellIcon.Images.Image = My.Resources.imagePDF
                    End If

                    ' The thumbnail cache sits next to the source with ".bmp" appended, e.g.
                    ' report.pdf gives report.pdf.bmp. A cached file is reused as is, and
                    ' cCurrentBmp then stays Nothing.
                    Dim strImg = strFile & ".bmp"

                    If File.Exists(strImg) Then
                        imgDoc = imregular.CreateGdPictureImageFromFile(strImg)
                        imregular.CopyToClipboard(imgDoc)
                    Else
                        ' An 80 by 100 thumbnail on a wheat background is made; success is judged
                        ' by GetStat, not by the returned id.
                        imgDoc = MyPDF.CreateThumbnailHQ(80, 100, Color.Wheat)
                        If MyPDF.GetStat = GdPicture14.GdPictureStatus.OK Then
                            imregular.CopyToClipboard(imgDoc)
                            cCurrentBmp = New Bitmap(Clipboard.GetImage)
                            ' A lock overlay is drawn at (0,6) when DocPassword is non-empty after
                            ' the password step.
                            If CurrentDoc.DocPassword.Length > 0 Then
                                Using g As Graphics = Graphics.FromImage(cCurrentBmp)
                                    Using cLock As New Bitmap(My.Resources._045_lock)
                                        g.DrawImage(cLock, 0, 6)
                                    End Using
                                End Using
                            End If
                            ' The bookmark overlay at (0,60) sits in the lower part of the
                            ' 100-pixel-high thumbnail.
                            If MyPDF.GetBookmarkCount > 0 Then
                                Using gbk As Graphics = Graphics.FromImage(cCurrentBmp)
                                    Using cMark As New Bitmap(My.Resources._32_bookmark)
                                        gbk.DrawImage(cMark, 0, 60)
                                    End Using
                                End Using
                            End If
                            ' The overlaid bitmap is put back on the clipboard, so the node image
                            ' read later includes both marks.
                            Clipboard.SetImage(cCurrentBmp)
                        End If
                        ' If the thumbnail failed, cCurrentBmp is Nothing and the raw GdPicture
                        ' image is cached instead.
                        If IsNothing(cCurrentBmp) Then
                            imregular.SaveAsBMP(imgDoc, strImg)
                        Else
                            ' A cache that can't be written (a read-only folder) leaves the node as it is.
                            Try
                                Using bmpFile As New FileStream(strImg, FileMode.Create)
                                    cCurrentBmp.Save(bmpFile, ImageFormat.Bmp)
                                End Using
                            Catch ex As Exception
                                WriteDebug("   thumbnail not cached: " & ex.Message, 1)
                            End Try
                        End If
                    End If
                Else

                    ' An unreadable PDF gets a generic bitmap and a page count of 1, and strType
                    ' stays empty.
                    cCurrentBmp = New Bitmap(My.Resources.PDF64)
                    PgCount = 1
                End If
                ' The count is raised before use, so the first document gets index 1; myDocs must
                ' be large enough for the highest index.
                TotalFileSize += SizeofCurrent
                TotalDocCOunt += 1
                imregular.ReleaseGdPictureImage(imgDoc)
                imregular.Dispose()
                myDocs(TotalDocCOunt).SourcePath = inFile

                thisnode.Style = TreeGXDocs.Styles(1)
                ' Key layout is "|sizeKB|modified|pages|index|type" with an empty first field;
                ' splitting on "|" gives six parts, e.g. "|120|…|3|1|pdftext".
                thisnode.DataKeyString = "|" & szF.ToString & "|" & dtModified.ToString & "|" & PgCount.ToString & "|" & TotalDocCOunt.ToString & "|" & strType
                thisnode.Style = TreeGXDocs.Styles(1)
                thisnode.Image = Clipboard.GetImage
                thisnode.Tag = strFile

                Pgcell.Text = PgCount.ToString

                thisnode.Cells.Add(CellIcon)
                thisnode.Cells.Add(Pgcell)
                ' Bookmarks are read while MyPDF is still open; it is closed and disposed right
                ' after.
                GetBookmarks(MyPDF, strFile, 0)
                MyPDF.CloseDocument()
                MyPDF.Dispose()
                ' PublishTreeDocument reopens the file from its path, so it does not depend on
                ' MyPDF, which is already disposed.
                If renderThumbs Then PublishTreeDocument(strFile, TotalDocCOunt, strType)

                DocParent.Nodes.Add(thisnode)

                If Not IsNothing(cCurrentBmp) Then cCurrentBmp.Dispose()

                Dc += 1
            ElseIf strExt.Contains("tif") Or strExt.Contains("jpg") Or strExt.Contains("jpeg") Or strExt.Contains("png") Then
                ' The image is first converted to a PDF in the temp folder, named after the
                ' source's base name; the node and the page import both use that PDF.
                tmpFile = Temp_Path() & Path.GetFileNameWithoutExtension(strFile) & ".pdf"
                IRServices.ConvertImageToPDF(strFile, tmpFile, IRSession.RenderDPI, PgCount)

                Dim CellIcon As New Cell
                Dim Pgcell As New Cell

                CellIcon.Images.Image = My.Resources._114_camera

                MyPDF.NewPDF()
                ' Here the index is consumed before loading, so a failed conversion still takes a
                ' number. The rtf/doc branch counts only on success.
                TotalDocCOunt += 1

                If MyPDF.LoadFromFile(tmpFile, False) = GdPicture14.GdPictureStatus.OK Then
                    PgCount = MyPDF.GetPageCount
                    TotalFileSize += SizeofCurrent
                    MyPDF.GetStat()
                    myDocs(TotalDocCOunt).SourcePath = inFile
                    imgDoc = MyPDF.CreateThumbnailHQ(80, 100, Color.Wheat)
                    MyPDF.GetStat()
                    imregular.CopyToClipboard(imgDoc)
                Else
                    PgCount = 1
                End If

                thisnode.Style = TreeGXDocs.Styles(1)
                ' Image files are tagged with the fixed type "image" rather than a detected PDF
                ' type.
                thisnode.DataKeyString = "|" & szF.ToString & "|" & dtModified.ToString & "|" & PgCount.ToString & "|" & TotalDocCOunt.ToString & "|image"
                thisnode.Style = TreeGXDocs.Styles(1)
                thisnode.Image = Clipboard.GetImage
                thisnode.Tag = strFile
                Pgcell.Text = PgCount.ToString
                thisnode.Cells.Add(CellIcon)
                thisnode.Cells.Add(Pgcell)
                MyPDF.CloseDocument()
                MyPDF.Dispose()
                imregular.ReleaseGdPictureImage(imgDoc)
                imregular.Dispose()
                ' The temp PDF, not the original image, is published, so PublishTreeDocument sees
                ' a .pdf extension.
                If renderThumbs Then PublishTreeDocument(tmpFile, TotalDocCOunt, "image")

                DocParent.Nodes.Add(thisnode)
                Dc += 1
            ElseIf strExt.Contains("rtf") Or strExt.Contains("doc") Then
                tmpFile = Temp_Path() & Path.GetFileNameWithoutExtension(strFile) & ".pdf"
                IRServices.ConvertRTFDocxtoPDF(strFile, tmpFile)

                Dim CellIcon As New Cell
                Dim Pgcell As New Cell

                CellIcon.Images.Image = My.Resources._143_word

                MyPDF.NewPDF()

                If MyPDF.LoadFromFile(tmpFile, False) = GdPicture14.GdPictureStatus.OK Then
                    PgCount = MyPDF.GetPageCount
                    TotalFileSize += SizeofCurrent
                    TotalDocCOunt += 1
                    MyPDF.GetStat()
                    myDocs(TotalDocCOunt).SourcePath = inFile
                    imgDoc = MyPDF.CreateThumbnailHQ(80, 100, Color.Wheat)
                    MyPDF.GetStat()
                    imregular.CopyToClipboard(imgDoc)

                    thisnode.Style = TreeGXDocs.Styles(1)
                    ' Converted documents are tagged with the type "text".
                    thisnode.DataKeyString = "|" & szF.ToString & "|" & dtModified.ToString & "|" & PgCount.ToString & "|" & TotalDocCOunt.ToString & "|text"
                    thisnode.Style = TreeGXDocs.Styles(1)
                    thisnode.Image = Clipboard.GetImage
                    thisnode.Tag = strFile
                    Pgcell.Text = PgCount.ToString
                    thisnode.Cells.Add(CellIcon)
                    thisnode.Cells.Add(Pgcell)
                    MyPDF.CloseDocument()
                    imregular.ReleaseGdPictureImage(imgDoc)
                    If renderThumbs Then PublishTreeDocument(tmpFile, TotalDocCOunt, "text")

                    DocParent.Nodes.Add(thisnode)

                    Dc += 1
                End If
                MyPDF.Dispose()
                imregular.Dispose()

            ElseIf strExt.ToLower.Contains("bmp") Then


            End If

        Catch ex As Exception
            ' The method returns after reporting, so one bad file does not stop the caller's loop.
            MsgBox("AddFile2DocTree:" & ex.Message & " on " & inFile)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Appends one file's pages to the end of GDcurrentPDF. Each new page gets a tag
    ''' "name|sizeKB|MM/dd/yyyy|index|type", stored in strthumbTags under its new page number.
    ''' Errors are shown and not rethrown, and the UI is refreshed after every file.
    ''' </summary>
    Private Sub PublishTreeDocument(ByVal filePath As String, ByVal DocIndex As Integer, ByVal DocType As String)
        Try
            Dim mycontDoc As New GdPicture14.GdPicturePDF
            Dim docName As String = ""
            Dim strPdfHotTags As String
            Dim dblFileSize As Single
            Dim strExt As String
            Dim dtModified As DateTime
            Dim iActionId As Integer
            Dim iBookmarkId As Integer
            Dim strFromPage As String = ""

            closeFlyouts()
            selectedPage = 0

            docName = Path.GetFileNameWithoutExtension(filePath)
            WriteDebug("PublishTreeDocument: " & docName & "|", 1)

            Dim mm As GdPicture14.GdPictureStatus
            ' The FileInfo is created before the existence check. A missing file skips all page
            ' work but still runs the UI refresh below.
            Dim f As FileInfo = New FileInfo(filePath)
            Dim iPgCount As Integer

            If File.Exists(filePath) Then
                ' A Single keeps fractions, so 1536 bytes goes into the tag as "1.5".
                dblFileSize = f.Length / 1024
                dtModified = f.LastWriteTime
                strExt = Path.GetExtension(filePath).ToUpper
                iPgCount = 1

                ' filePath is redirected to the converted PDF while strExt keeps the original
                ' extension. AddFile2DocTree already passes .pdf paths, so from there nothing in
                ' this Select matches.
                Select Case strExt.ToUpper
                    Case ".JPG", ".JPEG", ".PNG", "BMP", "TIF", "TIFF"
                        Dim strImagePDF As String = Temp_Path() & "\" & Path.GetFileNameWithoutExtension(filePath) & ".pdf"
                        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
                        IRServices.ConvertImageToPDF(filePath, strImagePDF, IRSession.RenderDPI, iPgCount)
                        filePath = strImagePDF
                        Me.Cursor = System.Windows.Forms.Cursors.Default
                    Case ".DOCX", ".DOC", ".RTF"
                        Dim strDocPDF As String = Temp_Path() & "\" & Path.GetFileNameWithoutExtension(filePath) & ".pdf"
                        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
                        IRServices.ConvertRTFDocxtoPDF(filePath, strDocPDF)
                        filePath = strDocPDF
                        Me.Cursor = System.Windows.Forms.Cursors.Default
                End Select

                'If this is a pdf then add as many pages as it has
                If strExt.ToUpper = ".PDF" Then
                    If mycontDoc.LoadFromFile(filePath, False) = GdPicture14.GdPictureStatus.OK Then
                        mm = mycontDoc.GetStat
                        Dim bft = mycontDoc.IsEncrypted

                        iPgCount = mycontDoc.GetPageCount
                        mycontDoc.GetAuthor()
                        ' An empty working document is recreated before cloning so that the pages
                        ' append to a fresh PDF.
                        If GDcurrentPDF.GetPageCount = 0 Then GDcurrentPDF.NewPDF()
                        GdPictureDocumentUtilities.ReleaseAllGdPictureImages()

                        ' CurrentDoc's title and file name are set on every page, so after the
                        ' loop they name this file; a plain Save later writes to that path.
                        For icx As Integer = 1 To mycontDoc.GetPageCount
                            CurrentDoc.DocTitle = docName
                            CurrentDoc.FileName = filePath

                            mycontDoc.SelectPage(icx)
                            CurrentDoc.HasText = mycontDoc.PageHasText
                            ' ClonePage appends the page; a failed status gets one retry, and a
                            ' second failure is only logged.
                            GDcurrentPDF.ClonePage(mycontDoc, icx)
                            mm = GDcurrentPDF.GetStat

                            WriteDebug("   Page " & icx.ToString & "|" & mycontDoc.IsPageImage & "|" & mycontDoc.PageHasText & "|" & mm.ToString, 3)
                            If Not mm = GdPicture14.GdPictureStatus.OK Then
                                GDcurrentPDF.ClonePage(mycontDoc, icx)
                                mm = GDcurrentPDF.GetStat
                                If Not mm = GdPicture14.GdPictureStatus.OK Then
                                    WriteDebug("  Error cloning page", 0)
                                End If
                            End If

                            ' When the dynamic stamp box is checked, a line annotation and a stamp
                            ' carrying the tbDynamicStamp text are added for each cloned page.
                            If chkDynamicStamp.Checked Then
                                GDcurrentPDF.AddLineAnnotation(1, 1, 3, 3, "test", "test2", GdPicture14.PdfAnnotationLineEndingStyle.PdfAnnotationLineEndingStyleSquare,
                                                               GdPicture14.PdfAnnotationLineEndingStyle.PdfAnnotationLineEndingStyleSquare,
                                                               True, 0.25F, GdPicture14.PdfAnnotationBorderStyle.PdfAnnotationBorderStyleSolid, 0, 0, 1, 255, 255, 255)
                                GDcurrentPDF.AddStampAnnotation(3, 3, 3, 3, "Me", Me.tbDynamicStamp.Text, GdPicture14.PdfRubberStampAnnotationIcon.DraftDark, 1, 255, 50, 50)
                            End If

                            strFromPage = docName
                            intCurrentPage += 1
                            strPdfHotTags = docName & "|" & dblFileSize.ToString & "|" & dtModified.ToString("MM/dd/yyyy") & "|" & DocIndex.ToString & "|" & DocType
                            WriteDebug(icx.ToString & "|" & GDcurrentPDF.GetPageCount & "|" & strPdfHotTags, 3)
                            ' The slot is the page count after the clone, i.e. the new page's
                            ' number. Appending a 2-page file to a 5-page document fills slots 6
                            ' and 7.
                            strthumbTags(GDcurrentPDF.GetPageCount) = strPdfHotTags
                        Next

                        mycontDoc.CloseDocument()
                        _documentFormat = GdPicture14.DocumentFormat.DocumentFormatPDF
                    End If
                Else
                    'Single images (bmp, tiff, etc)
                    Me._currentImage = Me._gdPictureImaging.TiffCreateMultiPageFromFile(filePath)
                    If Me._currentImage <> 0 Then
                        Me._documentFormat = GdPicture14.DocumentFormat.DocumentFormatTIFF

                        For j As Integer = 1 To Me._gdPictureImaging.GetPageCount(Me._currentImage)
                            _gdPictureImaging.SelectPage(_currentImage, j)
                            Me.GDcurrentPDF.AddImageFromGdPictureImage(Me._currentImage, GdPicture14.PdfAdvancedImageCompression.OriginalJPEG)

                            strFromPage = docName
                            intCurrentPage += 1

                            Me.ThumbPages2.AddItemFromGdPictureImage(Me._currentImage)
                            ' Item text uses the running counter across all imported files, e.g.
                            ' "Page7".
                            Me.ThumbPages2.SetItemText(Me.ThumbPages2.ItemCount - 1, "Page" & intCurrentPage.ToString)
                            Me.ThumbPages2.SetItemTag(Me.ThumbPages2.ItemCount - 1, docName & "|" & dblFileSize.ToString & "|" & dtModified.ToString("MM/dd/yyyy") & "|" & DocIndex.ToString & "|" & DocType)
                        Next

                        If docName <> strFromPage Then
                            iActionId = GDcurrentPDF.NewActionGoTo(GdPicture14.PdfDestinationType.DestinationTypeFit, intCurrentPage, 0, 0, 0, 0, 1)
                            iBookmarkId = GDcurrentPDF.NewBookmark(rootBookmarkID, docName)
                            GDcurrentPDF.SetBookmarkAction(iBookmarkId, iActionId)
                        End If

                    End If
                End If
            Else
                iPgCount = 1
            End If

            mycontDoc.Dispose()
            ' The UI refresh and tab switch run once per published file, even when the file was
            ' missing.
            SetupUI(True, True, True)
            TreeGXDocs.Refresh()
            tabMain.SelectedTab = TabItemPages2
        Catch ex As System.Exception
            MsgBox("PublishTreeDoc:" & ex.Message & " on " & filePath)
        End Try
    End Sub
    ''' <summary>
    ''' Handles both Save and Save As. An unlicensed session only gets an alert. With pending
    ''' changes, Cancel aborts and OK continues. Save As asks for a path; plain Save writes straight
    ''' to CurrentDoc.FileName, which is set by the folder auto-save or by PublishTreeDocument.
    ''' </summary>
    Private Sub btnSaveToPDF_Click(sender As System.Object, e As System.EventArgs) Handles btnDocsSave2.Click, btnFileSaveAs.Click
        Dim dr As DialogResult
        Dim numberSelectedPages As Integer

        Dim strNewPDF As String

        If Not IRSession.Authorized Then
            DesktopAlert.Show("Your license is inactive.  Saving is disabled.", ChrW(61445).ToString, eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.Default,
                              eAlertPosition.BottomRight, 7, Me._RunningAlertId, AddressOf AlertClicked)
            Exit Sub
        End If

        If Me.DocumentChanged Then
            Dim v As MsgBoxResult
            v = ShowMessage("You have pending changes, Merge your changes or select OK to continue without saving your changes.", False, True, True)
            If v = MsgBoxResult.Cancel Then Exit Sub
        End If

        If sender Is btnFileSaveAs Then
            Dim sFileDialog As New System.Windows.Forms.SaveFileDialog
            sFileDialog.FileName = ""
            ' In VB, a Nothing SourcePDF compares equal to "", so it falls through to the next
            ' folder choice. Project folder is the last fallback.
            If CurrentDoc.SourcePDF <> "" Then
                sFileDialog.InitialDirectory = Path.GetDirectoryName(CurrentDoc.SourcePDF)
            ElseIf Not IsNothing(MyLastFolder) Then
                sFileDialog.InitialDirectory = MyLastFolder
            ElseIf Not IsNothing(IRSession.inBoxFolder) Then
                sFileDialog.InitialDirectory = IRSession.inBoxFolder
            Else
                sFileDialog.InitialDirectory = ProjectFolder
            End If
            sFileDialog.Title = "Save " & IRSession.ProductName & " File"
            sFileDialog.CheckFileExists = False
            sFileDialog.CheckPathExists = True
            sFileDialog.DefaultExt = "txt"
            sFileDialog.Filter = "PDF files (*.pdf)|*.pdf"
            sFileDialog.FilterIndex = 1
            sFileDialog.RestoreDirectory = True
            dr = sFileDialog.ShowDialog()
            If dr = Windows.Forms.DialogResult.OK Then
                PDFSettings.PDFBookmarkDocuments = False

                If GDcurrentPDF.GetPageCount > 0 Then
                    numberSelectedPages = 0
                    ' The selected-page count is handed to the OCR step, which runs before the
                    ' file is written when searchable output is on.
                    numberSelectedPages = PagesAreSelected()

                    If PDFSettings.SearchablePDF Then gdOCRToPDF(GDcurrentPDF, Me.ThumbPages2, numberSelectedPages)

                    If numberSelectedPages > 0 And 0 Then
                        gdSaveToPDF(sFileDialog.FileName, GDcurrentPDF, Me.ThumbPages2, False, 0)
                    Else
                        gdSaveToPDF(sFileDialog.FileName, GDcurrentPDF, Me.ThumbPages2, False, 0)
                    End If
                    DocumentChanged = False
                    DesktopAlert.Show("Save Completed", ChrW(61445).ToString, eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.Default, eAlertPosition.BottomRight, 7, Me._RunningAlertId, AddressOf AlertClicked)
                    ' After Save As the project takes the saved file's base name and is added to
                    ' the recent list. SourcePDF is updated so the next Save As opens in that
                    ' folder; CurrentDoc.FileName is not changed.
                    strNewPDF = Path.GetFileNameWithoutExtension(sFileDialog.FileName)
                    CurrentUser.CurrentProject = strNewPDF
                    AddtoMostRecents(CurrentUser.CurrentProject, sFileDialog.FileName)
                    CurrentDoc.SourcePDF = sFileDialog.FileName

                Else
                    MsgBox("There are no pages associated with this image")
                    Exit Sub
                End If
            Else
                Exit Sub
            End If
        Else
            ' No dialog is shown here: the target is whatever path CurrentDoc.FileName holds at
            ' this point.
            gdSaveToPDF(CurrentDoc.FileName, GDcurrentPDF, Me.ThumbPages2, False, 0)
            DocumentChanged = False
            DesktopAlert.Show("Save Completed", ChrW(61445).ToString, eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.Default, eAlertPosition.BottomRight, 7, Me._RunningAlertId, AddressOf AlertClicked)
        End If
    End Sub
    ''' <summary>
    ''' Zoom in, zoom out and fit act only on the viewer's display, not on the document.
    ''' </summary>
    Private Sub btnZoomIn_Click(sender As System.Object, e As System.EventArgs) Handles btnPageZoomin.Click
        Me.GdViewer1.ZoomIN()
    End Sub
    Private Sub btnZoomOut_Click(sender As System.Object, e As System.EventArgs) Handles btnPageZoomOut.Click
        Me.GdViewer1.ZoomOUT()
    End Sub
    Private Sub btnZoomAll_Click(sender As System.Object, e As System.EventArgs) Handles btnPageZoomExtents.Click
        Me.GdViewer1.SetZoomFitViewer()
    End Sub
    ''' <summary>
    ''' The magnifier mode is shown by a cross cursor and stays active until another mode is chosen.
    ''' </summary>
    Private Sub btnZoomWin_Click(sender As System.Object, e As System.EventArgs) Handles btnPageZoomWindow.Click
        Me.GdViewer1.MouseMode = ViewerMouseMode.MouseModeMagnifier
        Me.GdViewer1.Cursor = Cursors.Cross
    End Sub
    ''' <summary>
    ''' Pan mode uses the four-way sizing cursor as its visual cue.
    ''' </summary>
    Private Sub btnPan_Click(sender As System.Object, e As System.EventArgs) Handles btnPageViewPan.Click
        Me.GdViewer1.MouseMode = ViewerMouseMode.MouseModePan
        Me.GdViewer1.Cursor = Cursors.SizeAll
    End Sub

End Class
