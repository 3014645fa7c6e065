' Handles the privacy auditor and settings screens of the main form, along with two recursive
' walkers over a PDF bookmark outline. ParseBookmarkstoGDBmrk copies a source outline into the
' output document held in GDcurrentPDF and shifts each page target by the difference in page
' counts. ParseBookmarks builds AdvTree nodes and a text listing from an outline. For bookmarks
' whose destination can be read, both walkers append the title to the tag of the matching
' thumbnail in thumbPages. Ribbon and tab handlers switch tabs and collapse or hide the left menu
' panel through scMain, and the audit handlers fill five count tiles and a suspects list for the
' chosen user.
Imports System.IO
Imports System.Drawing.Imaging
Imports GdPicture14

Imports DevComponents.DotNetBar.SuperGrid.Style
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Metro

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Walks one sibling chain of the source outline, starting at bookmarkID. Each readable entry
    ''' is recreated in GDcurrentPDF under RootID, and the walker recurses into its children with
    ''' the new bookmark as their parent. Status errors are collected in msglog and written once at
    ''' the end, so a partly broken outline is still copied as far as the calls allow.
    ''' </summary>
    Private Sub ParseBookmarkstoGDBmrk(ByVal oGdPicturePDF As GdPicturePDF, bookmarkID As Integer, ByRef RootID As Integer)
        'iterates through the existing bookmark structure of the pdf, reconstructing new tables of contents referenced to the current output file from BrileVan.
        Dim sBookmarkTitle As String = ""
        Dim sIndent As String = ""
        Dim status As GdPictureStatus = GdPictureStatus.OK
        Dim actionID As Integer
        Dim pageOffset As Integer
        Dim m_msgFunctionName, msglog As String

        ' pageOffset is then set to the output page count minus the source page count, which fits
        ' when the source pages were just appended to the end of the output. Example: an output of
        ' 12 pages and a source of 5 give an offset of 7, so source page 1 points to output page
        ' 8.
        pageOffset = 0
        msglog = ""

        'This function operates differently than the GdViewer equivalent because we are dealing with actively being able to look into the
        'outputFile for the page number. You can not do that because it actually has the script values in it instead of dereferenced page numbers..
        '..maybe someday we will extend this function to allow that. For now the page offsets between the original pdf and the one that is
        'current being generated are masked to alow the bookmark to point to the proper page in the output pdf.

        pageOffset = GDcurrentPDF.GetPageCount - oGdPicturePDF.GetPageCount   'difference between old in and out when this function is invoked.

        m_msgFunctionName = "ParseBookmarkstoGDMRK:" & bookmarkID.ToString & "," & RootID.ToString

        ' Each pass handles one sibling, and the loop ends only when GetBookmarkNextID gives 0.
        Do 'Loop forever in the bookmarks
            ' parentID starts as RootID, so when this bookmark's destination cannot be read, its
            ' children are attached to RootID instead of to a new entry.
            Dim parentID As Integer = RootID
            sBookmarkTitle = oGdPicturePDF.GetBookmarkTitle(bookmarkID)

            actionID = oGdPicturePDF.GetBookmarkActionID(bookmarkID)

            sIndent = ""

            m_msgFunctionName = sBookmarkTitle & "," & actionID.ToString
            ' GetStat reports the status of the last library call, here the action lookup; on
            ' failure no output bookmark is made, but the children and siblings are still walked.
            status = oGdPicturePDF.GetStat
            If status = GdPictureStatus.OK Then
                Dim actionType As PdfActionType = oGdPicturePDF.GetActionType(actionID)
                Dim top As Single = 0
                Dim left As Single = 0
                Dim right As Single = 0
                Dim bottom As Single = 0
                Dim zoom As Single = 0
                Dim pageDestinationType As PdfDestinationType = CType(-1, PdfDestinationType)
                Dim pageIndex As Integer = -1
                ' The destination values come back through ByRef arguments. Only pageIndex and
                ' zoom are used: the new action is rebuilt as an XYZ target at 0,0 with the source
                ' zoom.
                status = oGdPicturePDF.GetActionPageDestination(actionID, pageDestinationType, pageIndex, left, bottom, right, top, zoom)
                If status = GdPictureStatus.OK Then
                    Dim DestinationPage As Integer = pageOffset + pageIndex
                    ' The thumbnail item index counts from 0 while the page number counts from 1,
                    ' so output page 8 maps to thumbnail item 7.
                    Dim SourcePage As Integer = pageOffset + pageIndex - 1
                    Dim myTag As String = CType(thumbPages.GetItemTag(SourcePage), String)

                    ' Titles pile up on the thumbnail tag with a "|" before each one. An empty or
                    ' Nothing tag becomes "|Intro", and a second bookmark on the same page gives
                    ' "|Intro|Scope".
                    myTag = myTag & "|" & sBookmarkTitle
                    thumbPages.SetItemTag(SourcePage, myTag)
                    'OK lets fix this bookmark up in the output pane
                    actionID = GDcurrentPDF.NewActionGoTo(PdfDestinationType.PdfDestinationXYZ, DestinationPage, 0, 0, 0, 0, zoom)
                    ' Each bookmark is created under RootID and its children under it, so the
                    ' output outline keeps the source levels.
                    Dim bookmarkID2 As Integer = GDcurrentPDF.NewBookmark(RootID, sBookmarkTitle)
                    parentID = bookmarkID2
                    GDcurrentPDF.SetBookmarkAction(bookmarkID2, actionID)
                    m_msgFunctionName = "  NewPageBookmarkID:" & bookmarkID2.ToString
                End If
            Else
            End If

            Dim Count As Integer
            Dim newBookMarkID As Integer

            ' An error from the child count is logged, but Count is still tested, so a failed call
            ' simply skips the children when it returns 0.
            Count = oGdPicturePDF.GetBookmarkChildCount(bookmarkID)
            status = oGdPicturePDF.GetStat
            If status <> GdPictureStatus.OK Then
                msglog = msglog + "  " + "This error occurs in GetBookMarkChildCount(): status = " + status.ToString() + vbCrLf
            End If
            If Count > 0 Then
                newBookMarkID = oGdPicturePDF.GetBookmarkFirstChildID(bookmarkID)
                status = oGdPicturePDF.GetStat
                If status <> GdPictureStatus.OK Then
                    msglog = msglog + "  " + "This error occurs in GetBookMarkFirstChildID(): status = " + status.ToString() + vbCrLf
                Else

                    ' parentID is the new output bookmark when one was made, so the children land
                    ' one level below it. The recursion does not reassign it.
                    ParseBookmarkstoGDBmrk(oGdPicturePDF, newBookMarkID, parentID)
                End If
            End If

            bookmarkID = oGdPicturePDF.GetBookmarkNextID(bookmarkID)
            m_msgFunctionName = "  GetNextID:" & bookmarkID.ToString
            status = oGdPicturePDF.GetStat
            ' PropertyNotFound is not logged here. The loop relies on a next ID of 0 to stop.
            If (status <> GdPictureStatus.OK) AndAlso status <> GdPictureStatus.PropertyNotFound Then
                msglog = msglog + "  " + "This error occurs in GetBookMarkNextID(): status = " + status.ToString() + vbCrLf
            End If
            'If no next ID then exit function (and do not call it recusively)
            If bookmarkID = 0 Then Exit Do
        Loop
        ' The log is written only if some call reported an error. Level 0 passes WriteDebug at any
        ' logging level of 0 or more.
        If msglog <> "" Then WriteDebug("  ParseBookmarkstoGDBmrk:" & vbCrLf & msglog, 0)

    End Sub

    ''' <summary>
    ''' Lists an outline for display. Each bookmark becomes an AdvTree node added to myNode, and its
    ''' title is appended to message with three spaces per level plus three, so level 0 gets 3
    ''' spaces and level 2 gets 9. message is ByRef and builds up across every recursive call,
    ''' including the error lines.
    ''' </summary>
    Private Sub ParseBookmarks(ByVal oGdPicturePDF As GdPicturePDF, bookmarkID As Integer, level As Integer, ByRef myNode As DevComponents.AdvTree.Node, ByRef message As String)
        Dim sBookmarkTitle As String = ""
        Dim sIndent As String = ""
        Dim status As GdPictureStatus = GdPictureStatus.OK
        Dim newNode As DevComponents.AdvTree.Node
        Dim CurrentNode As DevComponents.AdvTree.Node
        CurrentNode = myNode
        Dim actionID As Integer
        Dim indent As Integer
        Dim pageOffset As Integer

        ' pageOffset stays 0 here, so node tags and thumbnail items use the source page numbers
        ' unchanged.
        pageOffset = 0

        Do 'Loop forever in the bookmarks
            sBookmarkTitle = oGdPicturePDF.GetBookmarkTitle(bookmarkID)

            actionID = oGdPicturePDF.GetBookmarkActionID(bookmarkID)

            sIndent = ""
            ' This status belongs to GetBookmarkActionID and decides whether the title is listed
            ' or an error line is written instead.
            status = oGdPicturePDF.GetStat
            status = oGdPicturePDF.GetStat
            If status = GdPictureStatus.OK Then
                ' The loop runs level + 1 times, so node text gets two spaces per step, for
                ' example 4 spaces at level 1.
                For indent = 0 To level
                    message = message + "   "
                    sIndent = sIndent + "  "
                Next
                message = message + sBookmarkTitle & vbNewLine
            Else
                message = message + "  " + "Title: this error occurs - " + status.ToString() + _
                    "    " + "Level: " + level.ToString() + vbCrLf
            End If
            newNode = New DevComponents.AdvTree.Node
            newNode.Text = sIndent & sBookmarkTitle
            ' The tag first holds the action ID as an Integer. It is replaced with the page number
            ' as a string when the destination can be read.
            newNode.Tag = oGdPicturePDF.GetBookmarkActionID(bookmarkID)
            newNode.ImageIndex = 28

            If status = GdPictureStatus.OK Then
                Dim actionType As PdfActionType = oGdPicturePDF.GetActionType(actionID)
                Dim top As Single = 0
                Dim left As Single = 0
                Dim right As Single = 0
                Dim bottom As Single = 0
                Dim zoom As Single = 0
                Dim pageDestinationType As PdfDestinationType = CType(-1, PdfDestinationType)
                Dim pageIndex As Integer = -1
                status = oGdPicturePDF.GetActionPageDestination(actionID, pageDestinationType, pageIndex, left, bottom, right, top, zoom)
                If status = GdPictureStatus.OK Then
                    newNode.Tag = (pageOffset + pageIndex).ToString
                    Dim myTag As String = CType(thumbPages.GetItemTag(pageOffset + pageIndex - 1), String)
                    myTag = myTag & "|" & sBookmarkTitle
                    thumbPages.SetItemTag(pageOffset + pageIndex - 1, myTag)
                End If
            Else

            End If
            ' The node is added even when its title or destination failed, so every bookmark in
            ' the chain shows up in the tree.
            myNode.Nodes.Add(newNode)
            Dim Count As Integer
            Dim newBookMarkID As Integer

            Count = oGdPicturePDF.GetBookmarkChildCount(bookmarkID)
            status = oGdPicturePDF.GetStat
            If status <> GdPictureStatus.OK Then
                message = message + "  " + "This error occurs in GetBookMarkChildCount(): status = " + status.ToString() + vbCrLf
            End If
            If Count > 0 Then
                newBookMarkID = oGdPicturePDF.GetBookmarkFirstChildID(bookmarkID)
                status = oGdPicturePDF.GetStat
                If status <> GdPictureStatus.OK Then
                    message = message + "  " + "This error occurs in GetBookMarkFirstChildID(): status = " + status.ToString() + vbCrLf
                Else

                    ' CurrentNode is myNode, so child entries join the same node collection as
                    ' their parent and show their depth only through the text indent.
                    ParseBookmarks(oGdPicturePDF, newBookMarkID, level + 1, CurrentNode, message)
                End If
            End If

            bookmarkID = oGdPicturePDF.GetBookmarkNextID(bookmarkID)
            status = oGdPicturePDF.GetStat
            If (status <> GdPictureStatus.OK) AndAlso _
                status <> GdPictureStatus.PropertyNotFound Then
                message = message + "  " + "This error occurs in GetBookMarkNextID(): status = " + status.ToString() + vbCrLf
            End If
            'If no next ID then exit function (and do not call it recusively)
            If level = 0 Then

            End If
            If bookmarkID = 0 Then Exit Do
        Loop
    End Sub

    Private Sub CollapseSplitterToMenus()
        CollapseMenuPanel()
    End Sub

    ''' <summary>
    ''' Shows the auditor tab with the menu collapsed, then fills the user tree using the current
    ''' search text and date. Any failure is shown in a message box.
    ''' </summary>
    Private Sub TabPrivacyAnalysis_Click(sender As Object, e As EventArgs) Handles TabPrivacyAnalysis.Click
        Try
            tabMain.SelectedTab = tabAuditor
            CollapseMenuPanel()
            DisableAnimations()
            FillNOdeWithPrivacyInfractions(AdvTreeAuditUsers, strPrivacyAuditConn, txtAuditSearch.Text, DateInputAuditor.Value)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Exceptions here are caught and dropped, so a failure in InfoClick leaves the About tab shown
    ''' with no message.
    ''' </summary>
    Private Sub TabInfo_Click(sender As Object, e As EventArgs) Handles RibbonTabAbout.Click
        Try
            tabMain.SelectedTab = TabItemAbout
            scHome.SplitterDistance = 105

            CollapseMenuPanel()
            InfoClick()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Opens the menu panel at a width of 430 and lets the user drag the splitter.
    ''' RepositionTopMenu runs after the layout change so the top menu follows the new panel size.
    ''' </summary>
    Private Sub ExpandMenuPanel()
        Try
            scMain.Panel1Collapsed = False
            scMain.SplitterDistance = 430
            scMain.IsSplitterFixed = False
            RepositionTopMenu()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the menu panel and locks the splitter so it cannot be dragged back open.
    ''' </summary>
    Private Sub CollapseMenuPanel()
        scMain.Panel1Collapsed = True
        scMain.SplitterDistance = 1
        scMain.IsSplitterFixed = True
        RepositionTopMenu()
    End Sub

    ''' <summary>
    ''' Same as CollapseMenuPanel except that IsSplitterFixed is left as it was, so the splitter
    ''' stays movable if ExpandMenuPanel unlocked it earlier.
    ''' </summary>
    Private Sub HideMenuPanel()
        scMain.Panel1Collapsed = True
        scMain.SplitterDistance = 1
        RepositionTopMenu()
    End Sub

    Private Sub tabItemBarcodes_Click(sender As Object, e As EventArgs) Handles tabSettingsBarcodes.Click
        Dim isSelected As Boolean
        isSelected = True
        TabControlSettings.SelectedTab = tabSettingsBarcodes
    End Sub

    ''' <summary>
    ''' The ID inspector page opens only for the enterprise edition; otherwise a warning is shown
    ''' and the current page stays.
    ''' </summary>
    Private Sub tabitemidinspector_Click(sender As Object, e As EventArgs) Handles TabSettingsIDInspector.Click
        If IRSession.EntEdition Then
            TabControlSettings.SelectedTab = TabSettingsIDInspector
        Else
            popupWarning("Inspection functionality is not enabled for this license.")
        End If
    End Sub

    ''' <summary>
    ''' Opening the OCR page also resets the zone selector to its first entry and runs an OCR test
    ''' at once.
    ''' </summary>
    Private Sub btnSettingsOCR_Click(sender As Object, e As EventArgs) Handles TabSettingsOCR.Click
        TabControlSettings.SelectedTab = TabSettingsOCR
        cmbZoneSelector.SelectedIndex = 0
        ProcessOCRTest()
    End Sub

    Private Sub tabitememail_Click(sender As Object, e As EventArgs) Handles TabSettingsEmail.Click
        TabControlSettings.SelectedTab = TabSettingsEmail

    End Sub

    ''' <summary>
    ''' Hides the menu panel and reloads the doc types before the settings tab is shown, so the doc
    ''' type tree reflects the database.
    ''' </summary>
    Private Sub TabSettings_Click(sender As Object, e As EventArgs) Handles RibbonTabSettings.Click
        If IRSession.Authorized = False Then
        End If
        Try
            HideMenuPanel()
            DisableAnimations()

            reloadCurrentDBDocTypes()

            'We need to see if there are any docTypes and fill it with the top one if none selected
            scHome.SplitterDistance = 105

            tabMain.SelectedTab = TabSettingsRight
            ' Nodes(0) is taken as the root of the doc type list. If it is missing, the exception
            ' is shown and the IO settings page is not selected. The first doc type is picked
            ' only when nothing is selected, so an earlier choice is kept.
            If AdvTreeDocTypes.Nodes(0).Nodes.Count > 0 Then
                enableDocTypeEditing(True)
                If IsNothing(AdvTreeDocTypes.SelectedNode) Then AdvTreeDocTypes.SelectedNode = AdvTreeDocTypes.Nodes(0).Nodes(0)
                LoadDocType(AdvTreeDocTypes.SelectedNode.Text)
            End If
            TabControlSettings.SelectedTab = tabSettingsIO
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The value is read late-bound from sender. The status box is shown only when the logging
    ''' level is above 0.
    ''' </summary>
    Private Sub NumericUpDown2_ValueChanged(sender As Object, e As EventArgs) Handles NumericDebugger.ValueChanged

        IRSession.loggingLevel = sender.value
        If IRSession.loggingLevel > 0 Then
            RTBStatus.Visible = True
        Else
            RTBStatus.Visible = False
        End If
    End Sub


    ''' <summary>
    ''' A message is kept only when its debuglevel is at or below the session logging level. For
    ''' example, at level 0 only level 0 messages pass. WriteLog receives the session level, not
    ''' debuglevel, and the status box gets the text plus a new line.
    ''' </summary>
    Private Sub WriteDebug(ByVal Instring As String, debuglevel As Integer)
        If debuglevel <= IRSession.loggingLevel Then
            WriteLog(Instring, IRSession.loggingLevel)
            RTBStatus.Text = RTBStatus.Text & Instring & vbNewLine
        End If
    End Sub


    Private Sub chkAuditInfractions_CheckedChanged(sender As Object, e As EventArgs) Handles chkAuditInfractions.CheckedChanged

        DocTypeProps.AuditInfractions = chkAuditInfractions.Checked


    End Sub

    Private Sub btnIdentitySearch_Click(sender As Object, e As EventArgs) Handles btnIdentitySearch.Click
        FillNOdeWithPrivacyInfractions(AdvTreeAuditUsers, strPrivacyAuditConn, txtAuditSearch.Text, DateInputAuditor.Value)
    End Sub

    ''' <summary>
    ''' Node tags starting with "User" open the dashboard for that user, and tags starting with
    ''' "Doc" show the document. StartsWith is late-bound, so a tag that is not a string raises an
    ''' exception, which is shown in a message box.
    ''' </summary>
    Private Sub AdvTreeAuditUsers_NodeClick(sender As Object, e As DevComponents.AdvTree.TreeNodeMouseEventArgs) Handles AdvTreeAuditUsers.NodeClick
        Try

            If Not IsNothing(e.Node.Tag) Then
                If e.Node.Tag.StartsWith("User") Then
                    'build dashboards
                    tabControlAuditor.SelectedTab = tabAuditInfractions


                    Dim myPrivacyAuditUserID As String
                    ' The user ID is the first "|" field of the node's DataKeyString, as
                    ' GetDataKey counts fields. It is kept in lblAuditTitle.Tag for the tile
                    ' handlers.
                    myPrivacyAuditUserID = GetDataKey(e.Node.DataKeyString, 0, "|")
                    lblAuditTitle.Text = e.Node.Text
                    lblAuditTitle.Tag = myPrivacyAuditUserID
                    e.Node.Expand()
                    Dim inSSN As Integer, inCCard As Integer, intEmail As Integer, inDomains As Integer, inOthers As Integer
                    ' The five counts come back through ByRef arguments and drive both the tiles
                    ' and the initial "All" suspects list.
                    dbGetPrivacyDetails(BrileVanAuditDB, myPrivacyAuditUserID, inSSN, inCCard, intEmail, inDomains, inOthers)
                    FillAuditTiles(inSSN, inCCard, intEmail, inDomains, inOthers)
                    FillRTBWithDetailInfractions(lvAuditSuspects, strPrivacyAuditConn, lblAuditTitle.Tag, "All")
                ElseIf e.Node.Tag.startswith("Doc") Then
                    ' The document path and match GUID are fields 2 and 3 of the "|"-separated
                    ' tag, as GetDataKey counts them.
                    Dim docname As String = GetDataKey(e.Node.Tag, 2, "|")
                    Dim strIDGuid As String = GetDataKey(e.Node.Tag, 3, "|")
                    Dim IRMatchStringID() As String
                    Dim IRMatchStrings As Integer = 0
                    Dim InItem As Integer = 1
                    ' The match strings are fetched only when a GUID is present; otherwise
                    ' IRMatchStrings stays 0.
                    If strIDGuid <> "" Then IRMatchStringID = dbGetPrivacyStringsbyGUID(strPrivacyAuditConn, strIDGuid, IRMatchStrings)

                    ' The viewer loads the document only if the path exists on disk; otherwise the
                    ' click does nothing further.
                    If File.Exists(docname) Then
                        GdViewerAuditor.DisplayFromFile(docname)
                        For i As Integer = 0 To IRMatchStrings - 1
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' One handler serves all five tiles. Each tile's Tag supplies the category name used in the
    ''' label and as the filter. The user comes from lblAuditTitle.Tag, which the user node click
    ''' sets.
    ''' </summary>
    Private Sub mtEmails_Click(sender As Object, e As EventArgs) Handles mtSSns.Click, mtCCards.Click, mtEmails.Click, mtURLs.Click, mtOthers.Click
        lblSuspectInfractions.Text = sender.tag & " Suspect Infractions"

        FillRTBWithDetailInfractions(lvAuditSuspects, strPrivacyAuditConn, lblAuditTitle.Tag, sender.tag)


    End Sub

    ''' <summary>
    ''' Each tile shows its count in large markup, green when the count is 0 and crimson otherwise.
    ''' For example, inSSN = 3 shows "3" on a crimson tile.
    ''' </summary>
    Private Sub FillAuditTiles(inSSN As Integer, inCCard As Integer, inEmail As Integer, inDomains As Integer, inOthers As Integer)
        mtSSns.Text = "<br/><b><font size=""+8"">" & inSSN.ToString & "</font><br/></b>"
        mtCCards.Text = "<br/><b><font size=""+8"">" & inCCard.ToString & "</font><br/></b>"
        mtEmails.Text = "<br/><b><font size=""+8"">" & inEmail.ToString & "</font><br/></b>"
        mtURLs.Text = "<br/><b><font size=""+8"">" & inDomains.ToString & "</font><br/></b>"
        mtOthers.Text = "<br/><b><font size=""+8"">" & inOthers.ToString & "</font><br/></b>"
        If inSSN = 0 Then
            mtSSns.TileColor = eMetroTileColor.LimeGreen
        Else
            mtSSns.TileColor = eMetroTileColor.Crimson
        End If
        If inCCard = 0 Then
            mtCCards.TileColor = eMetroTileColor.LimeGreen
        Else
            mtCCards.TileColor = eMetroTileColor.Crimson
        End If
        If inEmail = 0 Then
            mtEmails.TileColor = eMetroTileColor.LimeGreen
        Else
            mtEmails.TileColor = eMetroTileColor.Crimson
        End If
        If inDomains = 0 Then
            mtURLs.TileColor = eMetroTileColor.LimeGreen
        Else
            mtURLs.TileColor = eMetroTileColor.Crimson
        End If
        If inOthers = 0 Then
            mtOthers.TileColor = eMetroTileColor.LimeGreen
        Else
            mtOthers.TileColor = eMetroTileColor.Crimson
        End If

    End Sub

    Private Sub loadprivacyAuditRules()
        Try
            Dim ValExists As Integer, ValDetails As Integer, ValControl As Integer
            dbGetGlobalRestrictions(ValExists, ValDetails, ValControl)
            ' ValExists and ValDetails are Integers tested as Booleans, so any nonzero value
            ' checks the box.
            If ValExists Then
                chkAuditInfractions.Checked = True

            Else
                chkAuditInfractions.Checked = False
            End If
            If ValDetails Then
                chkAuditDetails.Checked = True

            Else
                chkAuditDetails.Checked = False
            End If
            ' ValControl is used directly as a list index. A value outside the combo's items
            ' throws, and the exception is logged at level 0 rather than shown.
            cmbPrivacyControlMethod.SelectedIndex = ValControl
        Catch ex As Exception
            WriteDebug("  loadprivacyAuditRules:" & ex.Message, 0)
        End Try

    End Sub

    ''' <summary>
    ''' Moving forward always re-enables the Previous button and restores its white symbol.
    ''' </summary>
    Private Sub BtnAUditorNext_Click(sender As Object, e As EventArgs) Handles btnAUditorNext.Click
        Me.GdViewerAuditor.DisplayNextPage()
        btnAuditorPrevious.Enabled = True
        btnAuditorPrevious.SymbolColor = Color.White
        btnAuditorPrevious.Refresh()
    End Sub

    Private Sub BtnAuditorPrevious_Click(sender As Object, e As EventArgs) Handles btnAuditorPrevious.Click
        Me.GdViewerAuditor.DisplayPreviousPage()
        ' Previous disables itself and greys out only on reaching page 1.
        If Me.GdViewerAuditor.CurrentPage = 1 Then
            btnAuditorPrevious.Enabled = False
            btnAuditorPrevious.SymbolColor = Color.LightGray
        End If
    End Sub

    Private Sub LvAuditSuspects_ItemSelectionChanged(sender As Object, e As ListViewItemSelectionChangedEventArgs) Handles lvAuditSuspects.ItemSelectionChanged
        Dim iRMatchStringID As String
        Dim IRMatchStringHits As Integer

        Try
            If lvAuditSuspects.SelectedItems.Count > 0 Then

                Dim selinfraction As ListViewItem = lvAuditSuspects.SelectedItems(0)
                iRMatchStringID = selinfraction.Text
                ' The third column must hold integer text; anything else throws and is shown in a
                ' message box.
                IRMatchStringHits = CType(selinfraction.SubItems(2).Text, Integer)

            End If
        Catch ex As Exception
            MsgBox(ex.Message)

        End Try


    End Sub


    Private Sub BtnNewPatternCancel_Click(sender As Object, e As EventArgs) Handles btnNewPatternCancel.Click
        btnPrivacySaveNewPattern.Visible = True
        gboxIDentitySettings.Visible = True
        ' The auditor and target database groups are shown only when the 8 bit of featureSet1 is
        ' set.
        gboxPrivAuditor.Visible = (IRSession.featureSet1 And 8) <> 0
        gBoxTargetDatabase.Visible = (IRSession.featureSet1 And 8) <> 0
    End Sub

    Private Sub btnPrivacySaveNewPattern_Click(sender As Object, e As EventArgs) Handles btnPrivacySaveNewPattern.Click
        gboxIDentitySettings.Visible = True
        grpPrivacyPattern.Visible = True
        gBoxTargetDatabase.Visible = (IRSession.featureSet1 And 8) <> 0


        ' The button text selects the action: "Save" adds a new pattern and "Update" rewrites the
        ' one named in ComboPatterns. Any other text only clears the fields below.
        If btnPrivacySaveNewPattern.Text = "Save" Then
            If txtPrivacyName.Text = "" Then
                ToastNotification.Show(Me, "Please enter a new Privacy Pattern nName.",
                My.Resources._513_light_bulb, 3000, eToastGlowColor.Blue, eToastPosition.TopRight)
                ' Returning early keeps the typed values and leaves the fields enabled, so the
                ' user can finish the entry.
                Return

            ElseIf txtPrivacyScript.Text = "" Then
                ToastNotification.Show(Me, "Please enter a valid Privacy Pattern Script.",
            My.Resources._513_light_bulb, 3000, eToastGlowColor.Blue, eToastPosition.TopRight)
                Return

            Else
                DBAddPrivacyScript(txtPrivacyName.Text, cmbPrivacyWorkflow.Text, txtPrivacyDescription.Text, txtPrivacyScript.Text, chkPrivacyActive.Checked, chkPrivacyVisible.Checked, cmbPrivacyMasking.Text)
                ' The identity settings group is rebuilt so the new pattern appears straight away.
                dbBuildPrivacyUI(gboxIDentitySettings, cmbPrivacyWorkflow.Text)
            End If


        ElseIf btnPrivacySaveNewPattern.Text = "Update" Then
            DBUpdatePrivacyScript(ComboPatterns.Text, txtPrivacyName.Text, txtPrivacyDescription.Text, txtPrivacyScript.Text, chkPrivacyActive.Checked, chkPrivacyVisible.Checked, cmbPrivacyMasking.Text)
            dbBuildPrivacyUI(gboxIDentitySettings, cmbPrivacyWorkflow.Text)
        End If
        ' After a save or update, the edit fields are cleared and locked until a pattern is picked
        ' or a new one is started.
        txtPrivacyName.Enabled = False
        txtPrivacyScript.Enabled = False
        txtPrivacyDescription.Enabled = False
        txtPrivacyName.Text = ""
        txtPrivacyScript.Text = ""
        txtPrivacyDescription.Text = ""
    End Sub

    Private Sub btnNewPrivacyPattern_Click(sender As Object, e As EventArgs) Handles btnNewPrivacyPattern.Click
        ' Freemium sessions get a prompt instead of the pattern editor.
        If IRSession.isFreemium Then
            popupFreemium("This feature is only available with licensed versions of " & Application.ProductName)
        Else
            grpPrivacyPattern.Visible = True
            gBoxTargetDatabase.Visible = False
            gboxPrivAuditor.Visible = False
            ComboPatterns.Enabled = True
            If ComboPatterns.Items.Count > 0 Then
            End If
            ' The edit fields stay disabled until a pattern is chosen in ComboPatterns or a new
            ' one is started.
            txtPrivacyName.Enabled = False
            txtPrivacyScript.Enabled = False
            txtPrivacyDescription.Enabled = False

            For Each ctrl As DevComponents.DotNetBar.Controls.CheckBoxX In gboxIDentitySettings.Controls
            Next
        End If
    End Sub

    ''' <summary>
    ''' Choosing a pattern loads its fields from the database and switches the save button to
    ''' "Update", so the next save overwrites that pattern.
    ''' </summary>
    Private Sub ComboPatterns_SelectedValueChanged(sender As Object, e As EventArgs) Handles ComboPatterns.SelectedValueChanged
        Dim tmpcombo As String
        tmpcombo = sender.text
        dbGetPrivacyData(tmpcombo, txtPrivacyName.Text, txtPrivacyDescription.Text, cmbPrivacyMasking.Text, txtPrivacyScript.Text, chkPrivacyActive, chkPrivacyVisible)
        btnPrivacySaveNewPattern.Text = "Update"
        txtPrivacyName.Enabled = True
        txtPrivacyScript.Enabled = True
        txtPrivacyDescription.Enabled = True
    End Sub

    Private Sub ButtonX2_Click(sender As Object, e As EventArgs) Handles btnNewRedactionPattern.Click
        ' The combo is disabled while a new pattern is entered, so no selection can switch the
        ' button back to "Update".
        ComboPatterns.Text = "<New Pattern>"
        ComboPatterns.Enabled = False
        ComboPatterns.SelectedIndex = -1


        txtPrivacyName.Text = ""
        txtPrivacyName.Enabled = True
        txtPrivacyScript.Enabled = True
        txtPrivacyDescription.Enabled = True
        txtPrivacyDescription.Text = ""
        txtPrivacyScript.Text = ""
        chkPrivacyActive.Checked = True
        chkPrivacyVisible.Checked = True
        ' The button text is set last, so "Save" remains even if clearing the selection raised
        ' SelectedValueChanged, which sets "Update".
        btnPrivacySaveNewPattern.Text = "Save"
    End Sub

    ''' <summary>
    ''' Copies the stored OCR settings into the form-level flags that the OCR code reads.
    ''' </summary>
    Private Sub SetOCRProperties()
        OCRSpecialChars = OCRSettings.OCRSpecialChars
        OCRDespeckle = OCRSettings.OCRDespeckle
        OCRisNumeric = OCRSettings.OCRisNumeric
        OCRisUpper = OCRSettings.OCRisUpper
        OCRisLower = OCRSettings.OCRisLower
        AutoRotate = OCRSettings.OCRAutoRotate
        OCRisOther = OCRSettings.OCRisOthers
        OCRRemoveGridLines = OCRSettings.OCRRemoveGridLines
        OCRRemUnderlines = OCRSettings.OCRRemUnderlines
        OCRThickenCharacters = OCRSettings.OCRThickenCharacters
    End Sub

    Private Sub TxtBookmarkLayout_TextChanged(sender As Object, e As EventArgs) Handles txtBookmarkLayout.TextChanged
        DocTypeProps.bookmarkLayout = txtBookmarkLayout.Text
    End Sub

    Private Sub ChkControlPrivacyInfractionOutput_CheckedChanged(sender As Object, e As EventArgs) Handles chkControlPrivacyInfractionOutput.CheckedChanged
        IRSession.controlPrivacyInfractions = chkControlPrivacyInfractionOutput.Checked
    End Sub

    Private Sub ChkAuditDetails_CheckedChanged(sender As Object, e As EventArgs) Handles chkAuditDetails.CheckedChanged
        DocTypeProps.AuditDetails = chkAuditDetails.Checked
    End Sub

    Private Sub BtnScriptDelete_Click(sender As Object, e As EventArgs) Handles btnScriptDelete.Click
        ' The pattern is deleted by the name shown in the combo. The settings group and the combo
        ' list are then rebuilt from the database so the deleted name no longer appears.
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
            ' The manual is looked up in the startup folder. If it is missing or cannot be opened,
            ' the error is shown.
            Process.Start(Application.StartupPath & "\EldaDorBatch9Manual.pdf")
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

End Class
