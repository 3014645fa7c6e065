' Handles the main form's startup and document work. It shows the license state on the licensing
' tile and labels, turns the FeatureSet and featureSet1 bit fields into the ModCCP.IRSession
' edition flags and control states, and enables document buttons through SetupUI. It also opens a
' PDF into GDcurrentPDF with password handling, builds the tab-color context menu, writes
' thumbnail selection into per-page private tags, and runs regex searches. The methods share state
' held in ModCCP (IRSession, CurrentUser, CurrentDoc, the document counters) with GDcurrentPDF and
' thumbPages. Each thumbnail tag written by OpenPDFFile is a "|"-separated record, and GetDataKey
' reads one field of it back by index.
Imports GdPicture14
Imports System.IO
Imports System.Text.RegularExpressions
Imports DevComponents.DotNetBar

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    '
    ' common methods here
    '
    Private Sub SetupStartupParams()
        ' Every exception is caught and ignored. A failure partway through keeps the label changes
        ' already made and skips the rest, including the current user line at the end.
        Try
            CollapseSplitterToMenus()
            '
            If ModCCP.CurrentUser.Dealer <> "" Then
                ' The dealer name replaces the tile caption only when it is non-empty. Otherwise
                ' the caption set in the designer stays.
                TileSpecialOffers.Text = ModCCP.CurrentUser.Dealer
            End If

            If ModCCP.CurrentUser.DealerURL <> "" Then
                ' The dealer URL is kept in the tile's Tag rather than shown.
                TileSpecialOffers.Tag = ModCCP.CurrentUser.DealerURL
            End If

            ' App_Path is joined to the file name with no separator, so it must already end with
            ' one for the logo to be found.
            If System.IO.File.Exists(ModCCP.App_Path & "brandlogo240.png") Then
                TileSpecialOffers.Image = New Bitmap(ModCCP.App_Path & "brandlogo240.png")
            End If

            If (ModCCP.IRSession.isEvaluation) Then
                Me.Text = Me.Text & " Trial License - NOT FOR RESALE"
            End If

            ' The branches are tried in a fixed order: evaluation, freemium, perpetual, remaining
            ' days, then expired. A session with several flags set gets the first matching label,
            ' so evaluation wins over all the others.
            If (ModCCP.IRSession.isEvaluation) Then
                tileLicensing.Text = "NFR License"
                lblLicenseType.Text = "NFR License"
            ElseIf (ModCCP.IRSession.isFreemium) Then
                tileLicensing.Text = "Free Restricted Use License"
                lblLicenseType.Text = "Free Restricted Use License"
            ElseIf ModCCP.IRSession.isPerpetual Then
                tileLicensing.Text = "Perpetual License"
                lblLicenseType.Text = "Perpetual License"
            ElseIf ModCCP.IRSession.EvaluationRemainingDays > 0 Then
                ' The expiry date is computed as now plus the remaining days. For example, 10
                ' remaining days gives a date ten days ahead.
                Dim DaysLeft As Integer = ModCCP.IRSession.EvaluationRemainingDays
                '
                ModCCP.CurrentUser.LicenseExpires = Now.AddDays(ModCCP.IRSession.EvaluationRemainingDays)
                ' Below 15 days the tile turns red. From 15 days up it is orange while the count
                ' is still below itemCount, and dark green otherwise. For example, 10 days gives
                ' red.
                If DaysLeft < 15 Then
                    tileLicensing.TileColor = DevComponents.DotNetBar.Metro.eMetroTileColor.Red
                ElseIf DaysLeft < itemCount Then
                    tileLicensing.TileColor = DevComponents.DotNetBar.Metro.eMetroTileColor.Orange
                Else
                    tileLicensing.TileColor = DevComponents.DotNetBar.Metro.eMetroTileColor.DarkGreen
                End If
                ' The label reads, for example, "Expires in 10 days", and the tile copies that
                ' exact text.
                lblLicenseType.Text = "Expires in " & DaysLeft.ToString & " days"
                tileLicensing.Text = lblLicenseType.Text
            Else 'already expired
                If (ModCCP.IRSession.isFreemium) Then
                    ExPanelNotifications.Expanded = True
                    lblLicenseType.Text = "Restricted use Free Version."
                    tileLicensing.Text = lblLicenseType.Text
                    Me.Text = Me.Text & " Free Version"
                Else

                    ' This branch is reached when the remaining days are zero or negative. Adding
                    ' them to now gives a date in the past, so -5 yields five days ago. Authorized
                    ' is set to False here, and btnSendEmail_Click checks that flag before
                    ' emailing.
                    ExPanelNotifications.Expanded = True
                    ModCCP.CurrentUser.LicenseExpires = Now.AddDays(ModCCP.IRSession.EvaluationRemainingDays)
                    lblLicenseType.Text = "Expired on " & ModCCP.CurrentUser.LicenseExpires.ToString("MM/dd/yyyy")
                    ModCCP.CurrentUser.Authorized = False
                    ' The tile puts the date on a second line with vbCrLf. Both texts use the
                    ' MM/dd/yyyy format.
                    tileLicensing.Text = "Expired on " & vbCrLf & ModCCP.CurrentUser.LicenseExpires.ToString("MM/dd/yyyy")
                    Me.Text = Me.Text & " Expired"
                End If
            End If


            lblDocInfoCurrentUser.Text = "Current User: " & ModCCP.CurrentUser.EmailAddress


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' DocLoaded enables the assembly, identity and pages buttons. DocPublished enables bookmarks,
    ''' search, save and print. The ByRef arguments are only read here. OpenPDFFile calls this with
    ''' (True, True, False), so a newly opened file enables the first group and leaves the second
    ''' disabled.
    ''' </summary>
    Private Sub SetupUI(ByRef EnableDocItems As Boolean, ByRef DocLoaded As Boolean, ByRef DocPublished As Boolean)

        Dim tempcolor As System.Drawing.Color
        If EnableDocItems Then
            tempcolor = Color.White
        Else
            tempcolor = Color.LightGray
        End If
        '
        btnDocAssembly.Enabled = DocLoaded
        If DocLoaded Then
            tempcolor = Color.White
        Else
            tempcolor = Color.LightGray
        End If


        btnIdentityAnalytics.Enabled = DocLoaded

        btnPages2.Enabled = DocLoaded


        If DocPublished Then
            tempcolor = Color.White
        Else
            tempcolor = Color.LightGray
        End If
        '
        btnBookmarks2.Enabled = DocPublished
        btnSearch2.Enabled = DocPublished
        '
        btnSave.Enabled = DocPublished
        btnPrint1.Enabled = DocPublished

    End Sub

    ''' <summary>
    ''' Maps the license bit fields to controls. The edition flags are cleared and then set from
    ''' FeatureSet bits 1, 2, 4 and 16 before the later checkbox block reads them, so that block
    ''' must stay after the bit checks. Several controls are assigned more than once, and the last
    ''' assignment decides the visible state.
    ''' </summary>
    Private Sub SetupUserAccessRights()
        '
        '
        Dim HasThumbNavigation As Boolean = False
        Dim missingFeatureColor As Color = System.Drawing.Color.Thistle

        ' A brand containing "debug" in any letter case forces the license. FeatureSet becomes 42
        ' OR 1, 2, 4, 8, 16, 64, 128. That is 42 OR 223 = 255, so all eight low bits are set.
        ' featureSet1 becomes 119, which is 01110111.
        If strBrand.ToLower().Contains("debug") Then
            IRSession.FeatureSet = 42
            IRSession.FeatureSet = IRSession.FeatureSet Or 2 Or 1 Or 16 Or 128 Or 8 Or 64 Or 4
            IRSession.featureSet1 = 119
        End If
        ' Freemium only enables these checkboxes. Their Checked values are set further down.
        If (IRSession.isFreemium) Then
            chkFeatBatchWatch.Enabled = True
            chkFeatDocAssembly.Enabled = True
            chkFeatFileNaming.Enabled = True
            chkFeatSearch.Enabled = True
            chkFeatRedact.Enabled = True
            chkFeatInspect.Enabled = True
            chkFeatBookmarks.Enabled = True
            chkFeatAuditor.Enabled = True
            chkFeatSplitName.Enabled = True
            '
        End If


        If ModCCP.IRSession.Authorized Then

        End If
        '
        Dim licenseStr1 As String = Convert.ToString(IRSession.FeatureSet, 2).PadLeft(8, "0")  ' Base 2
        Dim licenseStr2 As String = Convert.ToString(IRSession.featureSet1, 2).PadLeft(8, "0")  ' Base 2
        ' In the debug case the caption reads "License Info (11111111),(01110111)".
        gBoxCurrentUser.Text = "License Info (" & licenseStr1.ToString & "),(" & licenseStr2.ToString & ")"

        '
        If Not HasThumbNavigation Then
            ' HasThumbNavigation is declared False and never changed, so these buttons always get
            ' the Thistle missing-feature color.
            btnNewRedactionPattern.SymbolColor = missingFeatureColor
            btnNewRedactionPattern.TextColor = missingFeatureColor
            btnExaminePrivacy.SymbolColor = missingFeatureColor
            btnExaminePrivacy.SymbolColor = missingFeatureColor
        Else
        End If

        Dim HasRedactPattern As Boolean = (IRSession.FeatureSet And 16) > 0
        ' FeatureSet bit 2 sets this box here, but it is set to True again later in this method.
        chkFeatFileNaming.Checked = (IRSession.FeatureSet And 2) > 0
        '
        If ModCCP.IRSession.FileIndexing And Not ModCCP.IRSession.DBIndexing Then
            ' DBIndexing is read here before FeatureSet bit 4 can set it further down. The test
            ' therefore sees the value from before this call.
            btnIndexDoc.Text = "Index" & vbCrLf & "Documents"
            GroupBoxTargetDatabase.Enabled = False
            grpIndexData.Enabled = False
        End If
        '
        GroupBoxTargetDatabase.Enabled = ModCCP.IRSession.FileIndexing Or ModCCP.IRSession.DBIndexing
        ' The index-data group always follows the target-database group, which is enabled when
        ' either indexing flag is on.
        grpIndexData.Enabled = GroupBoxTargetDatabase.Enabled
        Me.lblSearchProfile.Visible = False
        Me.btnIndexingSearch.Visible = False
        Me.btnOCRField.Visible = False
        '
        chkFeatNLP.Checked = False
        '
        HasRedactPattern = (IRSession.featureSet1 And 4) > 0
        ' featureSet1 bit 4 both checks and enables the cloud AI box. Without the bit, the box is
        ' unchecked and locked.
        chkFeatCloudAI.Checked = HasRedactPattern
        chkFeatCloudAI.Enabled = HasRedactPattern
        If (ModCCP.IRSession.isEvaluation = False And ModCCP.IRSession.isFreemium = False) Then
            ' The buy button stays visible only for evaluation or freemium sessions.
            btnBuyOnline.Visible = False
        End If

        ' featureSet1 bit 1, or a freemium session, marks batch watch as licensed. It also hides
        ' the scanning, security and inbox groups.
        HasRedactPattern = ((IRSession.featureSet1 And 1) > 0) Or ModCCP.IRSession.isFreemium = True
        chkFeatBatchWatch.Checked = HasRedactPattern
        gboxScanning.Visible = Not HasRedactPattern
        gboxSecurity.Visible = Not HasRedactPattern
        gboxScanning.Visible = Not HasRedactPattern
        gBoxInbox.Visible = Not HasRedactPattern
        TabItemQC.Visible = False
        '
        chkFeatFormMgr.Checked = ModCCP.IRSession.FormManager


        ' FeatureSet bit 64 alone decides whether the document assembly group is shown.
        gboxDocAssembly.Visible = (IRSession.FeatureSet And 64) > 0
        '
        'set other features from featureSet1

        '
        gboxDatabases.Visible = False 'Hide cloudservices for now as we dont currently have bulk download or document indexing
        HasRedactPattern = (IRSession.featureSet1 And 64) > 0
        ' The featureSet1 bit 64 and bit 128 values are replaced further down by the Enterprise
        ' flag.
        chkFeatDualThreads.Checked = HasRedactPattern
        HasRedactPattern = (IRSession.featureSet1 And 128) > 0
        chkFeatQuadThreads.Checked = HasRedactPattern
        '
        ModCCP.IRSession.EntEdition = False
        ModCCP.IRSession.ProEdition = False
        ModCCP.IRSession.CloudServices = False
        '
        grpBatchWatchDelay.Visible = False
        'set product name

        '
        ModCCP.IRSession.ProductName = "EldaDor Batch"

        ' Suffixes are appended in bit order 1, 2, 4. For example, FeatureSet 7 gives the base
        ' name followed by " Pro Edition Enterprise Edition Indexing Edition".
        If (IRSession.FeatureSet And 1) > 0 Then
            IRSession.ProductName = IRSession.ProductName & " Pro Edition"
            ModCCP.IRSession.ProEdition = True
            '
        End If

        If (IRSession.FeatureSet And 2) > 0 Then
            IRSession.ProductName = IRSession.ProductName & " Enterprise Edition"
            ModCCP.IRSession.EntEdition = True

        End If

        If (IRSession.FeatureSet And 4) > 0 Then
            IRSession.ProductName = IRSession.ProductName & " Indexing Edition"
            ModCCP.IRSession.DBIndexing = True

        End If

        If (IRSession.FeatureSet And 16) > 0 Then
            ModCCP.IRSession.CloudServices = True
        End If


        ' The form title is replaced outright, so any suffix added to Me.Text before this call is
        ' lost.
        Me.Text = "EldaDor Batch"


        '
        TabPrivacyAnalysis.Visible = False
        TabBookmarks.Visible = False
        TabItemWatching.Visible = True
        TabItemQC.Visible = True
        TabSettingsOCR.Visible = True
        tabSettingsBarcodes.Visible = True


        '
        TabSettingsIndexing.Visible = False
        TabSettingsEmail.Visible = False

        '
        chkFeatDualThreads.Checked = ModCCP.IRSession.EntEdition
        chkFeatQuadThreads.Checked = ModCCP.IRSession.EntEdition
        chkFeatBarcodeMining.Checked = True
        chkOCRTextMining.Checked = ModCCP.IRSession.ProEdition Or ModCCP.IRSession.EntEdition
        chkFeatFileNaming.Checked = True
        chkFeatBatchWatch.Checked = True
        chkFeatSplitName.Checked = True
        chkFeatServers.Checked = ModCCP.IRSession.EntEdition
        chkFeatDualOCR.Checked = ModCCP.IRSession.EntEdition
        lblworkflows.Visible = ModCCP.IRSession.EntEdition
        cmbWorkflows.Visible = ModCCP.IRSession.EntEdition

        chkFeatRunAsService.Checked = ModCCP.IRSession.ProEdition Or ModCCP.IRSession.EntEdition
        chkFeatNotifications.Checked = ModCCP.IRSession.EntEdition
        chkFeatQualityAuditor.Checked = ModCCP.IRSession.EntEdition
        '
        '
        ExPanelNotifications.Expanded = True
        exPanelTraining.Expanded = True

        Me.Icon = My.Resources.iR_icon_batch
        UpdateTileCounts()
        '
        grpBatchWatchDelay.Visible = True
        gboxScanning.Visible = False
        chkFeatRedact.Checked = ModCCP.IRSession.EntEdition
        chkFeatAuditor.Checked = ModCCP.IRSession.EntEdition
        chkFeatConfigPatterns.Checked = ModCCP.IRSession.EntEdition
        chkFeatInspect.Checked = ModCCP.IRSession.EntEdition
        gboxDatabases.Visible = True
        ' DBIndexing can still be True from an earlier session state even when bit 4 is clear,
        ' because it is never reset in this method.
        chkFeatDBIndexing.Checked = ModCCP.IRSession.DBIndexing
        chkFeatSearch.Checked = ModCCP.IRSession.DBIndexing


        ' The "athome" brand check runs last, so its title and license label override everything
        ' set above.
        If strBrand.ToLower().Contains("athome") Then
            TabItemWatching.Visible = True
            TabItemQC.Visible = True
            Me.Text = "EldaDor Composer SafeAtHome Edition"
            lblLicenseType.Text = "Safe At Home Sponsored Edition"
        End If

    End Sub

    ''' <summary>
    ''' Removes four entries from the overview viewer's built-in context menu, selected by their
    ''' numeric item identifiers.
    ''' </summary>
    Private Sub SetupViewerMenus()
        'remove print context menu items
        Me.gdviewerminingOverview.RemoveItemMenu(1)
        Me.gdviewerminingOverview.RemoveItemMenu(6)
        Me.gdviewerminingOverview.RemoveItemMenu(7)
        Me.gdviewerminingOverview.RemoveItemMenu(32)
    End Sub

    Private Sub CreateContextMenu()
        '
        If Me.ContextMenuBar1.Items.Contains("tabColors") Then
            ' The menu is built once. Later calls return here so the color items are not added
            ' twice.
            Exit Sub
        End If
        '
        Dim parentButton As New ButtonItem("tabColors", "Tab Colors Context menu")
        parentButton.Style = eDotNetBarStyle.StyleManagerControlled
        ContextMenuBar1.Items.Add(parentButton)
        ' Sub menus for the tab colors
        For Each gradientType As String In [Enum].GetNames(GetType(eTabItemColor))
            ' The item's Text is the enum member name. ChangeTabColor parses it back, so the text
            ' must stay exactly that name.
            Dim ri As New ButtonItem(gradientType, gradientType)
            ' A throwaway TabItem is given the predefined color only to read its BackColor,
            ' BackColor2 and gradient angle for the swatch.
            Dim bti As New TabItem
            bti.PredefinedColor = CType([Enum].Parse(GetType(eTabItemColor), gradientType), eTabItemColor)

            Dim image As New Bitmap(16, 16, System.Drawing.Imaging.PixelFormat.Format24bppRgb)

            Dim g As Graphics = Graphics.FromImage(image)
            Try
                g.Clear(SystemColors.Control)
                ' The 14x14 rectangle at offset 1 leaves a one-pixel margin around the gradient
                ' inside the 16x16 image.
                Dim ffr As New Rectangle(1, 1, 14, 14)
                Dim lgb As New System.Drawing.Drawing2D.LinearGradientBrush(ffr, bti.BackColor, bti.BackColor2, bti.BackColorGradientAngle)
                g.FillRectangle(lgb, ffr)
                lgb.Dispose()
                Dim pn As New Pen(Color.DarkGray, 1)
                g.DrawRectangle(pn, ffr)
                pn.Dispose()
            Finally
                g.Dispose()
            End Try
            ' The background was cleared to SystemColors.Control, so making that color transparent
            ' leaves only the framed gradient visible.
            image.MakeTransparent(SystemColors.Control)

            ri.Image = image
            AddHandler ri.Click, AddressOf ChangeTabColor
            parentButton.SubItems.Add(ri)
        Next
        '
    End Sub

    ''' <summary>
    ''' Acts only when m_TabMouseDown holds a tab. The clicked item's text is parsed back into
    ''' eTabItemColor, so text that is not an enum name throws.
    ''' </summary>
    Private Sub ChangeTabColor(ByVal sender As Object, ByVal e As EventArgs)
        If Not Me.m_TabMouseDown Is Nothing Then
            Me.m_TabMouseDown.PredefinedColor = CType([Enum].Parse(GetType(eTabItemColor), DirectCast(sender, ButtonItem).Text), eTabItemColor)
        End If
    End Sub


    ''' <summary>
    ''' Changing the strip style also resets every tab to the Default color, which discards colors
    ''' picked through the context menu.
    ''' </summary>
    Private Sub SetTabStyle(ByVal style As DevComponents.DotNetBar.eTabStripStyle)
        tabMain.Style = style

        For Each tab As DevComponents.DotNetBar.TabItem In tabMain.Tabs
            'Reset any custom coloring
            tab.PredefinedColor = DevComponents.DotNetBar.eTabItemColor.Default
        Next
    End Sub

    ''' <summary>
    ''' Returns True only after the file exists, loads, is decrypted and gets thumbnail tags. The
    ''' steps run in this order: size, UI setup, counter increment, load, password, bookmark count,
    ''' page count, document type, tags.
    ''' </summary>
    Private Function OpenPDFFile(ByRef strfilename As String) As Boolean
        'clear data
        Dim currentpage As Integer
        Dim CurrentFileSize As Single


        Try

            Dim sCurrentAuthor As String = ""
            btnIdentityAnalytics.Enabled = True
            btnDocAddToENd.Enabled = True

            Dim fi As New IO.FileInfo(strfilename)
            Dim stat As GdPictureStatus
            Dim strFile As String = ""
            '
            CurrentDoc.DocPassword = ""  'reset password for this document
            '
            If System.IO.File.Exists(strfilename) Then
                ' The size is kept in kilobytes as a Single. For example, 1536 bytes gives 1.5.
                CurrentFileSize = fi.Length / 1024
                Dim iCurrentFileSize As Single = CurrentFileSize
                Dim CurrentDocDate As DateTime = fi.LastWriteTime
                '
                'setup UI
                SetupUI(True, True, False)
                '
                Dim iTotalPages As Integer = 1
                ' The document counter goes up before the load is attempted, so a failed load is
                ' still counted.
                TotalDocCOunt += 1
                stat = GDcurrentPDF.LoadFromFile(strfilename, True)
                WriteDebug("LoadFile: " & System.IO.Path.GetFileName(strfilename), 1)
                If (stat = GdPictureStatus.OK) Then
                    'have to get password and set before we get bookmark count
                    If (GDcurrentPDF.IsEncrypted()) Then
                        ' With no stored password, GetPassword3Tries is asked to unlock the
                        ' document, and a False result ends the open.
                        If (ModCCP.CurrentDoc.DocPassword.Length = 0) Then
                            If (Not GetPassword3Tries(GDcurrentPDF)) Then Return False
                        Else
                            GDcurrentPDF.SetPassword(ModCCP.CurrentDoc.DocPassword)
                        End If
                    End If
                    ' The check runs again because the document must be readable before bookmarks
                    ' and pages can be counted.
                    If (GDcurrentPDF.IsEncrypted()) Then
                        Return False
                    End If
                    '
                    ModCCP.CurrentDoc.BOokMarkCount = GDcurrentPDF.GetBookmarkCount()
                    '
                    iTotalPages = GDcurrentPDF.GetPageCount
                    sCurrentAuthor = GDcurrentPDF.GetAuthor
                    '
                    strFile = ModCCP.GetDocType(GDcurrentPDF)

                    'populate the thumbnails here!
                    For currentpage = 1 To iTotalPages
                        ' Each page tag is size|pages|date|count|type, and GetDataKey indexes 0 to
                        ' 4 read these fields back. strthumbTags is filled from index 1, so it
                        ' must hold at least iTotalPages + 1 entries. A shorter array throws, and
                        ' the catch reports the page reached.
                        strthumbTags(currentpage) = CurrentFileSize.ToString & "|" & iTotalPages & "|" & CurrentDocDate & "|" & ModCCP.TotalDocCOunt.ToString & "|" & strFile
                    Next
                    '
                    If ModCCP.CurrentDoc.BOokMarkCount > 0 Then
                        If ModCCP.TotalDocCOunt = 1 Then
                        Else
                        End If
                    Else
                    End If

                    '
                Else
                    Return False
                End If
                '
            Else
                Return False
            End If

            ' TotalFileSize sums kilobytes over successful opens only, because failures return
            ' before this point.
            ModCCP.TotalFileSize = ModCCP.TotalFileSize + CurrentFileSize 'Needed a better define for total file size.  Use in sizeprocesseddocuments or watching for directories
            ' This is reached only when the file was loaded. A missing file, a failed load, a
            ' refused password, a document still encrypted after the password step, or an
            ' exception return False.
            OpenPDFFile = True

        Catch ex As Exception
            ' currentpage is 0 if the failure came before the page loop, and otherwise it is the
            ' page being tagged.
            MsgBox("LoadFile:" & currentpage.ToString & "," & ex.Message)
            OpenPDFFile = False
        End Try
    End Function

    ''' <summary>
    ''' Builds a four-page sample PDF with a "Pages Navigation" bookmark root and a "Links
    ''' Navigation" root holding two URI bookmarks. The file is saved to a relative path, so it
    ''' lands in the process's current directory.
    ''' </summary>
    Private Sub testbookmarks()
        Dim m_strAppTitle As String = "Example: NewBookMark"


        ' Create a new GdPicturePDF object.
        Dim myPdfFile As GdPicturePDF = New GdPicturePDF()

        ' Create a new PDF file.
        Dim stat As GdPictureStatus = myPdfFile.NewPDF()

        If (stat = GdPictureStatus.OK) Then

            ' Set the origin in the top left corner.
            myPdfFile.SetOrigin(PdfOrigin.PdfOriginTopLeft)

            ' Set the coordinates of the content to be based in centimeter.
            myPdfFile.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitCentimetre)

            ' Create a new internal standard Font and return its internal id.
            Dim fontId As String = myPdfFile.AddStandardFont(PdfStandardFont.PdfStandardFontHelveticaBold)

            If (myPdfFile.GetStat() = GdPictureStatus.OK) Then

                ' errorExist is set True for each page and only a successful SetBookmarkAction
                ' clears it. A failure on any page therefore stops the loop, which otherwise
                ' ends after page 4.
                Dim errorExist As Boolean = True
                Dim countPage As Integer = 0

                ' Create a bookmark: the future root for the page navigations.
                Dim PageRootBookmark As Integer = myPdfFile.NewBookmark(0, "Pages Navigation")
                stat = myPdfFile.GetStat

                If (stat <> GdPictureStatus.OK) Then
                    ' Display error.
                    MessageBox.Show("The NewBookMark() method (root bookmark for pages) has failed with the status: " & stat.ToString, m_strAppTitle)
                Else

                    ' Create 4 pages to navigate.
                    Do
                        countPage += 1
                        errorExist = True

                        ' Create a new A4 page.
                        If (myPdfFile.NewPage(21, 29.7) = GdPictureStatus.OK) Then
                            ' Set the fill Color to red.
                            If (myPdfFile.SetFillColor(&HFF, 0, 0) = GdPictureStatus.OK) Then
                                ' Set the Text size to 12.
                                If (myPdfFile.SetTextSize(12) = GdPictureStatus.OK) Then
                                    ' Draw the Text with the given font on the page.
                                    If (myPdfFile.DrawText(fontId, 1, 1, "This is the page " & countPage.ToString) = GdPictureStatus.OK) Then
                                        ' Create an Action in the current page linking the current page to the given page number: the same page in this example.
                                        Dim actionNewPage As Integer = myPdfFile.NewActionGoTo(PdfDestinationType.PdfDestinationTypeXYZ, countPage, 0, 0, 0, 0, 1)
                                        If myPdfFile.GetStat() = GdPictureStatus.OK Then
                                            ' Create the bookmark to navigate to the page.
                                            Dim pageBookmark As Integer = myPdfFile.NewBookmark(PageRootBookmark, "Move to the page " & countPage.ToString)

                                            If (myPdfFile.GetStat() = GdPictureStatus.OK) Then
                                                ' Associate the Action to the bookmark.
                                                errorExist = (myPdfFile.SetBookmarkAction(pageBookmark, actionNewPage) <> GdPictureStatus.OK)
                                            End If

                                        End If ' myPdfFile.GetStat() = GdPictureStatus.OK

                                    End If ' myPdfFile.DrawText(fontId, 1, 1, "This is the page " & countPage.ToString) = GdPictureStatus.OK

                                End If ' myPdfFile.SetTextSize(12) = GdPictureStatus.OK
                            End If ' myPdfFile.SetFillColor(&HFF, 0, 0) = GdPictureStatus.OK

                        End If

                        If (errorExist) Then
                            ' Display error.
                            MessageBox.Show("The error occurs when creating a page nr." & countPage.ToString & " or an action or a bookmark on this page. Status: " & myPdfFile.GetStat.ToString, m_strAppTitle)
                        End If

                        ' Continue or quit on error - we try to create 4 pages.
                    Loop While ((errorExist = False) AndAlso (countPage < 4))

                End If ' stat <> GdPictureStatus.OK

                ' The links stage runs only when all four pages succeeded.
                If (errorExist = False) Then
                    ' errorExist is set again so that any failed step in the links stage leaves it
                    ' True and prevents the save.
                    errorExist = True
                    ' Create a bookmark: the future root for the links navigations.
                    PageRootBookmark = myPdfFile.NewBookmark(0, "Links Navigation")
                    stat = myPdfFile.GetStat
                    If (stat <> GdPictureStatus.OK) Then
                        ' Display error.
                        MessageBox.Show("The NewBookMark() method (root bookmark for links) has failed with the status: " & stat.ToString, m_strAppTitle)
                    Else
                        ' Create 2 bookmarks under the links root.
                        Dim UriBookmark As Integer = myPdfFile.NewBookmark(PageRootBookmark, "Visit GdPicture website!")
                        stat = myPdfFile.GetStat()

                        ' The second URI bookmark keeps 0 if its creation is skipped after an
                        ' earlier failure.
                        Dim thirdLevelUriBookmark As Integer = 0
                        If (stat = GdPictureStatus.OK) Then
                            thirdLevelUriBookmark = myPdfFile.NewBookmark(PageRootBookmark, "Read GdPicture.NET documentation online!")
                            stat = myPdfFile.GetStat()
                        End If

                        If (stat = GdPictureStatus.OK) Then
                            ' The destination bookmark is an URI, let's create the Action URI.
                            Dim gotoUriAction As Integer = myPdfFile.NewActionURI("http://www.gdpicture.com", False)
                            stat = myPdfFile.GetStat()
                            Dim gotoThirdLevelUriAction As Integer = -1

                            If (stat = GdPictureStatus.OK) Then
                                gotoThirdLevelUriAction = myPdfFile.NewActionURI("http://www.guides.gdpicture.com", False)
                                stat = myPdfFile.GetStat()
                            End If

                            If (stat = GdPictureStatus.OK) Then
                                ' Associate the actions to the bookmarks.
                                errorExist = ((myPdfFile.SetBookmarkAction(UriBookmark, gotoUriAction) <> GdPictureStatus.OK) OrElse (myPdfFile.SetBookmarkAction(thirdLevelUriBookmark, gotoThirdLevelUriAction) <> GdPictureStatus.OK))

                                If (errorExist = True) Then
                                    ' Display error.
                                    MessageBox.Show("This error occurs in creating the link navigation bookmark hierarchy: " & stat.ToString, m_strAppTitle)
                                End If

                            End If ' stat = GdPictureStatus.OK

                        End If ' stat = GdPictureStatus.OK

                    End If ' stat <> GdPictureStatus.OK

                End If ' errorExist = false

                If (errorExist = False) Then
                    ' Save the file on the disk.
                    stat = myPdfFile.SaveToFile("bookmarks_NewBookMark.pdf")
                    If (stat = GdPictureStatus.OK) Then
                        ' Display the success message.
                        MessageBox.Show("The new file has been saved successfully.", m_strAppTitle)
                    Else
                        ' Display error.
                        MessageBox.Show("The new file can't be saved. Status: " & stat.ToString, m_strAppTitle)
                    End If
                End If

            End If 'myPdfFile.GetStat() = GdPictureStatus.OK (addStandardFont)

        Else
            ' Display the error message.
            MessageBox.Show("The new file can't be created. Status: " & stat.ToString, m_strAppTitle)

        End If  'stat =  GdPictureStatus.OK (new pdf)

        ' Release all resources.
        myPdfFile.Dispose()

    End Sub

    Private Sub ThumbsCombined_ItemSelectionChanged(ByVal Idx As Integer, ByVal Selected As Boolean) Handles thumbPages.ItemSelectionChanged
        ' The thumbnail index is zero-based and selectedPage is one-based. For example, Idx 0
        ' gives page 1.
        ModCCP.selectedPage = Idx + 1
    End Sub

    ''' <summary>
    ''' Closes every flyout the form opens, so one panel switch clears all of them.
    ''' </summary>
    Private Sub closeFlyouts()
        '
        'flyouts
        '
        FlyoutMain.Close()
        FlyoutPages.Close()
        FlyoutAnnotations.Close()
        FlyStructure.Close()
        FlyoutLines.Close()
        FlyoutBlackout.Close()
        FlyoutWhiteout.Close()

    End Sub

    Private Sub btnSendEmail_Click(sender As Object, e As EventArgs) Handles btnDocsEmail2.Click
        '
        Try
            Dim emailPDF As String = ModCCP.Temp_Path & "outemail.pdf"
            '
            If Not ModCCP.CurrentUser.Authorized Then
                Dim msg As String = "Your license is inactive.  Emailing is disabled."

                DevComponents.DotNetBar.Controls.DesktopAlert.Show(msg, ChrW(&HF005).ToString(), eSymbolSet.Awesome, Color.Empty, DevComponents.DotNetBar.Controls.eDesktopAlertColor.Gray, DevComponents.DotNetBar.Controls.eAlertPosition.BottomLeft, 7, _RunningAlertId, AddressOf AlertClicked)
                Exit Sub
            End If
            '
            If ModCCP.IRSession.isEvaluation Then
                Dim msg As String = "This is a Not For Resale License and can be used for promotional purposes only."
            End If
            '
            Using emailForm As New frmEmail(GDcurrentPDF, thumbPages)
                '
                emailForm.ShowDialog()
            End Using
            '

        Catch ex As Exception
            MsgBox("SendEmail:" & ex.Message)
        End Try
    End Sub


    Private Sub btnSaveClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnSave.Click
        '
        ExpandMenuPanel()
        '
        closeFlyouts()
        '
        Me.Refresh()  'when graphics appear on status bar gdviewer goes inactive so refresh it and reactivate it.
    End Sub


    Private Sub btnBookmarks2_Click(sender As Object, e As EventArgs) Handles btnBookmarks2.Click
        ExpandMenuPanel()
        ' The bookmarks tab is selected before the flyouts close, so the main area shows bookmarks
        ' once they are gone.
        tabMain.SelectedTab = TabBookmarks
        closeFlyouts()
    End Sub
    Private Sub btnSettings1_Click(ByVal sender As Object, ByVal e As EventArgs)
        '
        CollapseSplitterToMenus()
        HideMenuPanel()
        tabMain.SelectedTab = TabSettingsRight
        closeFlyouts()
        '
    End Sub

    ''' <summary>
    ''' Returns how many thumbnails are selected, or -1 if anything throws. It also writes a
    ''' "selected" private tag of "1" or "0" on each matching PDF page. For example, three
    ''' thumbnails with items 0 and 2 selected tag pages 1 and 3 "1", tag page 2 "0", and return 2.
    ''' </summary>
    Public Function PagesAreSelected() As Integer
        Try
            Dim ValidPageCount As Integer = 0
            '
            'if any are selected then tag their page as selected

            Dim i As Integer
            For i = 0 To thumbPages.ItemCount - 1
                ' The page must be selected before SetPagePrivateTag, which writes to the current
                ' page. thumbPages.ItemCount must not exceed the PDF's page count.
                GDcurrentPDF.SelectPage(i + 1) 'we are working with greendot which is one based rather than zero based
                If thumbPages.GetItemSelectState(i) Then
                    ValidPageCount += 1
                    GDcurrentPDF.SetPagePrivateTag("selected", "1")
                Else
                    GDcurrentPDF.SetPagePrivateTag("selected", "0")
                End If

            Next i

            Return ValidPageCount
        Catch ex As Exception
            Return -1 'error
        End Try
    End Function

    Private Sub chkDynamicStamp_CheckedChanged(sender As Object, e As EventArgs) Handles chkDynamicStamp.CheckedChanged
        tbDynamicStamp.Enabled = chkDynamicStamp.Checked
    End Sub

    ''' <summary>
    ''' Returns field inItem of a delimited record, or "" when the input is Nothing, the index is
    ''' past the end, or the call throws (for example on a negative index). For example,
    ''' GetDataKey("1.5|3|x|1|pdf", 1) gives "3".
    ''' </summary>
    Public Function GetDataKey(ByVal inString As String, ByVal inItem As Integer, Optional ByVal strMask As String = "|") As String
        Try
            If IsNothing(inString) Then
                Return ""
            End If
            Dim vals() As String = inString.Split(strMask)
            If (vals.Length > inItem) Then
                Return vals(inItem)
            End If
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function
    'regular expression search engine
    '
    Private Function GetRegexHits(ByVal inSearch As String, ByVal myRegex As String, ByRef Patterns() As String, ByVal RemoveWord As String) As Integer
        Try
            ' The regex options come from ModCCP, so every search shares the same case and
            ' multiline settings.
            Dim options As RegexOptions = ModCCP.SetRegexOptions()


            ' The pattern is compiled on each call. An invalid pattern throws and is reported as
            ' -1.
            Dim ccpNumberRegex As New Regex(myRegex, options)
            '
            Dim strmatch As String
            Dim match As System.Text.RegularExpressions.Match = Nothing
            Dim currHit As Integer = 0
            ' Every match is stored in order, including repeats, so the count covers duplicates.
            For Each match In ccpNumberRegex.Matches(inSearch)
                strmatch = match.Value
                ' RemoveWord is applied as a regex pattern, and whatever it matches is removed
                ' from each stored hit.
                If Not RemoveWord = "" Then strmatch = System.Text.RegularExpressions.Regex.Replace(strmatch, RemoveWord, "")
                Dim bIsUnique As Boolean = False
                ' Patterns is filled from index 0 and grows when it is too short.
                If currHit > UBound(Patterns) Then ReDim Preserve Patterns(currHit)
                ' Patterns must not be Nothing, because UBound would throw and the function would
                ' return -1. Entries past the returned count are left over from earlier calls and
                ' are not cleared.
                Patterns(currHit) = strmatch
                currHit += 1
            Next

            ' After the loop, match holds the last match, or Nothing when there were none. For
            ' example, "a1 b22" with \d+ stores "1" and "22" and returns 2.
            If IsNothing(match) Then
                Return 0
            ElseIf match.Success Then
                Return currHit
            Else
                Return 0

            End If


        Catch ex As Exception
            WriteLog("GetRegexHits: " & ex.Message, 1)
            Return -1
        End Try
    End Function

End Class
