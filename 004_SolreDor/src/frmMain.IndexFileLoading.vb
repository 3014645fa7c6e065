' Drives the main form's indexing workflow. It loads PDFs into the shared GDcurrentPDF document
' with a pipe-delimited tag per page, and shows the first file of the indexing tree with its field
' panel. It then validates and indexes the current file and moves to the next node that is not yet
' indexed. The methods share state through CurrentDoc.SplitNumber (a 1-based position among the
' tree root's child nodes), the "|Indexed" and "|Skipped" markers appended to each node's
' DataKeyString, and the viewer and PDF objects. LoadFirstIndexingFile sets SplitNumber to 1, and
' the other methods then use SplitNumber - 1 as a node index.
Imports System.Drawing
Imports System.IO
Imports System.Security.Cryptography
Imports System.ComponentModel
Imports System.Threading
Imports System.Math
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System.Windows
Imports System.Windows.Forms
Imports System.Drawing.Printing
Imports System.Net.Mail
Imports Microsoft.SharePoint.Client
Imports GdPicture14
Imports SolreDor.QLM
Imports RestSharp
Imports Newtonsoft.Json
Imports System.Net.Http

Partial Public Class frmMain

 Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "

#End Region


    ''' <summary>
    ''' Mode 1 marks the current node indexed, mode 2 leaves it unchanged, and any other value marks
    ''' it skipped. It then moves to the first later node that is either skipped or lacks
    ''' "|indexed", loads that file into GDcurrentPDF and the viewer, and resets or keeps the field
    ''' panel.
    ''' </summary>
    Private Sub LoadNextFile(ByVal inMode As Integer)
        Try

            Dim CompTree As DevComponents.Tree.TreeGX
            If blnIndexingTree Then
                CompTree = TreeGXDocs
            Else
                CompTree = TreeGXDocs
            End If

            Dim strFilePath As String
            Dim lPageStart As Integer
            Dim Status As GdPictureStatus
            Dim myimage As DevComponents.Tree.Cell
            Dim mynode As DevComponents.Tree.Node
            Dim strDataKey As String
            Dim strPageNum As String

            Dim lItemIndex As Integer
            Dim cNodeCount As Integer
            Dim bmp1 As Bitmap
            Dim level02 As Bitmap
            Dim st As Bitmap

            ' Field values are wiped unless the user asked to keep them for the next file.
            If Not chkPreserveProperties.Checked Then ClearIndexProps()
            cNodeCount = CompTree.Nodes.Item(0).Nodes.Count
            myimage = New DevComponents.Tree.Cell
            ' Leaves before indexing into an empty node list, which would otherwise throw.
            If CompTree.Nodes.Item(0).Nodes.Count = 0 Then
                Exit Sub
            End If
            ' SplitNumber is 1-based, so the tree node is at SplitNumber - 1, while myDocs is
            ' indexed by SplitNumber itself.
            mynode = CompTree.Nodes(0).Nodes(CurrentDoc.SplitNumber - 1)
            If blnIndexingTree Then
                strFilePath = myDocs(CurrentDoc.SplitNumber).DestinationPath
            Else
                strFilePath = myDocs(CurrentDoc.SplitNumber).DestinationPath
            End If

            If inMode = 1 Then
                myimage.Images.Image = My.Resources._708_res_add
                myimage.Text = "Indexed"
                mynode.Image = My.Resources._206_enable
                'indicate that this file was indexed properly
                If mynode.DataKeyString.ToLower.Contains("|skipped") Then
                    ' Swaps the marker instead of appending, so a file skipped earlier and indexed
                    ' now carries "|Indexed". The test is lowercased, but Replace matches the
                    ' exact "|Skipped" text that the skip branch writes.
                    mynode.DataKeyString = Replace(mynode.DataKeyString, "|Skipped", "|Indexed")
                Else
                    mynode.DataKeyString = mynode.DataKeyString & "|Indexed"
                End If
                ' Drops a fourth cell, such as the status cell that the skip branch adds, so an
                ' indexed node no longer shows it.
                If mynode.Cells.Count > 3 Then mynode.Cells.RemoveAt(3)
                ' Tag holds the full path, and it is read back as CurrentDoc.FileName when the
                ' node is loaded.
                mynode.Text = System.IO.Path.GetFileNameWithoutExtension(strFilePath)
                mynode.Tag = strFilePath

            ElseIf inMode = 2 Then

            Else
                myimage.Images.Image = My.Resources.TrainingImage26
                myimage.Text = "Skipped"
                'indicate that this file was skipped
                mynode.DataKeyString = mynode.DataKeyString & "|Skipped"
                ' Each skip appends another marker and cell. Later checks use Contains, so a
                ' repeated marker still reads as skipped.
                mynode.Cells.Add(myimage)
            End If


            ' The viewer and the current edit control are reset before the next file is shown.
            GdViewerIndexing.Clear()
            CurrentEditControl = 0

            If Not chkPreserveProperties.Checked Then
                PanelIndexFile.Controls.Clear()
                arrHiddenFieldName.Clear()
                arrHiddenFieldType.Clear()
                arrHiddenFieldValue.Clear()
            End If

            ' When the current node is already the last one, the else branch closes the viewer and
            ' returns to the Documents tab.
            If CurrentDoc.SplitNumber < cNodeCount Then
                CurrentDoc.SplitNumber += 1
                strDataKey = CompTree.Nodes(0).Nodes(CurrentDoc.SplitNumber - 1).DataKeyString 'get level data
                strPageNum = GetDataKey(strDataKey, 1, "|")   'page number
                If IsNumeric(strPageNum) Then lPageStart = CInt(strPageNum)
                If (MiningProps.BarcodeMining = True) And (DocTypeProps.RemoveSepPage = True) Then 'skip the insert page
                    lPageStart += 1
                End If

                If (CompTree Is TreeGXIndexing) Or (1 = 1) Then
                    lPageStart = 1 'start at first page for each doc
                    ' Scans from the node after the one just handled. For example, with 5 nodes
                    ' and SplitNumber now 3, index 2 marked "|Indexed" is passed over, and a plain
                    ' index 3 sets SplitNumber to 4.
                    For lItemIndex = (CurrentDoc.SplitNumber - 1) To CompTree.Nodes.Item(0).Nodes.Count - 1 Step 1
                        If (CompTree.Nodes.Item(0).Nodes.Item(lItemIndex).DataKeyString.ToLower.Contains("skipped")) Then
                            CurrentDoc.SplitNumber = lItemIndex + 1
                            GoTo J2
                        ElseIf (Not CompTree.Nodes.Item(0).Nodes.Item(lItemIndex).DataKeyString.ToLower.Contains("|indexed")) Then 'skip the indexed files
                            CurrentDoc.SplitNumber = lItemIndex + 1
                            GoTo J2
                        End If
                    Next
                J2:
                    ' If no node matched, the loop ends with lItemIndex equal to the node count,
                    ' meaning every remaining file is indexed, so indexing ends.
                    If lItemIndex >= cNodeCount Then
                        GdViewerIndexing.CloseDocument()
                        TabControlLeft.SelectedTab = TabItemDocuments
                        tabMain.SelectedTab = TabItemIndexingUI
                        Exit Sub
                    Else
                        ' GDcurrentPDF is the shared document that saving uses, so the previous
                        ' file is closed before the next one is loaded into it.
                        GDcurrentPDF.CloseDocument()

                        CurrentDoc.FileName = CompTree.Nodes.Item(0).Nodes.Item(CurrentDoc.SplitNumber - 1).Tag
                        GDcurrentPDF.LoadFromFile(CurrentDoc.FileName, False)
                        btnIndexPrevPage.Enabled = False
                        btnIndexNextPage.Enabled = False
                        ' Each file opens on page 1, so Previous stays disabled and Next is
                        ' enabled only for multi-page files.
                        If GDcurrentPDF.GetPageCount > 1 Then
                            btnIndexNextPage.Enabled = True
                        End If
                        lblIndexingPage.Text = "Page" & vbCrLf & "1 of " & GDcurrentPDF.GetPageCount.ToString

                        ' Marks the active node by drawing the star over a copy of its icon, at y
                        ' equal to the star's height and scaled to a square of the star's width.
                        ' The old icon and the star are disposed, and the composite replaces them.
                        ' Revisiting a node stacks another star on the earlier composite.
                        mynode = CompTree.Nodes.Item(0).Nodes.Item(CurrentDoc.SplitNumber - 1)
                        bmp1 = CType(mynode.Image, Bitmap)
                        level02 = New Bitmap(bmp1.Width, bmp1.Height)
                        Dim g As Graphics = Graphics.FromImage(level02)
                        st = My.Resources._207_star
                        g.DrawImage(bmp1, 0, 0, bmp1.Width, bmp1.Height)
                        g.DrawImage(st, 0, st.Height, st.Width, st.Width)
                        g.Dispose()
                        bmp1.Dispose()
                        st.Dispose()
                        mynode.Image = level02

                        If Not Status = GdPictureStatus.OK Then MsgBox(Status.ToString)
                    End If
                End If
                Dim strExt As String
                strExt = ".pdf"
                Me.Text = "Indexing "

                ' The barcode flag is reset for each new file.
                CurrentDoc.IsBarcodeExtracted = False
                If MiningProps.BarcodeMining = True Then
                    ' The previous rendered image is released unless it is mvarrenderpage, which
                    ' is released separately below.
                    If m_currentImage <> 0 AndAlso m_currentImage <> mvarrenderpage Then _gdPictureImaging.ReleaseGdPictureImage(m_currentImage)
                    If strExt = ".pdf" Then
                        Status = GDcurrentPDF.SelectPage(lPageStart)
                        If Not Status = GdPictureStatus.OK Then MsgBox(Status.ToString)
                        ' Renders the selected page at the session DPI so the barcode reader and
                        ' the viewer work on the same raster.
                        m_currentImage = GDcurrentPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True)
                    Else
                        'create a new multipage TIFF
                        m_currentImage = _gdPictureImaging.TiffCreateMultiPageFromFile(CurrentDoc.ActiveImage)
                    End If


                    Dim sfilename As String
                    ' The rendered page goes to a temporary TIFF because ReadBarcodes takes a file
                    ' path. Only page 1 is read, and its confidence, values and types go to the
                    ' three result boxes.
                    sfilename = Temp_Path() & "samplefile.tif"

                    _gdPictureImaging.SaveAsTIFF(m_currentImage, sfilename, TiffCompression.TiffCompressionAUTO)
                    IRServices.ReadBarcodes(sfilename, 1, 1, tsProgressBar)
                    txtResultsBarConfidence.Text = IRServices.PageConfidence(1)
                    txtResultsBarcodes.Text = IRServices(1)
                    txtResultsBarTypes.Text = IRServices.PageBarcodeType(1)
                    _gdPictureImaging.ReleaseGdPictureImage(mvarrenderpage)
                    GdViewerIndexing.DisplayFromGdPictureImage(m_currentImage)
                Else
                    ' Without barcode mining, the viewer shows the PDF directly and no raster is
                    ' rendered.
                    GdViewerIndexing.DisplayFromGdPicturePDF(GDcurrentPDF)
                End If

            Else
                GdViewerIndexing.CloseDocument()
                TabControlLeft.SelectedTab = TabItemDocuments
                tabMain.SelectedTab = TabItemIndexingUI
                Exit Sub
            End If
            ' When properties are not preserved, the panel and hidden-field lists are emptied and
            ' rebuilt by LoadUI.
            If Not chkPreserveProperties.Checked Then
                PanelIndexFile.Controls.Clear()
                arrHiddenFieldName.Clear()
                arrHiddenFieldType.Clear()
                arrHiddenFieldValue.Clear()


                'make sure to re-build the hidden fields before indexing is allowed
                LoadUI()

            Else
                For Each mycontrol As System.Windows.Forms.Control In Me.PanelIndexFile.Controls
                    If mycontrol.Tag.ToString.ToLower = "title" And mycontrol.GetType Is GetType(TextBox) Then
                        Exit For
                    End If
                Next
            End If

            ' The index, close and OCR actions are re-enabled once a file is loaded.
            btnIndexDoc.Enabled = True
            btnIndexClose.Enabled = True
            btnOCRField.Enabled = True

            GdViewerIndexing.ZoomMode = ViewerZoomMode.ZoomModeWidthViewer
            'select the first control field for keyboard entry
            If Not IsNothing(myFirstControl) Then
                myFirstControl.Select()
                myFirstControl.Focus()
                myTextControl = myFirstControl
                lblMouse.Text = CStr(myFirstControl.Tag)
            End If
            Me.Cursor = System.Windows.Forms.Cursors.Default
        Catch ex As System.Exception
            WriteLog("LoadNextFile: " & ex.ToString, 1)
            Me.Cursor = System.Windows.Forms.Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Switches the ribbon between three modes, with inDBSearch taking precedence. Database search
    ''' shows the profile combo and search button and hides OCR, Skip and Index. File search
    ''' relabels Index as "Save Document". With neither flag, the button shows the index profile
    ''' name. The zoom buttons appear in either search mode.
    ''' </summary>
    Private Sub DisplaySearchUI(ByVal inDBSearch As Boolean, ByVal InFileSearch As Boolean)
        If inDBSearch Then
            GroupIndexFile.Text = "Search Database"
        Else
            If InFileSearch Then
                GroupIndexFile.Text = "File Naming"
                btnIndexDoc.Tooltip = "Save and name this Document"
                btnIndexDoc.Text = "Save" & vbCrLf & "Document"

            Else
                btnIndexDoc.Text = "Indexing " + IndexProps.IndexProfileName
                GroupIndexFile.Text = "Index into Database"
                btnIndexDoc.Tooltip = "Index this Document"

            End If
        End If
        btnZoomSearchIn.Visible = inDBSearch Or InFileSearch
        btnZoomSearchOut.Visible = inDBSearch Or InFileSearch
        ' The ribbon bars are refreshed so the visibility and text changes are redrawn at once.
        ribbonBar5.Refresh()

        cmbSearchProfiles2.Visible = inDBSearch
        lblSearchProfile.Visible = inDBSearch
        RibbonIO.Refresh()

        btnOCRField.Visible = Not inDBSearch
        btnSkipFile.Visible = Not inDBSearch
        btnIndexDoc.Visible = Not inDBSearch
        btnIndexingSearch.Visible = inDBSearch
        RibbonIO.Refresh()
    End Sub

    ''' <summary>
    ''' With isCurrentPDF, the file is loaded straight into GDcurrentPDF, replacing its content.
    ''' Otherwise it is opened as a temporary PDF whose pages are cloned onto the end of
    ''' GDcurrentPDF, and its bookmarks are copied. It returns False only when the password prompt
    ''' fails or an exception occurs. A missing file still returns True with a size of 0.
    ''' </summary>
    Private Function LoadFile(ByRef strfilename As String, Optional ByVal isCurrentPDF As Boolean = False) As Boolean
        Dim lpagecount As Integer = 0
        Dim ioSplitStatus As GdPictureStatus
        Dim ipage As Integer
        Dim nPages As Integer
        Dim fsize As Single
        Dim DocType As String

        Try

            btnDocAddToENd.Enabled = True
            'count the current # of pages in the PDF
            lpagecount = GDcurrentPDF.GetPageCount


            Dim fi As FileInfo
            fi = New FileInfo(strfilename)

            ' All GdPicture images are freed, including any earlier m_currentImage, before a new
            ' one is rendered.
            GdPictureDocumentUtilities.ReleaseAllGdPictureImages()

            If System.IO.File.Exists(strfilename) Then
                ' The size is kept in kilobytes, for example 12800 bytes becomes 12.5.
                fsize = CSng(fi.Length / 1024)
                Dim mydate As Date
                mydate = fi.LastWriteTime
                SetupUI(True, True, False)
                nPages = 1
                ioSplitStatus = GDcurrentPDF.GetStat
                WriteDebug("LoadFile: " & Path.GetFileName(strfilename), 1)
                If Path.GetExtension(strfilename).ToUpper = ".PDF" Then
                    ' Counts loaded PDFs, and the value becomes the import sequence field of each
                    ' page tag.
                    TotalDocCOunt += 1

                    Dim sourcePDF As GdPicturePDF
                    If isCurrentPDF Then
                        ioSplitStatus = GDcurrentPDF.LoadFromFile(strfilename, False)
                        sourcePDF = GDcurrentPDF
                    Else
                        sourcePDF = New GdPicturePDF
                        ioSplitStatus = sourcePDF.LoadFromFile(strfilename, False)
                    End If

                    m_currentImage = sourcePDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True)

                    If ioSplitStatus = GdPictureStatus.OK Then
                        If sourcePDF.IsEncrypted = True Then
                            'if the WebLoadPassword has no length. meaning we can't get it from the web. then we show the dialog to get the pwd
                            If CurrentDoc.DocPassword.Length = 0 Then
                                If GetPassword3Tries(sourcePDF) = True Then
                                Else
                                    If isCurrentPDF = False Then sourcePDF.Dispose()
                                    Return False 'get password dialog loops up to 3 times.
                                End If
                            Else 'we have a doc pwd, use it to do our decrypt
                                sourcePDF.SetPassword(CurrentDoc.DocPassword)
                            End If
                        End If
                        CurrentDoc.BookMarkCount = sourcePDF.GetBookmarkCount
                        nPages = sourcePDF.GetPageCount
                        sourcePDF.GetAuthor()

                        DocType = GetDocType(sourcePDF)
                        ' Builds one tag per page. A 3-page, 12800-byte file that is the fourth
                        ' import yields "3|12.5|<last write time>|4|<doc type>" for each page.
                        For ipage = 1 To nPages
                            sourcePDF.SelectPage(ipage)
                            DocType = GetDocType(sourcePDF)
                            If isCurrentPDF = False Then ioSplitStatus = GDcurrentPDF.ClonePage(sourcePDF, ipage)
                            strthumbTags(ipage - 1) = CStr(nPages) & "|" & fsize.ToString & "|" & mydate & "|" & TotalDocCOunt.ToString & "|" & DocType
                            'key = nPages| filesize| LastModifiedDate| FileImportSequence/DocID| DocType
                        Next

                        ' Bookmarks are copied only when appending, using the page count taken
                        ' before the clone.
                        If isCurrentPDF = False Then GetBookmarks(sourcePDF, strfilename, lpagecount)

                    End If
                    ' Only the temporary source is closed, since GDcurrentPDF now holds the
                    ' combined pages.
                    If isCurrentPDF = False Then
                        sourcePDF.CloseDocument()
                        sourcePDF.Dispose()
                    End If
                End If


            Else
                nPages = 1
            End If
            ' The running total grows on every call, by 0 for a missing file.
            TotalFileSize += fsize
            ' Thumbnail tags and page numbers are rebuilt after each load so they match
            ' GDcurrentPDF.
            reloadPDFandThumbTags()
            RenumberPages()
            Return True
        Catch ex As System.Exception
            ' The message includes the page the loop had reached, which is 0 if the failure came
            ' before the page loop.
            MsgBox("LoadFile:" & ipage.ToString & "," & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Opens the first file of the indexing tree, whose node Tag holds its path, in both
    ''' GDcurrentPDF and the viewer. It sets the page controls, then loads the index settings and
    ''' builds the field panel according to the database type.
    ''' </summary>
    Private Sub LoadFirstIndexingFile()
        Dim Str As String
        Dim Status As GdPicture14.GdPictureStatus
        Try

            CurrentDoc.SourcePDF = ""
            ' Starting at 1 makes SplitNumber - 1 point at the first node for LoadNextFile and the
            ' Index Document button.
            CurrentDoc.SplitNumber = 1


            If TreeGXIndexing.Nodes.Item(0).Nodes.Count > 0 Then
                Str = TreeGXIndexing.Nodes.Item(0).Nodes.Item(0).Tag

                CurrentDoc.SourcePDF = Str
                CurrentDoc.OriginalFile = Str

                If System.IO.File.Exists(Str) Then

                    'Load the file into the global PDF
                    LoadFile(Str, True)

                    Status = GdViewerIndexing.DisplayFromFile(Str)


                End If

                btnIndexPrevPage.Enabled = False
                btnIndexNextPage.Enabled = False
                If GDcurrentPDF.GetPageCount > 1 Then
                    btnIndexNextPage.Enabled = True
                End If
                lblIndexingPage.Text = "Page" & vbCrLf & "1 of " & GDcurrentPDF.GetPageCount.ToString
            Else
                popupNotification("There are no files to index for this profile.")
                Exit Sub
            End If

            ' If the viewer could not open the file, the page is rendered from GDcurrentPDF
            ' instead and OCR is disabled.
            If Status <> GdPicture14.GdPictureStatus.OK Then
                WriteLog("   LoadFirstFile: " & Status.ToString & "(" & Str & ")", 1)
                btnIndexClose.Enabled = True
                btnOCRField.Enabled = False

                m_currentImage = GDcurrentPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True)

            Else
                GdViewerIndexing.DisplayFirstPage()
                GdViewerIndexing.ZoomMode = ViewerZoomMode.ZoomModeWidthViewer
                btnIndexClose.Enabled = True
                btnOCRField.Enabled = True
                ' DoEvents lets the viewer paint before the slower settings load.
                Windows.Forms.Application.DoEvents()
            End If


            lblMouse.Visible = False
            Me.Cursor = System.Windows.Forms.Cursors.WaitCursor


            ' For "sql", "cabinet" or "odbc", the profile, server, database and login must all be
            ' non-empty. For other types, a database name without a backslash is resolved under
            ' App_Path, so "index.mdb" becomes App_Path & "\index.mdb". With a profile alone, the
            ' settings are tried and a warning is shown if they fail.
            If IRSession.DBIndexing Then
                If LCase(IndexProps.IndexDBType) = "sql" Or LCase(IndexProps.IndexDBType) = "cabinet" Or LCase(IndexProps.IndexDBType) = "odbc" Then
                    If IndexProps.IndexProfileName <> "" And IndexProps.indexSQLServer <> "" And _
                        IndexProps.indexSQLDBName <> "" And IndexProps.indexSQLLoginName <> "" Then
                        If LoadIndexSettings() = True Then LoadUI()
                    End If
                Else
                    If IndexProps.IndexProfileName <> "" And IndexProps.IndexDBName <> "" Then
                        indexDBName = IndexProps.IndexDBName
                        If InStr(indexDBName, "\") <= 0 Then indexDBName = App_Path() & "\" & indexDBName
                        If LoadIndexSettings() = True Then LoadUI()
                    ElseIf IndexProps.IndexProfileName <> "" Then
                        If LoadIndexSettings() = True Then
                            LoadUI()
                        Else
                            popupWarning("Warning, No fields are configured for file or database indexing")
                        End If
                    End If
                End If
                Me.Cursor = System.Windows.Forms.Cursors.Default


                ' The first node's icon is set only when the tree still holds nodes.
                If TreeGXIndexing.Nodes.Item(0).Nodes.Count = 0 Then
                    Exit Sub
                End If
                TreeGXIndexing.Nodes.Item(0).Nodes.Item(0).Image = My.Resources._001_doc
            Else
                ' When database indexing is off, the file stays displayed but no fields are
                ' loaded, and a warning is shown.
                WriteLog("No index profile selected " & DefaultiniFile, 1)
                popupWarning("No index profile was configured")
            End If

            Me.Cursor = System.Windows.Forms.Cursors.Default

        Catch ex As System.Exception
            WriteLog("LoadFirstFile: " & Err.Description, 1)
            Me.Cursor = System.Windows.Forms.Cursors.Default
        End Try


    End Sub

    ''' <summary>
    ''' Indexing runs only after five gates pass: an activated license, a loaded document, a current
    ''' node not yet marked "Indexed", a non-empty Title text box, and ValidData. PrepareIndexData
    ''' fills the name and value arrays and the new file name. IndexToDB stores them, GDcurrentPDF
    ''' is saved under the new name, and LoadNextFile(1) marks the node and advances.
    ''' </summary>
    Private Sub btnIndexDocument_Click(sender As Object, e As EventArgs) Handles btnIndexDocument2.Click

        Try
            Dim c As Control
            ' The arrays are declared with upper bound 10, so they hold 11 entries, and
            ' PrepareIndexData reports the used count in lngNoOfFields.
            Dim strFieldNames(10) As String
            Dim strFieldValues(10) As String
            Dim lngNoOfFields As Integer
            Dim sPage As String
            Dim sNewFilename As String
            sNewFilename = ""
            sPage = "1"
            ' The same GUID is passed to both PrepareIndexData and IndexToDB for this one indexing
            ' action.
            Dim SessionID As String = Guid.NewGuid().ToString

            If Not IRSession.Authorized Then
                popupWarning("This license is not activated, Indexing disabled")
                Exit Sub
            End If
            If TreeGXDocs.Nodes(0).Nodes.Count < 1 Then
                popupWarning("Please load a document before indexing!")
                Exit Sub
            End If

            ' Matches the marker written by LoadNextFile(1). The check is case-sensitive, unlike
            ' the lowercased tests there.
            If TreeGXDocs.Nodes(0).Nodes(CurrentDoc.SplitNumber - 1).DataKeyString.Contains("Indexed") Then
                popupWarning("This document was already indexed")
                Exit Sub
            End If

            ' Only the first text box tagged "Title" is checked. If there is no such box, the
            ' check passes.
            For Each c In PanelIndexFile.Controls
                If TypeOf c Is TextBox Then
                    If c.Tag = "Title" Then
                        If c.Text <> "" Then
                            Exit For
                        Else
                            popupWarning("Please enter a value in the Title Field")
                            Exit Sub
                        End If
                    End If
                End If
            Next
            If ValidData() = False Then
                btnIndexDoc.Enabled = True
                Exit Sub
            End If

            If PrepareIndexData(strFieldNames, strFieldValues, lngNoOfFields, sNewFilename, sPage, SessionID) = True Then
                If IndexToDB(strFieldNames, strFieldValues, lngNoOfFields, sNewFilename, SessionID) = True Then
                    gdSaveToPDF(sNewFilename, GDcurrentPDF, ThumbPages2, False, 0)
                    popupNotification(" Indexed as " & sNewFilename)
                    LoadNextFile(1)
                Else
                    popupWarning(" Indexing error, please check your fields ")
                End If
            Else
                ' The UI thread pauses for two seconds before the warning appears.
                Threading.Thread.Sleep(2000)
                popupWarning("Please enter all required fields")
            End If
        Catch ex As System.Exception
            ' Exceptions are logged only, and the current file stays loaded without advancing.
            WriteLog("Index Document: " & ex.ToString, 1)
        End Try

    End Sub

    Private Sub btnIndexClear_Click(sender As Object, e As EventArgs) Handles btnClearSearch2.Click
        ClearIndexProps()
    End Sub

    ''' <summary>
    ''' Clears only TextBox and ComboBox controls placed directly on PanelIndexFile. Controls nested
    ''' inside containers, and other control types, keep their values.
    ''' </summary>
    Private Sub ClearIndexProps()
        For Each mycontrol In Me.PanelIndexFile.Controls
            If (TypeOf (mycontrol) Is TextBox) Or (TypeOf (mycontrol) Is ComboBox) Then
                mycontrol.Text = ""
            End If
        Next
    End Sub

End Class
