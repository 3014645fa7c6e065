Imports System.Linq
Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json
Imports SolreDor.EldaDorLib
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports DevComponents.AdvTree
Imports GdPicture14

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Declarations"

#End Region

#Region "ClickEvents"
    ''' <summary>
    ''' Handles a click on a document node: shows its details, opens the structure flyout and
    ''' selects the node's pages in the thumbnail strip.
    ''' </summary>
    Private Sub TreeGXDocs_NodeClick(sender As Object, e As DevComponents.Tree.TreeGXNodeMouseEventArgs) Handles TreeGXDocs.NodeClick
        Try
            Dim objnode As DevComponents.Tree.Node = TryCast(sender, DevComponents.Tree.Node)
            objnode = TreeGXDocs.SelectedNode
            ' Nodes without a data key close the flyout and show nothing more.
            If objnode.DataKeyString Is Nothing Then
                FlyStructure.Close()
                Exit Sub
            End If
            If objnode.DataKeyString.Contains("JSON") Then
                FlyStructure.Close()
                FlyStructure.DisplayMode = eFlyoutDisplayMode.Manual
                tabMain.SelectedTab = TabItemAnnotations
                If objnode.DataKeyString.ToLower.Contains("doc") Then
                    ' The node tag holds a 24-character host, one separator character and then the
                    ' JSON text. For a 30-character tag, the host is characters 1 to 24 and the
                    ' JSON is the last 5 characters.
                    Dim strComputerName = Strings.Left(objnode.Tag, 24)
                    Dim strJsonText = Strings.Right(objnode.Tag, objnode.Tag.length - 25)
                    GdViewer1.DisplayFromHTTP(strComputerName, strJsonText, 443)

                    GdViewer1.Visible = True
                End If
                Exit Sub
            End If

            Dim nodeIdx = objnode.Index
            If IsNothing(objnode) = False Then
                btnDocRemove.Enabled = True
                btnDocScan.Enabled = True
                btnDocRemove.SymbolColor = System.Drawing.Color.White

                objnode.Checked = True
                lblDocInfoTitle.Text = objnode.Text
                ' Node data key fields read here: 1 is the size in KB, 2 the date, 3 the page
                ' count and 4 the document number.
                Dim strdkey As String = GetDataKey(objnode.DataKeyString, 2, "|")
                lblinfoDocDate.Text = strdkey
                strdkey = GetDataKey(objnode.DataKeyString, 1, "|")
                lblinfoDocSize2.Text = strdkey & " KB"
                lblInfoDocPageCountText.Text = GetDataKey(objnode.DataKeyString, 3, "|")

                CPPctOfFile.Visible = IRSession.DocSizeManager
                lblSizer.Visible = IRSession.DocSizeManager
                pbarSizer.Visible = IRSession.DocSizeManager
                ' strdkey now holds field 1, the size in KB, because it was reassigned after the
                ' date was read.
                If IRSession.DocSizeManager = True Then
                    If IsNumeric(strdkey) = True Then
                        ' This document's share of the total size, in percent. 250 KB of a 1000 KB
                        ' total gives 25.
                        CPPctOfFile.Value = CInt(strdkey) * 100 / TotalFileSize
                    End If
                    ' The panel is taller when the size controls are shown.
                    exPanelSizing.Height = 362
                Else
                    exPanelSizing.Height = 230

                End If


                Dim strDocNumber As String = GetDataKey(TreeGXDocs.SelectedNode.DataKeyString, 4, "|")
                If IsNumeric(strDocNumber) = True Then
                    Dim strDocNbr As Integer = CInt(strDocNumber)
                    FlyStructure.TargetControl = TreeGXDocs

                    Dim ic As Integer = 1

                    ' Barcode mode is detected from the text of the first root node.
                    If TreeGXDocs.Nodes(0).Text.ToLower.Contains("barcode") Then
                        lblFlyDocName.Text = GetOutputString(ModuleStartUp.MiningProps.FileRenameString, objnode.Tag, "|", IRServices.PageRegexResults(ic), False, "1") & ".pdf"
                        lblFlyDocName.Text = IRServices.ReplaceSpecialCharacters(lblFlyDocName.Text, False)
                        lblFlyPath.Text = "Destination: <Dest Folder>\" & GetOutputString(ModuleStartUp.MiningProps.FolderString, objnode.Tag, "|", IRServices.PageRegexResults(ic), False, "1")

                        flyPBox.Image = My.Resources._144_adobe
                        FlyStructure.Content = PanelStructureNode
                        ' myDocs is read at the node index plus one, so tree node 0 maps to
                        ' myDocs(1).
                        Dim strBarcodeTypes As String() = Split((ModuleStartUp.myDocs(nodeIdx + 1).BarcodeType), "|")
                        Dim strBarcodeValues As String() = Split((ModuleStartUp.myDocs(nodeIdx + 1).Barcodes), "|")
                        Dim strBarcodeConf As String() = Split((ModuleStartUp.myDocs(nodeIdx + 1).Confidence), "|")
                        ' The first type and confidence are defaults. When a document has fewer
                        ' types or confidences than values, the last one found is reused. Values
                        ' "A|B|C" with type "QR" label all three as QR.
                        Dim strBarcodeType As String = strBarcodeTypes(0)
                        Dim strConfidence As String = strBarcodeConf(0)
                        rtbBarcodeValues.Text = ""
                        PanelStructureNode.Height = 165
                        For iBar As Integer = 0 To UBound(strBarcodeValues)
                            If strBarcodeTypes.Length > iBar Then
                                strBarcodeType = strBarcodeTypes(iBar)
                            End If
                            If strBarcodeConf.Length > iBar Then
                                strConfidence = strBarcodeConf(iBar)
                            End If
                            ' Each line reads like "[%bar1:QR:90] value", numbered from 1.
                            rtbBarcodeValues.Text = rtbBarcodeValues.Text & "[%bar" & (iBar + 1).ToString & ":" & strBarcodeType & ":" & strConfidence & "] " & strBarcodeValues(iBar) & vbCrLf
                        Next
                        FlyStructure.Show()
                    ElseIf objnode.DataKeyString.Contains("JSON") Then
                    Else
                        lblFlyDocName.Text = Path.GetFileName(objnode.Tag)
                        lblFlyPath.Text = Path.GetDirectoryName(objnode.Tag)
                        flyPBox.Image = objnode.Cells(1).Images.Image
                        PanelStructureNode.Height = 75
                        Dim flywidth As Boolean = exPanelSizing.Expanded
                        FlyStructure.Content = exPanelSizing
                        rtbBarcodeValues.Text = lblInfoDocPageCountText.Text & " Pages"
                        FlyStructure.Show()
                    End If

                    If e.Button = MouseButtons.Right Or MouseButtons.Left Then
                        ' Single-select mode is used to drop the earlier selection before
                        ' multi-select is turned back on for this document's pages.
                        ThumbPages2.MultiSelect = False
                        ThumbPages2.SelectItem(1)
                        ThumbPages2.SelectItem(2)
                        ThumbPages2.SetItemSelectState(2, False)
                        ThumbPages2.MultiSelect = True
                        For iPag As Integer = 0 To ThumbPages2.ItemCount - 1
                            Dim strtag As String = ThumbPages2.GetItemTag(iPag)
                            ' Field 3 of a page tag is the document counter written in
                            ' LoadFiletoPages.
                            strDocNumber = GetDataKey(strtag, 3, "|")
                            If IsNumeric(strDocNumber) = True Then
                                If CInt(strDocNumber) = strDocNbr Then

                                    ThumbPages2.SetItemSelectState(iPag, True)
                                End If
                            End If
                        Next

                    Else

                    End If


                End If

            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub btnDocRemove_Click(sender As Object, e As EventArgs) Handles btnDocRemove.Click
        Try
            If IsNothing(TreeGXDocs.SelectedNode) = False Then
                ' The key is captured before the node is removed, because the selected node
                ' changes afterwards.
                Dim strKey = TreeGXDocs.SelectedNode.DataKeyString
                If IsNumeric(GetDataKey(strKey, 1, "|")) = True Then
                    TotalFileSize -= CInt(GetDataKey(strKey, 1, "|"))
                End If

                Dim strDocNumber As String = GetDataKey(TreeGXDocs.SelectedNode.DataKeyString, 4, "|")
                If IsNumeric(strDocNumber) = True Then
                    Dim nDocNum As Integer = CInt(strDocNumber)

                    ' Pages are walked from the end so that removing one does not shift the items
                    ' still to be visited. The PDF is 1-based and the thumbnails are 0-based,
                    ' hence iPage + 1.
                    For iPage As Integer = ThumbPages2.ItemCount - 1 To 0 Step -1
                        Dim strtag As String = ThumbPages2.GetItemTag(iPage)
                        strDocNumber = GetDataKey(strtag, 3, "|")
                        If IsNumeric(strDocNumber) = True Then
                            If CInt(strDocNumber) = nDocNum Then
                                GDcurrentPDF.DeletePage(iPage + 1)
                                ThumbPages2.RemoveItem(iPage)
                            End If
                        End If
                    Next
                End If

                TreeGXDocs.SelectedNode.Remove()
                btnDocRemove.Enabled = True

                btnDocScan.Enabled = True

                btnDocRemove.SymbolColor = System.Drawing.Color.White

                Dim strfilekey As String = GetDataKey(strKey, 1, "|")
            End If

            Call InfoClick()
            CurrentDoc.FileName = ""
            CurrentDoc.Pagecount = 0
            CurrentDoc.Author = ""
            CurrentDoc.DocTitle = ""

            ThumbPages2.Refresh()
            Call refreshSizerLimit()

            ' setupSizer has no zero-limit default. Here it runs after refreshSizerLimit has set
            ' one.
            Call setupSizer()
            RenumberPages()

            DocumentChanged = True
        Catch ex As Exception
            MsgBox("RemoveDoc " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the total size as a percentage of the limit and colours the bar above 80% and above
    ''' 95%.
    ''' </summary>
    Private Sub refreshSizerLimit()
        ' A zero limit is replaced by 2 MB so that the division below cannot be by zero.
        If IRSession.DocSizeLimit = 0 Then
            IRSession.DocSizeLimit = 2
        End If
        ' The total is in KB and the limit in MB (x1000). 1500 KB against a 2 MB limit gives
        ' 1500*100/2000 = 75. The result is rounded when stored as an Integer.
        Dim shtCurrent As Integer = TotalFileSize * 100 / (IRSession.DocSizeLimit * 1000)
        pbarSizer.Value = shtCurrent
        pbarSizer.Text = shtCurrent.ToString & "%"
        lblSizer.Text = "Document use of " & IRSession.DocSizeLimit.ToString & "MB Limit"
        If shtCurrent > 95 Then
            pbarSizer.ColorTable = eProgressBarItemColor.Error
        ElseIf shtCurrent > 80 Then
            pbarSizer.ColorTable = eProgressBarItemColor.Paused
        Else
            pbarSizer.ColorTable = eProgressBarItemColor.Normal
        End If
    End Sub

    Private Sub setupSizer()
        Try
            Dim shtCurrent As Integer = TotalFileSize * 100 / (IRSession.DocSizeLimit * 1000)
            pbarSizer.Value = shtCurrent
            pbarSizer.Text = shtCurrent.ToString & "%"

            lblSizer.Text = "Document use of " & IRSession.DocSizeLimit.ToString & "MB Limit"
            If shtCurrent > 95 Then
                pbarSizer.ColorTable = eProgressBarItemColor.Error
            ElseIf shtCurrent > 80 Then
                pbarSizer.ColorTable = eProgressBarItemColor.Paused
            Else
                pbarSizer.ColorTable = eProgressBarItemColor.Normal
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnImportDocToPages_Click(sender As Object, e As EventArgs) Handles btnDocInsertBefore.Click, btnDocInsertAfter.Click, btnDocInsertBefore2.Click, btnDocInsertAfter2.Click, btnDocAddToEnd2.Click, btnDocAddToENd.Click
        Try
            Dim intPages As Integer
            Dim strDocType = ""
            Dim strTempFleIn As String
            blnIndexingTree = False

            OpenFileDialog1.FileName = ""
            OpenFileDialog1.InitialDirectory = MyLastFolder
            ' Word, RTF and image files are converted to a PDF of the same base name in the temp
            ' folder.
            OpenFileDialog1.Filter = IRSession.ProductName & " Documents (pdf, tif, jpg, png, rtf, docx)|*.pdf; *.png; *.jpg; *.jpeg;*.tif; *.tiff;*.docx; *.rtf"

            OpenFileDialog1.Multiselect = False


            If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
                Me.Cursor = Cursors.WaitCursor
                Dim strFilename As String = OpenFileDialog1.FileName
                strTempFleIn = Temp_Path() & Path.GetFileNameWithoutExtension(strFilename) & ".pdf"

                CurrentDoc.DocPassword = ""
                CurrentDoc.BookMarkCount = 0
                MyLastFolder = System.IO.Path.GetDirectoryName(OpenFileDialog1.FileName)


                Select Case System.IO.Path.GetExtension(strFilename).ToUpper
                    ' After a conversion, strFilename points to the temp PDF. For HTML, strDocType
                    ' stays empty.
                    Case ".DOCX", ".DOC", ".RTF"
                        strDocType = "text"
                        Me.Cursor = Cursors.WaitCursor
                        IRServices.ConvertRTFDocxtoPDF(strFilename, strTempFleIn)
                        strFilename = strTempFleIn
                    Case ".HTML", ".HTM"
                        Me.Cursor = Cursors.WaitCursor
                        IRServices.ConvertHTMLtoPDF(strFilename, strTempFleIn)
                        strFilename = strTempFleIn

                    Case ".TIF", ".TIFF", ".JPG", ".JPEG", ".PNG"
                        strDocType = "image"
                        Me.Cursor = Cursors.WaitCursor
                        IRServices.ConvertImageToPDF(strFilename, strTempFleIn, IRSession.RenderDPI, intPages)
                        strFilename = strTempFleIn
                    Case ".PDF"
                        ' This copy is opened only to check encryption and read the document type,
                        ' then closed.
                        Dim pdfTest As GdPicturePDF
                        pdfTest = New GdPicturePDF
                        pdfTest.LoadFromFile(strFilename, False)
                        pdfTest.GetStat()
                        If pdfTest.IsEncrypted Then
                            If GetPassword3Tries(pdfTest) = False Then
                                Exit Sub
                            End If
                        End If
                        strDocType = GetDocType(pdfTest)
                        pdfTest.CloseDocument()
                        pdfTest.Dispose()
                        Me.Cursor = Cursors.WaitCursor
                End Select
                ' Before inserts at the selected page and after inserts at the next one. Otherwise
                ' 0 is passed, which LoadFiletoPages treats as appending at the end.
                If sender Is btnDocInsertBefore OrElse sender Is btnDocInsertBefore2 Then
                    LoadFiletoPages(strFilename, strDocType, selectedPage)
                    AddNewTreeItem(strFilename, strDocType)
                ElseIf sender Is btnDocInsertAfter OrElse sender Is btnDocInsertAfter2 Then
                    LoadFiletoPages(strFilename, strDocType, selectedPage + 1)
                    AddNewTreeItem(strFilename, strDocType)
                Else
                    LoadFiletoPages(strFilename, strDocType, 0)
                    AddNewTreeItem(strFilename, strDocType)
                End If

                Call refreshSizerLimit()

                DocumentChanged = True
                Me.Cursor = System.Windows.Forms.Cursors.Default
            End If
        Catch ex As Exception
            Me.Cursor = System.Windows.Forms.Cursors.Default
            MsgBox(ex.Message)
        End Try
    End Sub


#End Region


    ''' <summary>
    ''' Adds every page of a PDF to GDcurrentPDF at insertpage, or at the end when it is 0. It keeps
    ''' strthumbTags in step, adds the size to TotalFileSize and auto-saves the project.
    ''' strthumbTags must have room for the old and new page counts together.
    ''' </summary>
    Private Sub LoadFiletoPages(ByRef strfilename As String, ByVal DocType As String, Optional ByVal insertpage As Integer = 0)
        Dim sngsize As Single
        Dim strname As String
        Dim fread As FileInfo
        Dim dtdate As Date

        Try
            Dim strTempFlenm As String
            ' Page count before this file is added. It is the offset for the copied bookmarks.
            Dim intGDPageCount As Integer = 0
            Dim intTreeCount As Integer = 0
            Dim tmpObject As Object


            intGDPageCount = GDcurrentPDF.GetPageCount

            fread = New FileInfo(strfilename)
            intTreeCount = ThumbPages2.ItemCount
            strTempFlenm = Temp_Path() & Path.GetFileName(strfilename)


            strname = Path.GetFileName(strfilename)
            WriteDebug("  LoadFilestoPages: " & strname, 1)

            ' A temp file with the same name is overwritten, unless it is the file itself (a
            ' converted file is made in the temp folder).
            If File.Exists(strTempFlenm) = False OrElse Not String.Equals(Path.GetFullPath(strfilename), Path.GetFullPath(strTempFlenm), StringComparison.OrdinalIgnoreCase) Then
                File.Copy(strfilename, strTempFlenm, True)
            End If

            If File.Exists(strTempFlenm) = True Then
                ' Size in KB taken from the loaded file. 2048 bytes gives 2.
                sngsize = fread.Length / (1024)
                dtdate = fread.LastWriteTime

                SetupUI(True, True, False)

                ' The counter becomes the document number stored in each page tag.
                TotalDocCOunt += 1

                Dim DocumentPDF As New GdPicturePDF
                If Path.GetExtension(strTempFlenm).ToUpper = ".PDF" Then
                    tmpObject = GDcurrentPDF.GetPageCount()
                    If DocumentPDF.LoadFromFile(strTempFlenm, False) = GdPictureStatus.OK Then
                        If DocumentPDF.IsEncrypted Then
                            If CurrentDoc.DocPassword.Length = 0 Then
                                If GetPassword3Tries(DocumentPDF) = False Then
                                    Exit Sub
                                End If
                            Else
                                DocumentPDF.SetPassword(CurrentDoc.DocPassword)
                            End If

                        End If
                        tmpObject = DocumentPDF.GetPageCount
                        tmpObject = DocumentPDF.GetAuthor
                        CurrentDoc.BookMarkCount = DocumentPDF.GetBookmarkCount()


                        CurrentDoc.DocTitle = Path.GetFileNameWithoutExtension(strfilename)
                        DocType = GetDocType(DocumentPDF)
                        Dim intDoCount As Integer = GDcurrentPDF.GetPageCount
                        ' Tags from insertpage upwards move up by the new page count to open a
                        ' gap. They are copied from the top down so none is overwritten. With 5
                        ' pages and 3 new at page 2, tags 5..2 move to 8..5.
                        If insertpage > 0 Then
                            For imovpageOUT As Integer = GDcurrentPDF.GetPageCount To insertpage Step -1
                                strthumbTags(imovpageOUT + DocumentPDF.GetPageCount) = strthumbTags(imovpageOUT)
                            Next
                        End If


                        For itmpPage As Integer = 1 To DocumentPDF.GetPageCount
                            ' ClonePage appends, so the clone is the last page until it is moved
                            ' to its place after the pages already inserted.
                            GDcurrentPDF.ClonePage(DocumentPDF, itmpPage)

                            ' Page tag layout: name|size KB|date|document number|type.
                            Dim strItemTag = strname & "|" & sngsize.ToString & "|" & dtdate & "|" & TotalDocCOunt.ToString & "|" & DocType
                            If insertpage > 0 Then
                                GDcurrentPDF.MovePage(GDcurrentPDF.GetPageCount, insertpage - 1 + itmpPage)
                                strthumbTags(insertpage - 1 + itmpPage) = strItemTag
                            Else
                                ' intDoCount is the page count before cloning, so new tags follow
                                ' the existing ones.
                                strthumbTags(intDoCount + itmpPage) = strItemTag
                            End If

                        Next
                        If CurrentDoc.BookMarkCount > 0 Then
                            GetBookmarks(DocumentPDF, strfilename, intGDPageCount)
                        End If
                        DocumentPDF.CloseDocument()

                    Else
                        Throw New Exception("The file can't be loaded. Status: " & DocumentPDF.GetStat.ToString)
                    End If
                End If
            End If
            ' Added also for a file that is not a PDF, which is not loaded.
            TotalFileSize += sngsize

            ThumbPages2.LoadFromGdPicturePDF(GDcurrentPDF)
            ThumbPages2.Visible = True
            LoadPDFThumbTags(1)
            RenumberPages()
            ThumbPages2.Refresh()
            ' Auto-save runs only when there are pages and the user is authorized, and it clears
            ' DocumentChanged.
            If GDcurrentPDF.GetPageCount > 0 And CurrentUser.Authorized = True Then
                gdSaveToPDF(ProjectFolder & "\" & CurrentUser.CurrentProject & ".pdf", GDcurrentPDF, ThumbPages2, False, 0)
                DesktopAlert.PlaySound = False
                DesktopAlert.Show("Auto Save Completed.", ChrW(&HF005).ToString, eSymbolSet.Awesome, System.Drawing.Color.Empty, eDesktopAlertColor.Green, eAlertPosition.BottomRight, 7, _RunningAlertId, AddressOf AlertClicked)

                DocumentChanged = False

            End If

        Catch ex As Exception
            ' The caller reports the error and adds no tree item for the file.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Copies the bookmarks of inPDF under a new top-level bookmark named after
    ''' CurrentDoc.DocTitle. intPageOffset is the page count before this file's pages were added.
    ''' </summary>
    Private Sub GetBookmarks(ByRef inPDF As GdPicturePDF, ByVal inFile As String, ByVal intPageOffset As Integer)
        Try
            Dim caption As String = "BookMarkExtraction"
            Dim theStatus = inPDF.GetStat()
            Dim strBookMarkString As String
            If inPDF.GetBookmarkCount > 0 Then
                CurrentDoc.BookMarkCount = inPDF.GetBookmarkCount
                If theStatus = GdPictureStatus.OK Then
                    strBookMarkString = System.IO.Path.GetFileNameWithoutExtension(inFile) & vbCrLf
                    Dim nRoot = inPDF.GetBookmarkRootID
                    theStatus = inPDF.GetStat
                    If theStatus = GdPictureStatus.OK Then
                        Dim myBarNo2 As Integer
                        myBarNo2 = GDcurrentPDF.NewBookmark(0, CurrentDoc.DocTitle)
                        GDcurrentPDF.SetBookmarkAction(myBarNo2, 0)
                        CopyBookmarks(inPDF, GDcurrentPDF, myBarNo2, intPageOffset)
                    End If
                Else
                    MessageBox.Show("The file can't be loaded. Status: " & theStatus.ToString, caption)
                End If
                ' The bookmark tree reloads only when the combined PDF has bookmarks.
                If GDcurrentPDF.GetBookmarkCount > 0 Then
                    BookmarksTree1.LoadFromGdViewer(GdViewer1)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
    Private Sub btnThumbsBigger_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnThumbsBigger.Click, btnThumbsBigger2.Click
        Try
            Dim myNewThumSize As New Size
            ' Grows each side by 20%, so 100x140 becomes 120x168. Results are rounded to whole
            ' pixels.
            myNewThumSize.Width = ThumbPages2.ThumbnailSize.Width * 1.2
            myNewThumSize.Height = ThumbPages2.ThumbnailSize.Height * 1.2
            ThumbPages2.ThumbnailSize = myNewThumSize
        Catch ex As Exception

        End Try

    End Sub

    Private Sub btnThumbsSmaller_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnThumbsSmaller.Click, btnThumbsSmaller2.Click
        Try
            Dim myNewThumSize As New Size
            ' Shrinks each side by 20%, so 120x168 becomes 96x134. This is not the exact inverse
            ' of growing, so repeated steps drift.
            myNewThumSize.Width = ThumbPages2.ThumbnailSize.Width * 0.8
            myNewThumSize.Height = ThumbPages2.ThumbnailSize.Height * 0.8
            ThumbPages2.ThumbnailSize = myNewThumSize

        Catch ex As Exception

        End Try
    End Sub

End Class
