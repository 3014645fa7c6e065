' Rebuilds the split and classification views from page mining results, stamps QR separator codes
' onto pages, and handles the cloud storage list, cloud import and export, and index profile and
' search filter loading on the main form. Several methods share form state: GDcurrentPDF's
' selected page, the 1-based myDocs array, IRServices' per-page results, and the first root node
' of TreeGXSplit. ThumbPages2 items are zero-based, while PDF pages and IRServices entries are
' 1-based, so item i - 1 belongs to page i. Page thumbnails reach tree nodes through the
' clipboard: the rendered image is copied there, released, and read back with Clipboard.GetImage.
Imports SolreDor.EldaDorLib.EldaDorAPI
Imports SolreDor.ModCCP
Imports SolreDor.ModEnums
Imports SolreDor.ModFunctions
Imports SolreDor.ModuleStartUp
Imports SolreDor.ModUserProgress
Imports System.IO
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports RestSharp
Imports System.Net.Mail
Imports GdPicture14
Imports DevComponents.DotNetBar
Imports System.Threading
Imports System.Text.RegularExpressions
Imports DevComponents.Tree
Imports Soap.EldaDor.FileFetcher.Client
Imports QlmLicenseLib
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.TextBox
Imports DevComponents.DotNetBar.Validator
Imports System.Deployment.Application
Imports System.Web
Imports System.CodeDom
Imports System.Data.OleDb
Imports SautinSoft

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Global Var"
#End Region

#Region "PDF to image objects"

#End Region

#Region "Tree Objects"
#End Region

#Region "Classification stuff"
#End Region

#Region "Search Filter Loads"

#End Region

    ''' <summary>
    ''' For each of myDocs(1) to myDocs(numSplits), renders a thumbnail of the split's start page
    ''' and builds a node labelled with its doc type and score. The node is filed under the child of
    ''' the first TreeGXSplit root whose Tag equals the split's template ID. The progress panel is
    ''' hidden on both the success path and the exception path.
    ''' </summary>
    Private Sub RegenFileClassification(ByVal numSplits As Integer)
        Dim PDFThumbNode As DevComponents.Tree.Node
        Dim thumbDoc As Node
        Dim tCell As Cell
        Dim i As Integer

        Try
            PDFThumbNode = Me.TreeGXSplit.Nodes.Item(0)
            i = 1

            Dim found As Boolean = False
            Dim splitDocType As String
            Dim nodeNum As Integer = 0

            Dim newNode As Node
            Dim newCell As Cell

            Dim tmpImageIndex As Integer
            panelProgress.Visible = True
            CPBarcodes.IsRunning = True
            lblPanelProgress.Text = "Generating DocType Classification"

            Dim totalPages = Me.GDcurrentPDF.GetPageCount
            System.Windows.Forms.Application.DoEvents()
            pbarPanelProgress.Maximum = numSplits

            ' The loop is 1-based, so myDocs must hold entries at indices 1 through numSplits.
            For p = 1 To numSplits
                newCell = New Cell
                pbarPanelProgress.Value = p
                System.Windows.Forms.Application.DoEvents()

                'Generate Split Structure
                'Current first page of doc
                Me.GDcurrentPDF.SelectPage(myDocs(p).StartPage)

                ' Create thumbnail for current page
                tmpImageIndex = Me.GDcurrentPDF.CreateThumbnailHQ(100, 130, Color.Wheat)
                _gdPictureImaging.CopyToClipboard(tmpImageIndex)
                _gdPictureImaging.ReleaseGdPictureImage(tmpImageIndex)


                thumbDoc = New DevComponents.Tree.Node
                thumbDoc.Text = myDocs(p).DocType
                thumbDoc.CellPartLayout = DevComponents.Tree.eCellPartLayout.Vertical
                thumbDoc.Style = Me.TreeGXDocs.Styles.Item(1)
                thumbDoc.Image = Clipboard.GetImage
                ' The key records the start page; a split starting on page 7 gets "Document|7".
                thumbDoc.DataKeyString = "Document|" & myDocs(p).StartPage.ToString
                ' Tag keeps the raw score, and the cell shows it with two decimals, so 0.8765
                ' displays as "0.88".
                thumbDoc.Tag = myDocs(p).DocTypeScore
                newCell.Text = myDocs(p).DocTypeScore.ToString("F2")
                thumbDoc.Cells.Add(newCell)

                ' nodeNum is not reset for each split. When no child's Tag matches, the node goes
                ' under the child matched for the previous split, or under child 0 for the first
                ' split.
                For PDFThumbSubNodeCount As Integer = 0 To PDFThumbNode.Nodes.Count - 1
                    If PDFThumbNode.Nodes.Item(PDFThumbSubNodeCount).Tag = myDocs(p).DocTypeTemplateID Then
                        nodeNum = PDFThumbSubNodeCount
                        Exit For
                    End If
                Next
                'If doc has pages, add to structure
                PDFThumbNode.Nodes.Item(nodeNum).Nodes.Add(thumbDoc)

                i += 1
            Next

            panelProgress.Visible = False
            CPBarcodes.IsRunning = False
            ' The root is expanded only after every split node has been added.
            Me.TreeGXSplit.Nodes(0).Expand()
        Catch ex As Exception
            ' The failure is logged at level 1, and the progress state is reset so the form is not
            ' left looking busy.
            WriteLog("RegenFileClassification:" & ex.Message, 1)
            panelProgress.Visible = False
            CPBarcodes.IsRunning = False
        End Try
    End Sub

    ''' <summary>
    ''' Walks pages 1 to pageCount and reduces each page to a data value, taken from its barcode or
    ''' from the first field of its regex results. A new split starts when that value changes, or at
    ''' every non-empty value when SplitOnCommon is set. A page with an empty value continues the
    ''' current split. Each split gets a node under the cleared root, a renamed and coloured
    ''' thumbnail, and its mining data in myDocs(p). startSplit counts the pages of the current
    ''' split and becomes that split's page count once the next split starts or the loop ends.
    ''' </summary>
    Private Sub RegenDataMining(ByVal pageCount As Integer)
        Dim PDFThumbNode As DevComponents.Tree.Node
        Dim thumbDoc As Node
        Dim tCell As Cell
        Dim tmpImageIndex As Integer
        Dim i As Integer
        Dim currentValue As String
        Dim previousValue As String = ""
        Dim dataValue As String = ""
        Dim p As Integer = 1

        Try
            Dim startSplit As Integer = 1
            Dim currentSplit As Integer = 0
            Dim refFileName As String = ""
            Dim dbFileName As String = ""
            Dim iconSheetPage As Integer
            Dim iconSize As Size

            i = 1
            PDFThumbNode = Me.TreeGXSplit.Nodes.Item(0)
            PDFThumbNode.Text = "Split Files"
            PDFThumbNode.Expanded = True
            PDFThumbNode.Image = My.Resources._001_doc

            ' Clearing the root keeps node order aligned with split numbers: split n sits at index
            ' n - 1, which the back-references at 217 and 244 rely on.
            PDFThumbNode.Nodes.Clear()

            lblPanelProgress.Text = "Generating Split Structure"
            System.Windows.Forms.Application.DoEvents()

            For i = 1 To pageCount
                '*** GET PAGE THUMBNAIL ***
                refFileName = ThumbPages2.GetItemTag(i - 1)

                ' Barcode mining takes precedence. When neither flag is set, dataValue keeps its
                ' initial empty value, so no split is ever started.
                If MiningProps.BarcodeMining Then
                    dataValue = IRServices(i)
                ElseIf MiningProps.TextMining Then
                    dataValue = GetDataKey(IRServices.PageRegexResults(i), 0, "|")
                End If

                ' Example with values "A", "A", "", "A": splits start on pages 1 and 4. Page 3's
                ' blank value resets previousValue to "", so page 4's repeated "A" counts as a
                ' change. With SplitOnCommon, pages 1, 2 and 4 each start a split.
                If (previousValue <> dataValue Or DocTypeProps.SplitOnCommon) And
                   dataValue.Length > 0 Then

                    ThumbPages2.SetItemBackgroundColor(i - 1, Color.DarkMagenta)

                    ' After GetFileName builds the name, %page becomes the page number, and both
                    ' %doc and %split become the new split number. A returned "X_%split_p%page"
                    ' for the third split, found on page 5, becomes "X_3_p5".
                    dbFileName = GetFileName(MiningProps.FileRenameString, IRServices(i), "|", CurrentDoc.FileName, IRServices.PageRegexResults(i), 1)

                    'Auto Key mark Page Separations
                    dbFileName = Replace(dbFileName, "%page", i.ToString)
                    currentSplit += 1
                    dbFileName = Replace(dbFileName, "%doc", currentSplit.ToString)
                    dbFileName = Replace(dbFileName, "%split", currentSplit.ToString)

                    ThumbPages2.SetItemText(i - 1, dbFileName)

                    'Page/Start Page/End Page/Document Split Number
                    refFileName = i.ToString + "|2|3|" + currentSplit.ToString
                    ' The last field is the split number, shared by every page of the split. Page
                    ' 4 starting split 2 gets "4|2|3|2".
                    ThumbPages2.SetItemTag(i - 1, refFileName)
                    tCell = New Cell

                    ' When separator pages are removed, the thumbnail comes from the page after
                    ' the separator. It is clamped to the last page, so a separator on the final
                    ' page uses itself.
                    If DocTypeProps.RemoveSepPage Then
                        iconSheetPage = i + 1
                        If iconSheetPage > pageCount Then iconSheetPage = pageCount
                    Else
                        iconSheetPage = i
                    End If

                    Me.GDcurrentPDF.SelectPage(iconSheetPage)
                    Me.GDcurrentPDF.GetPageCount()

                    tmpImageIndex = Me.GDcurrentPDF.CreateThumbnailHQ(80, 100, Color.Wheat)
                    Me._gdPictureImaging.CopyToClipboard(tmpImageIndex)
                    Me._gdPictureImaging.ReleaseGdPictureImage(tmpImageIndex)
                    thumbDoc = New Node
                    thumbDoc.Text = dataValue

                    ' Long labels are cut for display, so a 20-character value shows as its first
                    ' 15 characters followed by "..". Tag still keeps the full barcode value.
                    If thumbDoc.Text.Length > 15 Then thumbDoc.Text = Microsoft.VisualBasic.Left(thumbDoc.Text, 15) & ".."

                    thumbDoc.CellPartLayout = DevComponents.Tree.eCellPartLayout.Vertical
                    thumbDoc.Style = Me.TreeGXDocs.Styles.Item(1)
                    thumbDoc.Image = Clipboard.GetImage
                    ' A page count is appended later at 218 or 244. Split 2 starting on page 4
                    ' with 3 pages ends up as "split|4|null|null|2|3".
                    thumbDoc.DataKeyString = "split|" + i.ToString + "|null" + "|null|" + currentSplit.ToString
                    thumbDoc.Tag = IRServices(i)
                    ' At this point startSplit still holds the previous split's count, because it
                    ' is reset only at 222. This text is provisional and is overwritten once this
                    ' split's own count is known.
                    tCell.Text = startSplit.ToString
                    thumbDoc.Cells.Add(tCell)

                    'If doc has pages, add to structure
                    PDFThumbNode.Nodes.Add(thumbDoc)

                    ' p starts at 1 and advances together with currentSplit, so myDocs(k)
                    ' describes split k. The array must have room for every split found.
                    myDocs(p).Barcodes = IRServices(i)
                    myDocs(p).BarcodeType = IRServices.PageBarcodeType(i)
                    myDocs(p).BarcodePositions = IRServices.PageBarcodePositions(i)
                    myDocs(p).Confidence = IRServices.PageConfidence(i)
                    myDocs(p).AllRegexData = IRServices.PageRegexResults(i)

                    ' A new split means the previous split's page count is final. That count goes
                    ' into Cells(1), the cell added at 205, and onto the previous node's key.
                    ' Example: splits at pages 1 and 4 give split 1 a count of 3.
                    If currentSplit > 1 Then
                        PDFThumbNode.Nodes.Item(currentSplit - 2).Cells(1).Text = startSplit.ToString
                        PDFThumbNode.Nodes.Item(currentSplit - 2).DataKeyString += "|" + startSplit.ToString
                    End If

                    p += 1
                    startSplit = 1
                Else
                    ' This page continues the current split. Pages before the first split carry
                    ' split number 0 in their tag.
                    startSplit = startSplit + 1
                    ThumbPages2.SetItemBackgroundColor(i - 1, Color.White)
                    refFileName = "1|2|3|" + currentSplit.ToString
                    ThumbPages2.SetItemTag(i - 1, refFileName)
                    ThumbPages2.SetItemText(i - 1, "Page " + i.ToString)
                End If

                previousValue = dataValue
            Next i

            panelProgress.Visible = False
            CPBarcodes.IsRunning = False
            Me.ThumbPages2.Refresh()

            ' Each call shrinks the thumbnail size by 1%, with rounding to integers. For example,
            ' 100x130 becomes 99x129.
            iconSize.Width = ThumbPages2.ThumbnailSize.Width * 0.99
            iconSize.Height = ThumbPages2.ThumbnailSize.Height * 0.99
            ThumbPages2.ThumbnailSize = iconSize

            'capture document end page
            PDFThumbNode.Nodes.Item(currentSplit - 1).Cells(1).Text = startSplit.ToString
            ' After the loop, the last split's count is written here. When no page started a
            ' split, currentSplit is 0, the index -1 throws, and the Catch only resets the busy
            ' state.
            PDFThumbNode.Nodes.Item(currentSplit - 1).DataKeyString += "|" + startSplit.ToString
        Catch ex As Exception
            ' Nothing is logged on this path; the progress panel and the CPBarcodes indicator are
            ' simply reset.
            panelProgress.Visible = False
            CPBarcodes.IsRunning = False
        End Try
    End Sub

    ''' <summary>
    ''' An expired evaluation session shows the licensing popup instead of saving. Otherwise
    ''' gdSaveDocSplitsToPDF returns the number of files written, and a green desktop alert reports
    ''' that number together with the destination folder.
    ''' </summary>
    Private Sub btnSaveSplits_Click(sender As Object, e As EventArgs) Handles btnSaveSplits.Click
        'Attempt to separate PDF along barcode limits
        Try

            If IRSession.EvaluationExpired Then
                popupFreemium("This feature is only available with licensed versions of " + Application.ProductName)
            Else
                DevComponents.DotNetBar.Controls.DesktopAlert.Show(gdSaveDocSplitsToPDF(TreeGXSplit, GDcurrentPDF, False, 0).ToString & " Files saved to " & MiningProps.DestinationFolder & ".", ChrW(&HF005).ToString, eSymbolSet.Awesome, Color.Empty, DevComponents.DotNetBar.Controls.eDesktopAlertColor.Green, DevComponents.DotNetBar.Controls.eAlertPosition.TopRight, 7, _RunningAlertId, AddressOf AlertClicked)
            End If
        Catch ex As Exception
            popupWarning(ex.Message)
        End Try
    End Sub

    Private Sub btnAddSeparator2_Click(sender As Object, e As EventArgs) Handles btnAddSeparator2.Click
        Dim pageCount As Integer

        ' This gate checks isFreemium, while the save button checks EvaluationExpired.
        If IRSession.isFreemium Then
            popupFreemium("This feature is only available with licensed versions of " + Application.ProductName)
        Else
            AddSeparatorsToMinedPages()
        End If
    End Sub

    ''' <summary>
    ''' For each thumbnail page, works out a stamp position from blank areas of the page, then draws
    ''' a QR code of the page's first regex field onto the PDF. Afterwards the PDF and the thumbnail
    ''' tags are reloaded.
    ''' </summary>
    Private Sub AddSeparatorsToMinedPages()
        'cycle through each page, if IRS.gdPDF has a separation barcode, stamp page
        Dim stampHere(1000) As Boolean
        Dim tX As Integer
        Dim tY As Integer
        Dim sX As Single
        Dim sY As Single
        Dim bValue As String
        Dim numSelected As Integer = 0
        Dim numPages As Integer = ThumbPages2.ItemCount

        Try
            ' The page count comes from ThumbPages2, and PDF pages are selected as 1 to that
            ' count. The thumbnail list and the PDF must therefore hold the same pages.
            For i = 1 To numPages
                numSelected += 1
                GDcurrentPDF.SelectPage(i)
                GDcurrentPDF.SetMeasurementUnit(0)

                tX = 2
                tY = GDcurrentPDF.GetPageHeight - 50

                If Not (GetNoiseLevel(GDcurrentPDF, tX, tY) < 0.005 And False) Then
                    If GetNoiseLevel(GDcurrentPDF, GDcurrentPDF.GetPageHeight - 50, tY) < 0.005 And False Then
                        tX = GDcurrentPDF.GetPageHeight - 50
                    Else
                        'find first open spot
                        'if barcodes in top right
                        'look for location at top left
                        FindOpenSpace(GDcurrentPDF, sX, sY)
                        Dim pageHeight As Single = GDcurrentPDF.GetPageHeight
                        ' FindOpenSpace returns fractions measured from the top of the rendered
                        ' image. 1 - sY flips the fraction, and 30 units are taken off. Example: a
                        ' 792-high, 612-wide page with sY 0.1 and sX 0.2 gives tY about 683 and tX
                        ' about 122.
                        tY = (1 - sY - (30 / pageHeight)) * GDcurrentPDF.GetPageHeight  'Height
                        tX = sX * GDcurrentPDF.GetPageWidth 'Width
                    End If

                End If

                GDcurrentPDF.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitUndefined)

                ' Only the first pipe-delimited regex field is encoded, and pages where that field
                ' is empty get no stamp.
                bValue = IRServices.PageRegexResults(i)
                bValue = GetDataKey(bValue, 0, "|")
                If bValue <> "" Then

                    ' Any pipes in the value are turned into colons before encoding, so "A|B"
                    ' would be stamped as "A:B".
                    bValue = Replace(bValue, "|", ":")

                    'Add separation barcode to PDF
                    Dim codeSize As Integer = bValue.Length
                    ' The QR code uses byte mode and error correction level H, the highest QR
                    ' level, which tolerates the most damage to the printed code.
                    GDcurrentPDF.DrawBarcodeQrCode(bValue, BarcodeQREncodingMode.BarcodeQREncodingModeByte, BarcodeQRErrorCorrectionLevel.BarcodeQRErrorCorrectionLevelH, 0, 2, 650, 50, Color.DarkBlue)

                End If
            Next

            If numSelected > 0 Then
                ' Reloading applies the stamps to the viewer and to the thumbnail tags.
                reloadPDFandThumbTags()
            Else
                ToastNotification.Show(Me, "Please select pages to stamp with separation barcodes.", My.Resources._513_light_bulb, 3000,
                                        eToastGlowColor.Green, eToastPosition.MiddleCenter)
            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Renders the selected page at 200 DPI, crops a 150x60 window at the given pixel position, and
    ''' binarizes it with Sauvola thresholding. It returns the ratio of black to white pixels, or -1
    ''' after logging an exception. Example: 450 black and 8550 white pixels give about 0.053.
    ''' </summary>
    Private Function GetNoiseLevel(ByRef inGDPic As GdPicturePDF, ByVal xPos As Integer, ByVal yPos As Integer) As Single
        Dim Xtmp As Integer
        Dim startX As Integer = 0
        Dim startY As Integer = 0
        Dim pageh As Integer
        Dim pageW As Integer
        Dim blackPixels As Integer
        Dim whiteTotal As Integer
        Dim noiseLevel As Single

        Try
            'Convert page image Of choice.
            ' Move page selected to gdPicture Image
            Dim gdImaging As New GdPictureImaging
            Dim tmpGDimage As Integer = inGDPic.RenderPageToGdPictureImage(200, True)
            gdImaging.Crop(tmpGDimage, xPos, yPos, 150, 60)
            gdImaging.ConvertTo1BppSauvola(tmpGDimage, 0.35, 20, 3)

            '***Get Size Of Page Section***
            pageW = gdImaging.GetWidth(tmpGDimage)
            pageh = gdImaging.GetHeight(tmpGDimage)

            'check each line for black value
            blackPixels = gdImaging.CountColor(tmpGDimage, Color.Black)
            whiteTotal = gdImaging.CountColor(tmpGDimage, Color.White)
            ' An all-black window would otherwise divide by zero. With this guard the ratio is
            ' simply the black pixel count.
            If whiteTotal = 0 Then whiteTotal = 1
            noiseLevel = blackPixels / whiteTotal

            gdImaging.ReleaseGdPictureImage(tmpGDimage)
            Return noiseLevel
        Catch ex As Exception
            WriteLog("GetNoiseLevel:" & ex.Message, 1)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Scans the top third of the rendered page in 150x60 windows and returns the window's top-left
    ''' corner as fractions of the page width and height. The first window with a ratio below 0.003
    ''' wins immediately. Otherwise the least noisy window below 0.5 is used, and (0, 0) is used if
    ''' none qualifies. It returns True in both of those cases, and False only on an exception,
    ''' which leaves the outputs unchanged.
    ''' </summary>
    Private Function FindOpenSpace(ByRef inGDPDF As GdPicturePDF, ByRef outX As Single, ByRef outY As Single) As Boolean
        Dim maxSpace As Integer = 350 'Max Space to separate Character Noise
        Dim gdImaging As New GdPictureImaging
        Dim tmpGDimage As Integer
        Dim tmpClone As Integer
        Dim pDirection As Integer = 1
        Dim tX As Integer = 0
        Dim tY As Integer = 0
        Dim startX As Integer = 0
        Dim startY As Integer = 0
        Dim pageh As Integer
        Dim pageW As Integer
        Dim blackPixels As Integer
        Dim whiteTotal As Integer
        Dim noiseLevel As Single
        Dim minNoise As Single = 0.5

        Try
            'Convert page image Of choice.
            ' Move page selected to gdPicture Image

            tmpGDimage = inGDPDF.RenderPageToGdPictureImage(200, True)
            gdImaging.ConvertTo1BppSauvola(tmpGDimage, 0.35, 20, 3)

            '***Get Size Of Page Section***
            pageW = gdImaging.GetWidth(tmpGDimage)
            pageh = gdImaging.GetHeight(tmpGDimage)

            Dim stepX As Integer = 50
            Dim stepY As Integer = 20

            'check each line for black value

            For y As Integer = 50 To gdImaging.GetHeight(tmpGDimage) / 3 Step 20
                For x = 10 To gdImaging.GetWidth(tmpGDimage) - 250 Step 50
                    tmpClone = gdImaging.CreateClonedGdPictureImageArea(tmpGDimage, x, y, 150, 60)
                    blackPixels = gdImaging.CountColor(tmpClone, Color.Black)
                    whiteTotal = gdImaging.CountColor(tmpClone, Color.White)
                    If whiteTotal = 0 Then whiteTotal = 1
                    noiseLevel = blackPixels / whiteTotal
                    ' Both images are released before the early return. On the normal path, each
                    ' clone is released at 427 and the page image at 431.
                    If noiseLevel < 0.003 Then
                        ' Example: x = 460 on a page 1700 pixels wide gives outX of about 0.27.
                        outX = x / pageW
                        outY = y / pageh
                        gdImaging.ReleaseGdPictureImage(tmpClone)
                        gdImaging.ReleaseGdPictureImage(tmpGDimage)
                        Return True
                    Else
                        If noiseLevel < minNoise Then
                            startX = x
                            startY = y
                            minNoise = noiseLevel
                        End If
                    End If

                    gdImaging.ReleaseGdPictureImage(tmpClone)
                Next
            Next

            gdImaging.ReleaseGdPictureImage(tmpGDimage)
            outX = startX / pageW
            outY = startY / pageh
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Steps the progress bar once per split node, pausing 600 ms each time while keeping the UI
    ''' responsive, then reports how many splits were submitted. Ten splits take about six seconds.
    ''' </summary>
    Private Sub btnSendSplitstoCloudAI_Click(sender As Object, e As EventArgs) Handles btnSendSplitstoCloudAI.Click
        Dim numSplits As Integer = TreeGXSplit.Nodes.Item(0).Nodes.Count

        If numSplits = 0 Then
            popupWarning("No splits exist")
            Exit Sub
        End If

        panelProgress.Visible = True
        pbarPanelProgress.Maximum = numSplits

        For spCount As Integer = 1 To numSplits
            pbarPanelProgress.Value = spCount
            lblPanelProgress.Text = "Split " & spCount.ToString
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(600)
        Next

        popupNotification(numSplits.ToString & "  document(s) submitted to Cloud AI Engine ")
        panelProgress.Visible = False

    End Sub

    ''' <summary>
    ''' Maps indices 0 to 3 to 200, 300, 400 and 600 DPI. Any other index keeps the 200 DPI set on
    ''' the first line.
    ''' </summary>
    Private Sub ComboBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbScanResolution.SelectedIndexChanged
        ScannerProps.ScanResolution = 200
        If cmbScanResolution.SelectedIndex = 0 Then
            ScannerProps.ScanResolution = 200
        ElseIf cmbScanResolution.SelectedIndex = 1 Then
            ScannerProps.ScanResolution = 300
        ElseIf cmbScanResolution.SelectedIndex = 2 Then
            ScannerProps.ScanResolution = 400
        ElseIf cmbScanResolution.SelectedIndex = 3 Then
            ScannerProps.ScanResolution = 600
        End If
    End Sub

    Private Sub lvCloudStorage_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvCloudStorage.SelectedIndexChanged
        Dim tmpValue As String
        Dim itemIndex As Integer

        Try
            ' When the selection is cleared, Item(0) throws. The empty Catch then leaves the Edit
            ' and Delete buttons in their previous state.
            tmpValue = lvCloudStorage.SelectedItems.Item(0).Tag
            itemIndex = lvCloudStorage.SelectedIndices.Item(0)

            btnCloudDelete.Enabled = True
            btnCloudEdit.Enabled = True
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Serves both add buttons. It opens frmCloudStorage in "Add" mode with empty fields, passing
    ''' the selected row's text if a row is selected. Afterwards it refills the list from the
    ''' database so the new entry appears.
    ''' </summary>
    Private Sub btnCloudAdd_Click(sender As Object, e As EventArgs) Handles btnCloudAdd.Click, btnCloudAdd2.Click
        Dim tmp1, tmp2, tmp3, tmp4, tmp5, tmp6 As String
        Dim tmpValue As String

        tmp1 = ""
        tmp2 = ""
        tmp3 = ""
        tmp4 = ""
        tmp5 = ""
        tmp6 = ""

        tmpValue = ""

        If lvCloudStorage.SelectedItems.Count > 0 Then
            tmpValue = lvCloudStorage.Items.Item(lvCloudStorage.SelectedIndices.Item(0)).Text
        End If

        Dim addForm As New frmCloudStorage("Add", tmp1, tmpValue, tmp2, tmp3, tmp4, tmp5, tmp6)
        addForm.ShowDialog()

        dbFillLVwithCloudStorage(lvCloudStorage, indexConnString)
    End Sub

    Private Sub btnCloudDelete_Click(sender As Object, e As EventArgs) Handles btnCloudDelete.Click
        Dim tmpValue As String

        If lvCloudStorage.SelectedItems.Count > 0 Then
            tmpValue = lvCloudStorage.SelectedItems.Item(0).Tag
            ' The row's Tag holds the record index. The row leaves the list only when the database
            ' delete reports success, but both buttons are disabled either way.
            If DBDeleteCloudStorageByIndex(tmpValue) Then
                lvCloudStorage.Items.Remove(lvCloudStorage.SelectedItems.Item(0))
            End If
            btnCloudEdit.Enabled = False
            btnCloudDelete.Enabled = False
        Else
            MsgBox("Warning, no cloud storage item was selected to delete")
        End If

    End Sub

    Private Sub btnImportCloud_Click(sender As Object, e As EventArgs) Handles btnImportCloud.Click
        Dim CloudFileSelect As New frmLoadCloudFiles("source", CurrentDoc.SourcePDF)
        Dim tempPDFPath As String
        Dim sharepointFolder As String

        If CloudFileSelect.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            ' Downloaded files are read from the ComposerDownloads temp folder. After loading, the
            ' folder is deleted and recreated so the next import starts empty.
            tempPDFPath = System.IO.Path.Combine(System.IO.Path.GetTempPath, "ComposerDownloads\")
            LoadDocumentStructure(tempPDFPath, True)
            btnPrivacyApproveAll.Enabled = True
            DocumentChanged = True

            'Auto save and cleanup tmp download file if successful
            If GDcurrentPDF.GetPageCount > 0 And CurrentUser.Authorized Then
                'Autosave
                ' Autosave goes to ProjectFolder\CurrentProject.pdf. DocumentChanged stays True
                ' when no pages were loaded or the user is not authorized.
                gdSaveToPDF(ProjectFolder & "\" & CurrentUser.CurrentProject & ".pdf", GDcurrentPDF, ThumbPages2, False, 0)
                DevComponents.DotNetBar.Controls.DesktopAlert.PlaySound = False
                DevComponents.DotNetBar.Controls.DesktopAlert.Show("Auto Save Completed.", ChrW(&HF005).ToString, eSymbolSet.Awesome, Color.Empty, DevComponents.DotNetBar.Controls.eDesktopAlertColor.Green, DevComponents.DotNetBar.Controls.eAlertPosition.TopRight, 7, _RunningAlertId, AddressOf AlertClicked)

                DocumentChanged = False
            End If

            DeleteDirectory(tempPDFPath)
            If Not System.IO.Directory.Exists(tempPDFPath) Then System.IO.Directory.CreateDirectory(tempPDFPath)

        End If
        CloudFileSelect.Dispose()

        ' The SharePoint download folder is cleared even when the dialog was cancelled.
        sharepointFolder = System.IO.Path.Combine(System.IO.Path.GetTempPath, "SharePointDownloads\")
        DeleteDirectory(sharepointFolder)

        tabMain.SelectedTab = TabItemPages2  'Switch to Page Edit tab

        ' The viewer, thumbnails and tags are reloaded from GDcurrentPDF on every exit from the
        ' dialog, including a cancel.
        setupSizer()
        Me.GdViewer1.DisplayFromGdPicturePDF(GDcurrentPDF)
        Me.ThumbPages2.LoadFromGdPicturePDF(GDcurrentPDF)

        LoadPDFThumbTags(1)
        Me.TreeGXDocs.Refresh()

    End Sub

    Private Sub btnSaveToCloud_Click(sender As Object, e As EventArgs) Handles btnSaveToCloud.Click
        Dim CloudFileSelect As New frmLoadCloudFiles("destination", CurrentDoc.FileName)

        'Save working file to cloud
        If CloudFileSelect.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            ' The document is marked unchanged only when pages are loaded and the user is
            ' authorized.
            If GDcurrentPDF.GetPageCount > 0 And CurrentUser.Authorized Then
                popupNotification("File saved to the cloud")
                DocumentChanged = False
            End If
        End If
        CloudFileSelect.Dispose()

    End Sub

    ''' <summary>
    ''' Takes the record index from the row's Tag and the name, type and connection string from
    ''' subitems 1 to 3. dbGetCloudStorageData then fills the user, password, port and domain
    ''' through ByRef arguments. After the dialog closes, the list is refilled and both buttons stay
    ''' disabled until a new selection.
    ''' </summary>
    Private Sub btnCloudEdit_Click(sender As Object, e As EventArgs) Handles btnCloudEdit.Click
        Dim tmpCloudIndex As String
        Dim tmpName As String
        Dim tmpType As String
        Dim tmpConnString As String
        Dim tmpUser As String = ""
        Dim tmpPass As String = ""
        Dim tmpPort As String = ""
        Dim tmpDomain As String = ""

        If lvCloudStorage.SelectedItems.Count > 0 Then

            tmpCloudIndex = lvCloudStorage.SelectedItems.Item(0).Tag.ToString
            tmpName = lvCloudStorage.SelectedItems.Item(0).SubItems(1).Text.ToString
            tmpType = lvCloudStorage.SelectedItems.Item(0).SubItems(2).Text.ToString
            tmpConnString = lvCloudStorage.SelectedItems.Item(0).SubItems(3).Text

            dbGetCloudStorageData(tmpCloudIndex, tmpType, tmpUser, tmpPass, tmpPort, tmpDomain)

            Dim tmp1 As String = lvCloudStorage.Items(lvCloudStorage.SelectedIndices.Item(0)).Text

            Dim addForm As New frmCloudStorage(tmpCloudIndex, tmpName, tmpType, tmpConnString, tmpUser, tmpPass, tmpPort, tmpDomain)
            addForm.ShowDialog()

            dbFillLVwithCloudStorage(lvCloudStorage, indexConnString)

            btnCloudEdit.Enabled = False
            btnCloudDelete.Enabled = False
        Else
            MsgBox("Warning, no cloud storage item was selected to edit")
        End If
    End Sub

    ''' <summary>
    ''' Requires a profile name in the combo. It then sets the shared temp variables: mode "EDIT",
    ''' the current profile name, and a cleared return name. Either setting of
    ''' IndexUsingInternalProfiles opens frmIndexSettings modally with the current profile name and
    ''' the loaded PDF.
    ''' </summary>
    Private Sub btnEditIndexProfile_Click(sender As Object, e As EventArgs) Handles btnEditIndexProfile.Click

        Try
            If combIndexProfile.Text = "" Then
                MsgBox("Please select a profile from the dropdown box then click the Edit button.", MsgBoxStyle.Information)
                Return
            End If
            tempIndexMode = "EDIT"
            tempIndexName = IndexProps.IndexProfileName
            tempIndexNameReturn = ""

            Dim iSetingsWindow As frmIndexSettings

            If IndexProps.IndexUsingInternalProfiles Then
                tempIndexMode = "EDIT"
                iSetingsWindow = New frmIndexSettings(tempIndexName, GDcurrentPDF)
                iSetingsWindow.ShowDialog()
            Else
                iSetingsWindow = New frmIndexSettings(tempIndexName, GDcurrentPDF)
                iSetingsWindow.ShowDialog()
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the connection string format from IndexDBType, compared case-insensitively: "sql",
    ''' "ditc" and "sp" each use their own format, and anything else opens IndexDBName as a Jet OLE
    ''' DB file. It then loads that database's SearchFilters rows, ordered by name, into
    ''' cmbSearchFilters2. Each item's Text is the filter name, its Tag the SQL, and its
    ''' WatermarkText the record ID.
    ''' </summary>
    Public Sub LoadSearchFilters(ByVal indexDBName As String)
        Try
            Dim indexSearchFilter As String
            Dim indexSearchSQL As String
            Dim indexRecID As String
            Dim objIndexAdminDS As DataSet
            Dim tmpConnString As String

            If LCase(IndexProps.IndexDBType) = "sql" Then
                tmpConnString = "Server=" & IndexProps.indexSQLServer & ";Database=" & IndexProps.indexSQLDBName & ";User ID=" & IndexProps.indexSQLLoginName & ";Password=" & IndexProps.indexSQLPassword & ";"
            ElseIf LCase(IndexProps.IndexDBType) = "ditc" Then
                tmpConnString = "Data Source=" & IndexProps.indexSQLServer & "; Initial Catalog=" & IndexProps.indexSQLDBName & "; User id=" & IndexProps.indexSQLLoginName & "; Password=" & IndexProps.indexSQLPassword & ";"
            ElseIf LCase(IndexProps.IndexDBType) = "sp" Then
                tmpConnString = "host=" & IndexProps.indexSQLServer & ";Database=" & IndexProps.indexSQLDBName & ";User ID=" & IndexProps.indexSQLLoginName & ";Password=" & IndexProps.indexSQLPassword & ";"
            Else
                tmpConnString = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & IndexProps.IndexDBName & "; User Id=; Password="
                ' In the Jet case the parameter is replaced by the file name without extension, so
                ' "C:\data\Claims.mdb" becomes "Claims".
                indexDBName = Path.GetFileNameWithoutExtension(IndexProps.IndexDBName)
            End If

            ' Single quotes are doubled so the name stays inside the quoted literal, so O'Brien
            ' becomes O''Brien.
            objIndexAdminDS = getDataSet("Select * from SearchFilters where dbname = '" & Replace(indexDBName, "'", "''") & "' order by filtername", tmpConnString, IndexProps.IndexDBType)

            ' When the dataset has no tables, the failure is logged and the existing filter list
            ' is left untouched.
            If objIndexAdminDS.Tables.Count = 0 Then
                WriteLog("Error: server connection failed", 1)
                Exit Sub
            End If

            Dim nRows As Integer = objIndexAdminDS.Tables(0).Rows.Count
            Dim i As Integer
            CurrentUser.isRegistered = True

            cmbSearchFilters2.Items.Clear()
            cmbSearchFilters2.Text = ""

            For i = 0 To nRows - 1
                Dim filterDR As DataRow = objIndexAdminDS.Tables(0).Rows(i)
                Dim filterItm As New DevComponents.DotNetBar.ComboBoxItem
                indexSearchFilter = filterDR("Filtername").ToString
                indexSearchSQL = filterDR("SQLString").ToString
                indexRecID = filterDR("ID").ToString
                filterItm.Text = indexSearchFilter
                filterItm.Tag = indexSearchSQL
                filterItm.WatermarkText = indexRecID
                cmbSearchFilters2.Items.Add(filterItm)

            Next i

        Catch ex As Exception
            ' Err.Description carries the message of the exception that was caught.
            MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the distinct connection names from the settings Access file and loads the same list
    ''' into three combos. combIndexProfile is preselected when a name matches
    ''' IndexProps.IndexProfileName, ignoring case. Index i is valid for that combo because it was
    ''' cleared and filled in row order.
    ''' </summary>
    Public Sub LoadIndexProfiles()
        Try
            Dim profileName As String
            Dim profilesDS As DataSet
            Dim tmpConnString As String

            tmpConnString = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & SettingDatabaseFile & "; User Id=; Password=;"

            profilesDS = getDataSet("Select DISTINCT ConnectionName from Connections order by ConnectionName", tmpConnString, "Access")

            ' When the dataset has no tables, the failure is logged and the three combos keep
            ' their previous items.
            If profilesDS.Tables.Count = 0 Then
                WriteLog("Error: server connection failed", 1)
                Exit Sub
            End If

            Dim nRows As Integer = profilesDS.Tables(0).Rows.Count
            Dim i As Integer
            CurrentUser.isRegistered = True

            combIndexProfile.Items.Clear()
            cmbSearchDB2.Items.Clear()
            cmbIndexDatabases.Items.Clear()

            For i = 0 To nRows - 1
                profileName = profilesDS.Tables(0).Rows(i)("ConnectionName").ToString
                combIndexProfile.Items.Add(profileName)
                cmbSearchDB2.Items.Add(profileName)
                cmbIndexDatabases.Items.Add(profileName)

                If LCase(IndexProps.IndexProfileName) = LCase(profileName) Then
                    combIndexProfile.SelectedIndex = i
                End If
            Next i

            objIndexAdminDS = Nothing

        Catch ex As Exception
            MsgBox(Err.Description, MsgBoxStyle.Exclamation)
        End Try
    End Sub


End Class
