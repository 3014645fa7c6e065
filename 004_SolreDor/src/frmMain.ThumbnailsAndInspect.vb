' Handles page navigation and privacy inspection for the main form. Clicks and double-clicks on
' the ThumbPages2 strip set the shared selectedPage (1-based, one more than the thumbnail index)
' and CurrentDoc.CurrentPageTag, and a double-click shows that page of GDcurrentPDF in GdViewer1.
' The previous and next buttons move GdViewer1 one page at a time. Before moving, they offer to
' burn pending annotations and auto-save when PageChanged is set, and afterwards they grey out
' whichever arrow can no longer be used. The privacy inspect button can render and read barcodes
' once per document, then groups lstSearchResults into AdvTreeIDInspector, while LoadPrivacyToTree
' runs each checked pattern box through SearchRegexRedactions.
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports Microsoft.SharePoint.Client
Imports System.IO
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Linq
Imports System.Security.Permissions
Imports System.Threading
Imports nsoftware.System.IO
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports DevComponents.Editors
Imports GdPicture14
Imports System.Web.UI
Imports SimpleDB
Imports SautinSoft.Document
Imports SafeSearch

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' A single click only selects a page and does not change what GdViewer1 shows. It turns the
    ''' 0-based index into the 1-based selectedPage, enables the page-level buttons that need a
    ''' selection, and stores the thumbnail's tag as the current page tag. Exceptions are swallowed,
    ''' so a failure part-way leaves only some buttons enabled.
    ''' </summary>
    Private Sub ThumbPages_ItemClicked(ByVal Idx As Integer, ByVal Button As GdPicture14.MouseButton) Handles ThumbPages2.ItemClicked
        Try
            selectedPage = Idx + 1
            btnPageDelete.Enabled = True
            btnPageRotate.Enabled = True
            btnPageDelete2.Enabled = True
            btnPageRotate2.Enabled = True
            btnPageViewRotate.Enabled = True
            btnPageAnnotate.Enabled = True
            btnPageEdit2.Enabled = True
            btnThumbsBigger.Enabled = True
            btnThumbsSmaller.Enabled = True
            btnDocInsertAfter.Enabled = True
            btnDocInsertBefore.Enabled = True

            blnDocsIsSource = False
            ' At debug level 3 this logs the index and tag, e.g. "  thumb2: <tag>" for the third
            ' page.
            WriteDebug("  thumb" & Idx.ToString & ": " & ThumbPages2.GetItemTag(Idx), 3)
            CurrentDoc.CurrentPageTag = ThumbPages2.GetItemTag(Idx)
            Me.Cursor = Cursors.Default
            GdViewer1.Cursor = Cursors.Default
            blnPageIsNewMemo = False
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Opens the double-clicked page on the annotations tab, choosing the path by its tag. A
    ''' Nothing tag displays the page without touching the ribbon. A tag containing "[memo" skips
    ''' the display entirely. Any other tag selects the privacy ribbon when IRSession.isPrivacy is
    ''' set, or the annotations ribbon otherwise. In every case the navigation buttons and page
    ''' label are then updated from selectedPage.
    ''' </summary>
    Private Sub ThumbPages_ItemDoubleClicked(ByVal Idx As Integer) Handles ThumbPages2.ItemDoubleClicked
        Try

            If scMain.Panel1Collapsed = False Then btnDocumentsShowTree.Text = "Hide"
            ' Display the selected page in the internal viewer
            selectedPage = Idx + 1
            ' Cleared so page text cached for the previously viewed page is not kept for this one.
            locPageText = ""
            Dim thistag As String = ThumbPages2.GetItemTag(Idx)
            CurrentDoc.CurrentPageTag = thistag

            If (IsNothing(thistag)) Then
                tabMain.SelectedTab = TabItemAnnotations
                ' reloadPDFandThumbTags is called before the PDF is handed to the viewer.
                ' DisplayPage takes the 1-based number, so thumbnail 4 shows page 5.
                reloadPDFandThumbTags()
                GdViewer1.DisplayFromGdPicturePDF(GDcurrentPDF)
                GdViewer1.DisplayPage(selectedPage)
                GdViewer1.SetZoomHeightViewer()
                GdViewer1.Focus()
            ElseIf Not thistag.Contains("[memo") Then

                ' The only difference between the branches is the ribbon tab; the display steps
                ' that follow are the same in both.
                If IRSession.isPrivacy Then
                    tabMain.SelectedTab = TabItemAnnotations
                    RibbonControlMain.SelectedRibbonTabItem = RibbonTabPrivacy
                    reloadPDFandThumbTags()
                    GdViewer1.DisplayFromGdPicturePDF(GDcurrentPDF)
                    selectedPage = Idx + 1
                    GdViewer1.DisplayPage(selectedPage)
                    GdViewer1.SetZoomHeightViewer()
                    GdViewer1.Focus()
                Else
                    tabMain.SelectedTab = TabItemAnnotations
                    RibbonControlMain.SelectedRibbonTabItem = RibbonTabAnnotations
                    reloadPDFandThumbTags()
                    GdViewer1.DisplayFromGdPicturePDF(GDcurrentPDF)
                    selectedPage = Idx + 1
                    GdViewer1.DisplayPage(selectedPage)
                    GdViewer1.SetZoomHeightViewer()
                    GdViewer1.Focus()
                End If
            End If


            ' Previous is disabled only on page 1 and Next only on the last page; for a one-page
            ' PDF both end up disabled.
            If selectedPage = 1 Then
                btnPreviousPage.Enabled = False
            Else
                btnPreviousPage.Enabled = True
            End If


            If selectedPage = GDcurrentPDF.GetPageCount Then
                btnNextPage.Enabled = False

            Else
                btnNextPage.Enabled = True
            End If

            ' The arrow colour mirrors the enabled state: white when clickable, light grey when
            ' not.
            If btnNextPage.Enabled Then
                btnNextPage.SymbolColor = Color.White
            Else
                btnNextPage.SymbolColor = Color.LightGray
            End If

            If btnPreviousPage.Enabled Then
                btnPreviousPage.SymbolColor = Color.White
            Else
                btnPreviousPage.SymbolColor = Color.LightGray
            End If

            ' Renders a 400 by 600 thumbnail of the selected page on white and releases the
            ' resulting image straight away.
            _gdPictureImaging.ReleaseGdPictureImage(GdViewer1.GetPageThumbnail(400, 600, selectedPage, Color.White))

            ' The label is markup: "Page", a line break, a spacer span, then the page number, all
            ' in white.
            lblPageNumber.Text = "<font color=""#FFFFFF"">Page</font><br />" & "  <span>     </span>" & "<font color=""#FFFFFF"">" & selectedPage.ToString & "</font>"
            ' PageBarcodePositions for a page is a "|"-separated list of regions, each
            ' "left,top,width,height". PageConfidence holds a "|"-separated list in the same
            ' order, so entry i of one pairs with entry i of the other.
            If IRServices(selectedPage) <> "" Then
                Dim pagebarcodepositionstring() As String = IRServices.PageBarcodePositions(Idx + 1).Split("|")
                For i As Integer = 0 To pagebarcodepositionstring.Length - 1
                    If pagebarcodepositionstring.Length > 0 Then
                        Dim pageconfidencetring() As String = pagebarcodepositionstring(i).Split(",")
                        ' Regions with fewer than four comma parts are skipped. CInt on a
                        ' non-numeric part throws into the catch, which shows a message box.
                        If pageconfidencetring.Length > 3 Then
                            Dim rectLeft As Integer = CInt(pageconfidencetring(0))
                            Dim rectTop As Integer = CInt(pageconfidencetring(1))
                            Dim rectWidth As Integer = CInt(pageconfidencetring(2))
                            Dim rectHeight As Integer = CInt(pageconfidencetring(3))


                            'View the page confidence
                            Dim confidencestring() As String = IRServices.PageConfidence(Idx + 1).Split("|")
                            Dim rectColor As Color
                            ' Confidence maps to colour: "5" dark green, "4" green, "3" dark
                            ' orange, and anything else, such as "2" or an empty entry, red.
                            If confidencestring(i) = "5" Then
                                rectColor = Color.DarkGreen
                            ElseIf confidencestring(i) = "4" Then
                                rectColor = Color.Green
                            ElseIf confidencestring(i) = "3" Then
                                rectColor = Color.DarkOrange
                            Else
                                rectColor = Color.Red
                            End If
                        End If
                    End If
                Next
            End If


        Catch ex As Exception
            MsgBox("thumbPagesDoubleClick: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Moves GdViewer1 back one page. If PageChanged is set, the user is asked first. On Yes,
    ''' annotations are burned, the PDF and tags are reloaded, and the project PDF may be
    ''' auto-saved. On No, PageChanged stays set and the question is asked again on the next move.
    ''' </summary>
    Private Sub btnPreviousPage_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPreviousPage.Click
        Try
            If PageChanged = True Then
                If MsgBox("You have changes on your page, would you like to make them permanent?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    GdViewer1.BurnAnnotationsToPage(True)
                    PageChanged = False
                    reloadPDFandThumbTags()
                    PageChanged = False
                    DocumentChanged = True

                    ' DocumentChanged is set before the save and cleared only after it, so an
                    ' empty PDF or an unauthorized user leaves the document flagged as changed.
                    ' The file is written to ProjectFolder\<CurrentProject>.pdf.
                    If GDcurrentPDF.GetPageCount > 0 And CurrentUser.Authorized = True Then
                        gdSaveToPDF(ProjectFolder & "\" & CurrentUser.CurrentProject & ".pdf", GDcurrentPDF, ThumbPages2, False, 0)
                        DesktopAlert.Show("Auto Save Completed.", ChrW(&HF005).ToString, eSymbolSet.Awesome, Color.Empty, CType(8, eDesktopAlertColor), CType(2, eAlertPosition), 7, _RunningAlertId, AddressOf AlertClicked)
                        DocumentChanged = False
                    End If
                End If
            End If

            ' On page 1 nothing moves and Previous is simply disabled; after a move, Next is
            ' re-checked against the page count.
            If GdViewer1.CurrentPage > 1 Then
                GdViewer1.DisplayPreviousPage()
                If GdViewer1.CurrentPage = GdViewer1.PageCount Then
                    btnNextPage.Enabled = False
                Else
                    btnNextPage.Enabled = True
                End If

            Else
                btnPreviousPage.Enabled = False
            End If

            If btnNextPage.Enabled Then
                btnNextPage.SymbolColor = Color.White
            Else
                btnNextPage.SymbolColor = Color.LightGray
            End If

            ' Checked after the move, so stepping from page 2 to page 1 disables Previous in the
            ' same click.
            If GdViewer1.CurrentPage = 1 Then
                btnPreviousPage.Enabled = False
            End If

            If btnPreviousPage.Enabled Then
                btnPreviousPage.SymbolColor = Color.White
            Else
                btnPreviousPage.SymbolColor = Color.LightGray
            End If

            ' The new page's text is cached in locPageText once navigation has finished.
            locPageText = GdViewer1.GetPageText

            lblPageNumber.Text = "<font color=""#FFFFFF"">Page</font><br />" & "  <span>     </span>" & "<font color=""#FFFFFF"">" & GdViewer1.CurrentPage.ToString & "</font>"
            ' selectedPage follows the viewer, so thumbnail and button navigation share one
            ' current page.
            selectedPage = GdViewer1.CurrentPage
            ' With barcode mining on, the stored regions and confidences for the new page are
            ' drawn over it, under a wait cursor.
            If MiningProps.BarcodeMining Then
                Me.Cursor = Cursors.WaitCursor
                displayBarcodeRegionsinViewer(GDcurrentPDF, IRServices.PageBarcodePositions(selectedPage), IRServices.PageConfidence(selectedPage), GdViewer1)
                Me.Cursor = Cursors.Default
            End If

            lblPageNumber.Refresh()

        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Works like btnPreviousPage_Click but forwards, with the same burn-and-save prompt. Previous
    ''' is left enabled after this click even when the viewer was already on the last page.
    ''' </summary>
    Private Sub btnNextPage_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnNextPage.Click
        Try
            If PageChanged = True Then
                If MsgBox("You have changes on your page, would you like to make them permanent?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    GdViewer1.BurnAnnotationsToPage(True)
                    PageChanged = False
                    reloadPDFandThumbTags()
                    PageChanged = False
                    DocumentChanged = True

                    If GDcurrentPDF.GetPageCount > 0 And CurrentUser.Authorized = True Then
                        gdSaveToPDF(ProjectFolder & "\" & CurrentUser.CurrentProject & ".pdf", GDcurrentPDF, ThumbPages2, False, 0)
                        DesktopAlert.Show("Auto Save Completed.", ChrW(&HF005).ToString, eSymbolSet.Awesome, Color.Empty, CType(8, eDesktopAlertColor), CType(2, eAlertPosition), 7, _RunningAlertId, AddressOf AlertClicked)
                        DocumentChanged = False
                    End If
                End If
            End If

            ' Tracing this: on page 3 of 4 the viewer moves to page 4 and Next is disabled; on
            ' page 4 of 4 nothing moves and Next is disabled.
            If GdViewer1.CurrentPage < GdViewer1.PageCount Then
                GdViewer1.DisplayNextPage()
                btnPreviousPage.Enabled = True
                If GdViewer1.CurrentPage = GdViewer1.PageCount Then
                    btnNextPage.Enabled = False
                Else
                    btnNextPage.Enabled = True
                End If

            Else
                btnNextPage.Enabled = False
                btnPreviousPage.Enabled = True
            End If

            If btnNextPage.Enabled Then
                btnNextPage.SymbolColor = Color.White
            Else
                btnNextPage.SymbolColor = Color.LightGray
            End If

            If btnPreviousPage.Enabled Then
                btnPreviousPage.SymbolColor = Color.White
            Else
                btnPreviousPage.SymbolColor = Color.LightGray
            End If

            locPageText = GdViewer1.GetPageText


            lblPageNumber.Text = "<font color=""#FFFFFF"">Page</font><br />" & "  <span>     </span>" & "<font color=""#FFFFFF"">" & GdViewer1.CurrentPage.ToString & "</font>"
            selectedPage = GdViewer1.CurrentPage
            If MiningProps.BarcodeMining Then
                Me.Cursor = Cursors.WaitCursor
                displayBarcodeRegionsinViewer(GDcurrentPDF, IRServices.PageBarcodePositions(selectedPage), IRServices.PageConfidence(selectedPage), GdViewer1)
                Me.Cursor = Cursors.Default
            End If

            lblPageNumber.Refresh()

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Keeps GDcurrentPDF in step with a drag in the thumbnail strip. The captions at and after the
    ''' source and destination slots are rewritten as 1-based "Page n". MovePage then applies the
    ''' same move with 1-based numbers, e.g. dragging thumbnail 0 to slot 2 moves page 1 to position
    ''' 3. RenumberPages is called and the document is marked changed; any failure is swallowed.
    ''' </summary>
    Private Sub thumbPages_ItemMoved(ByVal srcIdx As Integer, ByVal dstIdx As Integer) Handles ThumbPages2.ItemMoved
        Try
            ThumbPages2.SetItemText(dstIdx, "Page " & (dstIdx + 1).ToString)
            ThumbPages2.SetItemText(dstIdx + 1, "Page " & (dstIdx + 2).ToString)
            ThumbPages2.SetItemText(srcIdx, "Page " & (srcIdx + 1).ToString)
            ThumbPages2.SetItemText(srcIdx + 1, "Page " & (srcIdx + 2).ToString)

            GDcurrentPDF.MovePage(srcIdx + 1, dstIdx + 1)
            RenumberPages()
            DocumentChanged = True


        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Updates selectedPage on any selection change, including deselection, since Selected is not
    ''' checked.
    ''' </summary>
    Private Sub ThumbsCombined_ItemSelectionChanged(ByVal Idx As Integer, ByVal Selected As Boolean) Handles ThumbPages2.ItemSelectionChanged
        selectedPage = Idx + 1
    End Sub


    ''' <summary>
    ''' Runs a privacy inspection, which requires a file name or source PDF to be loaded. Barcodes
    ''' are read only when a comboRegex entry mentions "barcode" and the document has none extracted
    ''' yet, so later runs reuse the first results. The results are then loaded into the tree,
    ''' infractions are optionally audited, and the viewer returns to page 1 with its barcode
    ''' regions drawn.
    ''' </summary>
    Private Sub btnPrivacyInspect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPrivacyInspect.Click
        Try
            ' One GUID per run; LoadSearchResultsToTree attaches it to every detail row it writes.
            Dim audittrackingID As String = System.Guid.NewGuid.ToString
            If CurrentDoc.FileName = "" And CurrentDoc.SourcePDF = "" Then
                popupNotification("Please load a file before performing privacy inspections")
                Exit Sub
            End If

            pbarSearch.Visible = True
            Me.Cursor = Cursors.WaitCursor
            ' Only the children of the first root are cleared, so the tree must already hold that
            ' root; LoadSearchResultsToTree writes under it.
            AdvTreeIDInspector.Nodes(0).Nodes.Clear()
            tabMain.SelectedTab = TabItemAnnotations

            'Check if Barcode is selected
            Dim barcoderegex As Boolean = False
            ' Every entry in the combo's list is checked, not only the selected one, and matching
            ' ignores case.
            For i As Integer = 0 To comboRegex.Items.Count - 1
                If comboRegex.GetItemText(comboRegex.Items.Item(i)).ToLower.Contains("barcode") Then
                    barcoderegex = True
                End If
            Next

            If barcoderegex = True And CurrentDoc.IsBarcodeExtracted = False Then
                pbarSearch.Value = 0
                tsProgressBar.Visible = True
                tsDBIndex.Visible = True
                tsDBIndex.Text = "Rendering Pages"
                Dim OutputFile As String, TempPDF As String
                ' Rendering is skipped when the document already has an image. Otherwise the PDF
                ' is saved to a temp PDF named by the document GUID, then converted to a .tif with
                ' the same base name. ActiveImage is set only if at least one image was extracted.
                If CurrentDoc.ActiveImage = "" Then
                    GDcurrentPDF.SelectPage(1)
                    OutputFile = Temp_Path() & CurrentDoc.GUIID.ToString & ".tif"
                    TempPDF = Temp_Path() & CurrentDoc.GUIID.ToString & ".pdf"
                    Me.Cursor = Cursors.WaitCursor
                    popupNotification("Please wait while we render pages ")
                    ' DoEvents lets the notification paint before the save and conversion hold the
                    ' UI thread.
                    Application.DoEvents()
                    gdSaveToPDF(TempPDF, GDcurrentPDF, ThumbPages2, False, 0)
                    Thread.Sleep(200)
                    Dim extractedImageCount As Integer = IRServices.ConvertPDF2TIF(TempPDF, OutputFile, True, tsProgressBar, lblPanelProgress)
                    Application.DoEvents()
                    Thread.Sleep(200)
                    If extractedImageCount > 0 Then CurrentDoc.ActiveImage = OutputFile
                End If

                tsDBIndex.Text = "Extracting Barcodes"

                popupNotification("Please wait while barcodes are searched")
                Application.DoEvents()
                pbarSearch.TextVisible = True
                pbarSearch.Visible = True
                pbarSearch.Text = "Reading Barcodes"

                ' Barcodes are read from ActiveImage for pages 1 through the PDF's page count.
                ' Page 1's confidence, values and types are shown in the result boxes and stored
                ' as the first document's barcodes.
                IRServices.ReadBarcodes(CurrentDoc.ActiveImage, 1, GDcurrentPDF.GetPageCount, tsProgressBar)
                txtResultsBarConfidence.Text = IRServices.PageConfidence(1)
                txtResultsBarcodes.Text = IRServices.Item(1)
                txtResultsBarTypes.Text = IRServices.PageBarcodeType(1)
                myDocs(0).Barcodes = IRServices.Item(1)
                ' Set even when no barcodes were found, so later inspections of this document skip
                ' this block.
                CurrentDoc.IsBarcodeExtracted = True
            End If

            LoadPrivacyToLabels()


            LoadSearchResultsToTree(audittrackingID)
            exPanelSearchAudits.Expanded = False
            pbarSearch.Visible = False
            ' An infraction row is written only when auditing is on and the results are non-empty,
            ' with the result count as its total.
            If IRSession.AuditInfractions = True Then
                If lstSearchResults.Items.Count > 0 Then
                    DBAddPrivacyInfraction(CurrentDoc.FileName, "", CurrentUser.EmailAddress, lstSearchResults.Items.Count, "", CurrentDoc.GUIID)
                End If
            End If
            Me.Cursor = Cursors.Default
            ' The button reads "Page", a line break, then e.g. "1 of 12".
            btnPrivacyPage.Text = "Page" & vbCrLf & "1" & " of " & GdViewer1.PageCount.ToString
            GdViewer1.DisplayFirstPage()
            selectedPage = 1
            btnPrivacyApproveAll.Enabled = True

            ' Regions are drawn for page 1 only when positions were stored for it.
            If IRServices.PageBarcodePositions(selectedPage) <> "" Then
                Me.Cursor = Cursors.WaitCursor
                displayBarcodeRegionsinViewer(GDcurrentPDF, IRServices.PageBarcodePositions(selectedPage), IRServices.PageConfidence(selectedPage), GdViewer1)
                Me.Cursor = Cursors.Default
            End If

        Catch ex As Exception
            ' Errors are logged at level 0 rather than shown to the user.
            WriteDebug("PrivacyInspector: " & ex.Message, 0)
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Searches with each checked CheckBoxX in gboxIDentitySettings. AccessibleDescription is the
    ''' display name, Tag is the pattern, and SearchRegexRedactions' return value is the hit count.
    ''' Each searched box turns light green and gets a root node with an icon and a count or
    ''' "nothing found". Unlike LoadSearchResultsToTree, this clears the whole tree, root included.
    ''' </summary>
    Private Sub LoadPrivacyToTree()
        Try
            Dim iSearchEndPosition As Integer, iTotalFound As Integer, SearchList As String = ""
            Dim chkBX As CheckBoxX
            AdvTreeIDInspector.Nodes.Clear()
            GdViewer1.DisplayFromGdPicturePDF(GDcurrentPDF)
            pbarSearch.Value = 0
            pbarSearch.Visible = True
            For Each ctl As System.Windows.Forms.Control In gboxIDentitySettings.Controls

                If TypeOf ctl Is CheckBoxX Then
                    chkBX = TryCast(ctl, CheckBoxX)
                    If chkBX.Checked = True Then
                        ' The progress bar advances once per checked box, whether or not the box
                        ' is then searched.
                        pbarSearch.Value += 1
                        ' A checked box whose Tag is Nothing is skipped like one with an empty
                        ' pattern.
                        If chkBX.AccessibleDescription.Length > 0 AndAlso chkBX.Tag IsNot Nothing AndAlso chkBX.Tag.length > 0 Then
                            chkBX.BackColor = Color.LightGreen
                            Application.DoEvents()
                            iSearchEndPosition = SearchRegexRedactions(chkBX.AccessibleDescription, CStr(chkBX.Tag), True)
                            iTotalFound += iSearchEndPosition
                            Dim tNode As New DevComponents.AdvTree.Node

                            ' Keywords are tested in this order and the first match wins. For
                            ' example, "IP Address" gets icon 25, and a name containing both
                            ' "CARD" and "EMAIL" gets the card icon 23. Host, IP and domain share
                            ' 25, and unmatched names get 21.
                            If chkBX.AccessibleDescription.ToUpper.Contains("SSN") Then
                                tNode.ImageIndex = 20
                            ElseIf chkBX.AccessibleDescription.ToUpper.Contains("CARD") Then
                                tNode.ImageIndex = 23
                            ElseIf chkBX.AccessibleDescription.ToUpper.Contains("EMAIL") Then
                                tNode.ImageIndex = 19
                            ElseIf chkBX.AccessibleDescription.ToUpper.Contains("CURRENCY") Then
                                tNode.ImageIndex = 22
                            ElseIf chkBX.AccessibleDescription.ToUpper.Contains("PHONE") Then
                                tNode.ImageIndex = 24
                            ElseIf chkBX.AccessibleDescription.ToUpper.Contains("HOST") Then
                                tNode.ImageIndex = 25
                            ElseIf chkBX.AccessibleDescription.ToUpper.Contains("IP") Then
                                tNode.ImageIndex = 25
                            ElseIf chkBX.AccessibleDescription.ToUpper.Contains("DOMAIN") Then
                                tNode.ImageIndex = 25
                            Else
                                tNode.ImageIndex = 21
                            End If

                            ' Only boxes with hits get a new caption, e.g. "SSN-3 suspect items."
                            If iSearchEndPosition > 0 Then
                                tNode.Text = chkBX.AccessibleDescription & "-" & iSearchEndPosition.ToString & " suspect items."
                                chkBX.Text = chkBX.AccessibleDescription & "-" & iSearchEndPosition.ToString & " suspect items."
                                SearchList &= "   " & chkBX.AccessibleDescription & vbCrLf
                            Else
                                tNode.Text = chkBX.AccessibleDescription & " - nothing found"

                            End If
                            AdvTreeIDInspector.Nodes.Add(tNode)

                            Application.DoEvents()
                            ' DoEvents and the short pause let each node and colour change appear
                            ' before the next search begins.
                            Thread.Sleep(100)
                        End If

                    End If
                End If
            Next
            pbarSearch.Visible = False
            DesktopAlert.Show("Identity Inspector Completed", ChrW(&HF005).ToString, eSymbolSet.Awesome, Color.Empty, CType(4, eDesktopAlertColor), CType(3, eAlertPosition), 5, _RunningAlertId, AddressOf AlertClicked)

        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Groups lstSearchResults under the first root of AdvTreeIDInspector. A new parent starts
    ''' whenever subitem 3 differs from the previous row's, so rows must already be sorted by
    ''' infraction for each type to form one group. Each child holds the row text, subitem 2 in Tag
    ''' and subitem 1 in DataKeyString. With chkAuditDetails checked, each row is also written as a
    ''' detail tagged with strguid.
    ''' </summary>
    Private Sub LoadSearchResultsToTree(ByVal strguid As String)
        Try
            Dim crrInfraction As String, crrSSN As String, CrrName As String
            Dim strPageList As String, tInfraction As String = ""
            ' Created up front so tParent is never Nothing; the first row always differs from the
            ' empty tInfraction and replaces it.
            Dim tParent As New DevComponents.AdvTree.Node
            AdvTreeIDInspector.Nodes(0).Nodes.Clear()

            For Each itemX As System.Windows.Forms.ListViewItem In lstSearchResults.Items
                crrInfraction = itemX.SubItems(3).Text
                crrSSN = itemX.SubItems(2).Text
                CrrName = itemX.SubItems(1).Text
                strPageList = itemX.SubItems(3).Text
                Dim tNode As New DevComponents.AdvTree.Node

                If crrInfraction.ToUpper.Contains("SSN") Then
                    tNode.ImageIndex = 20
                ElseIf crrInfraction.ToUpper.Contains("CARD") Then
                    tNode.ImageIndex = 23
                ElseIf crrInfraction.ToUpper.Contains("EMAIL") Then
                    tNode.ImageIndex = 19
                ElseIf crrInfraction.ToUpper.Contains("CURRENCY") Then
                    tNode.ImageIndex = 22
                ElseIf crrInfraction.ToUpper.Contains("PHONE") Then
                    tNode.ImageIndex = 24
                ElseIf crrInfraction.ToUpper.Contains("HOST") Then
                    tNode.ImageIndex = 25
                ElseIf crrInfraction.ToUpper.Contains("IP") Then
                    tNode.ImageIndex = 25
                ElseIf crrInfraction.ToUpper.Contains("DOMAIN") Then
                    tNode.ImageIndex = 25
                ElseIf crrInfraction.ToUpper.Contains("DATE") Then
                    tNode.ImageIndex = 27
                Else
                    tNode.ImageIndex = 21
                End If
                ' For example, rows SSN, SSN, EMAIL, SSN give three parents: SSN with two
                ' children, EMAIL with one, and a second SSN with one.
                If crrInfraction <> tInfraction Then
                    tParent = New DevComponents.AdvTree.Node
                    tParent.Text = crrInfraction & " suspect infractions"
                    tParent.ImageIndex = 21
                    AdvTreeIDInspector.Nodes(0).Nodes.Add(tParent)
                End If
                tNode.Text = itemX.Text
                tNode.Tag = crrSSN
                tNode.DataKeyString = CrrName
                tParent.Nodes.Add(tNode)

                Application.DoEvents()
                If chkAuditDetails.Checked = True Then
                    ' Subitems 2 and 1 go through CInt, so a non-numeric value throws; the catch
                    ' shows the message and the remaining rows stay out of the tree.
                    DBAddPrivacyDetails(strPrivacyAuditConn, CurrentUser.EmailAddress, crrInfraction, tNode.Text, CInt(crrSSN), CInt(CrrName), strPageList, CurrentDoc.FileName, strguid)
                End If
                tInfraction = crrInfraction
            Next

            AdvTreeIDInspector.Nodes(0).Expand()
        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Sub
        End Try
    End Sub


End Class
