' Event handlers and helpers for the main form's home screen, license details, feed tiles, project
' reset, exit and per-document-type barcode and image settings. Most handlers copy one control
' value straight into the shared settings objects DocTypeProps, IRSession or PDFSettings, so later
' processing reads the latest UI choice from there. The two feed parsers fill tile frames and
' parallel link arrays, and their indexes have to stay aligned with frame positions for the click
' handlers to open the right link. ClearProject resets page arrays, viewers, trees and the temp
' folder before a new document is loaded, and the btnClose handlers release imaging resources
' before the process ends.
Imports System.Drawing.Imaging

Imports System.IO
Imports System.Xml

Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports DevComponents.DotNetBar.Rendering
Imports DevComponents.Tree

Imports SoftekBarcodeReader

Imports SolreDor.Classes
Imports System.ComponentModel
Imports DevComponents.DotNetBar.Metro
Imports SolreDor.Classes.Enums

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fills the document-info panel with the license status, current user, assembly version,
    ''' machine name and the current document's page count. Any exception is shown to the user in a
    ''' message box instead of being propagated.
    ''' </summary>
    Private Sub InfoClick()
        Try
            Dim enddt As New Date
            enddt = CurrentUser.LicenseExpires
            Dim Todaysdate As Date = Now
            ' Counts whole calendar months by year and month fields only, ignoring days; an expiry
            ' in March of next year seen in November gives 1 × 12 + (3 − 11) = 4.
            Dim months As Integer = (Math.Abs(enddt.Year - Todaysdate.Year) * 12) + (enddt.Month - Todaysdate.Month)

            Dim dateString1 As TimeSpan = enddt - Todaysdate
            ' Approximates months as elapsed days divided by 30, rounded to the nearest whole
            ' number.
            Dim months2 As Double = dateString1.TotalDays / 30

            months2 = System.Math.Round(months2)
            If IRSession.isEvaluation = True And IRSession.isPerpetual = False Then
                lblDocInfoExpires.Text = "Expires in " & Convert.ToString(IRSession.EvaluationRemainingDays) & " days"
            Else
                ' Under 50 days the raw day count is shown instead of months; the "##" format
                ' rounds to a whole number, so 12.6 days shows as "13".
                If dateString1.TotalDays < 50 Then
                    lblDocInfoExpires.Text = dateString1.TotalDays.ToString("##") & " days" & vbCrLf & "remaining"
                Else
                    lblDocInfoExpires.Text = months.ToString & " months" & vbCrLf & "remaining"
                End If

            End If

            lblDocInfoCurrentUser.Text = "Current User: " & CurrentUser.EmailAddress
            ' This second chain writes lblDocInfoExpires again, so its result is the text left on
            ' the label after the method finishes.
            If IRSession.isEvaluation = True And IRSession.isPerpetual = False Then
                lblDocInfoExpires.Text = "License Expires in " & Convert.ToString(IRSession.EvaluationRemainingDays) & " days"
            Else
                ' Order matters here: an evaluation that is not perpetual is checked first, then
                ' freemium, then perpetual, and only a paid term license shows the expiry date.
                If IRSession.isFreemium Then
                    lblDocInfoExpires.Text = "Restricted Use Version"
                Else
                    If IRSession.isPerpetual Then
                        lblDocInfoExpires.Text = "License is Permanent"
                    Else
                        lblDocInfoExpires.Text = "License Expires: " & CurrentUser.LicenseExpires.ToString("MM/dd/yyyy")
                    End If
                End If

            End If

            Dim ver As String = Reflection.Assembly.GetExecutingAssembly.GetName.Version.Major
            Dim minVer As String = Reflection.Assembly.GetExecutingAssembly.GetName.Version.Minor
            Dim bldVer As String = Reflection.Assembly.GetExecutingAssembly.GetName.Version.Build
            Dim revVer As String = Reflection.Assembly.GetExecutingAssembly.GetName.Version.Revision
            lblDocInfoVersion.Text = "Version: " & ver & "." & minVer & "." & bldVer & "." & revVer

            ' Page info is refreshed only when a document is loaded and has a file name; the
            ' extension test is case-insensitive because it is upper-cased first.
            If (TotalDocCOunt > 0) And CurrentDoc.FileName <> "" Then
                Dim Sizeofdoc As Double
                'get number of pages
                If Path.GetExtension(CurrentDoc.FileName).ToUpper = ".PDF" Then
                    Dim gdpicturePDFDOC As New GdPicture14.GdPicturePDF
                    gdpicturePDFDOC.LoadFromFile(CurrentDoc.FileName, False)
                    ' Page count and the text flag come from the PDF opened read-only, and the
                    ' document is closed and disposed right away so no file handle stays open.
                    CurrentDoc.Pagecount = gdpicturePDFDOC.GetPageCount
                    CurrentDoc.HasText = gdpicturePDFDOC.PageHasText
                    gdpicturePDFDOC.CloseDocument()
                    gdpicturePDFDOC.Dispose()
                Else
                    Dim GDPicImage As New GdPicture14.GdPictureImaging
                    Dim imgID = GDPicImage.CreateGdPictureImageFromFile(CurrentDoc.FileName, False)
                    CurrentDoc.Pagecount = GDPicImage.GetPageCount(imgID)
                    ' Raster images are treated as having no text layer.
                    CurrentDoc.HasText = False
                    ' This releases every GdPicture image in the process, not just the one loaded
                    ' above.
                    GdPicture14.GdPictureDocumentUtilities.ReleaseAllGdPictureImages()
                    GDPicImage.Dispose()
                End If

                'get size image
                Sizeofdoc = CurrentDoc.FileSize
                If Sizeofdoc > 1000000 Then
                Else

                End If
            End If

            lblMachineName.Text = "PC ID: " & Environment.MachineName

            Dim oadisks As New OADisks
            Try

            Catch ex As Exception

            End Try
            Dim rands = New Random()

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' The raw SelectedIndex is stored as the encryption type, so item order in the combo box must
    ''' match the values PDFSettings expects; no selection gives −1.
    ''' </summary>
    Private Sub comboPDFEncryption_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles comboPDFEncryption.SelectedIndexChanged
        PDFSettings.PDFEncryptType = CType(comboPDFEncryption, ComboBox).SelectedIndex
    End Sub

    ''' <summary>
    ''' Copies only the text, image and style; child nodes, tags and data keys of the target are
    ''' left as they were.
    ''' </summary>
    Private Sub CopyNode(ByVal Innode As DevComponents.Tree.Node, ByRef toNode As DevComponents.Tree.Node)
        toNode.Text = Innode.Text
        toNode.Image = Innode.Image
        toNode.Style = Innode.Style
    End Sub

    Private Sub initializeSpeech()

    End Sub


    ''' <summary>
    ''' Builds one rotating frame on tileBuyOnline per RSS item and records each item's link in
    ''' captionFrames. inStream is passed to XmlDocument.Load, so it is a path or URL rather than
    ''' XML text. Parse errors are written to the log and frames added before the failure remain.
    ''' </summary>
    Private Sub ParseRSSFeed(ByVal inStream As String)
        Try
            Dim xmlReader As XmlDocument
            xmlReader = New XmlDocument
            xmlReader.Load(inStream)
            Dim nodes = xmlReader.SelectNodes("rss/channel/item")
            Dim feeds As New System.Text.StringBuilder
            captionFrames(0) = "http://www.cms.gov"
            Dim entries As Integer = 1
            ' i starts at 1 because slot 0 of captionFrames is filled before the loop, so the nth
            ' item's link lands in slot n.
            Dim i As Integer = 1
            For Each node As XmlNode In nodes
                Dim title As XmlNode = node.SelectSingleNode("title")
                Dim RSSTitle As String
                Dim RSSLink As String
                Dim RSSDescription As String
                ' A missing title, link or description element becomes an empty string rather than
                ' an error.
                If title Is Nothing Then
                    RSSTitle = ""
                Else
                    RSSTitle = title.InnerText
                End If
                title = node.SelectSingleNode("link")
                If title Is Nothing Then
                    RSSLink = ""
                Else
                    RSSLink = title.InnerText
                End If
                title = node.SelectSingleNode("description")
                If title Is Nothing Then
                    RSSDescription = ""
                Else
                    RSSDescription = title.InnerText
                End If
                Dim frame1 As New DevComponents.DotNetBar.Metro.MetroTileFrame
                frame1.Text = RSSTitle
                frame1.Symbol = tileBuyOnline.Symbol
                frame1.SymbolSize = tileBuyOnline.SymbolSize
                frame1.TileStyle.CornerType = DevComponents.DotNetBar.eCornerType.Rounded
                frame1.TitleText = "Worldcup Feed"
                frame1.TileColor = CType(5, eMetroTileColor)
                frame1.TitleTextAlignment = ContentAlignment.BottomCenter
                captionFrames(i) = RSSLink
                tileBuyOnline.Frames.Add(frame1)
                i = i + 1
                entries = entries + 1
            Next
            ' Frames are added with animation switched off; the tile will not rotate until
            ' something enables it.
            tileBuyOnline.AnimationEnabled = False
        Catch ex As Exception
            WriteLog(ex.Message, 1)
        End Try

    End Sub


    ''' <summary>
    ''' Loads the notification feed from the application folder, stores each item's title, link and
    ''' type in TrainingFeeds and adds a matching frame to TileNotifications. A missing file ends
    ''' the method quietly; a malformed one shows a message box.
    ''' </summary>
    Private Sub ParseTrainingFeed()
        Try

            If Not IO.File.Exists(AppDomain.CurrentDomain.BaseDirectory & "\NotificationsFeed.xml") Then
                Exit Sub
            End If

            Dim xmlReader As XmlDocument
            xmlReader = New XmlDocument
            xmlReader.Load(AppDomain.CurrentDomain.BaseDirectory & "\NotificationsFeed.xml")
            Dim nodes = xmlReader.SelectNodes("rss/channel/item")
            Dim feeds As New System.Text.StringBuilder
            ' TrainingFeeds is filled from index 0, which TilNotifications_click relies on when it
            ' maps frame n to entry n − 1.
            Dim i As Integer = 0
            For Each node As XmlNode In nodes
                Dim title As XmlNode = node.SelectSingleNode("title")
                Dim RSSTitle As String
                Dim RSSLink As String
                Dim RSSType As String

                If title Is Nothing Then
                    RSSTitle = ""
                Else
                    RSSTitle = title.InnerText
                End If
                title = node.SelectSingleNode("link")
                If title Is Nothing Then
                    RSSLink = ""
                Else
                    RSSLink = title.InnerText
                End If

                title = node.SelectSingleNode("type")
                If title Is Nothing Then
                    RSSType = ""
                Else
                    RSSType = title.InnerText
                End If
                TrainingFeeds(i).Link = RSSLink
                TrainingFeeds(i).Title = RSSTitle
                TrainingFeeds(i).Type = RSSType
                Dim frame1 As New DevComponents.DotNetBar.Metro.MetroTileFrame
                frame1.Text = RSSTitle
                frame1.Image = My.Resources._42_info
                frame1.ImageTextAlignment = TileNotifications.ImageTextAlignment
                frame1.TileStyle.CornerType = DevComponents.DotNetBar.eCornerType.Rounded
                frame1.TitleText = ""
                frame1.TileColor = CType(11, eMetroTileColor)
                frame1.TitleTextAlignment = ContentAlignment.BottomCenter
                TileNotifications.Frames.Add(frame1)
                i = i + 1
            Next
            ' TrainingFeedCount holds the last used index, not the item total: three items give 2.
            TrainingFeedCount = i - 1
            tileBuyOnline.AnimationEnabled = False
            ' Frames rotate every 6000 ms once animation is on.
            TileNotifications.AutoRotateFramesInterval = 6000
            TileNotifications.AnimationEnabled = True
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Opens the shop page through the shell, choosing the page by whether the brand string
    ''' contains the given name, compared case-insensitively.
    ''' </summary>
    Private Sub tileBuyOnline_Click(sender As Object, e As EventArgs) Handles tileBuyOnline.Click
        Try
            Dim feedLink As String
            If strBrand.ToUpper.Contains("IXRANOR") Then
                feedLink = "https://reseller.example/shop"
            Else
                feedLink = "https://store.example/product/ourproducts"
            End If


            If feedLink.Length > 0 Then
                Process.Start(feedLink)
            End If
        Catch ex As Exception
            WriteLog("tileRSSFeed_Click: " & ex.Message, 1)
        End Try
    End Sub

    ' Convert bytes to icon.
    Private Function BytesToIcon(ByVal bytes As Byte()) As Icon
        ' ---------------------------------------------------------------------
        ' bytes     The bytes to be converted to an icon.
        ' Returns   The icon (or a Nothing reference).
        ' ---------------------------------------------------------------------

        Dim icon_result As Icon
        ' The Using block disposes the stream once the icon has been built; an invalid byte array
        ' makes the Icon constructor throw to the caller.
        Using ms As New MemoryStream(bytes)
            icon_result = New Icon(ms)
        End Using

        ' Return the result.
        Return (icon_result)
    End Function

    ''' <summary>
    ''' Collapsing the notifications panel stops the buy-online tile, and the notifications tile
    ''' then takes the same animation state, so it rotates only while the buy-online tile is also
    ''' animated.
    ''' </summary>
    Private Sub ExPanelNotifications_ExpandedChanged(ByVal sender As Object, ByVal e As DevComponents.DotNetBar.ExpandedChangeEventArgs)
        If ExPanelNotifications.Expanded = False Then
            tileBuyOnline.AnimationEnabled = False
        End If
        TileNotifications.AnimationEnabled = tileBuyOnline.AnimationEnabled
        ' Keeps the training panel 10 pixels below the notifications panel whatever its current
        ' height.
        Me.exPanelTraining.Top = Me.ExPanelNotifications.Top + 10 + Me.ExPanelNotifications.Height

    End Sub


    ''' <summary>
    ''' This and btnExit_Click both handle btnClose.Click. btnExit_Click is run from here first,
    ''' so its disposal runs and its Application.Exit raises the form closing events; End then
    ''' stops the process.
    ''' </summary>
    Private Sub btnExit2_Click(sender As System.Object, e As System.EventArgs) Handles btnClose.Click
        ' The current PDF is closed and images released before delegating; if that throws, the
        ' Catch path still runs the shared exit logic and ends the process.
        Try
            GdPicture14.GdPictureDocumentUtilities.ReleaseAllGdPictureImages()
            GDcurrentPDF.CloseDocument()
            btnExit_Click(sender, e)
            End
        Catch ex As Exception
            btnExit_Click(sender, e)
            End
        End Try

    End Sub


    ''' <summary>
    ''' Opens the print dialog for the current PDF, but only for an authorized license and a
    ''' document with at least one page.
    ''' </summary>
    Private Sub btnPrint_Click(sender As Object, e As EventArgs) Handles btnPrint1.Click

        If CurrentUser.Authorized = False Then
            ' An unauthorized user gets a desktop alert and nothing is printed; clicking the alert
            ' calls AlertClicked.
            DesktopAlert.Show("Your license is inactive.  Printing is disabled.", ChrW(&HF005),
                              eSymbolSet.Awesome, Color.Empty,
                              CType(8, eDesktopAlertColor), CType(2, eAlertPosition),
                              7, _RunningAlertId,
                              AddressOf AlertClicked)
            Exit Sub
        End If

        If GDcurrentPDF.GetPageCount > 0 Then
            GDcurrentPDF.PrintDialog()
        Else
            MsgBox("There are no pages associated with this file")
        End If

    End Sub

    ''' <summary>
    ''' Resets everything tied to the open project: per-page result arrays, thumbnails, bookmarks,
    ''' all viewers, result trees, CurrentDoc fields and the temp folder. Any exception logs a
    ''' warning and skips the remaining steps.
    ''' </summary>
    Private Sub ClearProject()
        Try
            If strBrand.ToLower.Contains("debug") Then
                WriteLog("ClearingProject", 1)
            End If

            'clear thumbs
            ThumbPages2.ClearAllItems()
            DocumentChanged = False
            'Now clear all storage variables to the max page count
            Dim i As Integer = 50
            ' The page count must be read here, before GDcurrentPDF is closed further down, since
            ' it comes from the open document.
            If GDcurrentPDF.GetPageCount > 50 Then
                i = GDcurrentPDF.GetPageCount
            End If
            For x As Integer = 1 To i
                IRServices.PageOCRText(x) = ""
                IRServices.PageBarcodePositions(x) = ""
                IRServices.StoredText(x) = ""
                IRServices.PageConfidence(x) = ""
                IRServices.PageBarcodeType(x) = ""
                IRServices.PageRegexResults(x) = ""
            Next
            GDcurrentPDF.CloseDocument()
            GDcurrentPDF.RemoveBookmarks()
            'clear all tags from auditing tree
            AdvTreeAuditUsers.ClearAndDisposeAllNodes()
            gdviewerminingOverview.CloseDocument()
            GdViewerIndexing.CloseDocument()
            GdViewerAuditor.CloseDocument()
            GdViewer1.CloseDocument()
            gdviewerminingOverview.RemoveAllRegions()
            GdViewerIndexing.RemoveAllRegions()
            GdViewerEnhanceBefore.CloseDocument()
            GdViewerEnhanceAfter.CloseDocument()
            TotalDocCOunt = 0
            TotalFileSize = 0.0
            intCurrentPage = 1
            selectedPage = 1
            DocumentRendered = False
            DocumentChanged = False
            PageChanged = False
            IRSession.isAutoSeparate = False
            ' SetupUI is called with all three flags false to return the controls to their
            ' no-document state.
            SetupUI(False, False, False)
            lstSearchResults.Items.Clear()
            ' Only the children of each tree's first node are removed, so the root nodes survive
            ' for the next project.
            Me.treeGXResults.Nodes.Item(0).Nodes.Clear()
            TreeGXDocs.Nodes(0).Nodes.Clear()
            Me.TreeGXSplit.Nodes(0).Nodes.Clear()
            Me.TreeGXSearch.Nodes(0).Nodes.Clear()
            Me.TreeGXDocs.Refresh()

            'clear everything out
            CurrentDoc.DocPassword = ""
            CurrentDoc.BookMarkCount = 0
            CurrentDoc.FileName = ""
            CurrentDoc.DocTitle = ""
            CurrentDoc.IsBarcodeExtracted = False
            CurrentDoc.SourcePDF = ""
            CurrentDoc.ActiveImage = ""
            btnPrivacyApproveAll.Enabled = False
            btnPrivacyMergeAnnotation.Enabled = False

            If AdvTreeAuditUsers.Nodes.Count > 0 Then
                AdvTreeAuditUsers.Nodes.Item(0).Nodes.Clear()
            End If

            'clear all files from temp folder
            If Directory.Exists(Temp_Path) Then
                Dim deletefiles() As String = Directory.GetFiles(Temp_Path, "*.*")
                For Each FileName In deletefiles
                    Try
                        If FileInUse(FileName) = False Then
                            File.Delete(FileName)
                        End If

                    Catch ex As Exception

                    End Try
                Next
            Else
                Directory.CreateDirectory(Temp_Path)
            End If

        Catch ex As Exception
            WriteDebug("  Warning deleting temp Directory: " & ex.Message, 1)
        End Try
    End Sub

    ''' <summary>
    ''' Tries an exclusive read-write open; any failure, whether a lock or missing permission,
    ''' counts as in use, while a file that does not exist returns False.
    ''' </summary>
    Public Function FileInUse(sFile As String) As Boolean
        Dim bInUse = False
        If File.Exists(sFile) Then
            Try
                Using fs = New FileStream(sFile, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                End Using
            Catch
                bInUse = True
            End Try
        End If
        Return bInUse
    End Function

    Private Sub exPanelTraining_ExpandedChanged(sender As Object, e As ExpandedChangeEventArgs)

        ' Same positioning rule as the notifications handler: the training panel sits 10 pixels
        ' under the notifications panel.
        Me.exPanelTraining.Top = Me.ExPanelNotifications.Top + 10 + Me.ExPanelNotifications.Height

    End Sub

    ''' <summary>
    ''' Returns the first free name of the form New + MMddyy + "-" + n, counting n up from 1 until
    ''' no matching .pdf exists in ProjectFolder. If -1.pdf and -2.pdf already exist, the suffix is
    ''' 3. The result has no folder or extension.
    ''' </summary>
    Private Function GetNewProject() As String
        Dim i = 1
        Dim ProjectName As String = "New" & Now.ToString("MMddyy") & "-"
        Dim ProposedName As String = ProjectName & "1"
        Dim testname As String = ProjectFolder & "\" & ProjectName & "1.pdf"
        While File.Exists(testname)
            i += 1
            ProposedName = ProjectName & i.ToString
            testname = ProjectFolder & "\" & ProposedName & ".pdf"
        End While

        Return ProposedName
    End Function

    Private Sub SetHomePanelColors(rval As Integer, gval As Integer, bval As Integer)
        ' CByte throws an OverflowException for any value outside 0 to 255; the resulting colour
        ' is fully opaque.
        Dim newcolor As Color = Color.FromArgb(CByte(rval), CByte(gval), CByte(bval))
        Me.exPanelTraining.TitleStyle.BackColor1.Color = newcolor
        Me.ExPanelNotifications.TitleStyle.BackColor1.Color = newcolor
    End Sub

    Private Sub SetBrandColors(rval As Integer, gval As Integer, bval As Integer)
        Dim BrandColor As Color = Color.FromArgb(CByte(rval), CByte(gval), CByte(bval))
        ' Both the thumbnail list and each thumbnail's background get the same brand colour.
        ThumbPages2.BackColor = Color.FromArgb(CByte(rval), CByte(gval), CByte(bval))
        ThumbPages2.ThumbnailBackColor = Color.FromArgb(CByte(rval), CByte(gval), CByte(bval))
    End Sub

    ''' <summary>
    ''' Closes the current PDF, releases images and disposes the viewers and PDF object before
    ''' Application.Exit, which raises the form closing events.
    ''' </summary>
    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Try
            GDcurrentPDF.CloseDocument()
            GdPicture14.GdPictureDocumentUtilities.ReleaseAllGdPictureImages()
            GdViewerIndexing.Dispose()
            gdviewerminingOverview.Dispose()
            GDcurrentPDF.Dispose()
            Application.Exit()
        Catch ex As Exception
            MsgBox("Exception thrown on exit" & ex.Message)
        End Try

    End Sub

    Private Sub TilNotifications_click(Sender As Object, e As EventArgs)
        Try
            ' In VB a missing Tag compares equal to "", so an untagged tile does nothing.
            If Sender.Tag <> "" Then
                Dim TileIrItem As MetroTileItem = TryCast(Sender, MetroTileItem)
                If Not IsNothing(TileIrItem) Then
                    Dim FrameIndex As Integer = TileIrItem.CurrentFrame
                    ' Frame 0 is the tile's own content and has no feed entry; frame n opens
                    ' TrainingFeeds(n − 1). Errors, such as an empty link, are swallowed.
                    If FrameIndex = 0 Then
                        Exit Sub
                    End If
                    Process.Start(TrainingFeeds(FrameIndex - 1).Link)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub TileRevisionHistory_Click(sender As Object, e As EventArgs) Handles TileRevisionHistory.Click
        ' The Tag string is handed to the shell, which opens it with the default handler for its
        ' kind.
        If sender.Tag <> "" Then
            Process.Start(sender.Tag)
        End If
    End Sub

    Private Sub TileNotifications_Click(sender As Object, e As EventArgs) Handles TileNotifications.Click
    End Sub

    Private Sub PictureBox1_Click(sender As Object, e As EventArgs)
        System.Diagnostics.Process.Start("Https: //www.vendor.example")
    End Sub

    ''' <summary>
    ''' DocTypeProps.Type is a set of bit flags: Or adds this barcode type and And Not removes only
    ''' its bit. With Code39 and QRCode set, unchecking Code39 leaves QRCode alone.
    ''' </summary>
    Private Sub btnCode39_CheckedChanged(sender As Object, e As EventArgs) Handles BC39.CheckedChanged
        If sender.Checked Then
            DocTypeProps.Type = DocTypeProps.Type Or Enums.BarcodeType.Code39
        Else
            DocTypeProps.Type = DocTypeProps.Type And Not Enums.BarcodeType.Code39
        End If
    End Sub

    Private Sub BCPDF417_CheckedChanged(sender As Object, e As EventArgs) Handles BCPDF417.CheckedChanged
        If BCPDF417.Checked Then
            DocTypeProps.Type = DocTypeProps.Type Or Enums.BarcodeType.PDF417
        Else
            DocTypeProps.Type = DocTypeProps.Type And Not Enums.BarcodeType.PDF417
        End If
    End Sub

    Private Sub bcQRCodes_CheckedChanged(sender As Object, e As EventArgs) Handles bcQRCodes.CheckedChanged
        If bcQRCodes.Checked Then
            DocTypeProps.Type = DocTypeProps.Type Or Enums.BarcodeType.QRCode
        Else
            DocTypeProps.Type = DocTypeProps.Type And Not Enums.BarcodeType.QRCode
        End If
    End Sub

    Private Sub bcDataMatrix_CheckedChanged(sender As Object, e As EventArgs) Handles BCDataMatrix.CheckedChanged
        If BCDataMatrix.Checked Then
            DocTypeProps.Type = DocTypeProps.Type Or Enums.BarcodeType.DataMatrix
        Else
            DocTypeProps.Type = DocTypeProps.Type And Not Enums.BarcodeType.DataMatrix
        End If
    End Sub

    Private Sub bcUPC_CheckedChanged(sender As Object, e As EventArgs) Handles bcUPC.CheckedChanged
        If bcUPC.Checked Then
            DocTypeProps.Type = DocTypeProps.Type Or Enums.BarcodeType.UPC
        Else
            DocTypeProps.Type = DocTypeProps.Type And Not Enums.BarcodeType.UPC
        End If
    End Sub

    Private Sub bc128_CheckedChanged(sender As Object, e As EventArgs) Handles BC128.CheckedChanged
        ' sender.Checked is resolved at run time, so this handler relies on the sender being a
        ' control with a Checked property.
        If sender.Checked Then
            DocTypeProps.Type = DocTypeProps.Type Or Enums.BarcodeType.Code128
        Else
            DocTypeProps.Type = DocTypeProps.Type And Not Enums.BarcodeType.Code128
        End If
    End Sub

    Private Sub BC25Int_CheckedChanged(sender As Object, e As EventArgs) Handles BC25Int.CheckedChanged
        If BC25Int.Checked Then
            DocTypeProps.Type = DocTypeProps.Type Or Enums.BarcodeType.CODE25INT
        Else
            DocTypeProps.Type = DocTypeProps.Type And Not Enums.BarcodeType.CODE25INT
        End If
    End Sub

    Private Sub BCCodabar_CheckedChanged(sender As Object, e As EventArgs) Handles BCCodabar.CheckedChanged
        If BCCodabar.Checked Then
            DocTypeProps.Type = DocTypeProps.Type Or Enums.BarcodeType.CODABAR
        Else
            DocTypeProps.Type = DocTypeProps.Type And Not Enums.BarcodeType.CODABAR
        End If
    End Sub

    Private Sub BCPatch_CheckedChanged(sender As Object, e As EventArgs) Handles BCPatch.CheckedChanged
        If BCPatch.Checked Then
            DocTypeProps.Type = DocTypeProps.Type Or Enums.BarcodeType.PatchCode
        Else
            DocTypeProps.Type = DocTypeProps.Type And Not Enums.BarcodeType.PatchCode
        End If
    End Sub


#Region "Split Pages"

    Private Sub chkSplitOnCommon_CheckedChanged(sender As Object, e As EventArgs) Handles chkSplitOnCommon.CheckedChanged
        DocTypeProps.SplitOnCommon = chkSplitOnCommon.Checked
    End Sub

    Private Sub chksettingssplitonbookmarks_CheckedChanged(sender As Object, e As EventArgs) Handles chkSettingsSplitOnBookmarks.CheckedChanged
        DocTypeProps.BookmarkSplits = chkSettingsSplitOnBookmarks.Checked
    End Sub

    Private Sub chkRemoveSeparationSheet_CheckedChanged(sender As Object, e As EventArgs) Handles chkRemoveSeparationSheet.CheckedChanged
        DocTypeProps.RemoveSepPage = chkRemoveSeparationSheet.Checked
    End Sub

    Private Sub chkSplitContain_CheckedChanged(sender As Object, e As EventArgs) Handles chkSplitContain.CheckedChanged
        DocTypeProps.SplitIfContains = chkSplitContain.Checked
        ' The contains-string box is usable only while splitting on contained text is enabled.
        txtBarcodeContainString.Enabled = sender.checked
    End Sub

    Private Sub txtBarcodeContainString_TextChanged(sender As Object, e As EventArgs) Handles txtBarcodeContainString.TextChanged
        DocTypeProps.SplitOnContainingString = txtBarcodeContainString.Text
    End Sub

    Private Sub BarcodeMinLength_ValueChanged(sender As Object, e As EventArgs) Handles BarcodeMinLength.ValueChanged
        ' Minimum and maximum lengths are stored separately and nothing here checks that the
        ' minimum stays below the maximum.
        DocTypeProps.MinLength = BarcodeMinLength.Value
    End Sub

    Private Sub BarcodeMaxLength_ValueChanged(sender As Object, e As EventArgs) Handles BarcodeMaxLength.ValueChanged
        DocTypeProps.MaxLength = BarcodeMaxLength.Value
    End Sub

#End Region

#Region "Enhance Page"

    Private Sub numReduceNoise_ValueChanged(sender As Object, e As EventArgs) Handles numReduceNoise.ValueChanged
        ' Convert.ToInt32 rounds the control's decimal value to the nearest integer, with halves
        ' going to even, so 2.5 becomes 2.
        DocTypeProps.NoiseReduction = Convert.ToInt32(numReduceNoise.Value)
    End Sub

    Private Sub chkMedianFilter_CheckedChanged(sender As Object, e As EventArgs) Handles chkMedianFilter.CheckedChanged
        DocTypeProps.MedianFilter = chkMedianFilter.Checked
    End Sub

    Private Sub chkUseOverSampling_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseOversampling.CheckedChanged
        DocTypeProps.UseOverSampling = chkUseOversampling.Checked

    End Sub

    Private Sub chkBarcodeIsNumeric_CheckedChanged(sender As Object, e As EventArgs) Handles chkBarcodeIsNumeric.CheckedChanged
        DocTypeProps.ISNumeric = chkBarcodeIsNumeric.Checked

    End Sub

#End Region

    ''' <summary>
    ''' Runs only when the sender is a tree node that has a Tag; it passes the node's data key with
    ''' start 0 and "|" as separator to GetDataKey, and any error is ignored.
    ''' </summary>
    Private Sub FlyStructure_PrepareContent(sender As Object, e As EventArgs) Handles FlyStructure.PrepareContent
        Try
            Dim tnode As Node = TryCast(sender, Node)
            If tnode Is Nothing Then
                Exit Sub
            Else
                If tnode.Tag IsNot Nothing Then
                    GetDataKey(tnode.DataKeyString, 0, "|")
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub cmbLIneJump_ValueChanged(sender As Object, e As EventArgs) Handles cmbLIneJump.ValueChanged
        DocTypeProps.LineJump = Convert.ToInt32(cmbLIneJump.Value)

    End Sub

    Private Sub cmbResolution_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbResolution.SelectedIndexChanged
        ' Only numeric text changes the render DPI; CInt rounds halves to even, so "150.5" becomes
        ' 150.
        If IsNumeric(cmbResolution.Text) Then
            IRSession.RenderDPI = CInt(cmbResolution.Text)
        End If


    End Sub

    ''' <summary>
    ''' PDFColor and PDFGreyscale encode three output modes, and both false means black and white.
    ''' Binarization is disabled only while black and white is selected and enabled again when it is
    ''' cleared.
    ''' </summary>
    Private Sub radioPDFBW_CheckedChanged(sender As Object, e As EventArgs) Handles radioPDFBW.CheckedChanged
        If radioPDFBW.Checked Then
            IRSession.PDFColor = False
            IRSession.PDFGreyscale = False
            chkPerformDynamicBinarization.Enabled = False
        Else
            chkPerformDynamicBinarization.Enabled = True
        End If
    End Sub

    Private Sub radioPDFGrey_CheckedChanged(sender As Object, e As EventArgs) Handles radioPDFGrey.CheckedChanged
        ' The grey and colour handlers act only on becoming checked; leaving the mode is handled
        ' by whichever radio button is checked next.
        If radioPDFGrey.Checked Then
            IRSession.PDFColor = False
            IRSession.PDFGreyscale = True
            chkPerformDynamicBinarization.Enabled = True
        End If

    End Sub

    Private Sub radioPDFColor_CheckedChanged(sender As Object, e As EventArgs) Handles radioPDFColor.CheckedChanged
        If radioPDFColor.Checked Then
            IRSession.PDFColor = True
            IRSession.PDFGreyscale = False
            chkPerformDynamicBinarization.Enabled = True
        End If

    End Sub

    Private Sub chkPDFISMono_CheckedChanged(sender As Object, e As EventArgs) Handles chkPDFISMono.CheckedChanged
        ' The mono-save flag is stored separately from the colour mode flags above.
        IRSession.PDFSaveIsMono = chkPDFISMono.Checked
    End Sub



End Class
