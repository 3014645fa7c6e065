' Drives the quality-control review screen, where an operator checks a mined document before it is
' released. CreateDataTypeDS builds the field table that the indexing panel reads. loadQCUI lays
' out the result panels, and the display routines draw colour-coded confidence regions over text
' zones and barcodes in a GdViewer. Releasing a document takes this path: btnQCSave_Click checks
' the input, loads the stored results, closes the open PDF and viewer, and writes the edited
' barcode and text values to the database. It then calls mainReleaseFile to rename and move the
' file, marks the document Completed and refreshes TreeGXQA and its count tile. The routines share
' MiningProps, GDcurrentPDF, GdViewerIndexing, TreeGXQA and the rendered image handle
' m_currentImage.
Imports System.Data.OleDb

Imports nsoftware.CloudStorage
Imports GdPicture14

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' GdPicture image handle rendered by displayQARegionsinViewer; zero means no image is held,
    ''' and an old handle is released before the next render unless it equals mvarrenderpage.
    ''' </summary>
    Dim m_currentImage As Integer

    ''' <summary>
    ''' Text-field buffer that mainReleaseFile sets to an empty string when it is still Nothing
    ''' before CSV or XML export.
    ''' </summary>
    Private strTextFields As String

    ''' <summary>
    ''' Replaces the first table of ProfileDataSet with a field-definition table for zones 1 to 5,
    ''' taken from myProps.Fields. Zones with an empty location are left out. Returns False when the
    ''' dataset is missing or any step throws.
    ''' </summary>
    Private Function CreateDataTypeDS(ByVal myProps As MiningDef) As Boolean
        Try

            ' With no dataset the caller is told and nothing is changed.
            If IsNothing(ProfileDataSet) = True Then
                popupNotification("  Indexing dataset is missing ")
                Return False
            End If
            ' A dataset with no tables throws here, and the Catch turns that into False. If a
            ' later step fails, the old table has already been emptied.
            ProfileDataSet.Tables(0).Rows.Clear()

            Dim newrow As DataRow
            Dim newTable As New DataTable()
            newTable.Columns.Add("FieldName", GetType(System.String))
            newTable.Columns.Add("DisplayName", GetType(System.String))
            newTable.Columns.Add("DataType", GetType(System.String))
            newTable.Columns.Add("AllowModify", GetType(System.Boolean))
            newTable.Columns.Add("ShowUI", GetType(System.Boolean))
            newTable.Columns.Add("Required", GetType(System.Boolean))
            newTable.Columns.Add("Regexrule", GetType(System.String))
            newTable.Columns.Add("InputBoxType", GetType(System.String))
            newTable.Columns.Add("DropDownSourceTable", GetType(System.String))
            newTable.Columns.Add("DropDownTextField", GetType(System.String))
            newTable.Columns.Add("DropDownValueField", GetType(System.String))
            newTable.Columns.Add("DefaultValue", GetType(System.String))
            ' x runs from 1 to 5, so Fields(1) to Fields(5) are read and Fields(0) is not. For
            ' example, x = 2 with Fields(2).Name "Invoice" gives FieldName "zone2" and DisplayName
            ' "Zone2 (Invoice)".
            Dim x As Integer = 1
            While x < 6
                newrow = newTable.NewRow()
                newrow("FieldName") = "zone" & x.ToString()
                newrow("DisplayName") = "Zone" & x.ToString()
                newrow("DataType") = "TextBox"
                ' The Boolean columns receive the string "True", which the typed columns convert
                ' to a Boolean on assignment.
                newrow("AllowModify") = "True"
                newrow("ShowUI") = "True"
                newrow("Required") = "True"
                newrow("Regexrule") = myProps.Fields(x).RegexRule
                newrow("InputBoxType") = "TextBox"
                newrow("DropDownSourceTable") = ""
                newrow("DropDownTextField") = ""
                newrow("DropDownValueField") = ""
                ' The zone location doubles as the default value and as the test below for whether
                ' the zone is defined at all.
                newrow("DefaultValue") = myProps.Fields(x).zoneLocation
                If myProps.Fields(x).Name <> "" Then
                    newrow("DisplayName") &= " (" & myProps.Fields(x).Name & ")"
                End If
                ' Only rows whose zone has a location are added. A row made by NewRow but never
                ' added is simply dropped.
                If newrow("DefaultValue").ToString() <> "" Then
                    newTable.Rows.Add(newrow)
                End If
                x = x + 1
            End While
            ' Clearing the tables first makes the new table Tables(0), which is where the method
            ' began clearing rows.
            ProfileDataSet.Tables.Clear()
            ProfileDataSet.Tables.Add(newTable)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Shows the QC reason and arranges the index, barcode and reason boxes for the four
    ''' combinations of TextMining and BarcodeMining. Barcode text and confidences are filled in
    ''' only when barcode mining is on.
    ''' </summary>
    Private Sub loadQCUI(ByVal InText As String, ByVal inTextConf As String, ByVal inBars As String, ByVal inBarConfidence As String, ByVal inDesc As String)
        Try

            gboxBarcodeResults.Visible = False
            gboxQCReason.Visible = True
            txtQCReason.Text = inDesc
            txtQCReason.Visible = True
            ' With text and barcode mining both on, the barcode box sits 50 pixels below the index
            ' group and the reason box 50 below that. The index group is then hidden.
            If (MiningProps.TextMining = True) Then
                GroupIndexFile.Visible = True
                If MiningProps.BarcodeMining Then
                    gboxBarcodeResults.Visible = True
                    txtResultsBarcodes.Text = inBars
                    txtResultsBarConfidence.Text = inBarConfidence

                    gboxBarcodeResults.Top = GroupIndexFile.Top + GroupIndexFile.Height + 50
                    gboxQCReason.Top = gboxBarcodeResults.Top + gboxBarcodeResults.Height + 50
                    GroupIndexFile.Visible = False

                Else
                    gboxBarcodeResults.Visible = False
                    ' Text mining without barcodes places the reason box 20 pixels below the
                    ' height of the index group.
                    gboxQCReason.Top = GroupIndexFile.Height + 20
                End If

            Else

                ' Without text mining the barcode box takes the index group's Top, and the reason
                ' box goes 20 pixels below the barcode box, or at the index group's height when
                ' barcode mining is off.
                GroupIndexFile.Visible = False

                If MiningProps.BarcodeMining Then
                    gboxBarcodeResults.Visible = True
                    txtResultsBarcodes.Text = inBars
                    txtResultsBarConfidence.Text = inBarConfidence

                    gboxBarcodeResults.Top = GroupIndexFile.Top
                    gboxQCReason.Top = gboxBarcodeResults.Top + gboxBarcodeResults.Height + 20
                    GroupIndexFile.Visible = False
                Else
                    gboxBarcodeResults.Visible = False
                    gboxQCReason.Top = GroupIndexFile.Height
                End If
            End If

            Dim otext(4) As String

        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Renders the current page of inPDF at IRSession.RenderDPI into m_currentImage, then shows the
    ''' first page fitted to the viewer width. It then draws a non-editable region for each of zones
    ''' 1 to 5 that has a location, named after the MiningProps field and coloured by GetTargetColor
    ''' from that zone's text confidence. Any exception ends drawing silently.
    ''' </summary>
    Private Sub displayQARegionsinViewer(ByRef inPDF As GdPicture14.GdPicturePDF, ByVal inProps As MiningDef, ByVal strtextconfidence As String, ByVal inviewer As GdPicture14.GdViewer, ByVal inwidth As Single, ByVal inheight As Single)
        Try
            Dim thisconfid As Integer
            Dim Scolor As System.Drawing.Color
            Dim locX As Integer
            Dim locY As Integer
            Dim locW As Integer
            Dim locH As Integer
            Dim regID As Integer
            Dim strLocation(10) As String

            ' Slots 1 to 9 are copied from the profile; the drawing loop below reads slots 1 to 5.
            For i = 1 To 9
                strLocation(i) = inProps.Fields(i).zoneLocation
            Next

            inviewer.RemoveAllRegions()
            inPDF.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitUndefined)
            Dim gdraWidth As Integer = inviewer.PageWidth
            Dim gdraHeight As Integer = inviewer.PageHeight

            Dim scalWidth As Single = 2.8F
            Dim scalHeight As Single = 2.9F


            Dim tmpImage As Integer
            ' The previous render is released so its handle does not stay allocated, except when
            ' it is the image also held as mvarrenderpage.
            If m_currentImage <> 0 AndAlso m_currentImage <> mvarrenderpage Then
                _gdPictureImaging.ReleaseGdPictureImage(m_currentImage)
                m_currentImage = 0
            End If
            m_currentImage = inPDF.RenderPageToGdPictureImage(CSng(IRSession.RenderDPI), True)
            ' A failed render returns 0, so the operator is warned and no regions are drawn.
            If m_currentImage = 0 Then
                popupWarning("No file Is loaded to process")
                Return
            End If

            inviewer.DisplayFirstPage()
            inviewer.SetZoomWidthViewer()

            For i As Integer = 1 To 5
                ' The length test skips empty or too-short locations. A slot left as Nothing
                ' raises here, and the outer Catch stops the loop.
                If strLocation(i).Length > 3 Then


                    ' Items 1 to 4 of the zone string are used directly as viewer coordinates,
                    ' with no scaling.
                    locX = GetZoneItem(strLocation(i), 1)
                    locY = GetZoneItem(strLocation(i), 2)
                    locW = GetZoneItem(strLocation(i), 3)
                    locH = GetZoneItem(strLocation(i), 4)

                    Dim array() As Char = {":"c}
                    Dim arrayLoc() As String = strLocation(i).Split(array)
                    If arrayLoc.Length = 6 Then

                    Else
                        tmpImage = 1
                    End If


                    ' The confidence list is zero-based while zones start at 1, so zone 1 takes
                    ' the first "|" entry.
                    thisconfid = GetDataKey(strtextconfidence, i - 1, "|")
                    Scolor = GetTargetColor(thisconfid)

                    ' MaskPen regions tint the zone with the confidence colour. They are locked so
                    ' the operator cannot drag them.
                    regID = inviewer.AddRegion(MiningProps.Fields(i).Name, locX, locY, locW, locH, ForegroundMixMode.ForegroundMixModeMaskPen, Scolor)
                    inviewer.SetRegionEditable(regID, False)

                End If

            Next


        Catch ex As Exception
        End Try

    End Sub


    ''' <summary>
    ''' Draws up to nine barcode regions over an already rendered GdPicture image. Coordinates are
    ''' scaled from image pixels to the viewer page size. For example, a viewer PageWidth of 850
    ''' over a 1700-pixel image gives 0.5, so a barcode at x = 400 is drawn at x = 200.
    ''' </summary>
    Private Sub displayBarcodeRegionsinViewerFromGDImage(ByRef inimage As Integer, ByVal strbarLocations As String, ByVal strbarconfidence As String, ByVal inviewer As GdPicture14.GdViewer)
        Try

            inviewer.RemoveAllRegions()
            ' An empty location list leaves the viewer with no regions.
            If strbarLocations = "" Then
                Exit Sub
            End If

            Dim thisconfid As Integer
            Dim Scolor As System.Drawing.Color
            Dim locX As Integer
            Dim locY As Integer
            Dim locW As Integer
            Dim locH As Integer
            Dim regID As Integer
            Dim strLocation(10) As String

            ' Entries are split on "|" into slots 1 to 9. Entries beyond the ninth are ignored,
            ' and missing ones stay Nothing and are skipped by the loop.
            Dim strbarLocA As String() = strbarLocations.Split("|")
            If strbarLocA.Length > 0 Then
                strLocation(1) = strbarLocA(0)
            End If
            If strbarLocA.Length > 1 Then
                strLocation(2) = strbarLocA(1)
            End If
            If strbarLocA.Length > 2 Then
                strLocation(3) = strbarLocA(2)
            End If

            If strbarLocA.Length > 3 Then
                strLocation(4) = strbarLocA(3)
            End If

            If strbarLocA.Length > 4 Then
                strLocation(5) = strbarLocA(4)
            End If
            If strbarLocA.Length > 5 Then
                strLocation(6) = strbarLocA(5)
            End If
            If strbarLocA.Length > 6 Then
                strLocation(7) = strbarLocA(6)
            End If


            If strbarLocA.Length > 7 Then
                strLocation(8) = strbarLocA(7)
            End If

            If strbarLocA.Length > 8 Then
                strLocation(9) = strbarLocA(8)
            End If


            inviewer.RemoveAllRegions()

            Dim gdraWidth As Integer = inviewer.PageWidth


            Dim gdraHeight As Integer = inviewer.PageHeight


            ' The viewer sizes read above are replaced by the image's pixel size, which becomes
            ' the denominator of the scale.
            gdraWidth = _gdPictureImaging.GetWidth(inimage)
            gdraHeight = _gdPictureImaging.GetHeight(inimage)


            Dim scalWidth As Single = inviewer.PageWidth / gdraWidth
            Dim scalHeight As Single = inviewer.PageHeight / gdraHeight
            For i As Integer = 1 To 9
                If Not IsNothing(strLocation(i)) Then
                    If strLocation(i).Length > 3 Then

                        ' Comma-separated barcode boxes are changed to the colon-separated form
                        ' used by zone strings. Items 0 to 3 are then read as X, Y, width and
                        ' height.
                        strLocation(i) = Replace(strLocation(i), ",", ":")

                        ' The Single product is rounded when stored in an Integer, so 0.5 × 401 =
                        ' 200.5 becomes 200 under Visual Basic's round-half-to-even rule.
                        locX = scalWidth * (GetZoneItem((strLocation(i)), 0))
                        locY = scalHeight * (GetZoneItem(strLocation(i), 1))
                        locW = scalWidth * (GetZoneItem(strLocation(i), 2))
                        locH = scalHeight * (GetZoneItem(strLocation(i), 3))

                        ' Confidence maps to colour as follows: 5 or more is Green, 4 LightGreen,
                        ' 3 Gold and 2 Salmon. Anything lower, including 0 or an unreadable value,
                        ' is Red.
                        thisconfid = GetDataKey(strbarconfidence, i - 1, "|")
                        If thisconfid >= 5 Then
                            Scolor = System.Drawing.Color.Green
                        ElseIf thisconfid = 4 Then
                            Scolor = System.Drawing.Color.LightGreen
                        ElseIf thisconfid = 3 Then
                            Scolor = System.Drawing.Color.Gold
                        ElseIf thisconfid = 2 Then
                            Scolor = System.Drawing.Color.Salmon
                        Else
                            Scolor = System.Drawing.Color.Red
                        End If
                        ' Regions are named "bar1" to "bar9" by slot.
                        regID = inviewer.AddRegion("bar" & i.ToString, locX, locY, locW, locH, ForegroundMixMode.ForegroundMixModeMaskPen, Scolor)
                        inviewer.SetRegionEditable(regID, False)

                    End If
                End If
            Next


        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' PDF variant of the barcode overlay, limited to four barcodes and named after MiningProps
    ''' fields. It renders GDcurrentPDF once only to learn the page's pixel size, then scales the
    ''' stored coordinates to the viewer page.
    ''' </summary>
    Private Sub displayBarcodeRegionsinViewer(ByRef inPDF As GdPicture14.GdPicturePDF, ByVal strbarLocations As String, ByVal strbarconfidence As String, ByVal inviewer As GdPicture14.GdViewer)
        Try

            inviewer.RemoveAllRegions()
            If strbarLocations = "" Then
                Exit Sub
            End If

            Dim thisconfid As Integer
            Dim Scolor As System.Drawing.Color
            Dim locX As Integer
            Dim locY As Integer
            Dim locW As Integer
            Dim locH As Integer
            Dim regID As Integer
            ' Slots 1 to 4 are filled and read; slots 0 and 5 stay unused.
            Dim strLocation(5) As String

            Dim strbarLocA As String() = strbarLocations.Split("|")
            If strbarLocA.Length > 0 Then
                strLocation(1) = strbarLocA(0)
            End If
            If strbarLocA.Length > 1 Then
                strLocation(2) = strbarLocA(1)
            End If
            If strbarLocA.Length > 2 Then
                strLocation(3) = strbarLocA(2)
            End If

            If strbarLocA.Length > 3 Then
                strLocation(4) = strbarLocA(3)
            End If

            inviewer.RemoveAllRegions()
            inPDF.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitUndefined)

            Dim gdraWidth As Integer = inviewer.PageWidth


            Dim gdraHeight As Integer = inviewer.PageHeight

            ' The temporary image exists only to measure the page. It is released immediately
            ' after, so no handle is kept.
            Dim tmpImage As Integer = GDcurrentPDF.RenderPageToGdPictureImage(CSng(IRSession.RenderDPI), True)

            gdraWidth = _gdPictureImaging.GetWidth(tmpImage)
            gdraHeight = _gdPictureImaging.GetHeight(tmpImage)
            _gdPictureImaging.ReleaseGdPictureImage(tmpImage)

            ' For example, a viewer PageHeight of 1100 with a 2200-pixel render gives a scale of
            ' 0.5 for Y and height.
            Dim scalWidth As Single = inviewer.PageWidth / gdraWidth
            Dim scalHeight As Single = inviewer.PageHeight / gdraHeight
            For i As Integer = 1 To 4
                If Not IsNothing(strLocation(i)) Then
                    If strLocation(i).Length > 3 Then

                        strLocation(i) = Replace(strLocation(i), ",", ":")

                        locX = scalWidth * (GetZoneItem(strLocation(i), 0))
                        locY = scalHeight * (GetZoneItem(strLocation(i), 1))
                        locW = scalWidth * (GetZoneItem(strLocation(i), 2))
                        locH = scalHeight * (GetZoneItem(strLocation(i), 3))

                        thisconfid = GetDataKey(strbarconfidence, i - 1, "|")
                        ' This scale has no Salmon step. Because thisconfid is an Integer, "> 3"
                        ' means 4 and "> 2" means 3, so 2 or lower is Red.
                        If thisconfid >= 5 Then
                            Scolor = System.Drawing.Color.Green
                        ElseIf thisconfid > 3 Then
                            Scolor = System.Drawing.Color.LightGreen
                        ElseIf thisconfid > 2 Then
                            Scolor = System.Drawing.Color.Gold
                        Else
                            Scolor = System.Drawing.Color.Red
                        End If
                        ' Region i is labelled with MiningProps.Fields(i).Name, which ties barcode
                        ' slot order to field order.
                        regID = inviewer.AddRegion(MiningProps.Fields(i).Name, locX, locY, locW, locH, ForegroundMixMode.ForegroundMixModeMaskPen, Scolor)
                        inviewer.SetRegionEditable(regID, False)

                    End If
                End If
            Next


        Catch ex As Exception
        End Try

    End Sub


    Private Sub btnQAZoomIn_Click(sender As Object, e As EventArgs) Handles btnQAZoomIn2.Click
        ' Dividing by 0.85 enlarges by about 1.18 times. Zoom out multiplies by 0.85, so one click
        ' of each returns close to the original zoom.
        TreeGXQA.Zoom = TreeGXQA.Zoom / 0.85
    End Sub

    Private Sub btnQAZoomoutClick(sender As Object, e As EventArgs) Handles btnQAZoomOut2.Click
        TreeGXQA.Zoom = TreeGXQA.Zoom * 0.85
    End Sub

    Private Sub btnBrowseBackups_Click(sender As Object, e As EventArgs) Handles btnBrowseBackups.Click
        ' The chosen folder is also stored in MiningProps.BackupFolder, which mainReleaseFile
        ' reads to decide whether to copy the source before moving it.
        If FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtBackupFolder.Text = FolderBrowserDialog1.SelectedPath
            MiningProps.BackupFolder = txtBackupFolder.Text

        End If

    End Sub

    Private Sub chkBackupDocType_CheckedChanged(sender As Object, e As EventArgs) Handles chkBackupDocType.CheckedChanged
        ' The backup folder can be edited or browsed only while backup is turned on.
        txtBackupFolder.Enabled = chkBackupDocType.Checked
        btnBrowseBackups.Enabled = chkBackupDocType.Checked
    End Sub

    Private Sub chkFeatBatchWatch_CheckedChanged(sender As Object, e As EventArgs) Handles chkFeatBatchWatch.CheckedChanged
        ' The watching and QC tabs appear and disappear together with the batch-watch feature.
        TabItemWatching.Visible = chkFeatBatchWatch.Checked
        TabItemQC.Visible = chkFeatBatchWatch.Checked

    End Sub


    Private Sub tileLicensing_Click(sender As Object, e As EventArgs) Handles tileLicensing.Click
        DisplayLicenseForm("")
    End Sub

    Private Sub btnRegforFullTrial_Click(sender As Object, e As EventArgs)
        ' Opens a fixed portal address with the shell's default handler.
        Dim myupUrl As String = "http://www.portal.example/Account/Login?desktop=yes"
        If myupUrl = "" Then

        Else
            Process.Start(myupUrl)
        End If

    End Sub

    Private Sub btnQCRemoveDocument_Click(sender As Object, e As EventArgs) Handles btnRemove2.Click
        Try
            ' The sender is normally the button, so the cast gives Nothing and the selected tree
            ' node is used instead.
            Dim selnode As DevComponents.Tree.Node = TryCast(sender, DevComponents.Tree.Node)

            If Not IsNothing(TreeGXQA.SelectedNode) Then
                selnode = TreeGXQA.SelectedNode
                Dim strGUID As String
                Dim myresults As MsgBoxResult = MsgBox("Are you sure you want to delete this document?", MsgBoxStyle.YesNo)
                If myresults = MsgBoxResult.Yes Then
                    ' The node Tag holds the document key used by the database calls. Removal is
                    ' recorded as status "Deleted" with a page count of 0.
                    strGUID = CStr(selnode.Tag)
                    dbUpdateDocumentStatus(strGUID, "Deleted", "Document removed from the Quality process.", 0)
                    Dim TempCount = DBFillTreeWithQA(Me.TreeGXQA)
                    ' The count tile shows the number of remaining QC documents as large bold
                    ' markup; Chr(34) quotes the size attribute.
                    mtQA.Text = "<br/><b><font size=" & Chr(34) & "+8" & Chr(34) & "> " & TempCount.ToString & "</font><br/></b>"

                End If

            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Releases the selected QC document. It checks that a node is selected and that the Title
    ''' field is filled, runs database validation when enabled, loads the stored results and saves
    ''' the operator's barcode and text values. It then moves the file through mainReleaseFile and,
    ''' on success, marks the document Completed and moves on to the next node.
    ''' </summary>
    Private Sub btnQCSave_Click(sender As Object, e As EventArgs) Handles btnRelease2.Click
        Try
            Dim selnode As DevComponents.Tree.Node = TryCast(sender, DevComponents.Tree.Node)
            Dim selctl As Control

            Dim celvalue(10) As String
            Dim colformula(10) As String
            Dim colvalue As Integer
            Dim outstrCoordinates As String = ""
            Dim strSplitnumber As String = "1"
            Dim strminingDef As String = ""

            Dim strOriginImage As String = ""
            Dim strOriginPDF As String = ""
            Dim strOriginTIFF As String = ""
            Dim strOriginTxt As String = ""
            Dim outfolder As String
            Dim strFinalFile As String = ""
            Dim strNewFile As String = ""
            Dim strBarNewFile As String = ""
            Dim strTextMinedNewFile As String = ""
            Dim strbarLocations As String = ""

            Dim strbarConfones As String = ""
            Dim strTextMined As String = ""
            Dim PageCount As Integer
            ' Either no selection or a node index below zero stops the release with a notice.
            If IsNothing(TreeGXQA.SelectedNode) Then
                popupNotification(" No documents selected Or available")
                Exit Sub
            End If
            If TreeGXQA.SelectedNode.Index < 0 Then
                popupNotification(" No documents selected Or available")
                Exit Sub
            End If
            ' Only the first TextBox tagged "Title" is checked, and the loop ends there whether or
            ' not it was empty.
            For Each selctl In PanelIndexFile.Controls
                If TypeOf selctl Is TextBox Then
                    If selctl.Tag = "Title" Then
                        If selctl.Text = "" Then
                            popupWarning("Please enter a value in the Title Field")
                            Exit Sub

                        End If
                        Exit For

                    End If
                End If
            Next


            If IRSession.DBIndexing = True Then
                ' On failed validation btnIndexDoc is re-enabled so the operator can correct the
                ' data and try again.
                If ValidData() = False Then
                    btnIndexDoc.Enabled = True
                    Exit Sub
                End If
            End If


            ' The node Tag is the document key, passed as strOriginPDF to every database call
            ' below.
            strOriginPDF = CStr(TreeGXQA.SelectedNode.Tag)

            strOriginTIFF = ""
            strOriginImage = ""
            strOriginTxt = ""
            Dim strFinalContent As String = ""
            Dim tmptextmeta As String = ""
            Dim tmpbarmeta As String = ""
            Dim tmpintegmeta As String = ""

            ' The file released later is strOriginImage. If this lookup leaves it empty,
            ' File.Exists fails and no file is moved.
            dbGetQAFileResults(strOriginPDF, strOriginImage, strOriginTIFF, strFinalContent, strOriginTxt, strFinalFile, strNewFile, strbarLocations, strTextMined, MiningProps.QAConfidence)

            outfolder = ""
            strBarNewFile = ""
            strTextMinedNewFile = ""
            ' The loop further down reads colvalue as the number of index fields and
            ' celvalue(1..colvalue) as their values.
            PrepareIndexData(colformula, celvalue, colvalue, outstrCoordinates, strSplitnumber, strOriginPDF)


            'Needs to be captured before the document is closed
            PageCount = Me.GdViewerIndexing.PageCount
            ' Both the PDF object and the viewer give up the document before the file is moved,
            ' and DoEvents lets pending UI work run. A file still held open would take the copy
            ' branch in mainReleaseFile.
            GDcurrentPDF.CloseDocument()
            GdViewerIndexing.CloseDocument()
            Me.GdViewerIndexing.Clear()
            Me.GDcurrentPDF.ClearCachedResources()
            Windows.Forms.Application.DoEvents()
            'Check if there is a barcode tobe added in metadata
            If MiningProps.BarcodeMining Then
                ' Barcode values come from the results box, so operator edits are what gets saved
                ' and used for renaming.
                strBarNewFile = txtResultsBarcodes.Text
                dbUpdateDocumentBarMining(strOriginPDF, strBarNewFile, txtResultsBarConfidence.Text, MiningProps.FileRenameString, MiningProps.FolderString)

            End If

            strTextMinedNewFile = ""

            If MiningProps.TextMining Then

                ' Values are joined with a trailing "|" and each gets a fixed confidence of 100.
                ' For example, "A" and "B" give "A|B|" and "100|100|".
                For i = 1 To colvalue


                    strTextMinedNewFile = strTextMinedNewFile & celvalue(i) & "|"

                    tmptextmeta = tmptextmeta & "100|"


                Next
                dbUpdateDocumentOCRMining(strOriginPDF, strTextMinedNewFile, tmptextmeta, MiningProps.FileRenameString, MiningProps.FolderString)

            End If

            outfolder = ""


            Dim strOrigFile As String = strOriginImage

            ' If the source file is gone, nothing is released, the status is left unchanged and
            ' the tree is still refreshed.
            If IO.File.Exists(strOrigFile) Then

                ' The child nodes are cleared before the release, and DBFillTreeWithQA rebuilds
                ' them afterwards.
                TreeGXQA.Nodes(0).Nodes.Clear()

                ' Completed is written only on success. On failure mainReleaseFile has already
                ' marked the document Rejected.
                If mainReleaseFile(strOriginPDF, strOrigFile, outfolder, strBarNewFile, strTextMinedNewFile) = True Then
                    dbUpdateDocumentStatus(strOriginPDF, "Completed", "", PageCount)
                End If



            End If

            Dim TempCount = DBFillTreeWithQA(Me.TreeGXQA)
            mtQA.Text = "<br/><b><font size=" & Chr(34) & "+8" & Chr(34) & "> " & TempCount.ToString & "</font><br/></b>"

            'Here we clear the information after saving and remove it from the tree
            For Each selctl In PanelIndexFile.Controls
                If TypeOf selctl Is TextBox Or TypeOf selctl Is ComboBox Then
                    selctl.Text = ""
                    selctl.BackColor = System.Drawing.Color.White
                End If
            Next
            GdViewerIndexing.CloseDocument()
            GDcurrentPDF.CloseDocument()
            ' The first remaining document is selected so the operator can continue straight away.
            If TreeGXQA.Nodes(0).Nodes.Count > 0 Then
                TreeGXQA.SelectedNode = TreeGXQA.Nodes(0).Nodes(0)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Moves a released file to DestinationFolder under a name built from FileRenameString and
    ''' FolderString. The templates are filled with the "|"-separated barcode and text values and
    ''' the %split, %seq and %filename tokens. The final path goes back through outDestPath. Returns
    ''' True on success; on any exception it marks the document Rejected, logs it and returns False.
    ''' </summary>
    Private Function mainReleaseFile(ByVal strguid As String, ByVal InFile As String, ByRef outDestPath As String, _
                                ByVal strBarcodes As String, ByVal strTextmined As String) As Boolean
        Try
            Dim tmpName As String = ""
            Dim tmpFolder As String = ""
            Dim backupPath As String = ""
            outDestPath = ""
            Dim tmpext As String = ""

            Dim strF As String = ""
            tmpext = IO.Path.GetExtension(InFile)


            Dim tmpfil As String
            Dim tmpRenam As String = MiningProps.FileRenameString
            ' A file sent back from rejection keeps ".rejected" at the end. The path is stripped
            ' of it, ignoring case, so the real extension is found: "C:\In\Scan.PDF.rejected"
            ' gives extension ".PDF". The file name used for %filename keeps its case.
            If InFile.ToLower.Contains(".rejected") Then
                strF = Replace(InFile, ".rejected", "", 1, -1, CompareMethod.Text)
                tmpext = IO.Path.GetExtension(strF)
            Else
                strF = IO.Path.GetFileName(InFile)
            End If
            ' With SaveToPelriVan set, strF is the plain file name, so a ".rejected" suffix stays
            ' in the %filename value.
            If MiningProps.SaveToPelriVan Then
                strF = IO.Path.GetFileName(InFile)

            End If
            ' When the template yields nothing, a new GUID is used so the file still gets a unique
            ' name.
            tmpName = GetFileName(tmpRenam, strBarcodes, "|", IO.Path.GetFileNameWithoutExtension(strF), strTextmined, 1)
            If tmpName = "" Then
                tmpName = System.Guid.NewGuid.ToString
            End If

            ' Token detection ignores case. %split and %seq are replaced in any case, while
            ' %filename is replaced in three spellings only. Both %split and %seq take the same
            ' split number.
            If tmpName.ToLower.Contains("%split") Then
                tmpName = Replace(tmpName, "%split", ActiveFile.SplitNumber.ToString, 1, -1, CompareMethod.Text)
            End If
            If tmpName.ToLower.Contains("%seq") Then
                tmpName = Replace(tmpName, "%seq", ActiveFile.SplitNumber.ToString, 1, -1, CompareMethod.Text)
            End If
            If tmpName.ToLower.Contains("%filename") Then
                tmpName = tmpName.Replace("%filename", IO.Path.GetFileNameWithoutExtension(strF))
                tmpName = tmpName.Replace("%Filename", IO.Path.GetFileNameWithoutExtension(strF))
                tmpName = tmpName.Replace("%FileName", IO.Path.GetFileNameWithoutExtension(strF))
            End If

            ' Special characters are replaced before the name is also fed into the folder template
            ' below.
            tmpName = ReplaceSpecialCharacters(tmpName, True)
            If MiningProps.FolderString <> "" Then
                ' The folder template receives the finished file name as its file-name value and
                ' then gets the same %split and %seq substitution.
                tmpFolder = GetFileName(MiningProps.FolderString, strBarcodes, "|", tmpName, strTextmined, 1)
                tmpFolder = ReplaceSpecialCharacters(tmpFolder, True)
                If tmpFolder.ToLower.Contains("%split") Then
                    tmpFolder = Replace(tmpFolder, "%split", ActiveFile.SplitNumber.ToString, 1, -1, CompareMethod.Text)
                End If
                If tmpFolder.ToLower.Contains("%seq") Then
                    tmpFolder = Replace(tmpFolder, "%seq", ActiveFile.SplitNumber.ToString, 1, -1, CompareMethod.Text)
                End If

                ' For example, DestinationFolder "D:\Out", folder "Acme", name "INV01" and
                ' extension ".pdf" give "D:\Out\Acme\INV01.pdf".
                outDestPath = tmpFolder & "\" & tmpName & tmpext
            Else

                outDestPath = tmpName & tmpext
            End If
            outDestPath = MiningProps.DestinationFolder & "\" & outDestPath
            Dim pageCount As Integer
            If Not System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(outDestPath)) Then
                Try
                    System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(outDestPath))

                Catch ex As Exception
                    ' A directory failure marks the document Rejected and logs it, but the method
                    ' continues on to the move.
                    mvarExceptionCount = mvarExceptionCount + 1
                    dbUpdateDocumentStatus(strguid, "Rejected", "Problem creating destination directory.", 0)
                    DBAddException(strguid, "CreateDirectory", "CreateDirectory", "Problem creating destination directory.")
                End Try
            End If

            Dim strbackfile As String = ""
            ' The check is repeated, so the MoveFile branch runs only if the file is freed between
            ' the two calls. A file still in use is copied, not moved, and stays at its source.
            ' An existing destination is first given a sequence name, so neither branch
            ' overwrites it.
            If System.IO.File.Exists(outDestPath) Then
                outDestPath = GetSequFileName(outDestPath)
            End If
            If FileInUse(InFile) Then
                If FileInUse(InFile) Then
                    mvarExceptionCount = mvarExceptionCount + 1

                    DBAddException(strguid, "FileInUse", "Open File", "File Is In use by another process")

                    IO.File.Copy(InFile, outDestPath)
                Else
                    MoveFile(InFile, outDestPath)
                End If
            Else

                ' Checked again in this branch so a file that appeared since the first check is
                ' not overwritten by File.Move.
                If System.IO.File.Exists(outDestPath) Then
                    outDestPath = GetSequFileName(outDestPath)
                End If
                If MiningProps.BackupFolder <> "" Then
                    ' The backup keeps the source file name. ".rejected" is removed here with a
                    ' case-sensitive match, unlike the case-insensitive removal above. An existing
                    ' backup gets a sequence name.
                    strbackfile = MiningProps.BackupFolder & "\" & System.IO.Path.GetFileName(InFile)
                    strbackfile = Replace(strbackfile, ".rejected", "")
                    If Not IO.Directory.Exists(MiningProps.BackupFolder) Then
                        IO.Directory.CreateDirectory(MiningProps.BackupFolder)
                    End If
                    If System.IO.File.Exists(strbackfile) Then
                        strbackfile = GetSequFileName(strbackfile)
                    End If
                    IO.File.Copy(InFile, strbackfile)
                End If
                ' Unlike the copy branch, the move removes the source file.
                IO.File.Move(InFile, outDestPath)


                If MiningProps.SplitFiles Then

                Else

                End If

                ' The searchable-PDF checkbox is synced from the profile only on this branch.
                chkCreateSearchablePDF.Checked = MiningProps.SearchablePDF
            End If
            If MiningProps.SaveCSV Or MiningProps.SaveXML Then
                If IsNothing(strTextFields) = True Then
                    strTextFields = ""
                End If

                ' The export is given the final destination path, so it points to the renamed
                ' file.
                ExportCSVXMLData(strTextmined, strBarcodes, outDestPath)

            End If
            ' The QC result boxes are cleared only after a successful release, ready for the next
            ' document.
            txtResultsBarcodes.Text = ""
            txtResultsBarConfidence.Text = ""

            txtQCReason.Text = ""
            Return True


        Catch ex As Exception
            ' Any failure rejects the document with the exception message as its reason. The
            ' exception log always uses the CreateDirectory labels.
            mvarExceptionCount = mvarExceptionCount + 1
            dbUpdateDocumentStatus(strguid, "Rejected", ex.Message, 0)
            DBAddException(strguid, "CreateDirectory", "CreateDirectory", "Problem creating destination directory.")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' After confirmation, gives the selected document status "Rejected" with 1 as the last
    ''' argument, then rebuilds the QC tree and count tile.
    ''' </summary>
    Private Sub btnQCReject_Click(sender As Object, e As EventArgs) Handles btnReject2.Click
        Try
            Dim selnode As DevComponents.Tree.Node = TryCast(sender, DevComponents.Tree.Node)

            If Not IsNothing(TreeGXQA.SelectedNode) Then
                selnode = TreeGXQA.SelectedNode
                Dim strGUID As String
                Dim myresults As MsgBoxResult = MsgBox("Are you sure you want to reject this document?", MsgBoxStyle.YesNo)
                If myresults = MsgBoxResult.Yes Then
                    strGUID = CStr(selnode.Tag)
                    dbUpdateDocumentStatus(strGUID, "Rejected", "Document rejected from the Quality process.", 1)
                    Dim TempCount = DBFillTreeWithQA(Me.TreeGXQA)
                    mtQA.Text = "<br/><b><font size=" & Chr(34) & "+8" & Chr(34) & "> " & TempCount.ToString & "</font><br/></b>"

                End If

            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Moves the indexing viewer forward one page and updates the page buttons, disabling Next on
    ''' the last page. It then shows "Page n of m" and records selectedPage. When barcode mining is
    ''' on, it redraws that page's barcode regions from the per-page positions and confidences in
    ''' IRServices.
    ''' </summary>
    Private Sub btnIndexNextPage_Click(sender As Object, e As EventArgs) Handles btnIndexNextPage.Click

        If GdViewerIndexing.CurrentPage < GdViewerIndexing.PageCount Then
            GdViewerIndexing.DisplayNextPage()

            btnIndexPrevPage.Enabled = True
            If (GdViewerIndexing.CurrentPage = GdViewerIndexing.PageCount) Then

                btnIndexNextPage.Enabled() = False
            Else
                btnIndexNextPage.Enabled() = True
            End If
        Else

            btnIndexNextPage.Enabled() = False
            btnIndexPrevPage.Enabled() = True

        End If
        If (btnIndexNextPage.Enabled) Then
        Else
        End If

        If (btnIndexPrevPage.Enabled) Then

        Else
        End If

        lblIndexingPage.Text = "Page" & vbCrLf & GdViewerIndexing.CurrentPage.ToString() & " of " & GdViewerIndexing.PageCount.ToString()
        selectedPage = GdViewerIndexing.CurrentPage
        If MiningProps.BarcodeMining Then

            ' The per-page position and confidence lists are indexed by the viewer's current page
            ' number.
            displayBarcodeRegionsinViewer(GDcurrentPDF, IRServices.PageBarcodePositions(selectedPage), IRServices.PageConfidence(selectedPage), GdViewerIndexing)

        End If
    End Sub

End Class
