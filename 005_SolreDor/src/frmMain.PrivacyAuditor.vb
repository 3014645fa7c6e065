' Drives the privacy-audit, settings and about tabs of the main form, and copies PDF bookmarks
' from one document into another. The two bookmark routines walk a GdPicture bookmark tree depth
' first: they recurse through first-child links and loop over sibling links until the next ID is
' 0. Both add each title to the thumbnail tag of the page the bookmark points at. In the auditor,
' a user node click stores the user name in lblAuditTitle.Tag, and the tile clicks later read that
' name back. Pattern editing switches between Save and Update by the text of one button, which the
' combo and new-pattern handlers set. Status messages pass through WriteDebug, which is gated by
' the session logging level.
Imports System.IO

Imports DevComponents.DotNetBar.Metro
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports IRToken


Imports KellermanSoftware.NETSecureUtilities
Imports nsoftware.CloudStorage
Imports GdPicture14
Imports DevComponents.DotNetBar
Imports DevComponents.AdvTree
Imports System.Windows
Imports DevComponents.DotNetBar.Rendering
Imports DevComponents.DotNetBar.Controls
Imports QlmLicenseLib
Imports System.Drawing.Printing
Imports DevComponents.Editors
Imports System.Data.SqlClient
Imports System.Security.Principal
Imports Microsoft.SharePoint.Client
Imports Microsoft.VisualBasic.FileIO
Imports SoftekBarcodeNet
Imports DevComponents.Editors.DateTimeAdv

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Copies the bookmarks of a source PDF into the current PDF, shifting their page destinations by the pages added
    ''' </summary>
    Private Sub ParseBookmarkstoGDBmrk(ByVal oGdPicturePDF As GdPicture14.GdPicturePDF, ByVal bookmarkID As Integer, ByRef RootID As Integer)
        Dim bookmarkTitle As String = ""
        Dim tempStr As String = ""
        Dim status As GdPicture14.GdPictureStatus
        Dim actionID As Integer
        Dim newActionID As Integer
        ' Holds how many pages the current PDF has beyond the source PDF. A source page pp maps to
        ' pp + PageOffset; for example, 12 current pages and 5 source pages give an offset of 7,
        ' so source page 3 becomes page 10.
        Dim PageOffset As Integer = 0
        ' Collects every library error found during this call and its sibling loop. It is written
        ' once at debug level 0 after the loop ends, so level-0 output is never filtered out.
        Dim message As String = ""

        'since the bookmarks are affected by adding new pages this routine first checks to see if in fact pages have been added.
        'if they have, the original bookmark's page destination is shifted for the amount of new pages

        PageOffset = GDcurrentPDF.GetPageCount - oGdPicturePDF.GetPageCount

        Dim DebugLine As String = ("ParseBookmarkstoGDBMRK" & ":" & bookmarkID.ToString & "," & RootID.ToString)

        Do
            ' Defaults to RootID, so if a bookmark's destination cannot be read, that bookmark is
            ' not copied and its children are attached directly under RootID.
            Dim parentID As Integer = RootID
            bookmarkTitle = oGdPicturePDF.GetBookmarkTitle(bookmarkID)
            actionID = oGdPicturePDF.GetBookmarkActionID(bookmarkID)
            DebugLine = bookmarkTitle & "," & actionID.ToString

            ' GdPicture reports failures through GetStat rather than exceptions, so each call's
            ' status must be read straight after the call, before the next call overwrites it.
            status = oGdPicturePDF.GetStat()
            If status = GdPictureStatus.OK Then
                Dim actionType As GdPicture14.PdfActionType
                actionType = oGdPicturePDF.GetActionType(actionID)
                Dim px As Single = 0
                Dim py As Single = 0
                Dim pw As Single = 0
                Dim ph As Single = 0
                Dim pz As Single = 0
                Dim pdt As GdPicture14.PdfDestinationType = -1
                Dim pp As Integer = -1
                status = oGdPicturePDF.GetActionPageDestination(actionID, pdt, pp, px, py, pw, ph, pz)

                If status = GdPicture14.GdPictureStatus.OK Then
                    Dim newPage As Integer = PageOffset + pp
                    ' The thumbnail list is zero-based while PDF pages are one-based, so the index
                    ' is one less than newPage; with offset 7 and pp 3, newPage is 10 and the
                    ' thumbnail index is 9.
                    Dim pagenumber As Integer = PageOffset + pp - 1
                    tempStr = thumbPages.GetItemTag(pagenumber)
                    ' Titles accumulate in the tag separated by "|", so a page reached by two
                    ' bookmarks ends up tagged "...|first|second".
                    tempStr = tempStr & "|" & bookmarkTitle
                    thumbPages.SetItemTag(pagenumber, tempStr)


                    newActionID = GDcurrentPDF.NewActionGoTo(PdfDestinationType.FitV, newPage, px, pz, ph, pw, pz)
                    ' Each copied bookmark is created under RootID, and the recursion puts its
                    ' children under it, so the source hierarchy is kept in the current PDF.
                    Dim newbookmarkID As Integer = GDcurrentPDF.NewBookmark(RootID, bookmarkTitle)
                    parentID = newbookmarkID
                    GDcurrentDoc.PDF.SetBookmarkAction(newbookmarkID, newActionID)
                    DebugLine = "  NewPageBookmarkID:" & newbookmarkID.ToString
                End If
            End If

            Dim bookmarkNumberOfChilds As Integer
            Dim bookmarkFirstChildID As Integer
            bookmarkNumberOfChilds = oGdPicturePDF.GetBookmarkChildCount(bookmarkID)
            status = oGdPicturePDF.GetStat()
            If (status <> GdPicture14.GdPictureStatus.OK) Then message += "  This error occurs in GetBookMarkChildCount(): status = " + status.ToString() + vbCrLf
            ' Children are copied before the next sibling, which preserves the source order; the
            ' depth of recursion equals the depth of the bookmark tree.
            If (bookmarkNumberOfChilds > 0) Then
                bookmarkFirstChildID = oGdPicturePDF.GetBookmarkFirstChildID(bookmarkID)
                status = oGdPicturePDF.GetStat()
                If status <> GdPicture14.GdPictureStatus.OK Then
                    message += "  This error occurs in GetBookMarkFirstChildID(): status = " + status.ToString() + vbCrLf
                Else
                    ParseBookmarkstoGDBmrk(oGdPicturePDF, bookmarkFirstChildID, parentID)
                End If
            End If

            ' A returned ID of 0 ends the loop. The NoMoreBookmarks status is expected at the last
            ' sibling and is not recorded as an error.
            bookmarkID = oGdPicturePDF.GetBookmarkNextID(bookmarkID)
            DebugLine = "  GetNextID:" & bookmarkID.ToString
            status = oGdPicturePDF.GetStat()
            If status <> GdPicture14.GdPictureStatus.OK AndAlso status <> GdPicture14.GdPictureStatus.NoMoreBookmarks Then message += "  This error occurs in GetBookMarkNextID(): status = " + status.ToString() + vbCrLf
        Loop While bookmarkID <> 0
        If message <> "" Then WriteDebug("  ParseBookmarkstoGDBmrk:" & vbCrLf & message, 0)


    End Sub

    ''' <summary>
    ''' Parses bookmarks into indented tree nodes and tags the thumbnails with the bookmark titles
    ''' </summary>
    Private Sub ParseBookmarks(ByVal oGdPicturePDF As GdPicture14.GdPicturePDF, ByVal bookmarkID As Integer, ByVal level As Integer, ByRef myNode As DevComponents.AdvTree.Node, ByRef message As String)
        ' Unlike the copy routine, this one never shifts pages: PageOffset stays 0, so tags and
        ' thumbnail indexes use the page numbers as they are in this document.
        Dim bookmarkTitle As String = ""
        Dim tempStr As String = ""
        Dim status As GdPicture14.GdPictureStatus
        Dim actionID As Integer
        Dim levelSpace As String
        Dim node, myParentNode As Node
        Dim PageOffset As Integer = 0


        ' Every node created in this call, and in the recursive calls for its children, is added
        ' under this same parent. Depth therefore shows only through the leading spaces put into
        ' each node's text.
        myParentNode = myNode

        Do
            bookmarkTitle = oGdPicturePDF.GetBookmarkTitle(bookmarkID)
            actionID = oGdPicturePDF.GetBookmarkActionID(bookmarkID)
            levelSpace = ""
            status = oGdPicturePDF.GetStat()
            status = oGdPicturePDF.GetStat()
            If status = GdPicture14.GdPictureStatus.OK Then
                ' The loop runs level + 1 times, so level 0 adds three spaces to the message and
                ' two to the node text, while level 2 adds nine and six.
                For i As Integer = 0 To level
                    message = message + "   "
                    levelSpace = levelSpace + "  "
                Next
                message = message + bookmarkTitle & vbCrLf
            Else
                message = message + "  Title: this error occurs - " + status.ToString() + "    Level: " + level.ToString() + vbCrLf
            End If

            node = New DevComponents.AdvTree.Node
            node.Text = levelSpace & bookmarkTitle
            ' The tag first holds the action ID. It is replaced by the page number as a string
            ' only when the destination can be read, so code that reads Tag may find either form.
            node.Tag = oGdPicturePDF.GetBookmarkActionID(bookmarkID)
            node.ImageIndex = 28
            If status = GdPicture14.GdPictureStatus.OK Then
                Dim actionType As GdPicture14.PdfActionType
                actionType = oGdPicturePDF.GetActionType(actionID)
                Dim px As Single = 0
                Dim py As Single = 0
                Dim pw As Single = 0
                Dim ph As Single = 0
                Dim pz As Single = 0
                Dim pdt As GdPicture14.PdfDestinationType = -1
                Dim pp As Integer = -1
                status = oGdPicturePDF.GetActionPageDestination(actionID, pdt, pp, px, py, pw, ph, pz)

                If status = GdPicture14.GdPictureStatus.OK Then
                    node.Tag = (PageOffset + pp).ToString
                    Dim pagenumber As Integer = PageOffset + pp - 1
                    tempStr = thumbPages.GetItemTag(pagenumber)
                    tempStr = tempStr & "|" & bookmarkTitle
                    thumbPages.SetItemTag(pagenumber, tempStr)
                End If
            End If

            ' The node is added even when the title lookup failed, in which case its text is only
            ' the indentation.
            myNode.Nodes.Add(node)


            Dim bookmarkNumberOfChilds As Integer
            Dim bookmarkFirstChildID As Integer
            bookmarkNumberOfChilds = oGdPicturePDF.GetBookmarkChildCount(bookmarkID)
            status = oGdPicturePDF.GetStat()
            If (status <> GdPicture14.GdPictureStatus.OK) Then message += "  This error occurs in GetBookMarkChildCount(): status = " + status.ToString() + vbCrLf
            If (bookmarkNumberOfChilds > 0) Then
                bookmarkFirstChildID = oGdPicturePDF.GetBookmarkFirstChildID(bookmarkID)
                status = oGdPicturePDF.GetStat()
                If status <> GdPicture14.GdPictureStatus.OK Then
                    message += "  This error occurs in GetBookMarkFirstChildID(): status = " + status.ToString() + vbCrLf
                Else
                    ParseBookmarks(oGdPicturePDF, bookmarkFirstChildID, (level + 1), myParentNode, message)
                End If

            End If

            bookmarkID = oGdPicturePDF.GetBookmarkNextID(bookmarkID)
            status = oGdPicturePDF.GetStat()
            If status <> GdPicture14.GdPictureStatus.OK AndAlso status <> GdPicture14.GdPictureStatus.NoMoreBookmarks Then message += "  This error occurs in GetBookMarkNextID(): status = " + status.ToString() + vbCrLf
        Loop While bookmarkID <> 0


    End Sub

    Private Sub CollapseSplitterToMenus()

        ' Simply delegates to CollapseMenuPanel, so both leave the splitter in the same state.
        CollapseMenuPanel()

    End Sub

    Private Sub TabPrivacyAnalysis_Click(sender As Object, e As System.EventArgs) Handles TabPrivacyAnalysis.Click
        Try
            tabMain.SelectedTab = tabAuditor
            CollapseMenuPanel()
            DisableAnimations()
            ' The tab is switched before the tree is filled, so a failure in the fill leaves the
            ' auditor tab shown but empty, with the exception shown in a message box.
            FillNOdeWithPrivacyInfractions(AdvTreeAuditUsers, strPrivacyAuditConn, txtAuditSearch.Text, DateInputAuditor.Value)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub


    Private Sub TabInfo_Click(sender As Object, e As System.EventArgs) Handles RibbonTabAbout.Click
        Try
            tabMain.SelectedTab = TabItemAbout
            scHome.SplitterDistance = 105

            CollapseMenuPanel()


            ' Any exception from switching tabs or from InfoClick is ignored, with no message or
            ' log entry.
            InfoClick()


        Catch ex As Exception

        End Try

    End Sub


    Private Sub ExpandMenuPanel()

        Try
            scMain.Panel1Collapsed = False
            ' Expanding unlocks the splitter, undoing the lock that CollapseMenuPanel sets.
            scMain.SplitterDistance = 430
            scMain.IsSplitterFixed = False
            RepositionTopMenu()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try


    End Sub

    Private Sub CollapseMenuPanel()
        scMain.Panel1Collapsed = True
        scMain.SplitterDistance = 1
        ' Collapse also locks the splitter at distance 1, so the user cannot drag the menu panel
        ' open again until ExpandMenuPanel runs.
        scMain.IsSplitterFixed = True

        RepositionTopMenu()
    End Sub

    Private Sub HideMenuPanel()
        ' Differs from CollapseMenuPanel only in leaving IsSplitterFixed as it was, so a splitter
        ' that was unlocked stays draggable.
        scMain.Panel1Collapsed = True
        scMain.SplitterDistance = 1
        RepositionTopMenu()
    End Sub

    Private Sub tabItemBarcodes_Click(sender As Object, e As System.EventArgs) Handles tabSettingsBarcodes.Click
        TabControlSettings.SelectedTab = tabSettingsBarcodes
    End Sub

    Private Sub tabitemidinspector_Click(sender As Object, e As System.EventArgs) Handles TabSettingsIDInspector.Click
        ' Only the enterprise edition may open this tab; other editions stay on the current tab
        ' and see a warning instead.
        If IRSession.EntEdition Then
            TabControlSettings.SelectedTab = TabSettingsIDInspector
        Else
            popupWarning("Inspection functionality is not enabled for this license.")

        End If
    End Sub

    Private Sub btnSettingsOCR_Click(sender As Object, e As System.EventArgs) Handles TabSettingsOCR.Click
        TabControlSettings.SelectedTab = TabSettingsOCR
        ' Resets the zone selector to the first entry before the test, so each visit to the tab
        ' runs the OCR test against that zone.
        cmbZoneSelector.SelectedIndex = 0

        ProcessOCRTest()
    End Sub

    Private Sub tabitememail_Click(sender As Object, e As System.EventArgs) Handles TabSettingsEmail.Click
        TabControlSettings.SelectedTab = TabSettingsEmail

    End Sub

    Private Sub TabSettings_Click(sender As Object, e As System.EventArgs) Handles RibbonTabSettings.Click
        Dim IsAuthorized As Boolean

        ' Read once before the Try block, and not used by the steps below.
        IsAuthorized = IRSession.Authorized

        Try

            HideMenuPanel()
            DisableAnimations()

            'populate Document Types Page

            reloadCurrentDBDocTypes()
            scHome.SplitterDistance = 105
            tabMain.SelectedTab = TabSettingsRight

            'load up the first Doctype in the list

            If AdvTreeDocTypes.Nodes(0).Nodes.Count > 0 Then
                enableDocTypeEditing(True)

                ' A selection the user made earlier is kept; only when there is none is the first
                ' document type under the root selected and loaded.
                If IsNothing(AdvTreeDocTypes.SelectedNode) Then
                    AdvTreeDocTypes.SelectedNode = AdvTreeDocTypes.Nodes(0).Nodes(0)
                End If
                LoadDocType(AdvTreeDocTypes.SelectedNode.Text)
            End If

            TabControlSettings.SelectedTab = tabSettingsIO


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub NumericUpDown2_ValueChanged(sender As System.Object, e As System.EventArgs) Handles NumericDebugger.ValueChanged
        ' The value is read through late binding on sender, so this handler depends on the control
        ' that raises the event having a value property.
        IRSession.loggingLevel = sender.value
        If IRSession.loggingLevel > 0 Then
            RTBStatus.Visible = True
        Else
            RTBStatus.Visible = False
        End If

    End Sub

    Private Sub WriteDebug(Instring As String, debuglevel As Integer)

        ' A message is kept when its level is at or below the session level, so level-0 messages
        ' are always logged and appended, even when loggingLevel is 0 and RTBStatus is hidden.
        If debuglevel <= IRSession.loggingLevel Then
            ' The session level, not the message's own level, is what gets passed to WriteLog.
            WriteLog(Instring, IRSession.loggingLevel)
            RTBStatus.Text += Instring & vbCrLf


        End If

    End Sub

    Private Sub chkAuditInfractions_CheckedChanged(sender As Object, e As System.EventArgs) Handles chkAuditInfractions.CheckedChanged
        ' Writes straight into the document-type properties on each change, including changes made
        ' by code such as loadprivacyAuditRules.
        DocTypeProps.AuditInfractions = chkAuditInfractions.Checked
    End Sub


    Private Sub btnIdentitySearch_Click(sender As System.Object, e As System.EventArgs) Handles btnIdentitySearch.Click


        ' Runs the same fill as opening the auditor tab, with the current search text and date
        ' filter.
        FillNOdeWithPrivacyInfractions(AdvTreeAuditUsers, strPrivacyAuditConn, txtAuditSearch.Text, DateInputAuditor.Value)

    End Sub

    Private Sub AdvTreeAuditUsers_NodeClick(sender As System.Object, e As DevComponents.AdvTree.TreeNodeMouseEventArgs) Handles AdvTreeAuditUsers.NodeClick
        Try
            ' Node tags start with "User" or "Doc" to mark the node kind; a tag that is not a
            ' string makes the late-bound StartsWith throw, and the Catch then shows a message
            ' box.
            If Not (IsNothing(e.Node.Tag)) Then
                If (e.Node.Tag.StartsWith("User")) Then
                    tabControlAuditor.SelectedTab = tabAuditInfractions

                    Dim strUserName As String = GetDataKey(e.Node.DataKeyString, 0, "|")
                    lblAuditTitle.Text = e.Node.Text
                    ' The user name is stored on the label so that the tile clicks in
                    ' mtEmails_Click can filter the same user's infractions later.
                    lblAuditTitle.Tag = strUserName

                    e.Node.Expand()
                    Dim inSSN As Integer
                    Dim inCCard As Integer
                    Dim inEmail As Integer
                    Dim inDomains As Integer
                    Dim inOthers As Integer

                    ' The five counts are filled by the database call and drive both the tile
                    ' numbers and the tile colours.
                    dbGetPrivacyDetails(ModDB.BrileVanAuditDB, strUserName, inSSN, inCCard, inEmail, inDomains, inOthers)
                    FillAuditTiles(inSSN, inCCard, inEmail, inDomains, inOthers)
                    FillRTBWithDetailInfractions(lvAuditSuspects, strPrivacyAuditConn, lblAuditTitle.Tag, "All")

                ElseIf (e.Node.Tag.startswith("Doc")) Then
                    Dim strDocPath As String

                    ' Doc tags are "|"-separated: field 2 holds the file path and field 3 the
                    ' document GUID. An empty GUID skips the lookup, leaving numInfractionPages at
                    ' 0.
                    strDocPath = GetDataKey(e.Node.Tag, 2, "|")
                    Dim strDocGUID As String
                    strDocGUID = GetDataKey(e.Node.Tag, 3, "|")
                    Dim numInfractionPages As Integer = 0

                    If Not (strDocGUID = "") Then dbGetPrivacyStringsbyGUID(strPrivacyAuditConn, strDocGUID, numInfractionPages)
                    ' The viewer is loaded only when the file exists at that path; otherwise the
                    ' viewer keeps whatever it showed before.
                    If System.IO.File.Exists(strDocPath) Then
                        GdViewerAuditor.DisplayFromFile(strDocPath)
                        For i As Integer = 0 To numInfractionPages - 1
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub mtEmails_Click(sender As Object, e As System.EventArgs) Handles mtSSns.Click, mtCCards.Click, mtEmails.Click, mtURLs.Click, mtOthers.Click
        ' All five tiles share this handler, and each tile's Tag acts as both the label prefix and
        ' the category filter. It relies on a user having been clicked first, because the user
        ' name comes from lblAuditTitle.Tag.
        lblSuspectInfractions.Text = sender.tag & " Suspect Infractions"
        FillRTBWithDetailInfractions(lvAuditSuspects, strPrivacyAuditConn, lblAuditTitle.Tag, sender.tag)

    End Sub

    Private Sub FillAuditTiles(inSSN As Integer, inCCard As Integer, inEmail As Integer, inDomains As Integer, inOthers As Integer)
        mtSSns.Text = "<br/><b><font size=""+8"">" & inSSN.ToString & "</font><br/></b>"
        mtCCards.Text = "<br/><b><font size=""+8"">" & inCCard.ToString & "</font><br/></b>"
        mtEmails.Text = "<br/><b><font size=""+8"">" & inEmail.ToString & "</font><br/></b>"
        mtURLs.Text = "<br/><b><font size=""+8"">" & inDomains.ToString & "</font><br/></b>"
        mtOthers.Text = "<br/><b><font size=""+8"">" & inOthers.ToString & "</font><br/></b>"


        ' A count of exactly zero turns a tile green and any other value turns it magenta; for
        ' example, 3 SSN hits show "3" on a magenta tile.
        If inSSN = 0 Then
            mtSSns.TileColor = eMetroTileColor.Green
        Else
            mtSSns.TileColor = eMetroTileColor.Magenta
        End If
        If inCCard = 0 Then
            mtCCards.TileColor = eMetroTileColor.Green
        Else
            mtCCards.TileColor = eMetroTileColor.Magenta
        End If
        If inEmail = 0 Then
            mtEmails.TileColor = eMetroTileColor.Green
        Else
            mtEmails.TileColor = eMetroTileColor.Magenta
        End If
        If inDomains = 0 Then
            mtURLs.TileColor = eMetroTileColor.Green
        Else
            mtURLs.TileColor = eMetroTileColor.Magenta
        End If
        If inOthers = 0 Then
            mtOthers.TileColor = eMetroTileColor.Green
        Else
            mtOthers.TileColor = eMetroTileColor.Magenta
        End If
    End Sub


    Private Sub loadprivacyAuditRules()
        Dim inAuditInfractions As Integer
        Dim inAuditDetails As Integer
        Dim inControlMethod As Integer

        Try
            dbGetGlobalRestrictions(inAuditInfractions, inAuditDetails, inControlMethod)

            ' The restriction values are integers used as Booleans, so any nonzero value checks
            ' the box. Changing Checked fires the CheckedChanged handlers, which copy the values
            ' into DocTypeProps.
            If inAuditInfractions Then chkAuditInfractions.Checked = True Else chkAuditInfractions.Checked = False
            If inAuditDetails Then chkAuditDetails.Checked = True Else chkAuditDetails.Checked = False
            ' An index outside the combo's range throws; the Catch logs it at level 0 instead of
            ' showing it.
            cmbPrivacyControlMethod.SelectedIndex = inControlMethod

        Catch ex As Exception
            WriteDebug("  loadprivacyAuditRules:" & ex.Message, 0)
        End Try
    End Sub


    Private Sub BtnAUditorNext_Click(sender As Object, e As EventArgs) Handles btnAUditorNext.Click
        GdViewerAuditor.DisplayNextPage()
        ' After any forward move the Previous button is enabled again; only
        ' BtnAuditorPrevious_Click disables it, and only on reaching page 1.
        btnAuditorPrevious.Enabled = True
        btnAuditorPrevious.SymbolColor = Color.White
        btnAuditorPrevious.Refresh()


    End Sub

    Private Sub BtnAuditorPrevious_Click(sender As Object, e As EventArgs) Handles btnAuditorPrevious.Click
        GdViewerAuditor.DisplayPreviousPage()
        If GdViewerAuditor.CurrentPage = 1 Then
            btnAuditorPrevious.Enabled = False
            btnAuditorPrevious.SymbolColor = Color.LightGray
        End If
    End Sub

    Private Sub LvAuditSuspects_ItemSelectionChanged(sender As Object, e As ListViewItemSelectionChangedEventArgs) Handles lvAuditSuspects.ItemSelectionChanged
        Try

            If lvAuditSuspects.SelectedItems.Count > 0 Then
                Dim lvi As ListViewItem = lvAuditSuspects.SelectedItems(0)
                Dim rtfText As String = lvi.Text

                ' Column 2 of each suspect row holds its page number; text that is not numeric
                ' makes CInt throw, and the Catch shows a message box.
                Dim rtfPage As Integer = CInt(lvi.SubItems(2).Text)

            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub BtnNewPatternCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnNewPatternCancel.Click


        btnPrivacySaveNewPattern.Visible = True
        gboxIDentitySettings.Visible = True
        ' The feature flags are And-ed with 8 and the result is converted to Boolean, so the box
        ' shows whenever that bit is set.
        gboxPrivAuditor.Visible = IRSession.featureSet1 And 8
        gBoxTargetDatabase.Visible = IRSession.featureSet1 And 8

    End Sub


    Private Sub btnPrivacySaveNewPattern_Click(sender As System.Object, e As System.EventArgs) Handles btnPrivacySaveNewPattern.Click

        gboxIDentitySettings.Visible = True
        grpPrivacyPattern.Visible = True
        gBoxTargetDatabase.Visible = IRSession.featureSet1 And 8

        ' The button's text selects the mode: "Save" is set by ButtonX2_Click for a new pattern
        ' and "Update" by ComboPatterns_SelectedValueChanged for an existing one.
        If btnPrivacySaveNewPattern.Text = "Save" Then
            ' A new pattern needs both a name and a script; either one missing exits before
            ' anything is stored and leaves the fields as typed.
            If txtPrivacyName.Text = "" Then
                ToastNotification.Show(Me, "Please enter a new Privacy Pattern nName.",
                                      My.Resources._513_light_bulb, 3000,
                                       eToastGlowColor.Green,
                                       eToastPosition.BottomCenter)

                Exit Sub
            End If

            If txtPrivacyScript.Text = "" Then
                ToastNotification.Show(Me, "Please enter a valid Privacy Pattern Script.",
                                      My.Resources._513_light_bulb, 3000,
                                       eToastGlowColor.Green,
                                       eToastPosition.BottomCenter)

                Exit Sub
            End If
            DBAddPrivacyScript(txtPrivacyName.Text, cmbPrivacyWorkflow.Text, txtPrivacyDescription.Text, txtPrivacyScript.Text, chkPrivacyActive.Checked, chkPrivacyVisible.Checked, cmbPrivacyMasking.Text)
            dbBuildPrivacyUI(gboxIDentitySettings, cmbPrivacyWorkflow.Text)
        ElseIf btnPrivacySaveNewPattern.Text = "Update" Then


            ' The combo text names the stored pattern to change, while txtPrivacyName carries its
            ' possibly new name, so a pattern can be renamed through Update.
            DBUpdatePrivacyScript(ComboPatterns.Text, txtPrivacyName.Text, txtPrivacyDescription.Text, txtPrivacyScript.Text, chkPrivacyActive.Checked, chkPrivacyVisible.Checked, cmbPrivacyMasking.Text)
            dbBuildPrivacyUI(gboxIDentitySettings, cmbPrivacyWorkflow.Text)

        End If


        ' Clearing and locking the editor runs after both modes, and also when the button text
        ' matches neither mode, in which case nothing is stored.
        txtPrivacyName.Enabled = False
        txtPrivacyScript.Enabled = False
        txtPrivacyDescription.Enabled = False
        txtPrivacyName.Text = ""
        txtPrivacyScript.Text = ""
        txtPrivacyDescription.Text = ""


    End Sub


    Private Sub btnNewPrivacyPattern_Click(sender As System.Object, e As System.EventArgs) Handles btnNewPrivacyPattern.Click


        ' Freemium sessions are stopped before any of the pattern editor is shown.
        If IRSession.isFreemium() Then
            popupFreemium("This feature is only available with licensed versions of " & Application.ProductName)
            Exit Sub
        End If


        grpPrivacyPattern.Visible = True
        gBoxTargetDatabase.Visible = False
        gboxPrivAuditor.Visible = False
        ComboPatterns.Enabled = True

        Dim numPatterns As Integer = ComboPatterns.Items.Count
        txtPrivacyName.Enabled = False
        txtPrivacyScript.Enabled = False
        txtPrivacyDescription.Enabled = False

        Dim child As DevComponents.DotNetBar.Controls.CheckBoxX

        For Each child In gboxIDentitySettings.Controls

        Next


    End Sub


    Private Sub ComboPatterns_SelectedValueChanged(sender As System.Object, e As System.EventArgs) Handles ComboPatterns.SelectedValueChanged
        Dim selectedText As String = sender.text

        ' The editor fields and the two check boxes are handed to the lookup so that it can fill
        ' them with the stored pattern named by the selected text.
        dbGetPrivacyData(selectedText, txtPrivacyName.Text, txtPrivacyDescription.Text, cmbPrivacyMasking.Text,
                         txtPrivacyScript.Text, chkPrivacyActive, chkPrivacyVisible)


        ' Picking an existing pattern switches the save button to Update mode and unlocks the
        ' editor fields.
        btnPrivacySaveNewPattern.Text = "Update"
        txtPrivacyName.Enabled = True
        txtPrivacyScript.Enabled = True
        txtPrivacyDescription.Enabled = True

    End Sub


    Private Sub ButtonX2_Click(sender As System.Object, e As System.EventArgs) Handles btnNewRedactionPattern.Click
        ComboPatterns.Text = "<New Pattern>"
        ComboPatterns.Enabled = False
        ' Clearing the selection may raise SelectedValueChanged, which sets the button to Update.
        ' The button text is therefore set to Save only at the end, so that it wins.
        ComboPatterns.SelectedIndex = -1
        txtPrivacyName.Text = ""
        txtPrivacyName.Enabled = True
        txtPrivacyScript.Enabled = True
        txtPrivacyDescription.Enabled = True
        txtPrivacyDescription.Text = ""
        txtPrivacyScript.Text = ""
        chkPrivacyActive.Checked = True
        chkPrivacyVisible.Checked = True
        btnPrivacySaveNewPattern.Text = "Save"

    End Sub

    Private Sub SetOCRProperties()

        ' Copies each OCR option one to one; note that AutoRotate comes from OCRAutoRotate and
        ' OCRisOther comes from OCRisOthers.
        IRServices.OCRSpecialChars = OCRSettings.OCRSpecialChars
        IRServices.OCRDespeckle = OCRSettings.OCRDespeckle
        IRServices.OCRisNumeric = OCRSettings.OCRisNumeric
        IRServices.OCRisUpper = OCRSettings.OCRisUpper
        IRServices.OCRisLower = OCRSettings.OCRisLower
        IRServices.AutoRotate = OCRSettings.OCRAutoRotate
        IRServices.OCRisOther = OCRSettings.OCRisOthers
        IRServices.OCRRemoveGridLines = OCRSettings.OCRRemoveGridLines
        IRServices.OCRRemUnderlines = OCRSettings.OCRRemUnderlines
        IRServices.OCRThickenCharacters = OCRSettings.OCRThickenCharacters

    End Sub

    Private Sub TxtBookmarkLayout_TextChanged(sender As Object, e As EventArgs) Handles txtBookmarkLayout.TextChanged
        ' Every keystroke writes the whole layout text into the document-type properties.
        DocTypeProps.bookmarkLayout = txtBookmarkLayout.Text
    End Sub

    Private Sub ChkControlPrivacyInfractionOutput_CheckedChanged(sender As Object, e As EventArgs) Handles chkControlPrivacyInfractionOutput.CheckedChanged
        IRSession.controlPrivacyInfractions = chkControlPrivacyInfractionOutput.Checked
    End Sub

    Private Sub ChkAuditDetails_CheckedChanged(sender As Object, e As EventArgs) Handles chkAuditDetails.CheckedChanged
        DocTypeProps.AuditDetails = chkAuditDetails.Checked
    End Sub


    Private Sub BtnScriptDelete_Click(sender As System.Object, e As System.EventArgs) Handles btnScriptDelete.Click


        ' The combo text names the script to delete, so it must be read before the fields are
        ' cleared below. The UI and the pattern list are then rebuilt so that the deleted entry
        ' disappears from both.
        oadbDeleteScript(ComboPatterns.Text)
        dbBuildPrivacyUI(gboxIDentitySettings, cmbPrivacyWorkflow.Text)
        dbGetPrivacyStrings(ComboPatterns, cmbPrivacyWorkflow.Text)
        txtPrivacyName.Text = ""
        txtPrivacyScript.Text = ""
        ComboPatterns.Text = ""
        txtPrivacyDescription.Text = ""

    End Sub

    Private Sub BTNUsersManual_Click(sender As Object, e As EventArgs) Handles btnUsersManual.Click

        Try


            ' The manual is expected beside the executable. A missing file or viewer error is
            ' shown in a message box.
            Process.Start(Application.StartupPath & "\EldaDorBatch9Manual.pdf")


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub






End Class
