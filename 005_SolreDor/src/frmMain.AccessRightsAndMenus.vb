' Configures the main window from the license state and feature bits, loads PDF files, and
' provides small helpers for page selection, delimited tags and regex matching. SetupStartupParams
' sets the license labels and can set CurrentUser.Authorized to False, which btnSendEmail_Click
' checks before opening the email dialog. SetupUserAccessRights turns IRSession.FeatureSet and
' featureSet1 bits into edition flags, then sets checkboxes, tabs and group boxes from those
' flags. OpenPDFFile loads into the shared GDcurrentPDF, which PagesAreSelected and the email form
' then use. OpenPDFFile also writes one pipe-delimited record per page into strthumbTags, and
' GetDataKey reads single fields back out of such records.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports SolreDor.clsSearch
Imports GdPicture14
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports DevComponents.DotNetBar.Metro
Imports DevComponents.DotNetBar.Metro.ColorTables
Imports DevComponents.DotNetBar.Rendering
Imports SolreDor.LicenseInfo
Imports System.Reflection

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ' Perform startup tasks
    Private Sub SetupStartupParams()
        'Size Splitter Control
        Try
            ' Any exception in the steps below is swallowed by the empty Catch, so the steps after
            ' the failing one are skipped without any message.
            CollapseSplitterToMenus()
            If CurrentUser.Dealer <> "" Then
                TileSpecialOffers.Text = CurrentUser.Dealer
            End If
            If CurrentUser.DealerURL <> "" Then
                TileSpecialOffers.Tag = CurrentUser.DealerURL
            End If
            If File.Exists(App_Path() & "brandlogo240.png") Then
                TileSpecialOffers.Image = New Bitmap(App_Path() & "brandlogo240.png")
            End If

            ' Evaluation is tested before freemium and perpetual, so an evaluation license always
            ' gets the "NFR License" text even if other flags are also set.
            If IRSession.isEvaluation Then
                Me.Text = Me.Text + " Trial License - NOT FOR RESALE"
            End If

            If (IRSession.isEvaluation) Then
                tileLicensing.Text = "NFR License"
                lblLicenseType.Text = "NFR License"
            ElseIf (IRSession.isFreemium) Then
                tileLicensing.Text = "Free Restricted Use License"
                lblLicenseType.Text = "Free Restricted Use License"
            ElseIf (IRSession.isPerpetual) Then
                tileLicensing.Text = "Perpetual License"
                lblLicenseType.Text = "Perpetual License"
            Else
                ' Only a positive day count counts as a running license here. A count of zero or
                ' less falls through to the expired branch below.
                If (IRSession.EvaluationRemainingDays > 0) Then
                    ' The tile color is picked from three bands of remaining days. For example, 10
                    ' days is under 15 and takes the first color, and the label reads "Expires in
                    ' 10 days".
                    Dim lExp As Integer = IRSession.EvaluationRemainingDays
                    CurrentUser.LicenseExpires = DateAndTime.Now.AddDays(IRSession.EvaluationRemainingDays)

                    'Evaluation
                    If (lExp < 15) Then
                        tileLicensing.TileColor = CType(8, eMetroTileColor)
                    ElseIf (lExp < itemCount) Then
                        tileLicensing.TileColor = CType(14, eMetroTileColor)
                    Else
                        tileLicensing.TileColor = CType(19, eMetroTileColor)
                    End If
                    lblLicenseType.Text = "Expires in " & lExp.ToString & " days"
                    tileLicensing.Text = lblLicenseType.Text
                ElseIf (IRSession.isFreemium) Then
                    ExPanelNotifications.Expanded = True
                    lblLicenseType.Text = "Restricted use Free Version."
                    tileLicensing.Text = lblLicenseType.Text
                    Me.Text = Me.Text + " Free Version"
                Else
                    ExPanelNotifications.Expanded = True
                    ' EvaluationRemainingDays is zero or negative on this path, so the expiry date
                    ' is today or in the past. For example, -3 gives a date three days ago.
                    CurrentUser.LicenseExpires = DateAndTime.Now.AddDays(IRSession.EvaluationRemainingDays)
                    lblLicenseType.Text = "Expired on " & CurrentUser.LicenseExpires.ToString("MM/dd/yyyy")
                    ' Clearing Authorized here is what later blocks emailing in
                    ' btnSendEmail_Click.
                    CurrentUser.Authorized = False
                    tileLicensing.Text = "Expired on " & vbNewLine & CurrentUser.LicenseExpires.ToString("MM/dd/yyyy")
                    Me.Text = Me.Text + " Expired"
                End If
            End If
            lblDocInfoCurrentUser.Text = "Current User: " & CurrentUser.EmailAddress
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Setup Main UI components
    ''' </summary>
    Private Sub SetupUI(ByRef EnableDocItems As Boolean, ByRef DocLoaded As Boolean, ByRef DocPublished As Boolean)
        ' DocLoaded controls the document-assembly, analytics and pages buttons, and DocPublished
        ' controls bookmarks, search, save and print. OpenPDFFile calls this with (True, True,
        ' False), which leaves the published-only buttons disabled.
        Dim btnColor As Color

        If EnableDocItems = True Then
            btnColor = Color.White
        Else
            btnColor = Color.LightGray
        End If

        'Doc Assembly
        btnDocAssembly.Enabled = DocLoaded
        If DocLoaded = True Then
            btnColor = Color.White
        Else
            btnColor = Color.LightGray
        End If
        'Doc Analytics
        btnIdentityAnalytics.Enabled = DocLoaded
        btnPages2.Enabled = DocLoaded

        'Bookmarks
        If DocPublished = True Then
            btnColor = Color.White
        Else
            btnColor = Color.LightGray
        End If
        'Save
        btnBookmarks2.Enabled = DocPublished
        btnSearch2.Enabled = DocPublished
        btnSave.Enabled = DocPublished
        'Print
        btnPrint1.Enabled = DocPublished
    End Sub


    ''' <summary>
    ''' Setup ScanSTream Related User Access Rights
    ''' Also enables developer debug access
    ''' </summary>
    Private Sub SetupUserAccessRights()
        Dim bEnabled As Boolean
        Dim disabledColor = System.Drawing.Color.Thistle

        ' A brand string containing "debug" forces the feature bits. OR-ing 1, 2, 4, 8, 16, 64 and
        ' 128 onto 42 gives 255, so every bit of the low byte is set before the bit tests below
        ' run.
        If strBrand.ToLower.Contains("debug") Then  'Enable debug menu
            IRSession.FeatureSet = 42
            IRSession.FeatureSet = IRSession.FeatureSet Or
                                    2 Or
                                    1 Or
                                    16 Or 128 Or
                                    8 Or 64 Or
                                    4
            IRSession.featureSet1 = 119
        End If

        ' These checkboxes are only made enabled on this path; no other path in this method
        ' disables them.
        If IRSession.isFreemium = True Then  'Enable for Free Restricted Use only
            chkFeatBatchWatch.Enabled = True
            chkFeatDocAssembly.Enabled = True
            chkFeatFileNaming.Enabled = True
            chkFeatSearch.Enabled = True
            chkFeatRedact.Enabled = True
            chkFeatInspect.Enabled = True
            chkFeatBookmarks.Enabled = True
            chkFeatAuditor.Enabled = True
            chkFeatSplitName.Enabled = True
        End If
        Dim bInsert As Boolean = IRSession.Authorized
        ' Each bit set is shown as an 8-digit binary string, padded with leading zeros. For
        ' example, 255 gives "11111111" and 5 gives "00000101". Values above 255 produce longer
        ' strings.
        Dim featureValue = Convert.ToString(IRSession.FeatureSet, 2).PadLeft(8, "0"c)
        Dim featureValue1 = Convert.ToString(IRSession.featureSet1, 2).PadLeft(8, "0"c)
        gBoxCurrentUser.Text = "License Info (" & featureValue.ToString & ")," & "(" & featureValue1.ToString & ")"

        If (bEnabled = False) Then  'If Not Authorized
            btnNewRedactionPattern.SymbolColor = disabledColor
            btnNewRedactionPattern.TextColor = disabledColor
            btnExaminePrivacy.SymbolColor = disabledColor
            btnExaminePrivacy.TextColor = disabledColor

        End If
        ' And-ing an Integer with a mask and assigning the result to a Boolean gives True for any
        ' nonzero result. For example, FeatureSet 18 And 16 = 16, which becomes True.
        bEnabled = (IRSession.FeatureSet And 16)
        chkFeatFileNaming.Checked = (IRSession.FeatureSet And 2)

        If IRSession.FileIndexing And Not IRSession.DBIndexing Then
            ' The button caption changes only when file indexing is on and database indexing is
            ' off. DBIndexing is re-derived from bit 4 further down, so this test uses the value
            ' it had on entry.
            btnIndexDoc.Text = "Index" & vbNewLine & "Documents"
            GroupBoxTargetDatabase.Enabled = False
            grpIndexData.Enabled = False
        End If
        ' The two indexing group boxes end up enabled whenever either indexing mode is on,
        ' whatever the preceding If set.
        GroupBoxTargetDatabase.Enabled = IRSession.FileIndexing Or IRSession.DBIndexing
        grpIndexData.Enabled = GroupBoxTargetDatabase.Enabled
        lblSearchProfile.Visible = False
        btnIndexingSearch.Visible = False
        btnOCRField.Visible = False


        chkFeatNLP.Checked = False

        bEnabled = IRSession.featureSet1 And 4
        chkFeatCloudAI.Checked = bEnabled
        chkFeatCloudAI.Enabled = bEnabled


        If Not IRSession.isEvaluation And Not IRSession.isFreemium Then
            btnBuyOnline.Visible = False
        End If

        ' A True Boolean converts to -1 when Or-ed with an Integer, so a freemium license always
        ' makes bEnabled True here, whatever bit 1 of featureSet1 holds.
        bEnabled = (IRSession.featureSet1 And 1) Or IRSession.isFreemium 'Trial license
        chkFeatBatchWatch.Checked = bEnabled
        gboxScanning.Visible = Not bEnabled
        gboxSecurity.Visible = Not bEnabled
        gboxScanning.Visible = Not bEnabled
        gBoxInbox.Visible = Not bEnabled
        TabItemQC.Visible = False

        chkFeatFormMgr.Checked = IRSession.FormManager
        gboxDocAssembly.Visible = (IRSession.FeatureSet And 64)
        gboxDatabases.Visible = False

        chkFeatDualThreads.Checked = (IRSession.featureSet1 And 64)
        chkFeatQuadThreads.Checked = (IRSession.featureSet1 And 128)

        ' The edition flags are reset before the FeatureSet bits set them again, so flags from a
        ' previous call cannot survive a license with fewer bits.
        IRSession.EntEdition = False
        IRSession.ProEdition = False
        ' Visual Basic names are case-insensitive, so cloudServices here and CloudServices below
        ' are the same member.
        IRSession.cloudServices = False
        grpBatchWatchDelay.Visible = False

        IRSession.ProductName = "EldaDor Batch"
        ' Each bit is tested on its own, so several suffixes can be appended; bits 1 and 4
        ' together give "EldaDor Batch Pro Edition Indexing Edition".
        If (IRSession.FeatureSet And 1) Then
            IRSession.ProductName &= " Pro Edition"
            IRSession.ProEdition = True
        End If
        If (IRSession.FeatureSet And 2) Then
            IRSession.ProductName &= " Enterprise Edition"
            IRSession.EntEdition = True
        End If
        If (IRSession.FeatureSet And 4) Then
            IRSession.ProductName &= " Indexing Edition"
            IRSession.DBIndexing = True
        End If
        If (IRSession.FeatureSet And 16) Then
            IRSession.CloudServices = True
        End If
        ' The whole window title is replaced here, including any suffix appended to it earlier.
        Me.Text = "EldaDor Batch"
        'Setups for EldaDor Scanning

        TabPrivacyAnalysis.Visible = False

        TabBookmarks.Visible = False
        TabItemWatching.Visible = True
        TabItemQC.Visible = True
        TabSettingsOCR.Visible = True
        tabSettingsBarcodes.Visible = True
        TabSettingsIndexing.Visible = False
        TabSettingsEmail.Visible = False

        ' These checkbox states depend on the edition flags decoded just above, so this block must
        ' stay after the bit tests.
        chkFeatDualThreads.Checked = IRSession.entEdition
        chkFeatQuadThreads.Checked = IRSession.entEdition
        chkFeatBarcodeMining.Checked = True
        chkOCRTextMining.Checked = IRSession.proEdition Or IRSession.entEdition
        chkFeatFileNaming.Checked = True
        chkFeatBatchWatch.Checked = True
        chkFeatSplitName.Checked = True
        chkFeatServers.Checked = IRSession.entEdition
        chkFeatDualOCR.Checked = IRSession.entEdition
        lblworkflows.Visible = IRSession.entEdition
        cmbWorkflows.Visible = IRSession.entEdition

        chkFeatRunAsService.Checked = IRSession.proEdition Or IRSession.entEdition
        chkFeatNotifications.Checked = IRSession.entEdition
        chkFeatQualityAuditor.Checked = IRSession.entEdition

        ExPanelNotifications.Expanded = True
        exPanelTraining.Expanded = True

        Me.Icon = My.Resources.iR_icon_batch
        Call UpdateTileCounts()
        grpBatchWatchDelay.Visible = True
        gboxScanning.Visible = False
        chkFeatRedact.Checked = IRSession.entEdition
        chkFeatAuditor.Checked = IRSession.entEdition
        chkFeatConfigPatterns.Checked = IRSession.entEdition
        chkFeatInspect.Checked = IRSession.entEdition
        gboxDatabases.Visible = True
        ' This uses DBIndexing after bit 4 may have set it, unlike the group-box enables earlier
        ' in the method.
        chkFeatDBIndexing.Checked = IRSession.DBIndexing
        chkFeatSearch.Checked = IRSession.DBIndexing
        ' The "athome" brand check runs last, so its title and label override everything set
        ' before it.
        If strBrand.ToLower.Contains("athome") Then
            TabItemWatching.Visible = True
            TabItemQC.Visible = True
            Text = "EldaDor Composer SafeAtHome Edition"
            lblLicenseType.Text = "Safe At Home Sponsored Edition"
        End If
    End Sub


    ''' <summary>
    ''' Strips four entries from the overview viewer's context menu; both numeric indexes and named
    ''' PdfContextMenu members are passed.
    ''' </summary>
    Private Sub SetupViewerMenus()
        'Setup Viewer properties
        gdviewerminingOverview.RemoveItemMenu(1)        'remove image properties
        gdviewerminingOverview.RemoveItemMenu(PdfContextMenu.pcmGuides)
        gdviewerminingOverview.RemoveItemMenu(7)        'remove goto page
        gdviewerminingOverview.RemoveItemMenu(PdfContextMenu.pcmFields)

    End Sub
    ''' <summary>
    ''' Builds a "tabColors" submenu with one button per eTabItemColor name, each with a color
    ''' swatch. The Contains check stops repeated calls from adding a second copy.
    ''' </summary>
    Private Sub CreateContextMenu()
        If Not Me.ContextMenuBar1.Items.Contains("tabColors") Then
            Dim btnTabColor As New ButtonItem("tabColors", "Tab Colors Context menu")
            btnTabColor.Style = eDotNetBarStyle.VS2005
            Me.ContextMenuBar1.Items.Add(btnTabColor)

            For Each strColor As String In [Enum].GetNames(GetType(DevComponents.DotNetBar.eTabItemColor))
                ' The button's name and text are both the enum name, and ChangeTabColor parses
                ' that text back into the enum value.
                Dim btnItem As New ButtonItem(strColor, strColor)

                ' This TabItem is never shown. It only exists so its BackColor, BackColor2 and
                ' gradient angle for the chosen predefined color can be read.
                Dim tab As New DevComponents.DotNetBar.TabItem()
                tab.PredefinedColor = DirectCast([Enum].Parse(GetType(DevComponents.DotNetBar.eTabItemColor), strColor), DevComponents.DotNetBar.eTabItemColor)

                Dim imgThemedColor As New Bitmap(16, 16, Imaging.PixelFormat.Format24bppRgb)
                Dim g As Graphics = Graphics.FromImage(imgThemedColor)
                Try
                    g.Clear(SystemColors.Control)
                    ' The inner 14x14 area at (1,1) is gradient-filled and outlined, leaving a
                    ' one-pixel border in the control color. MakeTransparent then clears that
                    ' border.
                    Dim rectFill As New Rectangle(1, 1, 14, 14)
                    Dim brush As New Drawing2D.LinearGradientBrush(rectFill, tab.BackColor, tab.BackColor2, CSng(tab.BackColorGradientAngle))
                    g.FillRectangle(brush, rectFill)
                    brush.Dispose()
                    Dim disColor As New Pen(Color.DarkGray, 1.0F)
                    g.DrawRectangle(disColor, rectFill)
                    disColor.Dispose()
                Finally
                    g.Dispose()
                End Try
                imgThemedColor.MakeTransparent(SystemColors.Control)
                btnItem.Image = imgThemedColor

                AddHandler btnItem.Click, AddressOf ChangeTabColor
                btnTabColor.SubItems.Add(btnItem)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sender text is an eTabItemColor name set in CreateContextMenu. Nothing changes when
    ''' m_TabMouseDown is Nothing.
    ''' </summary>
    Private Sub ChangeTabColor(ByVal sender As Object, ByVal e As EventArgs)
        If m_TabMouseDown IsNot Nothing Then
            m_TabMouseDown.PredefinedColor = DirectCast([Enum].Parse(GetType(DevComponents.DotNetBar.eTabItemColor), DirectCast(sender, DevComponents.DotNetBar.BaseItem).Text), DevComponents.DotNetBar.eTabItemColor)
        End If
    End Sub

    ''' <summary>
    ''' Resetting every tab to Default clears any per-tab color chosen through the tab-color menu.
    ''' </summary>
    Private Sub SetTabStyle(ByVal style As eTabStripStyle)
        tabMain.Style = style
        For Each tab As TabItem In tabMain.Tabs
            tab.PredefinedColor = eTabItemColor.Default
        Next
    End Sub


    ''' <summary>
    ''' Returns True only when the file exists, loads with status OK, and is not encrypted after any
    ''' password attempt. Every False path leaves TotalFileSize unchanged.
    ''' </summary>
    Private Function OpenPDFFile(ByRef strfilename As String) As Boolean
        Dim curPage As Integer
        Try
            btnIdentityAnalytics.Enabled = True
            btnDocAddToENd.Enabled = True

            Dim pdfFileInfo As New FileInfo(strfilename)
            Dim intPgCount As Integer
            Dim fileAccess As Boolean = True
            Dim itempFileSize As Single
            Dim itempDate As Date
            CurrentDoc.docpassword = ""
            If File.Exists(strfilename) Then
                ' The size is stored in kilobytes as a Single. For example, 2048 bytes gives 2.
                itempFileSize = pdfFileInfo.Length / 1024
                itempDate = pdfFileInfo.LastWriteTime

                SetupUI(True, True, False)
                intPgCount = 1
                ' The document counter is incremented as soon as the file exists, before the load
                ' status is known. Its new value is written into each page tag below.
                TotalDocCOunt += 1
                fileAccess = True
                Dim iStatus As GdPictureStatus = GDcurrentPDF.LoadFromFile(strfilename, fileAccess)
                WriteDebug("LoadFile: " & System.IO.Path.GetFileName(strfilename), 1)

                If iStatus = GdPictureStatus.OK Then
                    If GDcurrentPDF.IsEncrypted Then
                        If CurrentDoc.docpassword.Length = 0 Then
                            ' If the password prompt does not succeed, the load is abandoned with
                            ' False.
                            If GetPassword3Tries(GDcurrentPDF) = False Then
                                Return False
                            End If

                        Else
                            GDcurrentPDF.SetPassword(CurrentDoc.DocPassword)
                        End If
                    End If

                    ' A document that still reports encryption after the password step is treated
                    ' as not loaded.
                    If GDcurrentPDF.IsEncrypted Then
                        Return False
                    End If
                    CurrentDoc.BOokMarkCount = GDcurrentPDF.GetBookmarkCount()
                    intPgCount = GDcurrentPDF.GetPageCount()
                    GDcurrentPDF.GetAuthor()
                    Dim DocType As String = GetDocType(GDcurrentPDF)
                    ' Every page of the document gets the same record: size|pages|date|document
                    ' number|type. The array is filled from index 1, so fields can be read with
                    ' GetDataKey, where index 4 gives the type.
                    For curPage = 1 To intPgCount
                        strthumbTags(curPage) = itempFileSize.ToString & "|" & intPgCount & "|" & itempDate & "|" & TotalDocCOunt.ToString & "|" & DocType
                    Next
                    If CurrentDoc.BOokMarkCount > 0 Then
                        Dim iTotaldOcs As Integer = TotalDocCOunt
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If

            ' Reached only when the file was loaded.
            TotalFileSize += itempFileSize
            Return True
        Catch ex As Exception
            ' curPage is still 0 unless the exception happened during the tag loop. In that case
            ' it names the page being tagged.
            MsgBox("LoadFile:" & curPage.ToString & "," & ex.Message)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Builds a new four-page PDF with two bookmark trees, one for page navigation and one for web
    ''' links, and saves it to a relative file name in the current working directory. Each failure
    ''' shows a message and stops the later steps.
    ''' </summary>
    Private Sub testbookmarks()
        Dim errtitle As String = "Example: NewBookMark"
        Dim bookmarkPdf As New GdPicturePDF()
        Dim status As GdPictureStatus
        Dim i As Integer
        status = bookmarkPdf.NewPDF()
        If status = GdPictureStatus.OK Then
            bookmarkPdf.SetOrigin(PdfOrigin.PdfOriginTopLeft)
            ' Positions from here on are in centimeters from the top-left corner, so NewPage(21,
            ' 29.7) is an A4 page and text is drawn 1 cm from the top-left corner.
            bookmarkPdf.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitCentimeter)

            Dim fontName As String = bookmarkPdf.AddStandardFont(PdfStandardFont.PdfStandardFontHelveticaBoldOblique)

            If bookmarkPdf.GetStat() = GdPictureStatus.OK Then
                ' ----------------------------------------------------------------------------------
                ' Create a simple navigation by pages with bookmarks
                Dim ErrorOccursInNavigation As Boolean = True
                Dim newBookmarkId As Integer = bookmarkPdf.NewBookmark(0, "Pages Navigation")    ' create a root bookmark
                status = bookmarkPdf.GetStat()
                If status <> GdPictureStatus.OK Then
                    MessageBox.Show("The NewBookMark() method (root bookmark for pages) has failed with the status: " & status.ToString, errtitle)
                Else
                    i = 0
                    ' The loop adds a page, draws its label, and attaches a child bookmark whose
                    ' GoTo action targets page i. It repeats while no error occurs and i < 4,
                    ' giving pages 1 to 4.
                    Do
                        i = i + 1
                        ErrorOccursInNavigation = True
                        If bookmarkPdf.NewPage(21, 29.7) = GdPictureStatus.OK AndAlso bookmarkPdf.SetFillColor(255, 0, 0) = GdPictureStatus.OK AndAlso bookmarkPdf.SetTextSize(12) = GdPictureStatus.OK AndAlso bookmarkPdf.DrawText(fontName, 1, 1, "This is the page " & i.ToString) = GdPictureStatus.OK Then
                            Dim newActionIdForPage As Integer = bookmarkPdf.NewActionGoTo(PdfDestinationType.PdfDestinationTypeFitPage, i, 0, 0, 0, 0, 1)
                            If bookmarkPdf.GetStat() = GdPictureStatus.OK Then
                                Dim newBookmarkSubId As Integer = bookmarkPdf.NewBookmark(newBookmarkId, "Move to the page " & i.ToString)
                                If bookmarkPdf.GetStat() = GdPictureStatus.OK Then
                                    ' The error flag is cleared only when every call in the chain,
                                    ' ending with SetBookmarkAction, succeeded.
                                    ErrorOccursInNavigation = (bookmarkPdf.SetBookmarkAction(newBookmarkSubId, newActionIdForPage) <> GdPictureStatus.OK)
                                End If
                            End If
                        End If
                        If ErrorOccursInNavigation Then
                            MessageBox.Show("The error occurs when creating a page nr." & i.ToString & " or an action or a bookmark on this page. Status: " & bookmarkPdf.GetStat().ToString, errtitle)
                        End If
                    Loop While Not ErrorOccursInNavigation AndAlso i < 4
                End If

                ' ----------------------------------------------------------------------------------
                ' Create a simple navigation by external links with bookmarks
                If Not (ErrorOccursInNavigation) Then
                    ErrorOccursInNavigation = True
                    newBookmarkId = bookmarkPdf.NewBookmark(0, "Links Navigation")    ' create a root bookmark
                    status = bookmarkPdf.GetStat()
                    If status <> GdPictureStatus.OK Then
                        MessageBox.Show("The NewBookMark() method (root bookmark for links) has failed with the status: " & status.ToString, errtitle)
                    Else
                        Dim newBookmarkSubId01 As Integer = bookmarkPdf.NewBookmark(newBookmarkId, "Visit GdPicture website!")
                        status = bookmarkPdf.GetStat()
                        Dim newBookmarkSubId02 As Integer = 0
                        If status = GdPictureStatus.OK Then
                            newBookmarkSubId02 = bookmarkPdf.NewBookmark(newBookmarkId, "Read GdPicture.NET documentation online!")
                            status = bookmarkPdf.GetStat()
                        End If

                        If status = GdPictureStatus.OK Then
                            Dim newActionIdForLink03 As Integer = bookmarkPdf.NewActionURI("http://www.gdpicture.com", False)
                            status = bookmarkPdf.GetStat()
                            Dim newActionIdForLink04 As Integer = -1
                            If status = GdPictureStatus.OK Then
                                newActionIdForLink04 = bookmarkPdf.NewActionURI("http://www.guides.gdpicture.com", False)
                                status = bookmarkPdf.GetStat()
                            End If

                            If status = GdPictureStatus.OK Then
                                ErrorOccursInNavigation = bookmarkPdf.SetBookmarkAction(newBookmarkSubId01, newActionIdForLink03) <> GdPictureStatus.OK OrElse bookmarkPdf.SetBookmarkAction(newBookmarkSubId02, newActionIdForLink04) <> GdPictureStatus.OK
                                If ErrorOccursInNavigation Then
                                    MessageBox.Show("This error occurs in creating the link navigation bookmark hierarchy: " & status.ToString, errtitle)
                                End If
                            End If
                        End If
                    End If
                End If

                If Not (ErrorOccursInNavigation) Then
                    status = bookmarkPdf.SaveToFile("bookmarks_NewBookMark.pdf")
                    If status = GdPictureStatus.OK Then
                        MessageBox.Show("The new file has been saved successfully.", errtitle)
                    Else
                        MessageBox.Show("The new file can't be saved. Status: " & status.ToString, errtitle)
                    End If
                End If
            End If
        Else
            MessageBox.Show("The new file can't be created. Status: " & status.ToString, errtitle)
        End If
        ' The PDF object is disposed on every path, because the method has no early return.
        bookmarkPdf.Dispose()
    End Sub

    Private Sub ThumbsCombined_ItemSelectionChanged(ByVal Idx As Integer, ByVal Selected As Boolean) Handles thumbPages.ItemSelectionChanged
        ' Thumbnail indexes start at 0 and pages start at 1, so Idx 0 means page 1. The Selected
        ' argument is ignored, so deselecting an item also updates selectedPage.
        selectedPage = 1 + Idx
    End Sub

    Private Sub closeFlyouts()
        FlyoutMain.Close()
        FlyoutPages.Close()
        FlyoutAnnotations.Close()
        FlyStructure.Close()
        FlyoutLines.Close()
        FlyoutBlackout.Close()
        FlyoutWhiteout.Close()
    End Sub

    Private Sub btnSendEmail_Click(sender As Object, e As EventArgs) Handles btnDocsEmail2.Click
        Try
            Dim outPDF = Temp_Path() & "outemail.pdf"

            ' Authorized is cleared by SetupStartupParams for an expired license. The alert then
            ' shows and the email dialog never opens.
            If CurrentUser.Authorized = False Then
                DevComponents.DotNetBar.Controls.DesktopAlert.Show("Your license is inactive.  Emailing is disabled.", ChrW(&HF005), DevComponents.DotNetBar.eSymbolSet.Awesome, Color.Empty,
                                                                                        CType(8, DevComponents.DotNetBar.Controls.eDesktopAlertColor), CType(2, DevComponents.DotNetBar.Controls.eAlertPosition), 7, _RunningAlertId, New Action(Of Long)(AddressOf AlertClicked))
                Exit Sub
            End If
            If ModCCP.IRSession.isEvaluation Then
            End If

            ' The Using block disposes the email form once its modal dialog closes.
            Using fEmail As New frmEmail(GDcurrentPDF, thumbPages)
                fEmail.ShowDialog()
            End Using
        Catch ex As Exception
            MsgBox("SendEmail:" & ex.Message)
        End Try
    End Sub

    Private Sub btnSaveClick(sender As Object, e As EventArgs) Handles btnSave.Click
        ExpandMenuPanel()
        closeFlyouts()
        Refresh()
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
    ''' Walks the thumbnails and marks each PDF page with a "selected" private tag of "1" or "0",
    ''' returning how many were selected, or -1 on an exception. For example, with three thumbnails
    ''' and the first and third selected, it returns 2 and tags pages 1 and 3 with "1".
    ''' </summary>
    Public Function PagesAreSelected() As Integer
        Try
            Dim iPgcount As Integer
            iPgcount = 0

            Dim i As Integer
            For i = 0 To thumbPages.ItemCount - 1
                ' Thumbnail index i maps to PDF page i+1. SelectPage must come first because
                ' SetPagePrivateTag acts on the selected page, and the last page stays selected
                ' afterwards.
                GDcurrentPDF.SelectPage(i + 1)

                If (thumbPages.GetItemSelectState(i) = True) Then
                    iPgcount = iPgcount + 1
                    GDcurrentPDF.SetPagePrivateTag("selected", "1")
                Else
                    GDcurrentPDF.SetPagePrivateTag("selected", "0")
                End If
            Next i
            Return iPgcount

        Catch ex As Exception
            Return -1
        End Try

    End Function

    Private Sub chkDynamicStamp_CheckedChanged(sender As Object, e As EventArgs) Handles chkDynamicStamp.CheckedChanged
        tbDynamicStamp.Enabled = chkDynamicStamp.Checked
    End Sub
    ''' <summary>
    ''' Returns the zero-based field inItem of a delimited string, or "" for Nothing input or an
    ''' index past the end. For example, "12.5|3|x|7|PDF" with inItem 1 gives "3", and inItem 5
    ''' gives "".
    ''' </summary>
    Public Function GetDataKey(ByVal inString As String, ByVal inItem As Integer, Optional ByVal strMask As String = "|") As String
        Try
            If (IsNothing(inString)) Then Return ""

            Dim strArray As String()
            strArray = inString.Split(strMask)
            If (strArray.Length > inItem) Then
                Return strArray(inItem)
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Collects every match of myRegex in inSearch into Patterns, each with RemoveWord removed, and
    ''' returns the match count. It returns 0 when nothing matched and -1 when an exception is
    ''' logged, for example from an invalid pattern.
    ''' </summary>
    Private Function GetRegexHits(ByVal inSearch As String, myRegex As String, ByRef Patterns As String(), RemoveWord As String) As Integer

        Try
            Dim options As Text.RegularExpressions.RegexOptions
            options = SetRegexOptions()
            Dim rx As Text.RegularExpressions.Regex = New Text.RegularExpressions.Regex(myRegex, options)
            Dim item As String
            Dim mat As Text.RegularExpressions.Match = Nothing
            Dim iCount As Integer
            iCount = 0
            For Each mat In rx.Matches(inSearch) ' Test Regular Expression and collect patterns
                item = mat.Value
                If RemoveWord <> "" Then
                    ' RemoveWord is itself used as a regex pattern, not as literal text.
                    item = Regex.Replace(item, RemoveWord, "")
                End If
                ' Patterns is filled from index 0 and grows when it is too short. With myRegex
                ' "\d+" on "a1 b22", Patterns gets "1" and "22" and the result is 2.
                If iCount > UBound(Patterns) Then ReDim Preserve Patterns(iCount)
                Patterns(iCount) = item
                iCount = iCount + 1
            Next
            ' The For Each loop reuses the outer variable mat, so after the loop it holds the last
            ' match, or Nothing when there were none. This is why no matches returns 0 here. Slots
            ' in Patterns past the returned count keep whatever they held before.
            If IsNothing(mat) Then Return 0
            If mat.Success Then
                Return iCount
            Else
                Return 0
            End If
        Catch ex As Exception
            WriteLog("GetRegexHits: " & ex.Message, 1)
            Return -1
        End Try

    End Function


End Class
