' Draws recognized barcode zones over the document viewers and runs the quality review queue,
' where an operator releases, rejects or removes documents listed in TreeGXQA. A release starts in
' btnQCSave_Click, which checks the index panel, reads the stored results from the database,
' writes the mining results back and closes the viewer. It then calls mainReleaseFile to name,
' back up and move the file, then refills the QA tree and the count tile. Zone overlays scale
' stored image-pixel coordinates to viewer page units, taking the scale either from a given image
' or from ConvertImage2ViewCoordinates. The remaining handlers keep page navigation, zoom, backup
' options and audit database settings in step with IRSession, MiningProps and DocTypeProps.
Imports System.IO
Imports System.Xml.Serialization
Imports DevComponents.DotNetBar.SuperGrid
Imports DevComponents.Tree
Imports GdPicture14
Imports Microsoft.Win32
Imports SautinSoft
Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Returns how many regions were added, or 0 for an empty location string or on any exception.
    ''' Location entries are split on "|" and at most nine are kept in myfields(1..9). Index 0 stays
    ''' empty so the loop counter matches the "bar" region name and sits one above the confidence
    ''' index.
    ''' </summary>
    Private Function displayBarcodeRegionsinViewerFromGDImage(ByRef inimage As Integer, strbarLocations As String, strbarconfidence As String, inviewer As GdViewer) As Integer
        Try
            Dim mypen As Color
            Dim bconf As Integer
            Dim mycount As Integer
            If strbarLocations = "" Then
                displayBarcodeRegionsinViewerFromGDImage = 0
                Exit Function
            End If
            Dim myfields(10) As String
            Dim aryLoca() As String = strbarLocations.Split("|")
            ' Entries past the ninth are ignored. A string with fewer entries leaves the remaining
            ' slots Nothing, and the loop skips them.
            If aryLoca.Length > 0 Then myfields(1) = aryLoca(0)

            If aryLoca.Length > 1 Then myfields(2) = aryLoca(1)

            If aryLoca.Length > 2 Then myfields(3) = aryLoca(2)

            If aryLoca.Length > 3 Then myfields(4) = aryLoca(3)

            If aryLoca.Length > 4 Then myfields(5) = aryLoca(4)

            If aryLoca.Length > 5 Then myfields(6) = aryLoca(5)

            If aryLoca.Length > 6 Then myfields(7) = aryLoca(6)

            If aryLoca.Length > 7 Then myfields(8) = aryLoca(7)

            If aryLoca.Length > 8 Then myfields(9) = aryLoca(8)

            Dim myHeight As Integer = inviewer.PageWidth
            Dim myWidth As Integer = inviewer.PageHeight

            ' The viewer page size read just above is replaced here by the image pixel size.
            ' myHeight ends up holding the image width and myWidth its height.
            myHeight = _gdPictureImaging.GetWidth(inimage)
            myWidth = _gdPictureImaging.GetHeight(inimage)
            Dim R As Single
            Dim myy As Single
            Dim x, y, W, h As Integer
            Dim regID As Integer
            ' R and myy are viewer units per image pixel on each axis. For example, an image 2550
            ' pixels wide shown on an 850-unit page gives R = 850 / 2550 ≈ 0.333, so a zone at x =
            ' 300 is drawn at x = 100.
            R = inviewer.PageWidth / myHeight
            myy = inviewer.PageHeight / myWidth
            For i As Integer = 1 To 9
                If IsNothing(myfields(i)) Then GoTo NextField
                ' Entries of three characters or fewer draw nothing and are not counted, although
                ' the slot still uses up its number.
                If myfields(i).Length > 3 Then
                    ' Commas become colons before GetZoneItem reads items 0 to 3, which are used
                    ' as x, y, width and height.
                    myfields(i) = Replace(myfields(i), ",", ":")
                    x = GetZoneItem(myfields(i), 0) * R
                    y = GetZoneItem(myfields(i), 1) * myy
                    W = GetZoneItem(myfields(i), 2) * R
                    h = GetZoneItem(myfields(i), 3) * myy

                    ' Location i pairs with confidence entry i - 1. If CInt cannot convert that
                    ' entry, the catch returns 0 even though regions drawn before it stay on the
                    ' viewer.
                    bconf = CInt(GetDataKey(strbarconfidence, i - 1, "|"))
                    ' The colour scale runs from 5 or more green, 4 light green, 3 gold and 2
                    ' salmon, down to red for anything lower. For example, a confidence of 4 draws
                    ' a light green box.
                    If bconf >= 5 Then
                        mypen = Color.Green
                    ElseIf bconf = 4 Then
                        mypen = Color.LightGreen
                    ElseIf bconf = 3 Then
                        mypen = Color.Gold
                    ElseIf bconf = 2 Then
                        mypen = Color.Salmon
                    Else
                        mypen = Color.Red
                    End If
                    ' Regions are named "bar1" to "bar9" and made non-editable so the operator
                    ' cannot drag or resize the overlay.
                    regID = inviewer.AddRegion("bar" & i.ToString, x, y, W, h, GdPicture14.ForegroundMixMode.ForegroundMixModeMASKPEN, mypen)
                    mycount = mycount + 1
                    inviewer.SetRegionEditable(regID, False)
                End If
NextField:
            Next
            displayBarcodeRegionsinViewerFromGDImage = mycount
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Draws up to four barcode zones for the viewer's current page and silently stops on any
    ''' error. The scale comes from ConvertImage2ViewCoordinates rather than from an image passed
    ''' in.
    ''' </summary>
    Private Sub displayBarcodeRegionsinViewer(ByRef inPDF As GdPicture14.GdPicturePDF, strbarLocations As String, strbarconfidence As String, inviewer As GdViewer)
        Try
            Dim mypen As Color
            Dim bconf As Integer
            If strbarLocations = "" Then Exit Sub
            ' Only the first four "|" entries are used, again in slots 1 to 4.
            Dim myfields(5) As String
            Dim aryLoca() As String = strbarLocations.Split("|")
            If aryLoca.Length > 0 Then myfields(1) = aryLoca(0)

            If aryLoca.Length > 1 Then myfields(2) = aryLoca(1)

            If aryLoca.Length > 2 Then myfields(3) = aryLoca(2)

            If aryLoca.Length > 3 Then myfields(4) = aryLoca(3)

            Dim myHeight As Single
            Dim myWidth As Single
            ' myHeight receives the horizontal scale and myWidth the vertical one. If the
            ' conversion fails, both stay 0, and every region collapses to position and size 0.
            ConvertImage2ViewCoordinates(inviewer, myHeight, myWidth)
            Dim x, y, W, h As Integer
            Dim regID As Integer
            For i As Integer = 1 To 4
                If IsNothing(myfields(i)) Then GoTo NextField
                If myfields(i).Length > 3 Then
                    myfields(i) = Replace(myfields(i), ",", ":")
                    x = GetZoneItem(myfields(i), 0) * myHeight
                    y = GetZoneItem(myfields(i), 1) * myWidth
                    W = GetZoneItem(myfields(i), 2) * myHeight
                    h = GetZoneItem(myfields(i), 3) * myWidth

                    bconf = CInt(GetDataKey(strbarconfidence, i - 1, "|"))

                    ' This scale has no salmon step. Here 4 is light green, 3 is gold, and 2 or
                    ' below is red.
                    If bconf >= 5 Then
                        mypen = Color.Green
                    ElseIf bconf > 3 Then
                        mypen = Color.LightGreen
                    ElseIf bconf = 3 Then
                        mypen = Color.Gold
                    Else
                        mypen = Color.Red
                    End If
                    ' Regions take the name of MiningProps.Fields(i). If Fields is Nothing or has
                    ' fewer than five entries, the exception ends the drawing with no message.
                    regID = inviewer.AddRegion(MiningProps.Fields(i).Name, x, y, W, h, GdPicture14.ForegroundMixMode.ForegroundMixModeMASKPEN, mypen)
                    inviewer.SetRegionEditable(regID, False)
                End If
NextField:
            Next
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Renders the viewer's current page of GDcurrentPDF at IRSession.RenderDPI only to measure its
    ''' pixel size. It then returns viewer units per pixel on each axis. On failure the ByRef values
    ''' keep whatever the caller passed.
    ''' </summary>
    Private Sub ConvertImage2ViewCoordinates(inviewer As GdViewer, ByRef xScale As Single, ByRef YScale As Single)
        Try
            GDcurrentPDF.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitUndefined)
            Dim myHeight As Integer = inviewer.PageWidth
            Dim myWidth As Integer = inviewer.PageHeight
            ' Selecting the viewer's page first makes the measured size belong to the page being
            ' displayed.
            GDcurrentPDF.SelectPage(inviewer.CurrentPage)
            Dim img As Integer = GDcurrentPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True)
            myHeight = _gdPictureImaging.GetWidth(img)
            myWidth = _gdPictureImaging.GetHeight(img)
            ' Only the dimensions are needed, so the rendered image is released at once.
            _gdPictureImaging.ReleaseGdPictureImage(img)
            xScale = inviewer.PageWidth / myHeight
            YScale = inviewer.PageHeight / myWidth
        Catch ex As Exception

        End Try
    End Sub

    Private Sub displayRedactionsinviewer(ByRef inPDF As GdPicture14.GdPicturePDF, inviewer As GdViewer)
        Try
            Dim xZone As String
            Dim myfields(5) As String
            Dim myHeight As Integer = inviewer.PageWidth
            Dim myWidth As Integer = inviewer.PageHeight

            ' Renders whatever page GDcurrentPDF has selected, because no SelectPage call comes
            ' before it.
            Dim img As Integer = GDcurrentPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True)
            myHeight = _gdPictureImaging.GetWidth(img)
            myWidth = _gdPictureImaging.GetHeight(img)
            _gdPictureImaging.ReleaseGdPictureImage(img)
            Dim R As Single
            Dim y As Single
            R = inviewer.PageWidth / myHeight
            y = inviewer.PageHeight / myWidth

        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnQAZoomIn_Click(sender As Object, e As EventArgs) Handles btnQAZoomIn2.Click
        ' Dividing by 0.85 enlarges by about 17.6 percent, the exact inverse of the zoom-out step,
        ' so one click in and one click out return to the starting zoom.
        TreeGXQA.Zoom = TreeGXQA.Zoom / 0.85
    End Sub

    Private Sub btnQAZoomoutClick(sender As Object, e As EventArgs) Handles btnQAZoomOut2.Click
        TreeGXQA.Zoom = TreeGXQA.Zoom * 0.85
    End Sub

    Private Sub btnBrowseBackups_Click(sender As Object, e As EventArgs) Handles btnBrowseBackups.Click
        If FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then
            txtBackupFolder.Text = FolderBrowserDialog1.SelectedPath
            ' The chosen folder goes straight into IRSession.BackupFolder. Cancelling the dialog
            ' leaves both the box and the session value unchanged.
            IRSession.BackupFolder = txtBackupFolder.Text
        End If
    End Sub

    Private Sub chkBackupDocType_CheckedChanged(sender As Object, e As EventArgs) Handles chkBackupDocType.CheckedChanged
        ' Unchecking only disables the folder controls. The folder already stored stays in the box
        ' and in the session.
        txtBackupFolder.Enabled = chkBackupDocType.Checked
        btnBrowseBackups.Enabled = chkBackupDocType.Checked
    End Sub

    Private Sub chkFeatBatchWatch_CheckedChanged(sender As Object, e As EventArgs) Handles chkFeatBatchWatch.CheckedChanged
        TabItemWatching.Visible = Me.chkFeatBatchWatch.Checked
        ' The watching tab and the QC tab are shown or hidden together with the batch-watch
        ' feature.
        TabItemQC.Visible = Me.chkFeatBatchWatch.Checked
    End Sub

    Private Sub tileLicensing_Click(sender As Object, e As EventArgs) Handles tileLicensing.Click
        DisplayLicenseForm("")
    End Sub

    Private Sub btnRegforFullTrial_Click(sender As Object, e As EventArgs)
        Dim url As String = "http://www.portal.example/Account/Login?desktop=yes"
        If url <> "" Then
            Process.Start(url)
        End If

    End Sub

    ''' <summary>
    ''' Marks the selected document "Deleted" by its key in the node's Tag, then refills the tree
    ''' and updates the count tile. No file is touched here.
    ''' </summary>
    Private Sub btnQCRemoveDocument_Click(sender As Object, e As EventArgs) Handles btnRemove2.Click
        Try
            Dim myItem As Node = TryCast(sender, Node)
            If Not IsNothing(TreeGXQA.SelectedNode) Then
                ' The node taken from sender is replaced by the tree selection, so only the
                ' selection decides which document is affected.
                myItem = TreeGXQA.SelectedNode
                Dim answer As MsgBoxResult = MsgBox("Are you sure you want to delete this document?", MsgBoxStyle.YesNo)
                If answer = MsgBoxResult.Yes Then
                    dbUpdateDocumentStatus(CType(myItem.Tag, String), "Deleted", "Document removed from the Quality process.", 0)
                    Dim mycount As Integer = DBFillTreeWithQA(TreeGXQA)
                    ' The tile shows the remaining count as large bold text. For example, 12 gives
                    ' <br/><b><font size="+8"> 12</font><br/></b>.
                    mtQA.Text = "<br/><b><font size=" & Chr(34) & "+8" & Chr(34) & ">" & " " & mycount.ToString & "</font><br/></b>"
                End If


            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub btnQCSave_Click(sender As Object, e As EventArgs) Handles btnRelease2.Click


        Try

            Dim ctrl As Control

            Dim ocrFields(10) As String
            Dim selfields(10) As String
            Dim tmppos As Integer
            Dim ocrFieldstring As String = ""
            Dim pagenum As String = "1"
            Dim INFile As String
            Dim strIndexfields As String = ""
            Dim mycount As Integer
            Dim enumIndexFields As Integer
            Dim strPath As String = ""
            ' A missing selection or a negative index both stop the release with the same notice.
            If IsNothing(TreeGXQA.SelectedNode) Then
                popupNotification(" No documents selected Or available")
                Exit Sub
            End If
            If TreeGXQA.SelectedNode.Index < 0 Then
                popupNotification(" No documents selected Or available")
                Exit Sub
            End If
            ' Only the first TextBox tagged "Title" is checked. If it has text the loop ends, and
            ' if it is empty the release stops. A panel with no Title box passes.
            For Each ctrl In PanelIndexFile.Controls
                If TypeOf (ctrl) Is TextBox Then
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

            If IRSession.DBIndexing = True Then
                ' Data validation runs only when database indexing is on. A failure re-enables
                ' btnIndexDoc and ends the release.
                If ValidData() = False Then
                    btnIndexDoc.Enabled = True
                    Exit Sub
                End If
            End If
            ' The node's Tag is the document key used for every database call below.
            INFile = TreeGXQA.SelectedNode.Tag
            Dim mystrfile As String = INFile
            Dim myAudittxt As String = ""
            Dim mytextminername As String = ""
            Dim mytextminerConf As String = ""
            Dim mytextminerreg As String = ""
            Dim mytextminerrep As String = ""
            Dim mybarcodes As String = ""
            Dim mybarConf As String = ""
            Dim mybarcodeconflevel As String = ""
            Dim myPDFOutfile As String = ""
            ' Fills the ByRef strings from the stored QA results. myAudittxt is used later as the
            ' path of the file to release.
            dbGetQAFileResults(mystrfile, myAudittxt, mytextminername, mytextminerConf, mytextminerreg, mytextminerrep, mybarcodes, mybarConf, mybarcodeconflevel, MiningProps.QAConfidence)


            Dim txtrecognized As String = ""
            Dim strBarcodeValues As String = ""
            Dim txtconfidence As String = ""
            LoadIndexSettings()
            ' PrepareIndexData fills ocrFields from index 1 and sets enumIndexFields to the number
            ' used, which the text-mining loop below relies on.
            PrepareIndexData(selfields, ocrFields, enumIndexFields, strIndexfields, pagenum, mystrfile)
            ' The page count is read before the viewer is closed, because it is saved with the
            ' "Completed" status.
            mycount = GdViewerIndexing.PageCount
            ' Both GdPicture objects close the document and drop cached data before
            ' mainReleaseFile moves the file, so neither still has it open.
            GDcurrentPDF.CloseDocument()
            GdViewerIndexing.CloseDocument()
            GdViewerIndexing.Clear()
            GDcurrentPDF.ClearCachedResources()
            Application.DoEvents()
            If MiningProps.BarcodeMining = True Then
                ' Barcode values come from the results box as the operator left it, not from the
                ' stored results.
                strBarcodeValues = Me.txtResultsBarcodes.Text
                dbUpdateDocumentBarMining(mystrfile, strBarcodeValues, mybarcodes, MiningProps.FileRenameString, MiningProps.FolderString)
            End If
            txtrecognized = ""
            If MiningProps.TextMining = True Then
                ' Each OCR value is joined with a trailing "|", and each gets confidence 100. For
                ' example, fields "A" and "B" give "A|B|" and "100|100|".
                For i = 1 To enumIndexFields
                    txtrecognized = txtrecognized & ocrFields(i) & "|"
                    txtconfidence = txtconfidence & "100|"
                Next

                dbUpdateDocumentOCRMining(mystrfile, txtrecognized, txtconfidence, MiningProps.FileRenameString, MiningProps.FolderString)
            End If
            Dim strreleasefile As String
            strreleasefile = myAudittxt
            ' Without a file at the stored path the status stays unchanged, but the tree and panel
            ' are still refreshed.
            If (File.Exists(strreleasefile)) Then
                TreeGXQA.Nodes(0).Nodes.Clear()
                If mainReleaseFile(mystrfile, strreleasefile, myPDFOutfile, strBarcodeValues, txtrecognized) = True Then
                    ' "Completed" is written only when the release returns True. On failure
                    ' mainReleaseFile has already marked the document "Rejected".
                    dbUpdateDocumentStatus(mystrfile, "Completed", "", mycount)
                End If
            End If
            Dim qaCount As Integer = DBFillTreeWithQA(TreeGXQA)
            mtQA.Text = "<br/><b><font size=" & Chr(34) & "+8" & Chr(34) & ">" & " " & qaCount.ToString & "</font><br/></b>"
            ' Clears and whitens every TextBox and ComboBox in the index panel, ready for the next
            ' document.
            For Each ctrl In PanelIndexFile.Controls
                If TypeOf (ctrl) Is TextBox Or TypeOf (ctrl) Is ComboBox Then
                    ctrl.Text = ""
                    ctrl.BackColor = Color.White
                End If

            Next

            GdViewerIndexing.CloseDocument()
            GDcurrentPDF.CloseDocument()
            ' Selects the first remaining document, if any, for the next review.
            If TreeGXQA.Nodes(0).Nodes.Count > 0 Then TreeGXQA.SelectedNode = TreeGXQA.Nodes(0).Nodes(0)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the destination DestinationFolder\[folder template\]name+extension and moves the file
    ''' there, or copies it if the file is in use. It can also back up the source and export CSV or
    ''' XML. The final path comes back through outDestPath. It returns True on success, and on an
    ''' exception marks the document "Rejected" and returns False.
    ''' </summary>
    Private Function mainReleaseFile(strguid As String, InFile As String, ByRef outDestPath As String, strBarcodes As String, strTextmined As String) As Boolean
        Try
            Dim OutFName As String = ""
            Dim outDestFolder As String = ""
            outDestPath = ""
            Dim myBackupfile As String = ""
            Dim lngScanner As Long
            Dim strFileName As String
            Dim mytype As String = Path.GetExtension(InFile)
            Dim mystr As String
            Dim strnewtext As String = MiningProps.FileRenameString
            ' The ".rejected" marker is stripped case-insensitively and the extension is taken
            ' from the inner name, e.g. "Scan1.pdf.rejected" gives ".pdf". mystr keeps its case,
            ' so the %filename value does too.
            If InFile.ToLower.Contains(".rejected") Then
                mystr = Replace(InFile, ".rejected", "", 1, -1, CompareMethod.Text)
                mytype = Path.GetExtension(mystr)
            Else
                mystr = Path.GetFileName(InFile)
            End If

            ' For MiningProps.SaveToDITClouds the plain file name is used as the name base even
            ' for ".rejected" files. mytype still comes from the inner name.
            If MiningProps.SaveToDITClouds Then mystr = Path.GetFileName(InFile)
            ' GetFileName fills the rename template from the barcode and mined text values. An
            ' empty result falls back to a new GUID, so the name is never blank.
            OutFName = GetFileName(strnewtext, strBarcodes, "|", Path.GetFileNameWithoutExtension(mystr), strTextmined, 1)
            If OutFName = "" Then
                OutFName = Guid.NewGuid.ToString
            End If
            ' %split and %seq, in any case, both become CurrentDoc.SplitNumber.
            If OutFName.ToLower.Contains("%split") = True Then OutFName = Replace(OutFName, "%split", CurrentDoc.SplitNumber.ToString, 1, -1, CompareMethod.Text)
            If OutFName.ToLower.Contains("%seq") = True Then OutFName = Replace(OutFName, "%seq", CurrentDoc.SplitNumber.ToString, 1, -1, CompareMethod.Text)
            If OutFName.ToLower.Contains("%filename") = True Then OutFName = OutFName.Replace("%filename", Path.GetFileNameWithoutExtension(mystr))
            ' Special characters are replaced only after every token in the name has been filled
            ' in.
            OutFName = ReplaceSpecialCharacters(OutFName, True)

            If MiningProps.FolderString <> "" Then
                ' The folder template gets OutFName as its file name value. Here special
                ' characters are replaced before %split and %seq. For example, destination "Out",
                ' folder "Invoices", name "INV001" and ".pdf" give "Out\Invoices\INV001.pdf".
                outDestFolder = GetFileName(MiningProps.FolderString, strBarcodes, "|", OutFName, strTextmined, 1)
                outDestFolder = ReplaceSpecialCharacters(outDestFolder, True)
                If outDestFolder.ToLower.Contains("%split") = True Then outDestFolder = Replace(outDestFolder, "%split", CurrentDoc.SplitNumber.ToString, 1, -1, CompareMethod.Text)
                If outDestFolder.ToLower.Contains("%seq") = True Then outDestFolder = Replace(outDestFolder, "%seq", CurrentDoc.SplitNumber.ToString, 1, -1, CompareMethod.Text)
                outDestPath = outDestFolder & "\" & OutFName & mytype
            Else
                outDestPath = OutFName & mytype
            End If
            outDestPath = MiningProps.DestinationFolder & "\" & outDestPath
            ' A failure to create the folder records the rejection and the exception but does not
            ' return. The copy or move into the missing folder then throws into the outer catch.
            If Not Directory.Exists(Path.GetDirectoryName(outDestPath)) Then
                Try
                    Directory.CreateDirectory(Path.GetDirectoryName(outDestPath))
                Catch ex As Exception
                    mvarExceptionCount += 1
                    dbUpdateDocumentStatus(strguid, "Rejected", "Problem creating destination directory.", 0)
                    DBAddException(strguid, "CreateDirectory", "CreateDirectory", "Problem creating destination directory.")
                End Try
            End If

            'Copy the file to the destination folder
            If File.Exists(outDestPath) Then outDestPath = GetSequFileName(outDestPath)
            If FileInUse(InFile) Then
                ' This branch copies instead of moving, so the source file stays in place. An
                ' existing target was given a sequence name above.
                If FileInUse(InFile) Then
                    mvarExceptionCount += 1
                    DBAddException(strguid, "FileInUse", "Open File", "File Is In use by another process")
                    File.Copy(InFile, outDestPath)
                Else
                    MoveFile(InFile, outDestPath)
                End If
            Else
                ' File.Move will not overwrite, so an existing target gets a sequence name first.
                If (File.Exists(outDestPath)) Then
                    outDestPath = GetSequFileName(outDestPath)
                End If
                ' The backup is copied before the move and takes the source name with ".rejected"
                ' removed, matching case exactly this time. For example, "Scan1.pdf.rejected" is
                ' backed up as "Scan1.pdf", or under a sequence name if that exists.
                If Not MiningProps.BackupFolder = "" Then
                    'backup processed image
                    myBackupfile = MiningProps.BackupFolder & "\" & Path.GetFileName(InFile)
                    myBackupfile = Replace(myBackupfile, ".rejected", "")
                    If Not Directory.Exists(MiningProps.BackupFolder) Then Directory.CreateDirectory(MiningProps.BackupFolder)
                    If File.Exists(myBackupfile) Then myBackupfile = GetSequFileName(myBackupfile)
                    File.Copy(InFile, myBackupfile)
                End If
                File.Move(InFile, outDestPath)
                ' The searchable-PDF checkbox is synced from MiningProps only when the file was
                ' moved.
                chkCreateSearchablePDF.Checked = MiningProps.SearchablePDF

            End If

            ' The export receives the final outDestPath, including any sequence name.
            If MiningProps.SaveCSV = True Or MiningProps.SaveXML = True Then
                If IsNothing(strTextFields) Then strTextFields = ""
                ExportCSVXMLData(strTextmined, strBarcodes, outDestPath)
            End If
            ' The result boxes are cleared only after a successful release.
            txtResultsBarcodes.Text = ""
            txtResultsBarConfidence.Text = ""
            txtQCReason.Text = ""
            Return True
        Catch ex As Exception
            mvarExceptionCount += 1
            ' The exception message becomes the document's rejection reason.
            dbUpdateDocumentStatus(strguid, "Rejected", ex.Message, 0)
            DBAddException(strguid, "CreateDirectory", "CreateDirectory", "Problem creating destination directory.")

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works like removal, but sets the status "Rejected" with 1 as the last argument.
    ''' </summary>
    Private Sub btnQCReject_Click(sender As Object, e As EventArgs) Handles btnReject2.Click
        Try
            Dim myItem As Node = TryCast(sender, Node)
            If Not IsNothing(TreeGXQA.SelectedNode) Then
                myItem = TreeGXQA.SelectedNode
                Dim answer As MsgBoxResult = MsgBox("Are you sure you want to reject this document?", MsgBoxStyle.YesNo)
                If answer = MsgBoxResult.Yes Then
                    dbUpdateDocumentStatus(CType(myItem.Tag, String), "Rejected", "Document rejected from the Quality process.", 1)
                    Dim mycount As Integer = DBFillTreeWithQA(TreeGXQA)
                    mtQA.Text = "<br/><b><font size=" & Chr(34) & "+8" & Chr(34) & ">" & " " & mycount.ToString & "</font><br/></b>"

                End If


            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub btnIndexNextPage_Click(sender As Object, e As EventArgs) Handles btnIndexNextPage.Click

        ' At the last page no move happens and only the buttons are reset. With one page or none,
        ' both buttons end up disabled.
        If GdViewerIndexing.CurrentPage < GdViewerIndexing.PageCount Then
            GdViewerIndexing.DisplayNextPage()
            btnIndexPrevPage.Enabled = True
            If GdViewerIndexing.CurrentPage = GdViewerIndexing.PageCount Then
                btnIndexNextPage.Enabled = False
            Else
                btnIndexNextPage.Enabled = True
            End If
        Else
            btnIndexNextPage.Enabled = False
            btnIndexPrevPage.Enabled = True
        End If
        If GdViewerIndexing.PageCount <= 1 Then
            btnIndexNextPage.Enabled = False
            btnIndexPrevPage.Enabled = False
        End If
        lblIndexingPage.Text = "Page" & vbCrLf & GdViewerIndexing.CurrentPage.ToString & " of " & GdViewerIndexing.PageCount.ToString
        ' selectedPage indexes the per-page barcode position and confidence lists in IRServices,
        ' which feed the overlay for the page now shown.
        selectedPage = GdViewerIndexing.CurrentPage
        If MiningProps.BarcodeMining = True Then displayBarcodeRegionsinViewer(GDcurrentPDF, IRServices.PageBarcodePositions(selectedPage), IRServices.PageConfidence(selectedPage), GdViewerIndexing)

    End Sub

    Private Sub btnIndexPrevPage_Click(sender As Object, e As EventArgs) Handles btnIndexPrevPage.Click

        ' The previous page is requested without a bounds check, and the button states are then
        ' recomputed from the page the viewer reports.
        GdViewerIndexing.DisplayPreviousPage()
        btnIndexNextPage.Enabled = True
        If GdViewerIndexing.CurrentPage > 1 Then
            If GdViewerIndexing.CurrentPage = GdViewerIndexing.PageCount Then
                btnIndexNextPage.Enabled = False
            Else
                btnIndexNextPage.Enabled = True
            End If
        Else
            btnIndexPrevPage.Enabled = False
        End If
        If btnIndexNextPage.Enabled = False Then
        End If
        ' Page 1 always leaves Previous disabled, whichever branch ran above.
        If GdViewerIndexing.CurrentPage = 1 Then
            btnIndexPrevPage.Enabled = False
        End If
        If btnIndexPrevPage.Enabled = False Then
        End If
        lblIndexingPage.Text = "Page" & vbCrLf & GdViewerIndexing.CurrentPage.ToString & " of " & GdViewerIndexing.PageCount.ToString
        selectedPage = GdViewerIndexing.CurrentPage
        If MiningProps.BarcodeMining = True Then displayBarcodeRegionsinViewer(GDcurrentPDF, IRServices.PageBarcodePositions(selectedPage), IRServices.PageConfidence(selectedPage), GdViewerIndexing)
    End Sub

    ''' <summary>
    ''' One handler serves all four options, so it runs for the option being cleared as well as the
    ''' one being set; the final state follows whichever is checked. The MySQL option leaves
    ''' strPrivacyAuditConn as it was. The SQL string is built from the session values at this
    ''' moment, and later edits to the SQL boxes rebuild it while the SQL option stays checked.
    ''' </summary>
    Private Sub optDBCloud_CheckedChanged(sender As Object, e As EventArgs) Handles optDBSQL.CheckedChanged, optDBAccess.CheckedChanged, optDBCloud.CheckedChanged, optDBMySQL.CheckedChanged
        If optDBCloud.Checked Then
            IRSession.AuditDBType = "SQL"
            strPrivacyAuditConn = strAuditSelriTiaConn
        ElseIf optDBSQL.Checked Then
            IRSession.AuditDBType = "SQL"
            RefreshAuditSQLConn()
        ElseIf optDBMySQL.Checked Then
            IRSession.AuditDBType = "mySQL"
        Else
            IRSession.AuditDBType = "Access"
            strPrivacyAuditConn = strAuditAccessConn
        End If
        ' The four SQL boxes can be edited only while the SQL option is chosen.
        txtAuditSQLDBName.Enabled = optDBSQL.Checked
        txtAuditSQLServer.Enabled = optDBSQL.Checked
        txtAuditSQLLogin.Enabled = optDBSQL.Checked
        txtAuditSQLPassword.Enabled = optDBSQL.Checked
    End Sub

    ''' <summary>
    ''' Rebuilds the audit connection string only while the SQL option is checked. For example,
    ''' server "db01", database "Audit", login "qa" and password "x" give
    ''' "Server=db01;Database=Audit;User ID=qa;Password=x;".
    ''' </summary>
    Private Sub RefreshAuditSQLConn()
        If optDBSQL.Checked Then
            strPrivacyAuditConn = "Server=" & IRSession.AuditSQLServer & ";Database=" & IRSession.AuditSQLDBName & ";User ID=" & IRSession.AuditUserName & ";Password=" & IRSession.AuditUserPWD & ";"
        End If
    End Sub

    Private Sub txtSQLServer_TextChanged_1(sender As Object, e As EventArgs) Handles txtAuditSQLServer.TextChanged
        ' Each SQL box writes its session value first, so the rebuilt string includes the edit
        ' just made.
        IRSession.AuditSQLServer = txtAuditSQLServer.Text
        RefreshAuditSQLConn()
    End Sub

    Private Sub txtSQLDBName_TextChanged_1(sender As Object, e As EventArgs) Handles txtAuditSQLDBName.TextChanged
        IRSession.AuditSQLDBName = txtAuditSQLDBName.Text
        RefreshAuditSQLConn()
    End Sub


    Private Sub txtSQLLogin_TextChanged(sender As Object, e As EventArgs) Handles txtAuditSQLLogin.TextChanged
        IRSession.AuditUserName = Me.txtAuditSQLLogin.Text
        RefreshAuditSQLConn()
    End Sub

    Private Sub txtSQLPassword_TextChanged(sender As Object, e As EventArgs) Handles txtAuditSQLPassword.TextChanged
        IRSession.AuditUserPWD = Me.txtAuditSQLPassword.Text
        RefreshAuditSQLConn()
    End Sub

    Private Sub chkExportCSVofBarcodes_CheckedChanged(sender As Object, e As EventArgs) Handles chkExportCSVofBarcodes.CheckedChanged
        ' The setting is written to DocTypeProps as soon as the box changes.
        DocTypeProps.ExportCSVofBarcodes = chkExportCSVofBarcodes.Checked
    End Sub

    Private Sub btnSearchPrint_Click(sender As Object, e As EventArgs) Handles btnSearchPrint.Click
        ' Prints the document in the indexing viewer through the viewer's own print dialog.
        GdViewerIndexing.PrintDialog()
    End Sub

    ''' <summary>
    ''' Clears the overview regions, the region of interest, the five simple fields with their tags,
    ''' and the doc-type and barcode boxes. It then empties the zone, regex and OCR character
    ''' settings of Fields 1 to 9, which needs at least ten entries. Any error stops the reset
    ''' silently, leaving the steps already done in place.
    ''' </summary>
    Private Sub ClearZones()
        Try
            gdviewerminingOverview.RemoveAllRegions()
            CurrentDoc.ROILeft = 0
            CurrentDoc.ROITop = 0
            CurrentDoc.ROIWidth = 0
            CurrentDoc.ROIHeight = 0

            txtSimpleField1.Text = ""
            txtSimpleField1.BackColor = Color.White
            txtSimpleField2.Text = ""
            txtSimpleField2.BackColor = Color.White
            txtSimpleField3.Text = ""
            txtSimpleField3.BackColor = Color.White
            txtSimpleField4.Text = ""
            txtSimpleField4.BackColor = Color.White
            txtSimpleField5.Text = ""
            txtSimpleField5.BackColor = Color.White
            txtSimpleField1.Tag = ""
            txtSimpleField2.Tag = ""
            txtSimpleField3.Tag = ""
            txtSimpleField4.Tag = ""
            txtSimpleField5.Tag = ""
            txtDocTypeFolderName.Text = ""
            txtDocTypeFileName.Text = ""
            txtBarcodeConfidence.Text = ""
            txtBarcodeExtraction.Text = ""
            txtBarcodeType.Text = ""
            If Not IsNothing(MiningProps.Fields) Then
                For K As Integer = 1 To 9
                    MiningProps.Fields(K).zoneLocation = ""
                    MiningProps.Fields(K).RegexRule = ""
                    MiningProps.Fields(K).ocrChars = ""
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
