' Runs the quality-control review of mined documents: it builds zone field definitions for
' indexing, arranges the review panels for the active mining modes, draws zone and barcode
' rectangles on the viewer colored by confidence, and releases, rejects or removes the document
' selected in TreeGXQA. A release reads the stored results for the document, writes barcode and
' text values back, closes the viewer and GDcurrentPDF, then hands the file to mainReleaseFile,
' which builds the destination path from the rename and folder templates and moves the file. After
' each status change the QA tree is refilled and its result is shown in mtQA. The methods share
' MiningProps, GDcurrentPDF, m_currentImage, selectedPage and the tree.
Option Strict Off
Option Explicit On

Imports System.IO
Imports DevComponents.Tree

Imports System.Runtime.InteropServices
Imports GdPicture14
Imports DevComponents.DotNetBar

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Replaces the contents of ProfileDataSet with one table describing zone fields 1 to 5 of
    ''' myProps. It returns False if the dataset is missing or any step throws. A row is kept only
    ''' for a zone whose zoneLocation is not empty. For example, if only Fields(1) and Fields(3)
    ''' have locations, the table holds the rows zone1 and zone3. myProps.Fields is read from index
    ''' 1, not 0.
    ''' </summary>
    Private Function CreateDataTypeDS(ByVal myProps As MiningDef) As Boolean
        Try
            If IsNothing(ProfileDataSet) Then
                popupNotification("  Indexing dataset is missing ")
                Return False
            End If
            ProfileDataSet.Tables(0).Rows.Clear()
            Dim newRow As DataRow
            Dim dtDataType As New DataTable
            dtDataType.Columns.Add("FieldName", GetType(System.String))
            dtDataType.Columns.Add("DisplayName", GetType(System.String))
            dtDataType.Columns.Add("DataType", GetType(System.String))
            dtDataType.Columns.Add("AllowModify", GetType(System.Boolean))
            dtDataType.Columns.Add("ShowUI", GetType(System.Boolean))
            dtDataType.Columns.Add("Required", GetType(System.Boolean))
            dtDataType.Columns.Add("Regexrule", GetType(System.String))
            dtDataType.Columns.Add("InputBoxType", GetType(System.String))
            dtDataType.Columns.Add("DropDownSourceTable", GetType(System.String))
            dtDataType.Columns.Add("DropDownTextField", GetType(System.String))
            dtDataType.Columns.Add("DropDownValueField", GetType(System.String))
            dtDataType.Columns.Add("DefaultValue", GetType(System.String))
            For i = 1 To 5
                newRow = dtDataType.NewRow
                newRow("FieldName") = "zone" + i.ToString
                newRow("DisplayName") = "Zone" + i.ToString
                newRow("DataType") = "TextBox"
                ' The Boolean columns are assigned the string "True". The column type stores the
                ' value as a Boolean.
                newRow("AllowModify") = "True"
                newRow("ShowUI") = "True"
                newRow("Required") = "True"
                newRow("Regexrule") = myProps.Fields(i).RegexRule
                newRow("InputBoxType") = "TextBox"
                newRow("DropDownSourceTable") = ""
                newRow("DropDownTextField") = ""
                newRow("DropDownValueField") = ""
                newRow("DefaultValue") = myProps.Fields(i).zoneLocation
                If Not (myProps.Fields(i).Name = "") Then
                    ' A named field extends the label. For example, Fields(2).Name = "Invoice"
                    ' gives the DisplayName "Zone2 (Invoice)".
                    newRow("DisplayName") &= " (" & myProps.Fields(i).Name & ")"
                End If
                If Not (newRow("DefaultValue").ToString = "") Then
                    dtDataType.Rows.Add(newRow)
                End If
            Next

            ' The whole tables collection is replaced, so the dataset ends with exactly this one
            ' table.
            ProfileDataSet.Tables.Clear()
            ProfileDataSet.Tables.Add(dtDataType)
            Return True
        Catch ex As Exception

            ' Any error, including a missing Fields entry, is reported only through the False
            ' result.
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Shows the QC reason text and lays out the barcode result box and the reason box for one of
    ''' four cases, set by the TextMining and BarcodeMining flags in MiningProps. Only inBars,
    ''' inBarConfidence and inDesc reach the controls. Any exception leaves the layout as far as it
    ''' got.
    ''' </summary>
    Private Sub loadQCUI(ByVal InText As String, ByVal inTextConf As String, ByVal inBars As String, ByVal inBarConfidence As String, ByVal inDesc As String)
        Try
            Dim strdd As String()
            Dim strsplit As String()
            Dim strSubsplit As String()
            Dim intCount As Integer = 0
            Dim intcntr As Integer = 0
            gboxBarcodeResults.Visible = False
            gboxQCReason.Visible = True
            txtQCReason.Text = inDesc
            txtQCReason.Visible = True

            ' In both text-mining branches GroupIndexFile is made visible first. The combined
            ' text-and-barcode case then hides it again, after its position has been used to place
            ' the barcode box.
            If MiningProps.TextMining Then
                GroupIndexFile.Visible = True
                If MiningProps.BarcodeMining Then
                    gboxBarcodeResults.Visible = True
                    txtResultsBarcodes.Text = inBars
                    txtResultsBarConfidence.Text = inBarConfidence
                    ' The barcode box sits 50 units below the bottom of the index group. For
                    ' example, with Top 10 and Height 200 it goes to Top 260, and the reason box
                    ' goes 50 below the barcode box's bottom.
                    gboxBarcodeResults.Top = GroupIndexFile.Top + GroupIndexFile.Height + 50
                    gboxQCReason.Top = gboxBarcodeResults.Top + gboxBarcodeResults.Height + 50
                    GroupIndexFile.Visible = False
                Else
                    gboxBarcodeResults.Visible = False
                    ' The reason box is placed from the index group's height alone, not from its
                    ' Top plus height.
                    gboxQCReason.Top = GroupIndexFile.Height + 20
                End If
            Else
                GroupIndexFile.Visible = False
                If MiningProps.BarcodeMining Then
                    gboxBarcodeResults.Visible = True
                    txtResultsBarcodes.Text = inBars
                    txtResultsBarConfidence.Text = inBarConfidence
                    ' With text mining off, the barcode box takes the index group's slot, and the
                    ' reason box goes 20 below it.
                    gboxBarcodeResults.Top = GroupIndexFile.Top
                    gboxQCReason.Top = gboxBarcodeResults.Top + gboxBarcodeResults.Height + 20
                    GroupIndexFile.Visible = False
                Else
                    gboxBarcodeResults.Visible = False
                    gboxQCReason.Top = GroupIndexFile.Height
                End If

            End If

            strdd = New String(4) {}
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Draws the text-mining zones of inProps on the viewer. It reads the zone locations of fields
    ''' 1 to 9, renders the PDF into the shared m_currentImage and shows the first page. It then
    ''' adds a read-only region for each of zones 1 to 5 that has a location, colored by
    ''' GetTargetColor from that zone's confidence. The zone coordinates are taken as GetZoneItem
    ''' items 1 to 4 and passed to AddRegion without scaling.
    ''' </summary>
    Private Sub displayQARegionsinViewer(ByRef inPDF As GdPicture14.GdPicturePDF, ByVal inProps As MiningDef, ByVal strtextconfidence As String, ByVal inviewer As GdViewer, ByVal inwidth As Single, ByVal inheight As Single)
        Try
            Dim strdd As String()
            Dim barColor As Color
            Dim intx As Integer
            Dim inty As Integer
            Dim intw As Integer
            Dim inth As Integer

            Dim intZone As Integer
            Dim intconf As Integer
            Dim pageRotation As Integer = 0
            Dim pgWidth As Integer
            Dim pgHeight As Integer
            Dim RegionText As String
            Dim RegionId As Integer
            Dim strsplit As String()
            Dim strSubsplit As String()
            Dim intCount As Integer = 0
            Dim intcntr As Integer = 0
            Dim pdfWidth As Integer
            Dim pdfHeight As Integer
            Dim upperleftY As Integer
            Dim lowerrightY As Integer
            Dim upperleftx As Integer
            Dim lowerrightx As Integer
            Dim myZone As String()
            Dim X As Integer
            ' ReDim with 10 gives slots 0 to 10. Slots 1 to 9 are filled, so zone numbers index
            ' the array directly.
            ReDim myZone(10)
            For intcntr = 1 To 9
                myZone(intcntr) = inProps.Fields(intcntr).zoneLocation

            Next
            inviewer.RemoveAllRegions()
            inPDF.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitUndefined)
            pgWidth = inviewer.PageWidth
            pgHeight = inviewer.PageHeight
            ' The previous rendered image is freed unless it is the same handle held in
            ' mvarrenderpage. This stops that image from being released while it is still
            ' referenced elsewhere.
            If m_currentImage <> 0 AndAlso m_currentImage <> mvarrenderpage Then _gdPictureImaging.ReleaseGdPictureImage(m_currentImage)
            m_currentImage = inPDF.RenderPageToGdPictureImage(ModCCP.IRSession.RenderDPI, True, 0)
            If (m_currentImage = 0) Then
                popupWarning("No file Is loaded to process")
                Exit Sub
            End If
            inviewer.DisplayFirstPage()
            inviewer.SetZoomWidthViewer()

            For intcntr = 1 To 5
                ' Location strings of three characters or fewer are skipped. A Nothing entry would
                ' throw at .Length, and the Catch would silently stop the drawing loop.
                If myZone(intcntr).Length > 3 Then
                    upperleftx = GetZoneItem(myZone(intcntr), 1)
                    upperleftY = GetZoneItem(myZone(intcntr), 2)
                    lowerrightx = GetZoneItem(myZone(intcntr), 3)
                    lowerrightY = GetZoneItem(myZone(intcntr), 4)

                    intZone = myZone(intcntr).Split(New Char() {":"}).Length
                    ' The confidence lookup passes the zero-based position intcntr - 1 with the
                    ' separator "|", so zone 1 pairs with the first item of strtextconfidence.
                    intconf = GetDataKey(strtextconfidence, intcntr - 1, "|")

                    barColor = GetTargetColor(intconf)

                    Dim id As Integer

                    ' The region label comes from the shared MiningProps, while the location comes
                    ' from inProps. The two must describe the same field set.
                    id = inviewer.AddRegion(MiningProps.Fields(intcntr).Name, upperleftx, upperleftY, lowerrightx, lowerrightY, ForegroundMixMode.ForegroundMixModeMaskPen, barColor)
                    inviewer.SetRegionEditable(id, False)


                End If
            Next

        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Draws up to nine barcode rectangles on the viewer from the pipe-separated location list.
    ''' Each coordinate is scaled from the pixel size of the given GdPicture image to the viewer
    ''' page size. Colors follow the confidence value: 5 or more is green, 4 light green, 3 gold, 2
    ''' salmon, and anything else red.
    ''' </summary>
    Private Sub displayBarcodeRegionsinViewerFromGDImage(ByRef inimage As Integer, ByVal strbarLocations As String, ByVal strbarconfidence As String, ByVal inviewer As GdViewer)
        Try
            Dim strdd As String()
            Dim barColor As Color
            Dim intx As Integer
            Dim inty As Integer
            Dim intw As Integer
            Dim inth As Integer

            Dim intconf As Integer

            Dim pgWidth As Integer
            Dim pgHeight As Integer
            Dim RegionId As Integer
            Dim strsplit As String()
            Dim strSubsplit As String()
            Dim intCount As Integer = 0
            Dim intcntr As Integer = 0
            Dim pdfWidth As Integer
            Dim pdfHeight As Integer
            Dim upperleftY As Integer
            Dim lowerrightY As Integer
            Dim upperleftx As Integer
            Dim lowerrightx As Integer

            Dim X As Integer
            Dim barLocations As String()

            ReDim barLocations(10)

            inviewer.RemoveAllRegions()

            ' An empty location string leaves the viewer with no regions, because all regions were
            ' removed just above.
            If (strbarLocations = "") Then
                Exit Sub
            End If

            ' The first nine items fill slots 1 to 9, and any further items are ignored. For
            ' example, "a|b" fills slots 1 and 2 and leaves the rest Nothing.
            strsplit = strbarLocations.Split(New Char() {"|"})

            If strsplit.Length > 0 Then
                barLocations(1) = strsplit(0)
            End If
            If strsplit.Length > 1 Then
                barLocations(2) = strsplit(1)
            End If
            If strsplit.Length > 2 Then
                barLocations(3) = strsplit(2)
            End If
            If strsplit.Length > 3 Then
                barLocations(4) = strsplit(3)
            End If
            If strsplit.Length > 4 Then
                barLocations(5) = strsplit(4)
            End If
            If strsplit.Length > 5 Then
                barLocations(6) = strsplit(5)
            End If
            If strsplit.Length > 6 Then
                barLocations(7) = strsplit(6)
            End If
            If strsplit.Length > 7 Then
                barLocations(8) = strsplit(7)
            End If
            If strsplit.Length > 8 Then
                barLocations(9) = strsplit(8)
            End If

            inviewer.RemoveAllRegions()

            pgWidth = inviewer.PageWidth
            pgHeight = inviewer.PageHeight
            ' The viewer sizes read just above are overwritten here by the image's pixel
            ' dimensions. The viewer size is read again directly when the ratios are computed.
            pgWidth = _gdPictureImaging.GetWidth(inimage)
            pgHeight = _gdPictureImaging.GetHeight(inimage)
            ' Example: a viewer page width of 850 and an image width of 1700 give a ratio of 0.5.
            ' Assigning the product to an Integer rounds to even, so 201 × 0.5 = 100.5 becomes
            ' 100.
            Dim widthpxRatio As Single = inviewer.PageWidth / pgWidth
            Dim heightpxRatio As Single = inviewer.PageHeight / pgHeight
            For intcntr = 1 To 9
                If Not IsNothing(barLocations(intcntr)) Then
                    If barLocations(intcntr).Length > 3 Then
                        ' Commas are turned into colons so that GetZoneItem can read the items.
                        ' "120,40,300,80" becomes "120:40:300:80". Items 0 and 2 are scaled
                        ' horizontally, and items 1 and 3 vertically.
                        barLocations(intcntr) = Replace(barLocations(intcntr), ",", ":")

                        intx = GetZoneItem(barLocations(intcntr), (0)) * widthpxRatio
                        inty = GetZoneItem(barLocations(intcntr), (1)) * heightpxRatio
                        intw = GetZoneItem(barLocations(intcntr), (2)) * widthpxRatio
                        inth = GetZoneItem(barLocations(intcntr), (3)) * heightpxRatio

                        ' The confidence for barcode n is taken from position n - 1 of the
                        ' pipe-separated confidence string.
                        intconf = GetDataKey(strbarconfidence, intcntr - 1, "|")
                        If (intconf >= 5) Then
                            barColor = Color.Green
                        ElseIf (intconf = 4) Then
                            barColor = Color.LightGreen
                        ElseIf (intconf = 3) Then
                            barColor = Color.Gold
                        ElseIf (intconf = 2) Then
                            barColor = Color.Salmon
                        Else
                            barColor = Color.Red

                        End If

                        Dim id As Integer

                        ' Regions are labeled "bar1" to "bar9" by slot and cannot be edited by the
                        ' user.
                        id = inviewer.AddRegion("bar" + intcntr.ToString, intx, inty, intw, inth, ForegroundMixMode.ForegroundMixModeMaskPen, barColor)
                        inviewer.SetRegionEditable(id, False)

                    End If
                End If
            Next

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Works like the image-based variant but for at most four barcodes. The pixel size comes from
    ''' rendering GDcurrentPDF rather than from a passed image handle. Labels use the MiningProps
    ''' field names, and the color scale is coarser: 5 or more is green, 4 light green, 3 gold, and
    ''' anything else red.
    ''' </summary>
    Private Sub displayBarcodeRegionsinViewer(ByRef inPDF As GdPicture14.GdPicturePDF, ByVal strbarLocations As String, ByVal strbarconfidence As String, ByVal inviewer As GdViewer)
        Try
            Dim strdd As String()
            Dim barColor As Color
            Dim intx As Integer
            Dim inty As Integer
            Dim intw As Integer
            Dim inth As Integer

            Dim intconf As Integer

            Dim pageRotation As Integer = 0
            Dim pgWidth As Integer
            Dim pgHeight As Integer
            Dim RegionId As Integer
            Dim strsplit As String()
            Dim strSubsplit As String()
            Dim intCount As Integer = 0
            Dim intcntr As Integer = 0
            Dim pdfWidth As Single
            Dim pdfHeight As Single
            Dim upperleftY As Single
            Dim lowerrightY As Single
            Dim upperleftx As Single
            Dim lowerrightx As Single

            Dim X As Integer
            Dim barLocations As String()
            Dim tmpImage As Integer
            ReDim barLocations(5)

            inviewer.RemoveAllRegions()

            If (strbarLocations = "") Then
                Exit Sub
            End If

            strsplit = strbarLocations.Split(New Char() {"|"})
            If strsplit.Length > 0 Then
                barLocations(1) = strsplit(0)
            End If
            If strsplit.Length > 1 Then
                barLocations(2) = strsplit(1)
            End If
            If strsplit.Length > 2 Then
                barLocations(3) = strsplit(2)
            End If
            If strsplit.Length > 3 Then
                barLocations(4) = strsplit(3)
            End If


            inviewer.RemoveAllRegions()

            inPDF.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitUndefined)
            pgWidth = inviewer.PageWidth
            pgHeight = inviewer.PageHeight
            ' The page is rendered only to learn its pixel size. The temporary image is released
            ' right after, so no image handle is kept.
            tmpImage = GDcurrentPDF.RenderPageToGdPictureImage(ModCCP.IRSession.RenderDPI, True, 0)
            pgWidth = _gdPictureImaging.GetWidth(tmpImage)
            pgHeight = _gdPictureImaging.GetHeight(tmpImage)
            _gdPictureImaging.ReleaseGdPictureImage(tmpImage)
            Dim widthpxRatio As Single = inviewer.PageWidth / pgWidth
            Dim heightpxRatio As Single = inviewer.PageHeight / pgHeight
            For intcntr = 1 To 4
                If Not IsNothing(barLocations(intcntr)) Then
                    If barLocations(intcntr).Length > 3 Then
                        barLocations(intcntr) = Replace(barLocations(intcntr), ",", ":")

                        intx = GetZoneItem(barLocations(intcntr), (0)) * widthpxRatio
                        inty = GetZoneItem(barLocations(intcntr), (1)) * heightpxRatio
                        intw = GetZoneItem(barLocations(intcntr), (2)) * widthpxRatio
                        inth = GetZoneItem(barLocations(intcntr), (3)) * heightpxRatio

                        intconf = GetDataKey(strbarconfidence, intcntr - 1, "|")
                        If (intconf >= 5) Then
                            barColor = Color.Green
                        ElseIf (intconf > 3) Then
                            barColor = Color.LightGreen
                        ElseIf (intconf = 3) Then
                            barColor = Color.Gold
                        Else
                            barColor = Color.Red
                        End If

                        Dim id As Integer

                        ' Barcode n is labeled with the name of MiningProps field n, so
                        ' MiningProps must have at least four fields.
                        id = inviewer.AddRegion(MiningProps.Fields(intcntr).Name, intx, inty, intw, inth, ForegroundMixMode.ForegroundMixModeMaskPen, barColor)
                        inviewer.SetRegionEditable(id, False)

                    End If
                End If
            Next

        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnQAZoomIn_Click(sender As Object, e As EventArgs) Handles btnQAZoomIn2.Click
        ' Dividing by 0.85 enlarges the tree by about 1.176, which is the inverse of the zoom-out
        ' step. In then out returns to the same zoom, for example 1.0 to 1.176 and back to 1.0.
        TreeGXQA.Zoom = TreeGXQA.Zoom / 0.85
    End Sub


    Private Sub btnQAZoomoutClick(sender As Object, e As EventArgs) Handles btnQAZoomOut2.Click
        TreeGXQA.Zoom = TreeGXQA.Zoom * 0.85
    End Sub

    Private Sub btnBrowseBackups_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBrowseBackups.Click
        ' The chosen folder goes to both the text box and MiningProps.BackupFolder.
        ' mainReleaseFile reads BackupFolder to decide whether to keep a backup copy.
        If FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtBackupFolder.Text = FolderBrowserDialog1.SelectedPath
            MiningProps.BackupFolder = txtBackupFolder.Text

        End If
    End Sub

    Private Sub chkBackupDocType_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkBackupDocType.CheckedChanged
        ' Unchecking disables the folder controls, but the value already stored in
        ' MiningProps.BackupFolder is left as it is.
        txtBackupFolder.Enabled = chkBackupDocType.Checked
        btnBrowseBackups.Enabled = chkBackupDocType.Checked

    End Sub

    Private Sub chkFeatBatchWatch_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkFeatBatchWatch.CheckedChanged
        ' The watching and QC tabs are always shown or hidden together, following the one
        ' checkbox.
        TabItemWatching.Visible = chkFeatBatchWatch.Checked
        TabItemQC.Visible = chkFeatBatchWatch.Checked
    End Sub


    Private Sub tileLicensing_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tileLicensing.Click

        DisplayLicenseForm("")

    End Sub
    ''' <summary>
    ''' Opens a fixed web address through the shell with the default handler. This method has no
    ''' Handles clause.
    ''' </summary>
    Private Sub btnRegforFullTrial_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim strurl As String
        strurl = "http://www.docs-portal.example/Account/Login?desktop=yes"
        If Not strurl = "" Then System.Diagnostics.Process.Start(strurl)

    End Sub

    ''' <summary>
    ''' Asks for confirmation, then marks the selected document Deleted with a page count of 0 and
    ''' refreshes the QA tree. The node taken from sender is always replaced by the tree's selected
    ''' node. Errors are shown in a message box.
    ''' </summary>
    Private Sub btnQCRemoveDocument_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemove2.Click
        Try
            Dim aNode As DevComponents.Tree.Node
            aNode = TryCast(sender, DevComponents.Tree.Node)
            If Not IsNothing(TreeGXQA.SelectedNode) Then
                aNode = TreeGXQA.SelectedNode
                If MsgBox("Are you sure you want to delete this document?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    dbUpdateDocumentStatus(aNode.Tag, "Deleted", "Document removed from the Quality process.", 0)
                    ' DBFillTreeWithQA reloads the tree. Its return value is displayed in mtQA
                    ' inside bold +8 font markup.
                    mtQA.Text = "<br/><b><font size=" & ControlChars.Quote & "+8" & ControlChars.Quote & "> " & DBFillTreeWithQA(TreeGXQA).ToString & "</font><br/></b>"
                End If

            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Releases the selected QA document. It checks the selection, a non-empty Title field and,
    ''' when DB indexing is on, ValidData. It then loads the stored results, gathers the field
    ''' values, closes the open document, writes the mining results, moves the file through
    ''' mainReleaseFile and marks it Completed. Finally it refreshes the tree, clears the index
    ''' panel and selects the next document. Any exception is shown in a message box and ends the
    ''' release at that point.
    ''' </summary>
    Private Sub btnQCSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRelease2.Click
        Try
            Dim strResults As String()
            Dim strFieldValues As String()
            Dim ctrl As Control
            Dim intPageCount As Integer
            Dim newFileName As String
            Dim strDestPath As String
            Dim strqafile As String
            Dim strguid As String
            Dim strFolder As String
            Dim strDocType As String


            Dim strResultsConf As String
            Dim strInPDF As String
            Dim strFieldsOcrConf2 As String
            Dim strSavedPDF As String
            Dim strOriginalFilename As String
            Dim strResultsText As String
            Dim strTextFields2 As String
            Dim strTextFieldsConf As String
            Dim strFieldsOcr2 As String
            Dim strResultsBarcodes As String
            Dim strResultsBarConfidence As String
            Dim strResultsOCRConf As String

            Dim strRejectReason As String
            Dim strBarcodeVals As String
            Dim strBarcodeConf As String
            Dim strTextVals As String
            Dim intResult As Integer
            Dim intfieldCount As Integer
            Dim intPageCount2 As Integer


            strResults = New String(10) {}
            strFieldValues = New String(10) {}
            strRejectReason = ""
            strFolder = ""
            strDocType = "1"
            If IsNothing(TreeGXQA.SelectedNode) Then
                popupNotification(" No documents selected Or available")
                Exit Sub
            End If
            If TreeGXQA.SelectedNode.Index < 0 Then
                popupNotification(" No documents selected Or available")
                Exit Sub
            End If

            ' The loop stops at the first TextBox tagged "Title". If it is empty, the release is
            ' aborted with a warning. If no such box exists, the check passes.
            For Each ctrl In PanelIndexFile.Controls
                If TypeOf ctrl Is TextBox Then
                    If ctrl.Tag = "Title" Then
                        If ctrl.Text <> "" Then
                            Exit For
                        Else
                            popupWarning("Please enter a value in the Title Field")
                            Exit Sub
                        End If
                    End If
                End If
            Next

            If IRSession.DBIndexing Then
                ' On failed validation the index button is re-enabled and nothing further is done.
                If Not ValidData() Then
                    btnIndexDoc.Enabled = True
                    Exit Sub
                End If
            End If

            strguid = TreeGXQA.SelectedNode.Tag
            strDestPath = ""
            strqafile = ""
            strResultsBarcodes = ""
            strResultsBarConfidence = ""
            strOriginalFilename = ""
            strResultsText = ""
            strResultsOCRConf = ""
            strTextFieldsConf = ""

            dbGetQAFileResults(strguid, strDestPath, strqafile, strResultsBarcodes, strResultsBarConfidence, strOriginalFilename, strResultsText, strResultsOCRConf, strTextFieldsConf, MiningProps.QAConfidence)

            strTextVals = ""
            strBarcodeVals = ""
            strBarcodeConf = ""
            PrepareIndexData(strResults, strFieldValues, intfieldCount, strFolder, strDocType, strguid)
            intPageCount = GdViewerIndexing.PageCount

            ' Both the viewer and the shared PDF object are closed and their caches cleared before
            ' the file is moved. DoEvents lets the viewer finish before the move.
            GDcurrentPDF.CloseDocument()
            GdViewerIndexing.CloseDocument()
            GdViewerIndexing.Clear()
            GDcurrentPDF.ClearCachedResources()
            Application.DoEvents()

            If MiningProps.BarcodeMining Then
                strBarcodeVals = txtResultsBarcodes.Text
                dbUpdateDocumentBarMining(strguid, strBarcodeVals, txtResultsBarConfidence.Text, MiningProps.FileRenameString, MiningProps.FolderString)
            End If

            strTextVals = ""
            If MiningProps.TextMining Then
                ' Field values are joined with a trailing pipe, and each gets a confidence of 100.
                ' For example, the fields "A" and "B" give "A|B|" and "100|100|". The values are
                ' read from index 1 to intfieldCount.
                For i = 1 To intfieldCount
                    strTextVals &= strFieldValues(i) & "|"
                    strBarcodeConf &= "100|"
                Next
                dbUpdateDocumentOCRMining(strguid, strTextVals, strBarcodeConf, MiningProps.FileRenameString, MiningProps.FolderString)

            End If

            strInPDF = strDestPath
            If File.Exists(strInPDF) Then
                TreeGXQA.Nodes(0).Nodes.Clear()
                ' strRejectReason is passed to the ByRef outDestPath parameter, so it receives the
                ' destination path. The status is set to Completed only when the release returns
                ' True. On failure, mainReleaseFile has already marked the document Rejected.
                If mainReleaseFile(strguid, strInPDF, strRejectReason, strBarcodeVals, strTextVals) Then
                    dbUpdateDocumentStatus(strguid, "Completed", "", intPageCount)
                End If
            End If

            mtQA.Text = "<br/><b><font size=" & ControlChars.Quote & "+8" & ControlChars.Quote & "> " & DBFillTreeWithQA(TreeGXQA).ToString & "</font><br/></b>"
            'UI Cleanup
            For Each ctrl In PanelIndexFile.Controls
                ' Text and combo boxes are emptied and their background reset to white, clearing
                ' any highlight from validation.
                If TypeOf ctrl Is TextBox Or TypeOf ctrl Is ComboBox Then
                    ctrl.Text = ""
                    ctrl.BackColor = System.Drawing.Color.White
                End If
            Next

            GdViewerIndexing.CloseDocument()
            GDcurrentPDF.CloseDocument()

            ' The first remaining document is selected so review can continue with the next one.
            If TreeGXQA.Nodes(0).Nodes.Count > 0 Then
                TreeGXQA.SelectedNode = TreeGXQA.Nodes(0).Nodes(0)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)

            Exit Sub
        End Try
        Exit Sub


    End Sub
    ''' <summary>
    ''' Moves InFile under MiningProps.DestinationFolder with a name built from the rename template,
    ''' the mined barcode and text values and the original file name. An optional subfolder comes
    ''' from FolderString. It creates missing folders, avoids overwriting through GetSequFileName,
    ''' may keep a backup copy, may export CSV or XML, and then clears the QC text boxes.
    ''' outDestPath returns the final path. On any exception it marks the document Rejected with the
    ''' exception text, records an exception entry and returns False.
    ''' </summary>
    Private Function mainReleaseFile(ByVal strguid As String, ByVal InFile As String, ByRef outDestPath As String, ByVal strBarcodes As String, ByVal strTextmined As String) As Boolean
        Try
            Dim strFilename As String = ""
            Dim strFolder As String = ""
            outDestPath = ""
            Dim strBackupFile As String = ""
            Dim strFileExt As String = Path.GetExtension(InFile)
            Dim strBaseFilename As String
            Dim strOriginalFilename As String
            Dim strReplacement As String
            Dim strReplacementtext As String
            strBaseFilename = MiningProps.FileRenameString
            ' For a rejected file, the name and extension come from the path without ".rejected"
            ' (any case): "C:\Q\Scan1.pdf.rejected" gives "C:\Q\Scan1.pdf" and ".pdf".
            If InFile.ToLower.Contains(".rejected") Then
                strOriginalFilename = Replace(InFile, ".rejected", "", 1, -1, CompareMethod.Text)
                strFileExt = Path.GetExtension(strOriginalFilename)
            Else
                strOriginalFilename = Path.GetFileName(InFile)
            End If
            ' With this flag set, the name comes from InFile's own file name even for a rejected
            ' file. The extension stays the one computed above.
            If MiningProps.SaveToDITClouds = True Then
                strOriginalFilename = Path.GetFileName(InFile)
            End If
            ' If the template produces an empty name, a new GUID is used so the file still gets a
            ' unique name.
            strFilename = ModCCP.GetFileName(strBaseFilename, strBarcodes, "|", Path.GetFileNameWithoutExtension(strOriginalFilename), strTextmined, 1)
            If strFilename = "" Then
                strFilename = Guid.NewGuid().ToString()
            End If
            ' %split and %seq, in any case, both become the split number.
            If strFilename.ToLower.Contains("%split") Then
                strFilename = Replace(strFilename, "%split", ActiveFile.SplitNumber.ToString, 1, -1, CompareMethod.Text)
            End If
            If strFilename.ToLower.Contains("%seq") Then
                strFilename = Replace(strFilename, "%seq", ActiveFile.SplitNumber.ToString, 1, -1, CompareMethod.Text)
            End If
            ' Only the exact spellings %filename, %Filename and %FileName are substituted. Other
            ' casings pass the Contains test but stay in the name.
            If strFilename.ToLower.Contains("%filename") Then
                strFilename = strFilename.Replace("%filename", Path.GetFileNameWithoutExtension(strOriginalFilename))
                strFilename = strFilename.Replace("%Filename", Path.GetFileNameWithoutExtension(strOriginalFilename))
                strFilename = strFilename.Replace("%FileName", Path.GetFileNameWithoutExtension(strOriginalFilename))

            End If
            ' Special characters are replaced after all substitutions, so the inserted split
            ' number and original name are cleaned as well.
            strFilename = ReplaceSpecialCharacters(strFilename, True)
            If Not MiningProps.FolderString = "" Then
                ' The folder template receives the final file name as its name argument, while the
                ' file-name template received the original base name.
                strFolder = ModCCP.GetFileName(MiningProps.FolderString, strBarcodes, "|", strFilename, strTextmined, 1)
                strFolder = ReplaceSpecialCharacters(strFolder, True)
                If strFolder.ToLower.Contains("%split") Then
                    strFolder = Replace(strFolder, "%split", ActiveFile.SplitNumber.ToString, 1, -1, CompareMethod.Text)
                End If
                If strFolder.ToLower.Contains("%seq") Then
                    strFolder = Replace(strFolder, "%seq", ActiveFile.SplitNumber.ToString, 1, -1, CompareMethod.Text)
                End If
                outDestPath = strFolder & "\" & strFilename & strFileExt
            Else
                outDestPath = strFilename & strFileExt
            End If
            outDestPath = MiningProps.DestinationFolder & "\" & outDestPath
            If Not Directory.Exists(Path.GetDirectoryName(outDestPath)) Then
                ' A failure here marks the document Rejected and records an exception, but
                ' execution continues. The later copy or move into the missing folder then throws,
                ' and the outer Catch rejects the document again and returns False.
                Try
                    Directory.CreateDirectory(Path.GetDirectoryName(outDestPath))
                Catch ex As Exception

                    mvarExceptionCount += 1
                    dbUpdateDocumentStatus(strguid, "Rejected", "Problem creating destination directory.", 0)
                    DBAddException(strguid, "CreateDirectory", "CreateDirectory", "Problem creating destination directory.")
                End Try

            End If
            ' A file still in use is copied, not moved, and the source stays in place; an
            ' exception entry is recorded. An existing destination first gets a sequence name.
            If File.Exists(outDestPath) Then
                outDestPath = ModCCP.GetSequFileName(outDestPath)
            End If
            If FileInUse(InFile) Then
                If FileInUse(InFile) = True Then
                    mvarExceptionCount += 1
                    DBAddException(strguid, "FileInUse", "Open File", "File Is In use by another process")
                    File.Copy(InFile, outDestPath)
                Else
                    MoveFile(InFile, outDestPath)

                End If
            Else
                ' The destination is checked again just before the move, so an existing file is
                ' never overwritten.
                If File.Exists(outDestPath) Then
                    outDestPath = ModCCP.GetSequFileName(outDestPath)
                End If

                ' The backup is named after InFile with ".rejected" removed as written, in lower
                ' case. An existing backup gets a sequence name.
                If Not MiningProps.BackupFolder = "" Then
                    strBackupFile = MiningProps.BackupFolder & "\" & Path.GetFileName(InFile)
                    strBackupFile = Replace(strBackupFile, ".rejected", "")
                    If Not Directory.Exists(MiningProps.BackupFolder) Then
                        Directory.CreateDirectory(MiningProps.BackupFolder)
                    End If
                    If File.Exists(strBackupFile) Then
                        strBackupFile = ModCCP.GetSequFileName(strBackupFile)
                    End If
                    File.Copy(InFile, strBackupFile)
                End If
                ' The move comes after the backup copy, so the backup is taken while the source
                ' file is still in place.
                File.Move(InFile, outDestPath)
                If MiningProps.SplitFiles Then

                End If
                ' The searchable-PDF checkbox is set from MiningProps on each release of a file
                ' that is not in use.
                chkCreateSearchablePDF.Checked = MiningProps.SearchablePDF


            End If
            ' The export receives the final destination path, including any sequence renaming.
            If MiningProps.SaveCSV Or MiningProps.SaveXML Then
                ' strTextFields is shared form state, and it is set to an empty string if Nothing
                ' before the export runs.
                If IsNothing(strTextFields) Then
                    strTextFields = ""
                End If
                ExportCSVXMLData(strTextmined, strBarcodes, outDestPath)
            End If

            ' The QC result boxes are cleared only on success, so the next document starts with
            ' empty results.
            txtResultsBarcodes.Text = ""
            txtResultsBarConfidence.Text = ""
            txtQCReason.Text = ""
            Return True
        Catch ex As Exception
            mvarExceptionCount += 1
            dbUpdateDocumentStatus(strguid, "Rejected", ex.Message, 0)
            DBAddException(strguid, "CreateDirectory", "CreateDirectory", "Problem creating destination directory.")
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Asks for confirmation, then marks the selected document Rejected with the value 1 and
    ''' refreshes the QA tree. As in removal, the selected node always replaces the one taken from
    ''' sender.
    ''' </summary>
    Private Sub btnQCReject_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReject2.Click
        Try
            Dim aNode As DevComponents.Tree.Node
            aNode = TryCast(sender, DevComponents.Tree.Node)
            If Not IsNothing(TreeGXQA.SelectedNode) Then
                aNode = TreeGXQA.SelectedNode
                If MsgBox("Are you sure you want to reject this document?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    dbUpdateDocumentStatus(aNode.Tag, "Rejected", "Document rejected from the Quality process.", 1)
                    mtQA.Text = "<br/><b><font size=" & ControlChars.Quote & "+8" & ControlChars.Quote & "> " & DBFillTreeWithQA(TreeGXQA).ToString & "</font><br/></b>"
                End If

            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Advances the indexing viewer one page and keeps the navigation buttons in step. Next is
    ''' disabled on the last page, and Previous is enabled after any advance. It updates the page
    ''' label, for example "Page", a new line, then "3 of 7". It stores the page in selectedPage
    ''' and, when barcode mining is on, redraws that page's barcode regions.
    ''' </summary>
    Private Sub btnIndexNextPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnIndexNextPage.Click
        If GdViewerIndexing.CurrentPage < GdViewerIndexing.PageCount Then
            GdViewerIndexing.DisplayNextPage()
            btnIndexPrevPage.Enabled = True
            If GdViewerIndexing.CurrentPage = GdViewerIndexing.PageCount Then
                btnIndexNextPage.Enabled = False
            Else
                btnIndexNextPage.Enabled = True
            End If
        Else
            ' Already on the last page: the viewer stays put and only the button states are
            ' corrected.
            btnIndexNextPage.Enabled = False
            btnIndexPrevPage.Enabled = True
        End If
        If btnIndexNextPage.Enabled = True Then
        End If
        If btnIndexPrevPage.Enabled = True Then
        End If
        lblIndexingPage.Text = "Page" & ControlChars.NewLine & GdViewerIndexing.CurrentPage.ToString & " of " & GdViewerIndexing.PageCount.ToString
        ' selectedPage is shared form state. It selects the per-page barcode positions and
        ' confidences passed to displayBarcodeRegionsinViewer.
        selectedPage = GdViewerIndexing.CurrentPage

        If MiningProps.BarcodeMining Then

            displayBarcodeRegionsinViewer(GDcurrentPDF, IRServices.PageBarcodePositions(selectedPage), IRServices.PageConfidence(selectedPage), GdViewerIndexing)


        End If

    End Sub

End Class
