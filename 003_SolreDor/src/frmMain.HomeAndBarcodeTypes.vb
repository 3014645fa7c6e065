' Runs the main form's home screen and document housekeeping: prompting for a PDF password,
' filling the info panel with license, version and page details, building rotating tiles from
' RSS-style XML, printing, clearing the open project and exiting. Form-level state such as
' CurrentDoc, GDcurrentPDF, TotalDocCOunt and the IRServices per-page arrays is read by the info
' and print handlers and reset by CLearProject. Both feed parsers add one tile frame per
' rss/channel/item and store that item's link in an array that runs in step with the frames.
' TilNotifications_click maps the tile's current frame back to a TrainingFeeds entry. The barcode
' checkbox handlers each set or clear one flag in DocTypeProps.Type, so its value is the OR of
' every checked symbology.
Imports System.Text
Imports GdPicture14
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Reflection
Imports System.Xml
Imports DevComponents
Imports DevComponents.Tree
Imports IRampLib
Imports SP = Microsoft.SharePoint.Client
Imports System.Runtime.InteropServices

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Gives the user at most three InputBox prompts. After each SetPassword call, IsEncrypted is
    ''' checked again, and the first entry that clears it is stored in CurrentDoc.DocPassword and
    ''' the method returns True. A cancelled prompt returns an empty string, which is tried like any
    ''' other entry. After the third failure the document is closed and False is returned. Any
    ''' exception also returns False, but without closing the document.
    ''' </summary>
    Private Function GetPassword3Tries(ByRef inGDobj As GdPicturePDF) As Boolean

        Try
            Dim pdfStatus As GdPictureStatus
            Dim DocPassword As String
            DocPassword = InputBox("Please enter a password to open this file", "PDF Password")
            pdfStatus = inGDobj.SetPassword(DocPassword)
            If inGDobj.IsEncrypted() Then
                DocPassword = InputBox("Your Password failed, please try again", "PDF Password")
                pdfStatus = inGDobj.SetPassword(DocPassword)
                If inGDobj.IsEncrypted() Then
                    DocPassword = InputBox("Your Password failed, please try again", "PDF Password")
                    pdfStatus = inGDobj.SetPassword(DocPassword)
                    If inGDobj.IsEncrypted() Then
                        ' Because of this close, inGDobj holds no open document after a False
                        ' return caused by three failed attempts.
                        inGDobj.CloseDocument()
                        DotNetBar.ToastNotification.Show(Me, "PDF Password Failed", My.Resources._513_light_bulb, 3000, DotNetBar.eToastGlowColor.Blue, DotNetBar.eToastPosition.MiddleCenter)
                        Return False
                    Else
                        DotNetBar.ToastNotification.Show(Me, "PDF Password is correct", My.Resources._513_light_bulb, 3000, DotNetBar.eToastGlowColor.Blue, DotNetBar.eToastPosition.MiddleCenter)
                        CurrentDoc.DocPassword = DocPassword
                    End If
                Else
                    DotNetBar.ToastNotification.Show(Me, "PDF Password is correct", My.Resources._513_light_bulb, 3000, DotNetBar.eToastGlowColor.Blue, DotNetBar.eToastPosition.MiddleCenter)
                    CurrentDoc.DocPassword = DocPassword
                End If
            Else
                DotNetBar.ToastNotification.Show(Me, "PDF Password is correct", My.Resources._513_light_bulb, 3000, DotNetBar.eToastGlowColor.Blue, DotNetBar.eToastPosition.MiddleCenter)
                CurrentDoc.DocPassword = DocPassword
            End If

            Return True

        Catch ex As Exception

            Return False
        End Try

    End Function

    Private Sub StructureNodeEntered(sender As Object, e As TreeGXNodeMouseEventArgs)
        Try
            Dim selectedNode As Node = TryCast(sender, Node)
            If Not IsNothing(selectedNode) Then

            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Private Sub BeforeAlertDisplayed(ByVal sender As Object, ByVal e As EventArgs)
        Dim window As DotNetBar.Controls.DesktopAlertWindow = DirectCast(sender, DotNetBar.Controls.DesktopAlertWindow)

    End Sub
    Private Sub AlertClicked(alertId As Long)

    End Sub
    ''' <summary>
    ''' A SplitterDistance above 350 counts as the menu panel being open, so this button toggles it.
    ''' At 400 the panel collapses. At 200 it expands and InfoClick refreshes the info labels.
    ''' Flyouts are closed in both cases.
    ''' </summary>
    Private Sub btnFileInfo_Click(sender As Object, e As EventArgs) Handles btnInfo2.Click
        If scMain.SplitterDistance > 350 Then
            CollapseSplitterToMenus()
            closeFlyouts()
        Else
            ExpandMenuPanel()
            closeFlyouts()

            InfoClick()
        End If
    End Sub
    ''' <summary>
    ''' Sizes both home panels 20 pixels narrower than tabMain. A failure here is ignored, so the
    ''' layout simply stays unchanged.
    ''' </summary>
    Private Sub RepositionTopMenu()
        Try
            exPanelTraining.Width = tabMain.Width - 20
            ExPanelNotifications.Width = tabMain.Width - 20
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Tile counts are refreshed before the watch tab is shown, so the tiles are current when they
    ''' become visible. Notification rotation is then turned back on.
    ''' </summary>
    Private Sub btnCGotoHome_Click(sender As Object, e As EventArgs) Handles TabHomeDashboard.Click
        Try
            CollapseMenuPanel()
            UpdateTileCounts()

            tabMain.SelectedTab = TabItemWatch
            TileNotifications.AnimationEnabled = True
        Catch ex As Exception

        End Try
    End Sub
    Private Sub DisableAnimations()
        mtCustomers.AnimationEnabled = False
        TileNotifications.AnimationEnabled = False
    End Sub
    ''' <summary>
    ''' Fills the info panel with license expiry text, the current user, the assembly version and
    ''' the machine name. When a document is open, it also reopens that file to refresh
    ''' CurrentDoc.Pagecount and CurrentDoc.HasText.
    ''' </summary>
    Private Sub InfoClick()
        Try
            Dim LicExpiresdate As Date
            Dim TodayDate As Date

            Dim SaveViewSetting As eImageViewerSaveSettings
            LicExpiresdate = CurrentUser.LicenseExpires
            TodayDate = Now
            Dim Month1 As Integer
            Dim diffMonth As Integer


            Dim t As TimeSpan
            Dim days As Double
            Dim i As Integer
            Dim Result As Short
            Dim strFileName As String
            Dim strTIFFilePath As String

            Dim GDimaging As GdPictureImaging
            Dim strExt As String
            Dim objGDpdf As GdPicturePDF

            ' The year difference times 12, plus the month difference, gives whole months left.
            ' For example, expiry month 3 one year after current month 11 gives 1*12 + (3 - 11) =
            ' 4.
            Month1 = Math.Abs(LicExpiresdate.Year - TodayDate.Year)

            diffMonth = Month1 * 12 + (LicExpiresdate.Month - TodayDate.Month)

            t = LicExpiresdate - TodayDate
            days = Math.Round(t.TotalDays / 30)
            If IRSession.isEvaluation = True And IRSession.isPerpetual = False Then
                lblDocInfoExpires.Text = "Expires in " & IRSession.EvaluationRemainingDays.ToString & " days"
                lblLicenseType.Text = "Subscription License"
            Else

                ' Under 50 days the label shows days, and the "##" format rounds the fraction, so
                ' 12.6 days displays as "13". Otherwise it shows the month count from diffMonth.
                If t.TotalDays < 50 Then
                    lblDocInfoExpires.Text = String.Format("{0} days" & vbCrLf & "remaining", t.TotalDays.ToString("##"))
                Else
                    lblDocInfoExpires.Text = String.Format("{0} months" & vbCrLf & "remaining", diffMonth.ToString)
                End If

            End If

            lblDocInfoCurrentUser.Text = "Current User: " & CurrentUser.EmailAddress

            ' This block replaces the expiry label set above, so the final text follows this
            ' precedence: evaluation without perpetual, then freemium, then perpetual, then the
            ' formatted expiry date.
            If IRSession.isEvaluation = True And IRSession.isPerpetual = False Then
                lblDocInfoExpires.Text = "Lic Expires in " & IRSession.EvaluationRemainingDays.ToString & " days"

            Else
                If IRSession.isFreemium Then
                    lblDocInfoExpires.Text = "Free Restricted Use Version"

                Else
                    If IRSession.isPerpetual Then
                        lblDocInfoExpires.Text = "Perpetual License"
                        lblLicenseType.Text = "Permanent License"
                    Else
                        lblDocInfoExpires.Text = "Lic Expires: " & CurrentUser.LicenseExpires.ToString("MM/dd/yyyy")

                    End If
                End If
            End If


            ' The version string joins the four parts of the executing assembly's version,
            ' separated by dots.
            Dim vMajor = Assembly.GetExecutingAssembly().GetName().Version.Major()
            Dim vMinor = Assembly.GetExecutingAssembly().GetName().Version.Minor()
            Dim vBuild = Assembly.GetExecutingAssembly().GetName().Version.Build()
            Dim vRevision = Assembly.GetExecutingAssembly().GetName().Version.Revision()
            lblDocInfoVersion.Text = "Version: " & vMajor & "." & vMinor & "." & vBuild & "." & vRevision

            ' Runs only when a document is counted and has a file name. The extension is compared
            ' in upper case, so ".pdf" and ".PDF" take the same path.
            If TotalDocCOunt > 0 And CurrentDoc.FileName <> "" Then

                strExt = Path.GetExtension(CurrentDoc.FileName)


                If strExt.ToUpper = ".PDF" Then
                    ' A separate GdPicturePDF instance is used, so GDcurrentPDF is not disturbed.
                    ' It is closed and disposed as soon as the counts have been read.
                    objGDpdf = New GdPicturePDF

                    objGDpdf.LoadFromFile(CurrentDoc.FileName, False)
                    CurrentDoc.Pagecount = objGDpdf.GetPageCount
                    ' PageHasText reports on the page selected in the freshly loaded document, not
                    ' on every page of the file.
                    CurrentDoc.HasText = objGDpdf.PageHasText
                    objGDpdf.CloseDocument()
                    objGDpdf.Dispose()
                Else
                    ' Non-PDF files are opened as images, and the page count is read from the
                    ' returned image id. HasText is forced to False because no text layer is
                    ' inspected.
                    GDimaging = New GdPictureImaging
                    i = GDimaging.CreateGdPictureImageFromFile(CurrentDoc.FileName, False)
                    CurrentDoc.Pagecount = GDimaging.GetPageCount(i)
                    CurrentDoc.HasText = False
                    ' This releases every GdPicture image held by the process, not just the one
                    ' loaded above.
                    GdPictureDocumentUtilities.ReleaseAllGdPictureImages()
                    GDimaging.Dispose()
                End If
                If CurrentDoc.FileSize > 1000000 Then

                Else
                    If CurrentDoc.FileSize > 1000 Then

                    End If
                End If
            End If
            ' The machine name is shown so the user can identify this PC.
            lblMachineName.Text = "PC ID: " & System.Environment.MachineName
            Dim Machinedisk As OADisks
            Machinedisk = New OADisks
            Dim strOutPath As String
            strOutPath = ""
            Dim rnd As Random
            Try
                strTIFFilePath = "c:\"
            Catch ex As Exception

            End Try
            rnd = New Random

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' The selected index is stored directly, so the order of the combo items must match the values
    ''' that PDFEncryptType expects.
    ''' </summary>
    Private Sub comboPDFEncryption_SelectedIndexChanged(sender As Object, e As EventArgs) Handles comboPDFEncryption.SelectedIndexChanged
        PDFSettings.PDFEncryptType = comboPDFEncryption.SelectedIndex
    End Sub
    ''' <summary>
    ''' Copies only the text, image and style. Child nodes and any other properties of toNode are
    ''' left as they were.
    ''' </summary>
    Private Sub CopyNode(ByVal Innode As Node, ByRef toNode As Node)
        toNode.Text = Innode.Text
        toNode.Image = Innode.Image
        toNode.Style = Innode.Style

    End Sub
    Private Sub initializeSpeech()
        Try

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' inStream is passed to XmlDocument.Load, which treats the string as a file path or URL rather
    ''' than as XML content. Every rss/channel/item becomes a frame on tileBuyOnline. A missing
    ''' title, link or description becomes an empty string. Any failure is written to the log at
    ''' level 1 instead of being shown to the user.
    ''' </summary>
    Private Sub ParseRSSFeed(inStream As String)
        Dim rssDoc As XmlDocument
        Dim nodes As XmlNodeList
        Dim titleString As StringBuilder
        Dim feedNode As XmlNode
        Dim i As Integer
        Dim j As Integer
        Dim ForTraining As Boolean
        Dim NodeCount As Integer
        Try

            rssDoc = New XmlDocument()
            rssDoc.Load(inStream)
            nodes = rssDoc.SelectNodes("rss/channel/item")

            titleString = New StringBuilder

            ' Slot 0 is filled with a fixed link. Item links start at index 1, so the nth item's
            ' link ends up at captionFrames(n).
            captionFrames(0) = "http://www.cms.gov" 'overwrite first frame info to a valid website
            ' Loop thru the nodes
            i = 1
            j = 1
            ForTraining = False
            NodeCount = 0
            For Each feedNode In nodes
                Dim title As String
                Dim link As String
                Dim aDate As String
                Dim ImageUrl As String
                Dim C2 As String
                Dim desc As String

                Dim tempNode As XmlNode = feedNode.SelectSingleNode("title")
                If tempNode IsNot Nothing Then
                    title = tempNode.InnerText
                Else
                    title = ""
                End If
                tempNode = feedNode.SelectSingleNode("link")
                If tempNode IsNot Nothing Then
                    link = tempNode.InnerText
                Else
                    link = ""
                End If
                tempNode = feedNode.SelectSingleNode("description")

                If tempNode IsNot Nothing Then
                    desc = tempNode.InnerText
                Else
                    desc = ""
                End If


                ' Each frame borrows its symbol and symbol size from tileBuyOnline, so every feed
                ' frame matches the tile's own look.
                Dim tempFrame As New DotNetBar.Metro.MetroTileFrame()
                tempFrame.Text = title
                tempFrame.Symbol = tileBuyOnline.Symbol
                tempFrame.SymbolSize = tileBuyOnline.SymbolSize
                tempFrame.TileStyle.CornerType = DotNetBar.eCornerType.Rounded
                tempFrame.TitleText = "Worldcup Feed"
                tempFrame.TileColor = CType(5, DotNetBar.Metro.eMetroTileColor)
                tempFrame.TitleTextAlignment = Global.System.Drawing.ContentAlignment.BottomCenter


                captionFrames(j) = link
                tileBuyOnline.Frames.Add(tempFrame)
                j = j + 1
                i = i + 1
            Next feedNode


            ' Rotation is switched off once all frames are added, so the tile stays on its current
            ' frame.
            tileBuyOnline.AnimationEnabled = False

        Catch ex As Exception
            ModuleComm.WriteLog(ex.Message, 1)
        End Try

    End Sub

    ''' <summary>
    ''' Reads NotificationsFeed.xml from the application's base directory and returns quietly if the
    ''' file is missing. Each item fills TrainingFeeds from index 0 and adds an info-image frame to
    ''' TileNotifications. The tile then rotates through the frames.
    ''' </summary>
    Private Sub ParseTrainingFeed()
        Dim rssDoc As XmlDocument
        Dim nodes As XmlNodeList
        Dim titleString As StringBuilder
        Dim feedNode As XmlNode
        Dim i As Integer
        Try
            If Not File.Exists(System.AppDomain.CurrentDomain.BaseDirectory + "\NotificationsFeed.xml") Then Return

            rssDoc = New XmlDocument()
            rssDoc.Load(System.AppDomain.CurrentDomain.BaseDirectory + "\NotificationsFeed.xml")
            nodes = rssDoc.SelectNodes("rss/channel/item")

            titleString = New StringBuilder
            ' Loop thru the nodes
            i = 0
            For Each feedNode In nodes
                Dim title As String
                Dim link As String
                Dim aDate As String
                Dim TrainingType As String
                Dim tempNode As XmlNode = feedNode.SelectSingleNode("title")
                If tempNode IsNot Nothing Then
                    title = tempNode.InnerText
                Else
                    title = ""
                End If
                tempNode = feedNode.SelectSingleNode("link")
                If tempNode IsNot Nothing Then
                    link = tempNode.InnerText
                Else
                    link = ""
                End If
                tempNode = feedNode.SelectSingleNode("type")
                If tempNode IsNot Nothing Then
                    TrainingType = tempNode.InnerText
                Else
                    TrainingType = ""
                End If

                ' TrainingFeeds must already hold at least as many entries as the feed has items.
                ' Otherwise the index fails and the catch shows the error.
                TrainingFeeds(i).Link = link
                TrainingFeeds(i).Title = title
                TrainingFeeds(i).Type = TrainingType

                Dim tempFrame As New DotNetBar.Metro.MetroTileFrame()
                tempFrame.Text = title
                tempFrame.Image = My.Resources._42_info
                tempFrame.ImageTextAlignment = TileNotifications.ImageTextAlignment
                tempFrame.TileStyle.CornerType = DotNetBar.eCornerType.Rounded
                tempFrame.TitleText = ""
                tempFrame.TileColor = CType(11, DotNetBar.Metro.eMetroTileColor)
                tempFrame.TitleTextAlignment = Global.System.Drawing.ContentAlignment.BottomCenter
                TileNotifications.Frames.Add(tempFrame)
                i = i + 1
            Next feedNode
            ' This stores the last index used, not the number of items. For example, three items
            ' leave i at 3, so TrainingFeedCount becomes 2.
            TrainingFeedCount = i - 1
            tileBuyOnline.AnimationEnabled = False

            ' Frames rotate every 6000 milliseconds, which is six seconds.
            TileNotifications.AutoRotateFramesInterval = 6000
            TileNotifications.AnimationEnabled = True

        Catch ex As Exception
            MsgBox(ex.Message)
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' Opens a purchase page chosen by whether strBrand contains the brand marker. Process.Start
    ''' hands the URL to the system's default handler. Failures are logged rather than shown.
    ''' </summary>
    Private Sub tileBuyOnline_Click(sender As Object, e As EventArgs) Handles tileBuyOnline.Click
        Try
            Dim strURL As String

            If strBrand.ToUpper.Contains("P3ID") Then
                strURL = "https://brisavel.com/shop"
            Else
                strURL = "https://sites.fastspring.com/lanmerix/product/ourproducts"

            End If


            If strURL.Length > 0 Then
                Process.Start(strURL)
            End If
        Catch ex As Exception
            WriteLog("tileRSSFeed_Click: " & ex.Message, 1)
        End Try

    End Sub

    ''' <summary>
    ''' The Icon is built while the MemoryStream is still open. The stream is disposed when the
    ''' Using block returns.
    ''' </summary>
    Private Function BytesToIcon(ByVal bytes As Byte()) As System.Drawing.Icon
        Using iconStream = New MemoryStream(bytes)
            Return New System.Drawing.Icon(iconStream)
        End Using
    End Function
    ''' <summary>
    ''' Collapsing the notifications panel stops tileBuyOnline, and TileNotifications always copies
    ''' that tile's animation state. Expanding the panel leaves animation as it was. The training
    ''' panel is kept 10 pixels below the bottom of the notifications panel.
    ''' </summary>
    Private Sub ExPanelNotifications_ExpandedChanged(sender As Object, e As DotNetBar.ExpandedChangeEventArgs)
        If ExPanelNotifications.Expanded = True Then

        Else
            tileBuyOnline.AnimationEnabled = False

        End If
        TileNotifications.AnimationEnabled = tileBuyOnline.AnimationEnabled
        exPanelTraining.Top = ExPanelNotifications.Top + 10 + ExPanelNotifications.Height

    End Sub
    ''' <summary>
    ''' Frees GdPicture images and closes the current PDF, then hands off to btnExit_Click. The
    ''' hand-off also happens if this cleanup throws, so closing the app never stalls here.
    ''' </summary>
    Private Sub btnExit2_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Try
            GdPictureDocumentUtilities.ReleaseAllGdPictureImages()
            GDcurrentPDF.CloseDocument()
            btnExit_Click(sender, e)
        Catch ex As Exception
            btnExit_Click(sender, e)
        End Try

    End Sub

    ''' <summary>
    ''' An unauthorized user gets a desktop alert and cannot print. Otherwise the print dialog opens
    ''' only when GDcurrentPDF has at least one page. AlertClicked is passed as the alert's click
    ''' callback together with _RunningAlertId.
    ''' </summary>
    Private Sub btnPrint_Click(sender As Object, e As EventArgs) Handles btnPrint1.Click, btnDocsPrint2.Click

        Dim strMessage As String
        If CurrentUser.Authorized = False Then
            strMessage = "Your license is inactive.  Printing is disabled."
            DotNetBar.Controls.DesktopAlert.Show(strMessage, ChrW(&HF005).ToString(), DotNetBar.eSymbolSet.Awesome, Color.Empty, CType(8, DotNetBar.Controls.eDesktopAlertColor), CType(2, DotNetBar.Controls.eAlertPosition), 7, _RunningAlertId, AddressOf AlertClicked)
        Else
            If GDcurrentPDF.GetPageCount > 0 Then
                GDcurrentPDF.PrintDialog()
            Else
                MsgBox("There are no pages associated with this file")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Resets the workspace for a new project. It wipes per-page OCR, barcode, label, confidence
    ''' and regex results, closes the PDF and both viewers, and zeroes the counters and page
    ''' indexes. It rebuilds the UI with every mode off, clears the stored password and bookmark
    ''' count, and empties Temp_Path or creates it. Failures are written as a debug warning.
    ''' </summary>
    Private Sub CLearProject()
        Try
            If strBrand.ToLower.Contains("debug") Then WriteLog("ClearingProject", 1)
            Me.thumbPages.ClearAllItems()
            DocumentChanged = False
            Dim TotalPages As Integer
            TotalPages = 50
            ' At least 50 pages are cleared, or the real page count when it is higher. For
            ' example, 80 pages clears entries 1 to 80, and 10 pages clears 1 to 50. The count is
            ' read here because CloseDocument below comes after this loop.
            If GDcurrentPDF.GetPageCount > 50 Then
                TotalPages = GDcurrentPDF.GetPageCount
            End If
            For i = 1 To TotalPages
                IRServices.PageOCRText(i) = ""
                IRServices.PageBarcodePositions(i) = ""
                IRServices.PageLabels(i) = ""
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
            Dim InAutoSeparate As Boolean
            Dim inAppraisalMode, inCreateFileMode As Boolean
            InAutoSeparate = False
            inAppraisalMode = False
            inCreateFileMode = False
            SetupUI(InAutoSeparate, inAppraisalMode, inCreateFileMode)
            treeGXResults.Nodes(0).Nodes.Clear()
            CurrentDoc.DocPassword = ""
            CurrentDoc.BOokMarkCount = 0
            ' A file is deleted only when FileInUse reports it is not locked. Per-file errors are
            ' swallowed, so one stubborn file does not stop the rest from being removed.
            If IO.Directory.Exists(Temp_Path) Then
                Dim filelist() As String = IO.Directory.GetFiles(Temp_Path, "*.*")
                For Each strfilename In filelist
                    Try
                        If Not FileInUse(strfilename) Then IO.File.Delete(strfilename)
                    Catch ex As Exception
                    End Try
                Next
            Else
                IO.Directory.CreateDirectory(Temp_Path)
            End If
        Catch ex As Exception
            WriteDebug("  Warning ClearTemp: " & ex.Message, 1)
        End Try
    End Sub
    ''' <summary>
    ''' Tries to open the file for read/write with FileShare.None. Any failure to open it, whether
    ''' from a lock, permissions or a read-only flag, is reported as in use. A file that does not
    ''' exist returns False.
    ''' </summary>
    Public Function FileInUse(ByVal sFile As String) As Boolean

        Dim bReturn As Boolean = False

        If File.Exists(sFile) Then
            Try
                Using f As New FileStream(sFile, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                End Using

            Catch
                bReturn = True
            End Try
        End If

        Return bReturn
    End Function
    ''' <summary>
    ''' Keeps the training panel 10 pixels below the notifications panel whenever it expands or
    ''' collapses.
    ''' </summary>
    Private Sub exPanelTraining_ExpandedChanged(sender As Object, e As DotNetBar.ExpandedChangeEventArgs)
        exPanelTraining.Top = ExPanelNotifications.Top + 10 + ExPanelNotifications.Height
    End Sub
    ''' <summary>
    ''' On Delete, removes every selected thumbnail along with its PDF page. The loop runs from last
    ''' to first, so removing item i does not shift the indexes still to be visited. Page i + 1 is
    ''' used because thumbnails are zero-based and PDF pages are one-based.
    ''' </summary>
    Private Sub thumbPages_KeyUp(sender As Object, e As KeyEventArgs) Handles thumbPages.KeyUp
        Dim strTags, tmpstrPgRgns As String
        Try
            If e.KeyCode = Keys.Delete Then
                For i = thumbPages.ItemCount - 1 To 0 Step -1
                    If thumbPages.GetItemSelectState(i) Then
                        strTags = thumbPages.GetItemTag(i)
                        If IsNumeric(GetDataKey(strTags, 0, "|")) Then

                        End If
                        GDcurrentPDF.DeletePage(i + 1)

                        thumbPages.RemoveItem(i)


                    End If
                    DocumentChanged = True
                Next
                ' The thumbnail list is redrawn and its selection cleared once all deletions are
                ' done.
                thumbPages.Refresh()
                thumbPages.SelectItem(-1)
            End If

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Builds the name "New" plus the current date as MMddyy, a dash and a counter. It returns the
    ''' first counter from 1 upward whose PDF does not yet exist in ProjectFolder. If names ending
    ''' in -1 and -2 exist, it returns the -3 name. The result has no folder and no extension.
    ''' </summary>
    Private Function GetNewProject() As String
        Dim i As Integer
        Dim FileExist As Boolean
        Dim strNewPath As String
        Dim strNewProject As String
        Dim strDockName As String

        i = 1
        strDockName = "New" & Now.ToString("MMddyy") & "-"
        strNewProject = strDockName & "1"
        strNewPath = ProjectFolder & "\" & strDockName & "1" & ".pdf"
        FileExist = File.Exists(strNewPath)
        Do While FileExist = True

            i = i + 1
            strNewProject = strDockName & i.ToString
            strNewPath = ProjectFolder & "\" & strNewProject & ".pdf"
            FileExist = File.Exists(strNewPath)
        Loop
        GetNewProject = strNewProject
    End Function
    ''' <summary>
    ''' CByte throws OverflowException for any value outside 0 to 255, so each channel argument must
    ''' already be in that range.
    ''' </summary>
    Private Sub SetHomePanelColors(rval As Integer, gval As Integer, bval As Integer)
        Dim colorSelection As Color
        colorSelection = Color.FromArgb(CByte(rval), CByte(gval), CByte(bval))
        exPanelTraining.TitleStyle.BackColor1.Color = colorSelection
        ExPanelNotifications.TitleStyle.BackColor1.Color = colorSelection
    End Sub
    ''' <summary>
    ''' Applies the same RGB color to the thumbnail list's background and to each thumbnail's
    ''' background. The same 0 to 255 limit applies to each argument.
    ''' </summary>
    Private Sub SetBrandColors(rval As Integer, gval As Integer, bval As Integer)
        Dim colorSelection As Color
        colorSelection = Color.FromArgb(CByte(rval), CByte(gval), CByte(bval))
        thumbPages.BackColor = Color.FromArgb(CByte(rval), CByte(gval), CByte(bval))
        thumbPages.ThumbnailBackColor = Color.FromArgb(CByte(rval), CByte(gval), CByte(bval))
    End Sub
    ''' <summary>
    ''' Cleanup runs in this order: close the PDF, release images, dispose both viewers and the PDF
    ''' object, log, then exit. End stops the process immediately after Application.Exit. If any
    ''' step throws, the message is shown and the form stays open.
    ''' </summary>
    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnClose.Click, btnMainExit.Click
        Try
            Dim FoundCaptured As Boolean

            FoundCaptured = False
            GDcurrentPDF.CloseDocument()
            GdPictureDocumentUtilities.ReleaseAllGdPictureImages()
            GdViewerIndexing.Dispose()
            gdviewerminingOverview.Dispose()
            GDcurrentPDF.Dispose()

            WriteLog("Exiting ImageRamp at " & Now.ToShortTimeString, 1)
            Application.Exit()
            End
        Catch ex As Exception
            MsgBox("Exception thrown on exit" & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Sender is late-bound, so Tag is read without a cast. Frame 0 opens nothing, and frame n
    ''' opens TrainingFeeds(n - 1).Link. Any error is ignored.
    ''' </summary>
    Private Sub TilNotifications_click(Sender As Object, e As EventArgs)
        Try
            If Sender.Tag <> "" Then
                Dim tileItem = TryCast(Sender, DotNetBar.Metro.MetroTileItem)
                If Not IsNothing(tileItem) Then
                    Dim index As Integer = tileItem.CurrentFrame
                    If index = 0 Then
                        Return
                    Else
                        Process.Start(TrainingFeeds(index - 1).Link)
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The tile's Tag holds the target passed to Process.Start. An empty Tag does nothing.
    ''' </summary>
    Private Sub TileSpecialOffers_Click(sender As Object, e As EventArgs) Handles TileSpecialOffers.Click
        If sender.Tag <> "" Then
            Process.Start(sender.Tag)
        End If
    End Sub
    Private Sub TileNotifications_Click(sender As Object, e As EventArgs) Handles TileNotifications.Click

    End Sub


    Private Sub PictureBox1_Click(sender As Object, e As EventArgs)
        System.Diagnostics.Process.Start("https://www.lanmerix.com")
    End Sub

    ''' <summary>
    ''' Or sets only the Code39 bit, and And Not clears only that bit, so other checked types
    ''' survive. For example, Code39 Or QRCode with Code39 unchecked leaves just QRCode.
    ''' </summary>
    Private Sub btnCode39_CheckedChanged(sender As Object, e As EventArgs) Handles BC39.CheckedChanged
        If sender.Checked Then
            DocTypeProps.Type = DocTypeProps.Type Or BarCodeType.Code39
        Else
            DocTypeProps.Type = DocTypeProps.Type And Not BarCodeType.Code39
        End If
    End Sub

    ''' <summary>
    ''' Same bit toggle as the other barcode checkboxes, applied to the PDF417 flag.
    ''' </summary>
    Private Sub BCPDF417_CheckedChanged(sender As Object, e As EventArgs) Handles BCPDF417.CheckedChanged
        If BCPDF417.Checked = True Then
            DocTypeProps.Type = DocTypeProps.Type Or BarCodeType.PDF417
        Else
            DocTypeProps.Type = DocTypeProps.Type And Not BarCodeType.PDF417
        End If
    End Sub

    ''' <summary>
    ''' Same bit toggle, applied to the QRCode flag.
    ''' </summary>
    Private Sub bcQRCodes_CheckedChanged(sender As Object, e As EventArgs) Handles bcQRCodes.CheckedChanged
        If bcQRCodes.Checked = True Then
            DocTypeProps.Type = DocTypeProps.Type Or BarCodeType.QRCode
        Else
            DocTypeProps.Type = DocTypeProps.Type And Not BarCodeType.QRCode
        End If
    End Sub

    ''' <summary>
    ''' Same bit toggle, applied to the DataMatrix flag.
    ''' </summary>
    Private Sub bcDataMatrix_CheckedChanged(sender As Object, e As EventArgs) Handles BCDataMatrix.CheckedChanged
        If BCDataMatrix.Checked = True Then
            DocTypeProps.Type = DocTypeProps.Type Or BarCodeType.DataMatrix
        Else
            DocTypeProps.Type = DocTypeProps.Type And Not BarCodeType.DataMatrix
        End If
    End Sub

    ''' <summary>
    ''' Same bit toggle, applied to the UPCA flag.
    ''' </summary>
    Private Sub bcUPC_CheckedChanged(sender As Object, e As EventArgs) Handles bcUPC.CheckedChanged
        If bcUPC.Checked Then
            DocTypeProps.Type = DocTypeProps.Type Or BarCodeType.UPCA
        Else
            DocTypeProps.Type = DocTypeProps.Type And Not BarCodeType.UPCA
        End If
    End Sub

End Class
