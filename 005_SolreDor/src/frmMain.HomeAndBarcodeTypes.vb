' Runs the home dashboard and several document actions of the main form: it toggles the menu
' panel, fills the info panel with license, version and page data, builds rotating tiles from RSS
' feed files, prints, asks for PDF passwords, resets the project, deletes thumbnail pages, exits,
' and turns barcode check boxes into bit flags. Most methods work on shared form state:
' GDcurrentPDF and CurrentDoc hold the open document, IRServices holds per-page arrays, and
' DocTypeProps.Type holds the barcode bits. ParseTrainingFeed must fill TrainingFeeds before
' TilNotifications_click reads it. CLearProject resets the document state that the other methods
' read.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Text
Imports System.Xml
Imports System.Reflection
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports DevComponents.DotNetBar.Metro
Imports DevComponents.Tree
Imports GdPicture14
Imports SolreDor.Olv
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private Function GetPassword3Tries(ByRef inGDobj As GdPicture14.GdPicturePDF) As Boolean
        ' Gives the user up to three tries. A document that still reports IsEncrypted after
        ' SetPassword is treated as a refused password. After the third refusal the document is
        ' closed and False is returned. On any accepted try the password is kept in
        ' CurrentDoc.DocPassword so later code can reopen the file. Any exception also returns
        ' False.
        Try
            Dim pwd As String = InputBox("Please enter a password to open this file", "PDF Password", "")
            inGDobj.SetPassword(pwd)
            If inGDobj.IsEncrypted() Then
                pwd = InputBox("Your Password failed, please try again", "PDF Password", "")
                inGDobj.SetPassword(pwd)
                If inGDobj.IsEncrypted() Then
                    pwd = InputBox("Your Password failed, please try again", "PDF Password", "")
                    inGDobj.SetPassword(pwd)
                    If inGDobj.IsEncrypted() Then
                        inGDobj.CloseDocument()
                        ToastNotification.Show(Me, "PDF Password Failed", My.Resources._513_light_bulb, 3000, eToastGlowColor.Blue, eToastPosition.MiddleCenter)
                        Return False
                    Else
                        ToastNotification.Show(Me, "PDF Password is correct", My.Resources._513_light_bulb, 3000, eToastGlowColor.Blue, eToastPosition.MiddleCenter)
                        CurrentDoc.DocPassword = pwd
                    End If
                Else
                    ToastNotification.Show(Me, "PDF Password is correct", My.Resources._513_light_bulb, 3000, eToastGlowColor.Blue, eToastPosition.MiddleCenter)
                    CurrentDoc.DocPassword = pwd
                End If
            Else
                ToastNotification.Show(Me, "PDF Password is correct", My.Resources._513_light_bulb, 3000, eToastGlowColor.Blue, eToastPosition.MiddleCenter)
                CurrentDoc.DocPassword = pwd
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


#Region "UIStuff"
#Region "menusButtons"

    Private Sub StructureNodeEntered(ByVal sender As Object, ByVal e As TreeGXNodeMouseEventArgs)
        Try
            ' The node cast is tested, but nothing is done with it yet, so entering a node has no
            ' effect.
            If Not IsNothing(TryCast(sender, Node)) Then
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub BeforeAlertDisplayed(sender As Object, e As EventArgs)
        Dim alert = CType(sender, DesktopAlertWindow)
    End Sub

    ''' <summary>
    ''' Callback passed to DesktopAlert.Show in btnPrint_Click; clicking that alert does nothing
    ''' further.
    ''' </summary>
    Private Sub AlertClicked(alertId As Long)
    End Sub


    Private Sub btnFileInfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInfo2.Click
        ' A splitter distance above 350 is taken to mean the menu panel is open, so a click
        ' toggles it: wide collapses, narrow expands and then refreshes the info labels through
        ' InfoClick.
        If scMain.SplitterDistance > 350 Then
            CollapseSplitterToMenus()
            closeFlyouts()
        Else
            ExpandMenuPanel()
            closeFlyouts()
            InfoClick()
        End If
    End Sub

    Private Sub RepositionTopMenu()
        Try
            ' Both expandable panels are kept 20 pixels narrower than tabMain; any layout
            ' exception is ignored so resizing never fails.
            exPanelTraining.Width = tabMain.Width - 20
            ExPanelNotifications.Width = tabMain.Width - 20

        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnCGotoHome_Click(sender As Object, e As EventArgs) Handles TabHomeDashboard.Click
        Try
            ' Tile counts are refreshed before the watch tab is shown, so the dashboard opens with
            ' current numbers.
            Call CollapseMenuPanel()
            Call UpdateTileCounts()
            tabMain.SelectedTab = TabItemWatch
            TileNotifications.AnimationEnabled = True
        Catch ex As Exception

        End Try
    End Sub

#Region "Speech"



#End Region

#End Region
#Region "Machine Training Dialog"
    Private Sub DisableAnimations()
        mtCustomers.AnimationEnabled = False
        TileNotifications.AnimationEnabled = False
    End Sub

#End Region
#End Region

#Region "Non Project Functions"
    Private Sub InfoClick()
        Try
            ' Two month figures are derived here. monthsApart counts calendar months: a license
            ' expiring in March, read in November of the year before, gives 1*12 + (3-11) = 4. d3
            ' instead rounds the day span divided by 30.
            Dim e1 As DateTime = CurrentUser.LicenseExpires
            Dim s1 As DateTime = Now
            Dim monthsApart As Integer = Math.Abs(e1.Year - s1.Year) * 12 + (e1.Month - s1.Month)
            Dim t2 As TimeSpan = e1 - s1
            Dim d3 As Double = Math.Round(t2.TotalDays / 30.0)
            If (IRSession.isEvaluation = True And IRSession.isPerpetual = False) Then
                lblDocInfoExpires.Text = "Expires in " + IRSession.EvaluationRemainingDays.ToString + " days"
                lblLicenseType.Text = "Subscription License"
            Else
                ' Under 50 days the span is shown in days, with the "##" format rounding to a
                ' whole number, so 49.6 days shows as 50. An empty string is shown when the span
                ' rounds to zero.
                If t2.TotalDays < 50 Then
                    lblDocInfoExpires.Text = t2.TotalDays.ToString("##") & " days" & vbCrLf & "remaining"
                Else
                    lblDocInfoExpires.Text = monthsApart.ToString & " months" & vbCrLf & "remaining"
                End If
            End If
            lblDocInfoCurrentUser.Text = "Current User: " & CurrentUser.EmailAddress
            ' Every branch of this chain sets lblDocInfoExpires, so the text written by the block
            ' above never survives. That block still decides lblLicenseType for evaluation
            ' licenses.
            If (IRSession.isEvaluation = True And IRSession.isPerpetual = False) Then
                lblDocInfoExpires.Text = "Lic Expires in " + IRSession.EvaluationRemainingDays.ToString + " days"
            ElseIf IRSession.isFreemium Then

                lblDocInfoExpires.Text = "Free Restricted Use Version"
            ElseIf IRSession.isPerpetual = True Then
                lblDocInfoExpires.Text = "Perpetual License"
                lblLicenseType.Text = "Permanent License"
            Else
                lblDocInfoExpires.Text = "Lic Expires: " + CurrentUser.LicenseExpires.ToString("MM/dd/yyyy")
            End If
            ' The version label joins the four parts of the running assembly's version,
            ' major.minor.build.revision.
            Dim major As String = Assembly.GetExecutingAssembly().GetName().Version.Major
            Dim minor As String = Assembly.GetExecutingAssembly().GetName().Version.Minor
            Dim build As String = Assembly.GetExecutingAssembly().GetName().Version.Build
            Dim rev As String = Assembly.GetExecutingAssembly().GetName().Version.Revision
            lblDocInfoVersion.Text = "Version: " & major & "." & minor & "." & build & "." & rev
            ' Page count and the text flag are refreshed only when a document is loaded and has a
            ' file name. PDFs are opened through GdPicturePDF. Any other extension is opened as an
            ' image, which never counts as having text.
            If (TotalDocCOunt > 0 And CurrentDoc.FileName <> "") Then
                Dim fsize As Double
                If Path.GetExtension(CurrentDoc.FileName).ToUpper = ".PDF" Then
                    Dim GDicon As New GdPicture14.GdPicturePDF
                    GDicon.LoadFromFile(CurrentDoc.FileName, False)
                    CurrentDoc.Pagecount = GDicon.GetPageCount()
                    CurrentDoc.HasText = GDicon.PageHasText()
                    GDicon.CloseDocument()
                    GDicon.Dispose()
                Else
                    Dim GDicon As New GdPicture14.GdPictureImaging
                    Dim img As Integer = GDicon.CreateGdPictureImageFromFile(CurrentDoc.FileName, False)
                    CurrentDoc.Pagecount = GDicon.GetPageCount(img)
                    CurrentDoc.HasText = False
                    ' This releases every GdPicture image the process holds, not only the one just
                    ' created.
                    GdPicture14.GdPictureDocumentUtilities.ReleaseAllGdPictureImages()
                    GDicon.Dispose()
                End If
                fsize = CurrentDoc.FileSize
                If fsize > 1000000 Then
                End If

            End If
            lblMachineName.Text = "PC ID: " & Environment.MachineName
            Dim dsk As OADisks
            dsk = New OADisks()
            Try
            Catch ex As Exception

            End Try
            Dim rvar As New Random
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub comboPDFEncryption_SelectedIndexChanged(sender As Object, e As EventArgs) Handles comboPDFEncryption.SelectedIndexChanged
        ' The combo's selected index is stored as the encryption type as is, so the order of the
        ' combo items must match the values PDFSettings expects.
        PDFSettings.PDFEncryptType = comboPDFEncryption.SelectedIndex
    End Sub
    Private Sub CopyNode(ByVal Innode As Node, ByRef toNode As Node)
        ' Only text, image and style are carried over; the target node's other members and child
        ' nodes stay as they were.
        toNode.Text = Innode.Text
        toNode.Image = Innode.Image
        toNode.Style = Innode.Style
    End Sub
#Region "Speech"

    Private Sub initializeSpeech()
    End Sub

#End Region
#End Region

#Region "About Feeds"
    Private Sub ParseRSSFeed(ByVal inStream As String)
        ' inStream is handed to XmlDocument.Load, so it names a file path or URL, not the feed
        ' content. Each rss/channel/item becomes one frame on tileBuyOnline. Missing child
        ' elements fall back to empty strings. Errors are written to the log rather than shown.
        Try
            Dim xmldoc As New XmlDocument
            Dim xmlnode As XmlNodeList

            xmldoc.Load(inStream)
            xmlnode = xmldoc.SelectNodes("rss/channel/item")
            Dim str As New StringBuilder()
            ' captionFrames is filled in step with the frames: slot 0 holds a fixed address, and
            ' the nth item's link goes to slot n. For example, three items fill slots 1, 2 and 3.
            captionFrames(0) = "http://www.cms.gov"
            Dim buttonFrameCount As Integer = 1
            Dim labelFrameCount As Integer = 1
            Dim xnode As XmlNode
            Dim tmpstr As String
            For Each xn As XmlNode In xmlnode
                xnode = xn.SelectSingleNode("title")
                If xnode IsNot Nothing Then
                    tmpstr = xnode.InnerText
                Else
                    tmpstr = ""
                End If
                Dim titleStr As String = tmpstr
                xnode = xn.SelectSingleNode("link")
                If xnode IsNot Nothing Then
                    tmpstr = xnode.InnerText
                Else
                    tmpstr = ""
                End If
                Dim linkStr As String = tmpstr
                xnode = xn.SelectSingleNode("description")
                If xnode IsNot Nothing Then
                    tmpstr = xnode.InnerText
                Else
                    tmpstr = ""
                End If

                Dim mTf As New DevComponents.DotNetBar.Metro.MetroTileFrame
                mTf.Text = titleStr
                mTf.Symbol = tileBuyOnline.Symbol
                mTf.SymbolSize = tileBuyOnline.SymbolSize
                mTf.TileStyle.CornerType = DevComponents.DotNetBar.eCornerType.Rounded
                mTf.TitleText = "Worldcup Feed"
                mTf.TileColor = eMetroTileColor.Yellow
                mTf.TitleTextAlignment = ContentAlignment.BottomCenter
                captionFrames(labelFrameCount) = linkStr
                tileBuyOnline.Frames.Add(mTf)
                labelFrameCount += 1
                buttonFrameCount += 1
            Next
            tileBuyOnline.AnimationEnabled = False
        Catch ex As Exception
            WriteLog(ex.Message, 1)
        End Try
    End Sub

    ''' <summary>
    ''' Reads NotificationsFeed.xml from the application folder and returns silently when it is
    ''' absent. Each item fills TrainingFeeds from index 0 upward and adds a frame to
    ''' TileNotifications. The frames then rotate every 6000 ms.
    ''' </summary>
    Private Sub ParseTrainingFeed()
        Try
            If Not File.Exists(AppDomain.CurrentDomain.BaseDirectory & "\NotificationsFeed.xml") Then
                Exit Sub
            End If
            Dim xmldoc As New XmlDocument
            Dim xmlnode As XmlNodeList

            xmldoc.Load(AppDomain.CurrentDomain.BaseDirectory & "\NotificationsFeed.xml")
            xmlnode = xmldoc.SelectNodes("rss/channel/item")
            Dim str As New StringBuilder()
            Dim buttonFrameCount As Integer = 0

            Dim xnode As XmlNode
            Dim tmpstr As String
            For Each xn As XmlNode In xmlnode
                xnode = xn.SelectSingleNode("title")
                If xnode IsNot Nothing Then
                    tmpstr = xnode.InnerText
                Else
                    tmpstr = ""
                End If
                Dim titleStr As String = tmpstr
                xnode = xn.SelectSingleNode("link")
                If xnode IsNot Nothing Then
                    tmpstr = xnode.InnerText
                Else
                    tmpstr = ""
                End If
                Dim LinkStr As String = tmpstr

                xnode = xn.SelectSingleNode("type")
                If xnode IsNot Nothing Then
                    tmpstr = xnode.InnerText
                Else
                    tmpstr = ""
                End If
                Dim TypeStr As String = tmpstr

                TrainingFeeds(buttonFrameCount).Link = LinkStr
                TrainingFeeds(buttonFrameCount).Title = titleStr
                TrainingFeeds(buttonFrameCount).Type = TypeStr
                Dim mTf As New DevComponents.DotNetBar.Metro.MetroTileFrame
                mTf.Text = titleStr
                mTf.Image = My.Resources._42_info
                mTf.ImageTextAlignment = TileNotifications.ImageTextAlignment

                mTf.TileStyle.CornerType = DevComponents.DotNetBar.eCornerType.Rounded
                mTf.TitleText = ""
                mTf.TileColor = eMetroTileColor.Lime
                mTf.TitleTextAlignment = ContentAlignment.BottomCenter
                TileNotifications.Frames.Add(mTf)
                buttonFrameCount += 1
            Next
            ' TrainingFeedCount holds the last filled index, not the number of items: three items
            ' give 2, and an empty feed gives -1.
            TrainingFeedCount = buttonFrameCount - 1
            tileBuyOnline.AnimationEnabled = False
            TileNotifications.AutoRotateFramesInterval = 6000
            TileNotifications.AnimationEnabled = True
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Private Sub tileBuyOnline_Click(sender As Object, e As EventArgs) Handles tileBuyOnline.Click
        Dim tmpstr As String
        Try
            ' The store address depends on whether the brand string contains P3ID, compared in
            ' upper case so any casing matches. Process.Start opens it with the shell's default
            ' handler.
            If strBrand.ToUpper.Contains("P3ID") Then
                tmpstr = "https://reseller.example/shop"
            Else
                tmpstr = "https://sites.fastspring.com/vendor/product/ourproducts"

            End If

            If tmpstr.Length > 0 Then
                Process.Start(tmpstr)
            End If

        Catch ex As Exception
            WriteLog("tileRSSFeed_Click: " & ex.Message, 1)
        End Try
    End Sub

    Private Function BytesToIcon(bytes As Byte()) As Icon
        ' Builds an Icon from raw icon bytes held in memory; the stream is disposed when the Using
        ' block ends.
        Using ms = New MemoryStream(bytes)
            Return New Icon(ms)
        End Using
    End Function
#End Region

    Private Sub ExPanelNotifications_ExpandedChanged(sender As Object, e As DevComponents.DotNetBar.ExpandedChangeEventArgs)
        ' Collapsing the notifications panel stops the buy-online tile animation. The
        ' notifications tile then copies that tile's animation flag.
        If Not ExPanelNotifications.Expanded Then
            tileBuyOnline.AnimationEnabled = False
        End If
        TileNotifications.AnimationEnabled = tileBuyOnline.AnimationEnabled
        ' The training panel is kept 10 pixels below the bottom of the notifications panel;
        ' exPanelTraining_ExpandedChanged applies the same rule.
        exPanelTraining.Top = ExPanelNotifications.Top + 10 + ExPanelNotifications.Height
    End Sub

    ''' <summary>
    ''' btnExit_Click, which also handles btnClose, does the disposal, logging and exit, whether
    ''' or not the cleanup here throws.
    ''' </summary>
    Private Sub btnExit2_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Try
            GdPicture14.GdPictureDocumentUtilities.ReleaseAllGdPictureImages()
            GDcurrentPDF.CloseDocument()
            btnExit_Click(sender, e)
        Catch ex As Exception
            btnExit_Click(sender, e)
        End Try

    End Sub

#Region "Printing"
#End Region

    Private Sub btnPrint_Click(sender As Object, e As EventArgs) Handles btnPrint1.Click, btnDocsPrint2.Click
        ' An unauthorized user gets a desktop alert and no print dialog. Otherwise the dialog
        ' opens only when the current PDF has at least one page.
        If CurrentUser.Authorized = False Then
            DesktopAlert.Show("Your license is inactive.  Printing is disabled.", ChrW(&HF005).ToString(), eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.White, eAlertPosition.BottomRight, 7, _RunningAlertId, AddressOf AlertClicked)
            Exit Sub
        End If
        If GDcurrentPDF.GetPageCount > 0 Then
            GDcurrentPDF.PrintDialog()
        Else
            MsgBox("There are no pages associated with this file")
        End If
    End Sub
#Region "File and Document Init Functions/Methods"

    ''' <summary>
    ''' This subroutine cleans up the forms controls witht he current document and recent tips display
    ''' </summary>
    Private Sub CLearProject()
        ' Resets the form to an empty project: per-page arrays, the open PDF, viewers and their
        ' regions, counters, flags, results tree and password. It then empties the temp folder.
        Try
            If strBrand.ToLower.Contains("debug") Then
                WriteLog("ClearingProject")
            End If
            thumbPages.ClearAllItems()

            DocumentChanged = False
            ' At least 50 slots are cleared, or more when the PDF has more pages. The count is
            ' read before CloseDocument below, so the loop covers every page of the document being
            ' closed. The arrays are cleared from index 1, matching 1-based page numbers.
            Dim MaxItems As Integer = 50
            If GDcurrentPDF.GetPageCount > 50 Then MaxItems = GDcurrentPDF.GetPageCount
            For i As Integer = 1 To MaxItems
                IRServices.PageOCRText(i) = ""
                IRServices.PageBarcodePositions(i) = ""
                IRServices.PageData(i) = ""
                IRServices.PageConfidence(i) = ""
                IRServices.PageBarcodeType(i) = ""
                IRServices.PageRegexResults(i) = ""
            Next
            GDcurrentPDF.CloseDocument()
            GDcurrentPDF.RemoveBookmarks()
            AdvTreeAuditUsers.ClearAndDisposeAllNodes()
            gdviewerminingOverview.CloseDocument()
            GdViewerIndexing.CloseDocument()
            gdviewerminingOverview.RemoveAllRegions()
            GdViewerIndexing.RemoveAllRegions()
            TotalDocCOunt = 0
            TotalFileSize = 0
            intCurrentPage = 1
            selectedPage = 1
            DocumentRendered = False
            DocumentChanged = False
            PageChanged = False
            IRSession.isAutoSeparate = False
            Dim selectItems As Boolean = False
            Dim docRendered As Boolean = False
            Dim hasText As Boolean = False
            ' All three flags are False, so SetupUI receives the no-document state.
            SetupUI(selectItems, docRendered, hasText)
            treeGXResults.Nodes(0).Nodes.Clear()
            CurrentDoc.DocPassword = ""
            CurrentDoc.BOokMarkCount = 0
            If Directory.Exists(Temp_Path) Then
                Dim str() As String
                str = Directory.GetFiles(Temp_Path, "*.*")
                For Each s In str
                    Try
                        ' Files another process still holds are skipped rather than failing the
                        ' whole cleanup. A delete that throws is ignored so the remaining files
                        ' are still tried.
                        If FileInUse(s) = False Then
                            File.Delete(s)
                        End If

                    Catch ex As Exception

                    End Try

                Next
            Else
                ' A missing temp folder is created, so later code can write into it after any
                ' reset.
                Directory.CreateDirectory(Temp_Path)
            End If
        Catch ex As Exception
            WriteDebug("  Warning ClearTemp: " & ex.Message, 1)
        End Try
    End Sub
    ''' <summary>
    ''' Tests for a lock by opening the file for read/write with FileShare.None. Any failure,
    ''' including denied access, counts as in use. A file that does not exist is reported as not in
    ''' use.
    ''' </summary>
    Function FileInUse(ByVal sFile As String) As Boolean
        Dim flgInUse As Boolean = False

        If File.Exists(sFile) Then

            Try
                Using f As New FileStream(sFile, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                End Using

            Catch
                flgInUse = True
            End Try
        End If

        Return flgInUse
    End Function

    Private Sub exPanelTraining_ExpandedChanged(sender As Object, e As DevComponents.DotNetBar.ExpandedChangeEventArgs)
        exPanelTraining.Top = ExPanelNotifications.Top + 10 + ExPanelNotifications.Height
    End Sub
    ''' <summary>
    ''' On Delete, selected thumbnails are removed together with their PDF pages.
    ''' </summary>
    Private Sub thumbPages_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles thumbPages.KeyUp
        Try
            If e.KeyCode = System.Windows.Forms.Keys.Delete Then
                Dim pageNumber, tagValue As String

                ' The loop walks from the last item down, so removing item n does not shift the
                ' indices of the items still to visit.
                For n As Integer = thumbPages.ItemCount - 1 To 0 Step -1
                    If thumbPages.GetItemSelectState(n) = True Then
                        tagValue = thumbPages.GetItemTag(n)
                        pageNumber = GetDataKey(tagValue, 0, "|")
                        If IsNumeric(pageNumber) Then
                        End If
                        ' Thumbnail indices start at 0 and PDF pages at 1, so item n is page n+1.
                        ' This relies on thumbnails staying in page order.
                        GDcurrentPDF.DeletePage(n + 1)
                        thumbPages.RemoveItem(n)
                    End If
                    DocumentChanged = True

                Next

                thumbPages.Refresh()
                ' Selection is cleared after deletion so no stale index stays selected.
                thumbPages.SelectItem(-1)
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Builds the first unused name of the form New&lt;MMddyy&gt;-&lt;n&gt; in ProjectFolder,
    ''' checking for a .pdf file. For example, if -1.pdf and -2.pdf already exist, it returns
    ''' New&lt;MMddyy&gt;-3 without the extension.
    ''' </summary>
    Private Function GetNewProject() As String
        Dim fileprefix, filename, ipath As String
        Dim fcount As Integer = 1
        Dim TDay As DateTime = Now
        fileprefix = "New" + TDay.ToString("MMddyy") & "-"
        filename = fileprefix & "1"
        ipath = ProjectFolder & "\" & fileprefix & "1.pdf"
        While File.Exists(ipath)
            fcount += 1
            filename = fileprefix & fcount.ToString
            ipath = ProjectFolder & "\" & filename & ".pdf"
        End While
        Return filename
    End Function
    Private Sub SetHomePanelColors(rval As Integer, gval As Integer, bval As Integer)

        ' CByte throws OverflowException for any value outside 0 to 255, so callers must pass
        ' byte-range channels.
        Dim newcolor As Color = Color.FromArgb(CByte(rval), CByte(gval), CByte(bval))
        exPanelTraining.TitleStyle.BackColor1.Color = newcolor
        ExPanelNotifications.TitleStyle.BackColor1.Color = newcolor
    End Sub

    ''' <summary>
    ''' Applies the same color to the thumbnail list and its thumbnail background; out-of-range
    ''' channels throw as in SetHomePanelColors.
    ''' </summary>
    Private Sub SetBrandColors(rval As Integer, gval As Integer, bval As Integer)
        Dim newcolor As Color = Color.FromArgb(CByte(rval), CByte(gval), CByte(bval))
        thumbPages.BackColor = Color.FromArgb(CByte(rval), CByte(gval), CByte(bval))
        thumbPages.ThumbnailBackColor = Color.FromArgb(CByte(rval), CByte(gval), CByte(bval))
    End Sub
    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnClose.Click, btnMainExit.Click
        ' Closes and releases GdPicture resources before disposing the viewers, logs the exit and
        ' quits. End stops the process at once after Application.Exit. If any step throws, only a
        ' message is shown and the application keeps running.
        Try
            GDcurrentPDF.CloseDocument()
            GdPicture14.GdPictureDocumentUtilities.ReleaseAllGdPictureImages()
            Me.GdViewerIndexing.Dispose()
            Me.gdviewerminingOverview.Dispose()
            GDcurrentPDF.Dispose()
            WriteLog("Exiting ImageRamp at " & Now.ToShortTimeString, 1)
            Application.Exit()
            End
        Catch ex As Exception
            MsgBox("Exception thrown on exit" & ex.Message)
        End Try
    End Sub

    Private Sub TilNotifications_click(Sender As Object, e As EventArgs)
        Try
            ' Tag is compared late-bound; an unset Tag equals the empty string in Visual Basic, so
            ' it also stops here.
            If Sender.Tag <> "" Then
                Dim tm As MetroTileItem = TryCast(Sender, MetroTileItem)
                If Not IsNothing(tm) Then
                    ' Frame 0 opens nothing. Frame k opens TrainingFeeds(k - 1).Link, so frame 1
                    ' opens the first feed item. Any exception, including an index past the filled
                    ' entries, is swallowed.
                    Dim index As Integer = tm.CurrentFrame
                    If index = 0 Then
                        Exit Sub
                    Else
                        Process.Start(TrainingFeeds(index - 1).Link)
                    End If
                End If

            End If


        Catch ex As Exception

        End Try
    End Sub

    Private Sub TileSpecialOffers_Click(sender As Object, e As EventArgs) Handles TileSpecialOffers.Click
        ' The tile's Tag is passed to the shell as is, so it must hold an address or command the
        ' shell can open.
        If sender.Tag <> "" Then
            Process.Start(sender.Tag)
        End If
    End Sub

    Private Sub TileNotifications_Click(sender As Object, e As EventArgs) Handles TileNotifications.Click

    End Sub

    Private Sub PictureBox1_Click(sender As Object, e As EventArgs)
        ' Opens a fixed web address through the shell.
        Process.Start("Https: //www.vendor.example")
    End Sub

#End Region

    Private Sub btnCode39_CheckedChanged(sender As Object, e As EventArgs) Handles BC39.CheckedChanged
        ' Each barcode check box owns one bit of DocTypeProps.Type: BC39 1, bcUPC 2, BC128 4,
        ' BC25Int 8, BCPDF417 128, BCDataMatrix 256, bcQRCodes 512. Checking a box ORs its bit in;
        ' unchecking ANDs with its complement, so the other bits keep their state.
        If sender.Checked Then
            DocTypeProps.Type = (DocTypeProps.Type Or 1)
        Else
            ' Worked example: with Type 5 (bits 1 and 4), unchecking BC39 gives 5 And Not 1 = 4.
            DocTypeProps.Type = (DocTypeProps.Type And Not 1)
        End If

    End Sub

    Private Sub BCPDF417_CheckedChanged(sender As Object, e As EventArgs) Handles BCPDF417.CheckedChanged
        If BCPDF417.Checked Then
            ' Setting a bit that is already set leaves Type unchanged, so repeated events are
            ' harmless.
            DocTypeProps.Type = (DocTypeProps.Type Or 128)
        Else
            DocTypeProps.Type = (DocTypeProps.Type And Not 128)
        End If

    End Sub

    Private Sub bcQRCodes_CheckedChanged(sender As Object, e As EventArgs) Handles bcQRCodes.CheckedChanged
        If bcQRCodes.Checked Then
            ' With Type 512 alone, unchecking the QR box gives 0, meaning no barcode type is
            ' selected.
            DocTypeProps.Type = (DocTypeProps.Type Or 512)
        Else
            DocTypeProps.Type = (DocTypeProps.Type And Not 512)
        End If

    End Sub

    Private Sub bcDataMatrix_CheckedChanged(sender As Object, e As EventArgs) Handles BCDataMatrix.CheckedChanged
        If BCDataMatrix.Checked Then
            ' Checking this box while Type is 1 gives 1 Or 256 = 257.
            DocTypeProps.Type = (DocTypeProps.Type Or 256)

        Else

            DocTypeProps.Type = (DocTypeProps.Type And Not 256)
        End If

    End Sub

    Private Sub bcUPC_CheckedChanged(sender As Object, e As EventArgs) Handles bcUPC.CheckedChanged
        ' With Type 7 (bits 1, 2 and 4), unchecking the UPC box gives 7 And Not 2 = 5.
        If bcUPC.Checked Then
            DocTypeProps.Type = (DocTypeProps.Type Or 2)
        Else
            DocTypeProps.Type = (DocTypeProps.Type And Not 2)
        End If

    End Sub

    Private Sub bc128_CheckedChanged(sender As Object, e As EventArgs) Handles BC128.CheckedChanged
        ' This handler reads Checked through the late-bound sender, so it relies on being wired
        ' only to BC128.
        If sender.Checked Then
            DocTypeProps.Type = (DocTypeProps.Type Or 4)
        Else
            DocTypeProps.Type = (DocTypeProps.Type And Not 4)
        End If

    End Sub

    Private Sub BC25Int_CheckedChanged(sender As Object, e As EventArgs) Handles BC25Int.CheckedChanged
        ' Unchecking a box whose bit is already clear leaves Type unchanged: 4 And Not 8 = 4.
        If BC25Int.Checked Then
            DocTypeProps.Type = (DocTypeProps.Type Or 8)
        Else
            DocTypeProps.Type = (DocTypeProps.Type And Not 8)
        End If

    End Sub

End Class
