' Configures the main form from the session's license flags and supplies its menu, tab and
' document helpers. SetupUserAccessRights reads IRSession feature flags to decide which ribbon
' tabs, buttons and panels are visible, which edition caption and icon the form shows, and which
' tabs start selected; in the privacy edition it also fills the QC tree and loads privacy
' workflows. OpenPDFFile loads a file into the shared GDcurrentPDF, using GetPassword3Tries when
' the file is encrypted, and writes pipe-delimited per-page tags that GetDataKey can split apart.
' The remaining handlers switch tabs, resize panels and close flyouts around the shared main
' splitter.
Option Explicit On

Imports System.IO
Imports System.ComponentModel
Imports GdPicture14
Imports System.Text.RegularExpressions
Imports System.Text
Imports DevComponents.DotNetBar
Imports SolreDor.frmMain
Imports DevComponents.DotNetBar.Metro
Imports DevComponents.Editors.DateTimeAdv
Imports DevComponents.Editors.DomainUpDown
Imports SautinSoft

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Must run after IRSession's flags are set, because every visibility, caption and starting tab
    ''' below is computed from them. Later assignments override earlier ones, so the order of the
    ''' statements decides the final state.
    ''' </summary>
    Private Sub SetupUserAccessRights()
        ' Shows each feature mask as binary padded to 8 digits: a FeatureSet of 5 becomes
        ' "00000101". Values above 255 give longer strings and are not truncated.
        Dim bitFields = Convert.ToString(IRSession.FeatureSet, 2).PadLeft(8, "0")
        Dim bitFields1 = Convert.ToString(IRSession.featureSet1, 2).PadLeft(8, "0")
        gBoxCurrentUser.Text = "License Info (" & bitFields.ToString() & "),(" & bitFields1.ToString() & ")"


        '' if file indexing (no db indexing) change index button text
        If IRSession.FileIndexing = True And IRSession.DBIndexing = False Then
            btnIndexDoc.Text = "Index" & vbNewLine & "Documents"
            GroupBoxTargetDatabase.Enabled = False
            grpIndexData.Enabled = False
        End If

        ' This runs whatever the branch above did, so both groups end up enabled whenever either
        ' indexing flag is set. It overrides the False assigned just above.
        GroupBoxTargetDatabase.Enabled = IRSession.FileIndexing Or IRSession.DBIndexing
        grpIndexData.Enabled = GroupBoxTargetDatabase.Enabled


        '' Start off with user owning everthing
        lblSearchProfile.Visible = False
        btnIndexingSearch.Visible = False
        btnOCRField.Visible = False

        If IRSession.isEvaluation = False And IRSession.isFreemium = False Then
            btnBuyOnline.Visible = False
        End If
        ' TabItemQC is hidden here and shown again a few lines down, so it ends visible.
        TabItemQC.Visible = False

        gboxDocAssembly.Visible = True
        gboxDatabases.Visible = False
        IRSession.ProductName = "EldaDor Composer"
        TabPrivacyAnalysis.Visible = False
        TabBookmarks.Visible = False
        TabItemWatching.Visible = True
        TabItemQC.Visible = True
        TabSettingsOCR.Visible = IRSession.ZoneOCR
        tabSettingsBarcodes.Visible = True

        ' TabSettingsIndexing is assigned again below from DBIndexing alone, and that later value
        ' is the one that remains.
        TabSettingsIndexing.Visible = IRSession.DBIndexing Or IRSession.DBViewOnly Or IRSession.dbSearch
        TabSettingsEmail.Visible = IRSession.Authorized
        TabItemIndexingUI.Visible = IRSession.DBIndexing Or IRSession.DBViewOnly Or IRSession.dbSearch
        TabSettingsIDInspector.Visible = IRSession.isPrivacy
        TabSettingsIndexing.Visible = IRSession.DBIndexing
        TabItemCloudStorage.Visible = IRSession.CloudStorage
        tabItemAuditor.Visible = IRSession.isPrivacy
        ' Pages and Annotations stay visible only when the session is neither view-only nor the
        ' privacy edition.
        RibbonTabPages.Visible = Not IRSession.DBViewOnly And Not IRSession.isPrivacy
        RibbonTabAnnotations.Visible = Not IRSession.DBViewOnly And Not IRSession.isPrivacy
        ' RibbonTabSplit is assigned again below from isAutoSeparate, so only that flag decides
        ' its final visibility.
        RibbonTabSplit.Visible = Not (IRSession.DBIndexing Or IRSession.DBViewOnly)
        RibbonTabPrivacy.Visible = IRSession.isPrivacy
        RibbonTabQuality.Visible = IRSession.QCIndexing Or IRSession.isPrivacy
        RibbonTabSearch.Visible = IRSession.DBIndexing Or IRSession.DBViewOnly Or IRSession.dbSearch
        RibbonTabIndex.Visible = IRSession.DBIndexing
        RibbonTabAICloud.Visible = IRSession.CloudServices
        RibbonTabSettings.Visible = Not IRSession.DBViewOnly
        RibbonTabPrivacy.Visible = IRSession.isPrivacy
        RibbonTabBookmarks.Visible = IRSession.Bookmarking
        RibbonTabSplit.Visible = IRSession.isAutoSeparate
        btnSearchEdit.Visible = IRSession.DBIndexing
        btnDocSendtoAICloud.Visible = IRSession.CloudStorage
        btnImportCloud.Visible = IRSession.CloudStorage
        btnSaveToCloud.Visible = IRSession.CloudStorage
        btnSearchFilterAdd.Visible = Not IRSession.DBViewOnly
        btnSearchFilterEdit.Visible = Not IRSession.DBViewOnly
        btnSearchFilterDelete.Visible = Not IRSession.DBViewOnly

        '' Start off in the FileIO Ribbon Tab for Doc Assembly
        RibbonControlMain.SelectedRibbonTabItem = RibbonTabFileIO
        lblAboutEdition2.Text = "EldaDor Composer"
        Me.Icon = My.Resources.iR_icon_composer

        '' Let's examine the current license features and determine what to show
        If IRSession.EvaluationExpired Then
            lblAboutEdition2.Text = "EldaDor Composer - Expired License"
        Else
            If IRSession.DBViewOnly Then
                lblAboutEdition2.Text = "EldaDor Explorer Viewer"
                RibbonControlMain.SelectedRibbonTabItem = RibbonTabSearch
                Me.Icon = My.Resources.iR_icon_indexer
            Else
                If IRSession.DBIndexing Then
                    lblAboutEdition2.Text = "EldaDor Explorer Indexer"
                    Me.Icon = My.Resources.iR_icon_indexer
                Else
                    If IRSession.isPrivacy Then
                        lblAboutEdition2.Text = "EldaDor Composer - Privacy Edition"
                    End If
                End If
            End If
        End If
        ' The window title copies the edition caption, so it follows the same priority.
        Me.Text = lblAboutEdition2.Text

        '' Setup any Index profile for this user

        If IRSession.DBIndexing Or IRSession.DBViewOnly Or IRSession.dbSearch Then
            ' Index profiles are loaded only for sessions that can index, view or search the
            ' database.
            LoadIndexProfiles()
        End If

        ' Picks the starting left and main tabs. Indexers and viewers open on the indexing UI with
        ' the first indexing panel collapsed, and the preserve-properties option is shown only to
        ' indexers. Other sessions go to the documents tab on the FileIO ribbon.
        If IRSession.DBIndexing Then
            TabControlLeft.SelectedTab = TabItemIndex
            tabMain.SelectedTab = TabItemIndexingUI
            chkPreserveProperties.Visible = True
            scMain.Panel1Collapsed = False

            TabControlNavigation.SelectedTab = TabItemNavigation

            scIndexing2.Panel1Collapsed = True
        Else
            If IRSession.DBViewOnly Then
                TabControlLeft.SelectedTab = TabItemSearch
                tabMain.SelectedTab = TabItemIndexingUI
                chkPreserveProperties.Visible = False
                scMain.Panel1Collapsed = False
                TabControlNavigation.SelectedTab = TabItemNavigation


                scIndexing2.Panel1Collapsed = True

            Else
                RibbonControlMain.SelectedRibbonTabItem = RibbonTabFileIO
                TabControlLeft.SelectedTab = TabItemDocuments
                scMain.Panel1Collapsed = False
            End If
        End If

        ' The privacy edition replaces the FileIO ribbon with the QC and Quality views. It sets
        ' tabMain twice, and TabItemAnnotations is the tab that ends up selected.
        If IRSession.isPrivacy Then
            RibbonBarQC.Visible = False
            tabMain.SelectedTab = TabWorkflowUI
            RibbonTabFileIO.Visible = False ' disable File IO ribbon for privacy edition
            scMain.Panel1Collapsed = False
            ' Setup Home Screen
            scHome.SplitterDistance = 105
            TabControlLeft.SelectedTab = TabLeftQC
            tabMain.SelectedTab = TabItemAnnotations

            RibbonControlMain.SelectedRibbonTabItem = RibbonTabQuality
            ' Assumes TreeGXQA already has a root node at index 0. The QC tree is filled only when
            ' that root has no children yet; if it is already filled, the method returns at once
            ' and skips the tile counts and the privacy workflow loading further down.
            If TreeGXQA.Nodes(0).Nodes.Count = 0 Then
                Dim qcDocCount As Integer
                Dim qcItemCount As Integer
                ' DBFillTreeWithQC fills the tree and returns the document and item counts through
                ' its ByRef arguments. qcDocCount is the number shown on the cloud QA tile.
                Dim totalqcDocs = ModDB.DBFillTreeWithQC(TreeGXQA, qcDocCount, qcItemCount)

                tsProgressBar.Visible = False
                Me.Cursor = Cursors.Default
                ' After the fill, the session is switched from file indexing to QC mode.
                IRSession.FileIndexing = False
                IRSession.QCIndexing = True


                ' The tile text is markup, and the count is shown in a larger font. For example,
                ' 12 documents gives "<br/><b><font size="+8"> 12</font><br/></b>".
                mtItemCloudQA.Text = "<br/><b><font size=""+8""> " & qcDocCount.ToString & "</font><br/></b>"
                mtItemCloudQA.Refresh()

                If TreeGXQA.Nodes(0).Nodes.Count > 0 Then
                    ' Selects the first document under the root and opens it by passing the node's
                    ' Tag to SelectQANode.
                    TreeGXQA.SelectedNode = TreeGXQA.Nodes(0).Nodes(0)
                    SelectQANode(TreeGXQA.SelectedNode.Tag)
                End If
            Else
                Exit Sub
            End If
        End If


        '' setup tiles with counts

        ExPanelNotifications.Expanded = True
        exPanelTraining.Expanded = True
        ' Reached by every non-privacy session, and by a privacy session only on the first fill of
        ' the QC tree.
        UpdateTileCounts()

        If IRSession.isPrivacy Then
            '' load workflows for this customer
            ModDB.dbGetPrivacyTypes(cmbPrivacyWorkflow)
            ' Both workflow combos are filled from the same privacy types. The regex lists, the
            ' identity settings UI and the audit rules are then loaded for the workflow named
            ' "Default".
            ModDB.dbGetPrivacyTypes(cmbWorkflows)
            cmbPrivacyWorkflow.Text = "Default"
            ''load regex for this customer
            ModDB.dbGetPrivacyStrings(comboRegex, "Default")
            ModDB.dbBuildPrivacyUI(gboxIDentitySettings, "Default")
            ModDB.dbGetPrivacyStrings(ComboPatterns, "Default")
            loadprivacyAuditRules()
        End If


    End Sub
    ''' <summary>
    ''' Strips four built-in entries from the overview viewer's menu, picked by the numeric
    ''' arguments to RemoveItemMenu.
    ''' </summary>
    Private Sub SetupViewerMenus()
        gdviewerminingOverview.RemoveItemMenu(1)
        gdviewerminingOverview.RemoveItemMenu(6)
        gdviewerminingOverview.RemoveItemMenu(7)
        gdviewerminingOverview.RemoveItemMenu(32)

    End Sub
    ''' <summary>
    ''' Create tab context menu
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CreateContextMenu()
        ' Add button for each include/exclude item
        Dim Color As String
        ' The "tabColors" check keeps repeated calls from adding the menu twice. On later calls
        ' nothing is rebuilt.
        If ContextMenuBar1.Items.Contains("tabColors") = False Then
            Dim btn As ButtonItem = New ButtonItem("tabColors", "Tab Colors Context menu")
            btn.Style = eDotNetBarStyle.Office2003
            ContextMenuBar1.Items.Add(btn)

            ' Adds one submenu button per eTabItemColor name, with the button's name and text both
            ' set to that enum name. ChangeTabColor depends on this when it parses the clicked
            ' button's text back into the enum.
            For Each Color In [Enum].GetNames(GetType(eTabItemColor))
                Dim colorBtn As ButtonItem = New ButtonItem(Color, Color)
                ' Create image to show the color rectangle
                Dim colorTab As TabItem = New TabItem()
                colorTab.PredefinedColor = CType([Enum].Parse(GetType(eTabItemColor), Color), eTabItemColor)
                ' Draws a 16x16 swatch: a gradient fill inside a 14x14 rectangle with a dark gray
                ' border. The control-colored background is then made transparent, and any swatch
                ' pixel that happens to be exactly that color becomes transparent too.
                Dim img As Bitmap = New Bitmap(16, 16, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
                Dim g As Graphics = Graphics.FromImage(img)
                Try
                    g.Clear(SystemColors.Control)
                    Dim r As Rectangle = New Rectangle(1, 1, 14, 14)
                    Dim br As Brush = New System.Drawing.Drawing2D.LinearGradientBrush(r, colorTab.BackColor, colorTab.BackColor2, colorTab.BackColorGradientAngle)
                    g.FillRectangle(br, r)
                    br.Dispose()
                    Dim pen As Pen = New Pen(System.Drawing.Color.DarkGray, 1)
                    g.DrawRectangle(pen, r)
                    pen.Dispose()
                Finally
                    g.Dispose()
                End Try
                img.MakeTransparent(SystemColors.Control)
                colorBtn.Image = img
                AddHandler colorBtn.Click, AddressOf ChangeTabColor
                btn.SubItems.Add(colorBtn)
            Next
        End If
    End Sub

    Private Sub ChangeTabColor(sender As Object, e As EventArgs)
        ' Applies the clicked color to the tab stored in m_TabMouseDown and does nothing when that
        ' field is Nothing. The Parse call throws if the sender's text is not an eTabItemColor
        ' name.
        If Not m_TabMouseDown Is Nothing Then m_TabMouseDown.PredefinedColor = CType([Enum].Parse(GetType(eTabItemColor), CType(sender, BaseItem).Text), eTabItemColor)
    End Sub

    ''' <summary>
    ''' Changing the strip style also resets every tab's color to Default, so colors picked through
    ''' the context menu are lost.
    ''' </summary>
    Private Sub SetTabStyle(style As eTabStripStyle)
        Me.tabMain.Style = style
        For Each tab As DevComponents.DotNetBar.TabItem In Me.tabMain.Tabs
            tab.PredefinedColor = eTabItemColor.Default
        Next
    End Sub
    ''' <summary>
    ''' Loads a file into the shared GDcurrentPDF and records its size, date and type in
    ''' strthumbTags. The result depends on the outcome of the load, the password check and any
    ''' exception.
    ''' </summary>
    Private Function OpenPDFFile(ByRef strfilename As String) As Boolean ''doc to grid row'

        Dim i As Integer
        Dim PageCount As Integer
        Dim totalsize As Single
        Dim Filedate As Date
        Try
            btnDocAddToENd.Enabled = True
            Dim fi As New FileInfo(strfilename)
            ' The password is cleared before each load, so an encrypted file goes to the prompt
            ' unless something between here and the check stores a password.
            CurrentDoc.DocPassword = ""

            If System.IO.File.Exists(strfilename) Then
                ' The size is kept in kilobytes as a Single: 2048 bytes gives 2, and 1536 bytes
                ' gives 1.5.
                totalsize = fi.Length / 1024
                Filedate = fi.LastWriteTime
                SetupUI(True, True, False)

                'We have our document
                PageCount = 1

                ' The document counter goes up before the load is attempted, so failed loads still
                ' advance it. TotalFileSize, by contrast, grows only on success.
                TotalDocCOunt = TotalDocCOunt + 1
                Dim status As GdPictureStatus = GDcurrentPDF.LoadFromFile(strfilename, True)

                WriteDebug("LoadFile: " & IO.Path.GetFileName(strfilename), 1)
                If status = GdPicture14.GdPictureStatus.OK Then

                    'Document is prepare to be read, Displaywindow refreshed. Get the number of pages

                    'check password
                    If GDcurrentPDF.IsEncrypted Then
                        If CurrentDoc.DocPassword.Length = 0 Then
                            ' After three wrong entries, GetPassword3Tries closes the document and
                            ' the load is reported as failed.
                            If GetPassword3Tries(GDcurrentPDF) = False Then
                                Return False
                            End If
                        Else
                            GDcurrentPDF.SetPassword(CurrentDoc.DocPassword)
                        End If
                    End If


                    ' Checked again after the password step; a document that is still encrypted is
                    ' treated as a failure.
                    If GDcurrentPDF.IsEncrypted Then
                        Return False
                    End If

                    CurrentDoc.BookMarkCount = GDcurrentPDF.GetBookmarkCount()

                    PageCount = GDcurrentPDF.GetPageCount
                    Dim Title = GDcurrentPDF.GetAuthor()
                    CurrentDoc.GUIID = System.Guid.NewGuid.ToString
                    Dim myfiletype As String = ModCCP.GetDocType(GDcurrentPDF)


                    ' Every page from 1 to PageCount gets the same tag,
                    ' "sizeKB|pageCount|date|docNumber|type". For example,
                    ' "12.5|3|<date>|2|<type>"; GetDataKey with index 1 on it returns "3".
                    For i = 1 To PageCount
                        strthumbTags(i) = totalsize.ToString & "|" & PageCount & "|" & Filedate & "|" & TotalDocCOunt.ToString & "|" & myfiletype
                    Next
                    btnPrivacyPage.Text = "Page" & vbNewLine & "1 of " & PageCount.ToString
                Else
                    Return False
                End If
            Else
                Return False
            End If

            TotalFileSize += totalsize

            ' True is returned only when the file was loaded. A missing file, a failed load, a
            ' refused password or an exception returns False.
            Return True

        Catch ex As Exception

            ' i is still 0 unless the exception happened inside the tagging loop, in which case it
            ' shows the page being tagged.
            MsgBox("LoadFile:" & i.ToString & "," & ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Builds a four-page sample PDF in memory. One root bookmark links to each page through GoTo
    ''' actions, and a second root holds two bookmarks with URI actions. The file is saved to a
    ''' relative file name in the current directory.
    ''' </summary>
    Private Sub testbookmarks()

        'PDF or ELSE...
        'Root bookmark
        'add some pages with same text, root bookmark = LinkName + pageNr
        'add some bookmarks to movetopage actions on pages

        'Creates an example SampleTitle string
        Dim SampleTitle As String = "Example: NewBookMark"

        'Creates a new PDF file
        Dim gdPicture As New GdPicturePDF
        Dim iStatus As GdPictureStatus = gdPicture.NewPDF()

        'Is the PDF file ready ?
        If iStatus = GdPictureStatus.OK Then

            'A PDF file is ready, we place the content
            gdPicture.SetOrigin(PdfOrigin.PdfOriginTopLeft)
            gdPicture.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitCentimeter)
            'Add a font to the content and use it to render some text
            Dim sStandardFontAlias As String = gdPicture.AddStandardFont(PdfStandardFont.PdfFontHelveticaBold)
            If gdPicture.GetStat() = GdPictureStatus.OK Then

                Const strRootPages As String = "Pages Navigation"
                Const strRootLinks As String = "Links Navigation"

                ' abortRoutine starts as True and becomes False only after every call in a step
                ' succeeds, so each later stage runs only if all earlier stages worked.
                Dim abortRoutine As Boolean = True
                Dim parentBookmarkId As Integer = gdPicture.NewBookmark(0, strRootPages)
                iStatus = gdPicture.GetStat()

                If Not iStatus = GdPictureStatus.OK Then
                    'Creates the root bookmark
                    MessageBox.Show("The NewBookMark() method (root bookmark for pages) has failed with the status: " & iStatus.ToString(), SampleTitle)
                Else
                    'For the next instructions, AbortRoutine variable will change value to false
                    'if everything is okay.

                    Dim i As Integer = 0

                    ' Each pass creates one A4-sized page (21 x 29.7 cm, since the measurement
                    ' unit is centimeters) with red 12-point text. It then creates a GoTo action
                    ' for that page and a child bookmark that uses the action. The loop stops
                    ' after page 4 or at the first failure.
                    Do
                        'creates 4 pages containing the page no
                        i += 1
                        abortRoutine = True
                        If gdPicture.NewPage(21, 29.7) = GdPictureStatus.OK AndAlso
                           gdPicture.SetFillColor(255, 0, 0) = GdPictureStatus.OK AndAlso
                           gdPicture.SetTextSize(12F) = GdPictureStatus.OK AndAlso
                            gdPicture.DrawText(sStandardFontAlias, 1, 1, ("This is the page " & i.ToString())) = GdPictureStatus.OK Then
                            ' The destination page number is i, which matches the page just added,
                            ' because pages are created in order from 1.
                            Dim pageActionId As Integer = gdPicture.NewActionGoTo(PdfDestinationType.PdfDestinationXYZ, i,
                                                                                  0, 0, 0, 0, 1)
                            If gdPicture.GetStat() = GdPictureStatus.OK Then
                                'creates one bookmark for each page, having for each page a movetopage action added to the documents action collection
                                Dim bookmarkId As Integer = gdPicture.NewBookmark(parentBookmarkId,
                                                                                  ("Move to the page " & i.ToString()))
                                If gdPicture.GetStat() = GdPictureStatus.OK Then
                                    'assigns the action to the previously created bookmark
                                    abortRoutine = Not (gdPicture.SetBookmarkAction(bookmarkId, pageActionId) = GdPictureStatus.OK)
                                End If
                            End If
                        End If
                        If abortRoutine Then
                            MessageBox.Show(
                                "The error occurs when creating a page nr." & i.ToString() &
                                " or an action or a bookmark on this page. Status: " &
                                gdPicture.GetStat().ToString(), SampleTitle)
                        End If
                    Loop While Not abortRoutine AndAlso i < 4
                End If

                If Not abortRoutine Then

                    ' Reset to True so the link stage has to prove its own success before the file
                    ' is saved.
                    abortRoutine = True
                    parentBookmarkId = gdPicture.NewBookmark(0, strRootLinks)
                    iStatus = gdPicture.GetStat()

                    If Not iStatus = GdPictureStatus.OK Then
                        'Creates the root bookmark
                        MessageBox.Show("The NewBookMark() method (root bookmark for links) has failed with the status: " & iStatus.ToString(), SampleTitle)
                    Else

                        'For the next instructions, AbortRoutine variable will change value to false
                        'if everything is okay.

                        'Creates two bookmarks with uri actions having different behaviors
                        Dim uriBookmarkId As Integer = gdPicture.NewBookmark(parentBookmarkId, "Visit GdPicture website!")
                        iStatus = gdPicture.GetStat()

                        Dim uriBookmark2Id As Integer = 0
                        If iStatus = GdPictureStatus.OK Then
                            uriBookmark2Id = gdPicture.NewBookmark(parentBookmarkId, "Read GdPicture.NET documentation online!")
                            iStatus = gdPicture.GetStat()
                        End If

                        If iStatus = GdPictureStatus.OK Then
                            'Creates two uri actions
                            Dim uriAction1Id As Integer = gdPicture.NewActionURI("http://www.gdpicture.com", False)
                            iStatus = gdPicture.GetStat()

                            Dim uriAction2Id As Integer = -1
                            If iStatus = GdPictureStatus.OK Then
                                uriAction2Id = gdPicture.NewActionURI("http://www.guides.gdpicture.com", False)
                                iStatus = gdPicture.GetStat()
                            End If

                            If iStatus = GdPictureStatus.OK Then
                                'assigns actions to bookmarks
                                abortRoutine = (gdPicture.SetBookmarkAction(uriBookmarkId, uriAction1Id) <> GdPictureStatus.OK OrElse gdPicture.SetBookmarkAction(uriBookmark2Id, uriAction2Id) <> GdPictureStatus.OK)
                                If abortRoutine Then
                                    MessageBox.Show(
                                        "This error occurs in creating the link navigation bookmark hierarchy: " &
                                        iStatus.ToString(), SampleTitle)
                                End If
                            End If
                        End If

                    End If

                End If

                ' The file is saved only if both bookmark stages succeeded.
                If Not abortRoutine Then

                    'saves the built PDF file. The bookmark navigation can be viewed in Adobe Reader, Foxit Reader, SumatraPDF, etc... not viewable in browser or GdPicture.NET based software

                    iStatus = gdPicture.SaveToFile("bookmarks_NewBookMark.pdf")
                    If iStatus = GdPictureStatus.OK Then
                        MessageBox.Show("The new file has been saved successfully.", SampleTitle)
                    Else
                        MessageBox.Show("The new file can't be saved. Status: " & iStatus.ToString(), SampleTitle)
                    End If

                End If

            End If

        Else
            MessageBox.Show("The new file can't be created. Status: " & iStatus.ToString(), SampleTitle)
        End If
        ' The PDF object is disposed on every path through the method that does not throw.
        gdPicture.Dispose()

    End Sub

    Private Sub closeFlyouts()
        FlyoutMain.Close()
        FlyoutPages.Close()
        FlyStructure.Close()
    End Sub

    ''' <summary>
    ''' Emailing needs an authorized license; unauthorized users get a desktop alert and the form is
    ''' never opened.
    ''' </summary>
    Private Sub btnSendEmail_Click(sender As Object, e As EventArgs)
        Try

            Dim attachName As String = String.Concat(Temp_Path(), "outemail.pdf")
            If ModCCP.CurrentUser.Authorized = False Then
                DevComponents.DotNetBar.Controls.DesktopAlert.Show("Your license is inactive.  Emailing is disabled.", Convert.ToChar(&HF005).ToString(), eSymbolSet.Awesome, Color.Empty, DevComponents.DotNetBar.Controls.eDesktopAlertColor.Red,
                                                 DevComponents.DotNetBar.Controls.eAlertPosition.BottomRight, 7, _RunningAlertId, New Action(Of Long)(AddressOf AlertClicked))

                Exit Sub
            End If


            '' Run the Email Form Now
            Using EmailForm As New frmEmail(GDcurrentPDF, ThumbPages2)
                EmailForm.ShowDialog()
            End Using

        Catch ex As Exception
            MsgBox("SendEmail:" & ex.Message)
        End Try
    End Sub
    Private Sub btnSaveClick(sender As Object, e As EventArgs) Handles btnSave.Click

        ExpandMenuPanel()
        closeFlyouts()
        Me.Refresh()
    End Sub
    Private Sub btnBookmarks2_Click(sender As Object, e As EventArgs) Handles btnBookmarks2.Click
        ExpandMenuPanel()
        tabMain.SelectedTab = TabBookmarks
        closeFlyouts()
    End Sub
    Private Sub btnSettings1_Click(sender As Object, e As EventArgs)
        CollapseSplitterToMenus()
        HideMenuPanel()
        tabMain.SelectedTab = TabSettingsRight
        closeFlyouts()
    End Sub
    ''' <summary>
    ''' Maps thumbnail index i to page i + 1 and writes a private "selected" tag of "1" or "0" on
    ''' every page. This assumes the thumbnail count matches the page count. The return value is the
    ''' number of selected thumbnails, or -1 if any call throws. For example, 5 thumbnails with the
    ''' 2nd and 4th selected returns 2, and only pages 2 and 4 are tagged "1". SelectPage leaves the
    ''' document positioned on the last page visited.
    ''' </summary>
    Public Function PagesAreSelected() As Integer

        Try
            Dim pageCount As Integer = 0
            For lPageIndex As Integer = 0 To ThumbPages2.ItemCount - 1

                GDcurrentPDF.SelectPage(lPageIndex + 1)
                If Me.ThumbPages2.GetItemSelectState(lPageIndex) = True Then
                    pageCount = pageCount + 1
                    GDcurrentPDF.SetPagePrivateTag("selected", "1")
                Else
                    GDcurrentPDF.SetPagePrivateTag("selected", "0")
                End If
            Next
            Return pageCount
        Catch ex As Exception
            Return -1
        End Try
    End Function
    Private Sub chkDynamicStamp_CheckedChanged(sender As Object, e As EventArgs) Handles chkDynamicStamp.CheckedChanged
        tbDynamicStamp.Enabled = chkDynamicStamp.Checked
    End Sub
    ''' <summary>
    ''' Returns the field at zero-based position inItem after splitting on strMask, or "" when the
    ''' input is Nothing, the index is past the end, or splitting throws. For example, "a|b|c" with
    ''' 1 gives "b", and with 3 gives "".
    ''' </summary>
    Public Function GetDataKey(ByVal inString As String, ByVal inItem As Integer, Optional ByVal strMask As String = "|") As String

        Try
            If IsNothing(inString) Then
                Return ""
            End If
            Dim strArray() As String = inString.Split(strMask)
            If strArray.Length > inItem Then
                Return strArray(inItem)
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the number of matches copied into Patterns, 0 when nothing matches, and -1 after
    ''' logging any exception. Patterns grows when it is too short for every match.
    ''' </summary>
    Private Function GetRegexHits(inSearch As String, myRegex As String, ByRef Patterns As String(), RemoveWord As String) As Integer

        ' Patterns must already exist, because UBound on Nothing throws, which sends the method to
        ' the -1 path.
        Try
            Dim regExOptions As System.Text.RegularExpressions.RegexOptions
            ' The matching options come from SetRegexOptions, so the same pattern can match
            ' differently depending on what that method returns.
            regExOptions = SetRegexOptions()

            ' Create a regular expression to find pattern.
            Dim regEx As New System.Text.RegularExpressions.Regex(myRegex, regExOptions)

            Dim strSearch As String
            ' Display message if match is found.  
            Dim myMatch As Match = Nothing

            Dim i = 0
            For Each myMatch In regEx.Matches(inSearch)
                'Our object text is converted to a .NET String object (text) to allow it to be used with RegularExpression class.
                strSearch = myMatch.Value
                ' RemoveWord is itself used as a regular expression and every match of it is
                ' deleted. Line breaks are stripped afterwards. For example, the pattern
                ' "[A-Z]{2}-\d{2}" on "AB-12 and CD-34" with RemoveWord "-" gives "AB12" and
                ' "CD34" and returns 2.
                If Not RemoveWord = "" Then
                    strSearch = Regex.Replace(strSearch, RemoveWord, "")
                End If
                ' The array grows by one slot at a time, and only when a match falls past its
                ' current end. Slots beyond the returned count keep whatever values they held
                ' before.
                If i > UBound(Patterns) Then ReDim Preserve Patterns(i)
                Patterns(i) = strSearch.Replace(vbCr, "").Replace(vbLf, "")
                i = i + 1
            Next
            ' myMatch stays Nothing when the loop never runs, which is how the no-match case
            ' returns 0.
            If IsNothing(myMatch) Then Return 0
            If myMatch.Success Then
                Return i
            Else
                Return 0
            End If

        Catch ex As Exception
            WriteLog("GetRegexHits: " & ex.Message, 1)
            Return -1

        End Try

    End Function
    ''' <summary>
    ''' Allows up to three password attempts, and IsEncrypted is read after each one to test whether
    ''' the document is still locked. A cancelled prompt returns an empty string, which is tried as
    ''' the password. A correct entry is stored in CurrentDoc.DocPassword. After the third failure
    ''' the document is closed and False is returned, as it is on any exception.
    ''' </summary>
    Private Function GetPassword3Tries(ByRef inGDobj As GdPicture14.GdPicturePDF) As Boolean

        Try
            Dim password As String
            '' Check if file is encrypted
            password = InputBox("Please enter a password to open this file", "PDF Password", "")

            inGDobj.SetPassword(password)

            If inGDobj.IsEncrypted() = True Then
                '' Loop User to get password
                password = InputBox("Your Password failed, please try again", "PDF Password", "")
                inGDobj.SetPassword(password)
                If inGDobj.IsEncrypted() = True Then
                    password = InputBox("Your Password failed, please try again", "PDF Password", "")
                    inGDobj.SetPassword(password)
                    If inGDobj.IsEncrypted() = True Then
                        inGDobj.CloseDocument()
                        DevComponents.DotNetBar.ToastNotification.Show(Me, "PDF Password Failed", My.Resources._513_light_bulb, 3000, eToastGlowColor.Blue, eToastPosition.MiddleCenter)
                        Return False
                    Else
                        DevComponents.DotNetBar.ToastNotification.Show(Me, "PDF Password is correct", My.Resources._513_light_bulb, 3000, eToastGlowColor.Blue, eToastPosition.MiddleCenter)
                        CurrentDoc.DocPassword = password
                    End If
                Else
                    DevComponents.DotNetBar.ToastNotification.Show(Me, "PDF Password is correct", My.Resources._513_light_bulb, 3000, eToastGlowColor.Blue, eToastPosition.MiddleCenter)
                    CurrentDoc.DocPassword = password

                End If
            Else
                DevComponents.DotNetBar.ToastNotification.Show(Me, "PDF Password is correct", My.Resources._513_light_bulb, 3000, eToastGlowColor.Blue, eToastPosition.MiddleCenter)
                CurrentDoc.DocPassword = password
            End If

            Return True

        Catch ex As Exception
            Return False

        End Try

    End Function
    Private Sub StructureNodeEntered(sender As Object, e As DevComponents.Tree.TreeGXNodeMouseEventArgs)

        Try

            Dim n As DevComponents.Tree.Node = TryCast(sender, DevComponents.Tree.Node)
            If IsNothing(n) Then
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Private Sub BeforeAlertDisplayed(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim alert As DevComponents.DotNetBar.Controls.DesktopAlertWindow = CType(sender, DevComponents.DotNetBar.Controls.DesktopAlertWindow)
    End Sub
    Private Sub AlertClicked(ByVal alertId As Long)
    End Sub

    Private Sub btnFileInfo_Click(sender As Object, e As EventArgs) Handles btnInfo2.Click
        ' Acts as a toggle: when the menu splitter is already wider than 350 pixels, this
        ' collapses it; otherwise it expands the panel and shows the file info.
        If scMain.SplitterDistance > 350 Then

            CollapseSplitterToMenus()
            closeFlyouts()
            Exit Sub
        End If

        ExpandMenuPanel()
        closeFlyouts()

        InfoClick()
    End Sub
    ''' <summary>
    ''' Keeps both expandable panels 20 pixels narrower than tabMain. Any exception during resizing
    ''' is ignored.
    ''' </summary>
    Private Sub RepositionTopMenu()

        Try
            exPanelTraining.Width = tabMain.Width - 20
            ExPanelNotifications.Width = tabMain.Width - 20
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Handles both the dashboard tab and the QC dashboard button. Both collapse the menu panel, go
    ''' to the watch tab and restart the notification tile animation.
    ''' </summary>
    Private Sub btnCGotoHome_Click(sender As Object, e As EventArgs) Handles TabHomeDashboard.Click, btnQCDashboard.Click
        Try
            CollapseMenuPanel()
            tabMain.SelectedTab = TabItemWatch
            TileNotifications.AnimationEnabled = True
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Turns off tile animation for the customers and notifications tiles; going back to the
    ''' dashboard turns the notifications animation on again.
    ''' </summary>
    Private Sub DisableAnimations()
        mtCustomers.AnimationEnabled = False
        TileNotifications.AnimationEnabled = False
    End Sub

End Class
