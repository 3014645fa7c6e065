Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports SolreDor

''' <summary>
''' The composer's document jobs in the main window, used as a user does: files picked in
''' the open and folder dialogs, a drag on the viewer, the search, split and scan buttons.
''' </summary>
Public Class ComposerJobTests
    Private Shared Answer As String
    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    Private Shared Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "solredor-tests", Guid.NewGuid.ToString("N"))).FullName
    End Function

    ''' <summary>A PDF with one line of text on each page (an empty line: a Code 128 separator page).</summary>
    Friend Shared Function MakePdf(file As String, ParamArray lines As String()) As String
        Dim pdf As New GdPicture14.GdPicturePDF
        pdf.NewPDF()
        For Each line As String In lines
            pdf.NewPage(612, 792)
            If line = "" Then
                pdf.DrawBarcode1D(CType(0, GdPicture14.Barcode1DWriterType), "SEPARATOR", 150, 500, 300, 100, Color.Black)
            Else
                pdf.SetTextSize(16)
                pdf.DrawText("Arial", 72, 700, line)
            End If
        Next
        pdf.SaveToFile(file)
        pdf.CloseDocument()
        Return file
    End Function

    Private Shared ReadOnly Seen As New Dictionary(Of Form, Date)

    ''' <summary>
    ''' Answers the file and folder dialogs with Answer, and Yes to a Yes/No question. A dialog is answered
    ''' after a second: Mono's file dialog makes the thumbnails of the folder's images meanwhile.
    ''' </summary>
    Private Shared Sub AnswerDialogs(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
            If f.GetType.Name = "DialogForm" AndAlso Not Seen.ContainsKey(f) Then Seen(f) = Now
            If f.GetType.Name = "DialogForm" AndAlso Now > Seen(f).AddSeconds(1) Then
                Dim owner As Object = f.GetType.GetField("owner", Flags).GetValue(f)
                If TypeOf owner Is FolderBrowserDialog Then
                    GetType(FolderBrowserDialog).GetField("selectedPath", Flags).SetValue(owner, Answer)
                    CType(GetType(FolderBrowserDialog).GetField("okButton", Flags).GetValue(owner), Button).PerformClick()
                ElseIf TypeOf owner Is FileDialog Then
                    OpenInFileDialog(f, Answer)
                End If
            ElseIf f.GetType.Name = "MessageBoxForm" AndAlso f.Visible Then
                f.DialogResult = DialogResult.Yes
            End If
        Next
    End Sub

    ''' <summary>The program's main window (Form1_Load runs, the licence dialog is cancelled), with a user answering its dialogs.</summary>
    Private Shared Sub WithMainWindow(body As Action(Of frmMain))
        OnSta(Sub()
                  Using f As frmMain = OpenMainWindow()
                      Using answerer As New Windows.Forms.Timer With {.Interval = 15}
                          AddHandler answerer.Tick, AddressOf AnswerDialogs
                          answerer.Start()
                          body(f)
                      End Using
                  End Using
              End Sub)
    End Sub

    ''' <summary>A control of the window that the program keeps private.</summary>
    Private Shared Function Field(f As frmMain, name As String) As Object
        Return GetType(frmMain).GetProperty(name, Flags Or BindingFlags.Public).GetValue(f)
    End Function

    Private Shared Function DocNodes(f As frmMain) As List(Of DevComponents.Tree.Node)
        Return CType(Field(f, "TreeGXDocs"), DevComponents.Tree.TreeGX).Nodes(0).Nodes.Cast(Of DevComponents.Tree.Node).ToList
    End Function

    Private Shared Sub OpenFile(f As frmMain, file As String)
        Answer = file
        f.btnDocsOpenFile.PerformClick()
    End Sub

    ''' <summary>Opened and imported PDFs and images get a node with its thumbnail in the document tree.</summary>
    <Fact>
    Public Sub OpenedAndImportedFilesReachTheDocumentTree()
        Dim dir As String = NewFolder()
        Dim pdf As String = MakePdf(Path.Combine(dir, "two.pdf"), "Page one", "Page two")
        Dim png As String = Path.Combine(dir, "photo.png")
        Using b As New Bitmap(400, 300)
            Graphics.FromImage(b).Clear(Color.SteelBlue)
            b.Save(png, Imaging.ImageFormat.Png)
        End Using
        Dim folder As String = Directory.CreateDirectory(Path.Combine(dir, "import")).FullName
        MakePdf(Path.Combine(folder, "a.pdf"), "Alpha")
        MakePdf(Path.Combine(folder, "b.pdf"), "Beta", "Beta 2")
        Using b As New Bitmap(400, 300)
            Graphics.FromImage(b).Clear(Color.White)
            b.Save(Path.Combine(folder, "c.tif"), Imaging.ImageFormat.Tiff)
        End Using
        WithMainWindow(Sub(f)
                           For Each file As String In {pdf, png}
                               OpenFile(f, file)
                               Dim node = DocNodes(f).Single
                               Assert.Equal(Path.GetFileNameWithoutExtension(file), node.Text)
                               Assert.NotNull(node.Image)
                           Next
                           Assert.Equal(1, f.ThumbPages2.ItemCount)
                           Answer = folder
                           f.btnImportFolder.PerformClick()
                           Dim names = DocNodes(f).Where(Function(n) n.Image IsNot Nothing).Select(Function(n) n.Text).ToList
                           Assert.Contains("a", names)
                           Assert.Contains("b", names)
                           Assert.Contains("c", names)
                       End Sub)
    End Sub

    ''' <summary>A damaged PDF that cannot be loaded is not listed as an opened document.</summary>
    <Fact>
    Public Sub ADamagedPdfIsNotAddedToTheDocumentTree()
        Dim pdf As String = Path.Combine(NewFolder(), "damaged.pdf")
        File.WriteAllText(pdf, "%PDF-1.4 cut short")
        WithMainWindow(Sub(f)
                           OpenFile(f, pdf)
                           Assert.Empty(DocNodes(f))
                       End Sub)
    End Sub

    ''' <summary>A mouse drag on the viewer between two points given in document inches.</summary>
    Private Shared Sub Drag(viewer As GdPicture14.GdViewer, left As Single, top As Single, right As Single, bottom As Single)
        Dim x1, y1, x2, y2 As Integer
        viewer.CoordDocumentInchToViewerPixel(left, top, x1, y1)
        viewer.CoordDocumentInchToViewerPixel(right, bottom, x2, y2)
        For Each ev In {("OnMouseDown", x1, y1), ("OnMouseMove", x2, y2), ("OnMouseUp", x2, y2)}
            GetType(Control).GetMethod(ev.Item1, Flags).Invoke(viewer, {New MouseEventArgs(MouseButtons.Left, 1, ev.Item2, ev.Item3, 0)})
        Next
    End Sub

    ''' <summary>The saved document's text from pdftotext, or (page > 0) as tesseract reads that page rendered at 200 dpi.</summary>
    Private Shared Function PdfText(pdf As GdPicture14.GdPicturePDF, Optional page As Integer = 0) As String
        Dim file As String = Path.Combine(NewFolder(), "out.pdf")
        pdf.SaveToFile(file)
        Dim psi As New ProcessStartInfo("pdftotext", """" & file & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        If page > 0 Then psi.FileName = "sh" : psi.Arguments = "-c ""pdftoppm -r 200 -f $1 -l $1 -png $0 | tesseract - -"" """ & file & """ " & page
        Dim p As Process = Process.Start(psi)
        Dim text As String = p.StandardOutput.ReadToEnd
        p.WaitForExit()
        Return text
    End Function

    ''' <summary>The blackout tool draws a filled box; merged into the page, the SSN under it is gone from the text.</summary>
    <Fact>
    Public Sub BlackoutBoxMergedIntoThePageRemovesTheSSN()
        Dim pdf As String = MakePdf(Path.Combine(NewFolder(), "ssn.pdf"), "SSN 123-45-6789")
        WithMainWindow(Sub(f)
                           OpenFile(f, pdf)
                           Assert.Contains("123-45-6789", PdfText(f.GDcurrentPDF))
                           CType(Field(f, "btnBlackout2"), DevComponents.DotNetBar.ButtonItem).PerformClick()
                           Drag(f.GdViewer1, 0.9F, 0.95F, 3.5F, 1.45F)
                           Dim box = CType(f.GdViewer1.GetAnnotationFromIdx(0), GdPicture14.Annotations.AnnotationRectangle)
                           Assert.Equal(Color.Black.ToArgb, box.FillColor.ToArgb)
                           AnswerYes.Add("would you like to make them permanent?")
                           CType(Field(f, "btnMergeAnnotation"), DevComponents.DotNetBar.ButtonItem).PerformClick()
                           Assert.Equal(0, f.GdViewer1.GetAnnotationCount)
                           Assert.DoesNotContain("123-45-6789", PdfText(f.GDcurrentPDF))
                       End Sub)
    End Sub

    ''' <summary>
    ''' With page 2 of three selected (a click on its thumbnail), insert after 2 puts the new two pages after it, in
    ''' their order, insert before 2 before it and add to end at the end; with page 1 selected, insert after puts
    ''' them after it and insert before first. A second file of the same name, from another folder, is added as itself; a file that
    ''' cannot be read gets no node.
    ''' </summary>
    <Fact>
    Public Sub InsertBeforeAndAfterPutTheNewPagesAtTheSelectedPage()
        Dim dir As String = NewFolder()
        Dim doc As String = MakePdf(Path.Combine(dir, "three.pdf"), "Page one", "Page two", "Page three")
        WithMainWindow(Sub(f)
                           OpenFile(f, doc)
                           Dim s As Size = f.ThumbPages2.ThumbnailSize, cols As Integer = Math.Max(1, (f.ThumbPages2.ClientSize.Width - 4) \ (s.Width + 12))
                           For Each insert In {(f.btnDocInsertAfter2, "After2", 1), (f.btnDocInsertBefore2, "Before2", 1), (f.btnDocAddToENd, "End", 1), (f.btnDocInsertAfter, "After", 0), (f.btnDocInsertBefore, "Before", 0)}
                               ' thumbnails stand in rows that fill the panel's width
                               Dim at As Point = New Point(30 + (insert.Item3 Mod cols) * (s.Width + 12), 30 + (insert.Item3 \ cols) * (s.Height + 30)) + New Size(f.ThumbPages2.AutoScrollPosition)
                               For Each ev As String In {"OnMouseDown", "OnMouseUp"}
                                   GetType(Control).GetMethod(ev, Flags).Invoke(f.ThumbPages2, {New MouseEventArgs(MouseButtons.Left, 1, at.X, at.Y, 0)})
                               Next
                               Assert.True(f.ThumbPages2.GetItemSelectState(insert.Item3))
                               Answer = MakePdf(Path.Combine(dir, insert.Item2 & ".pdf"), insert.Item2, insert.Item2 & " too")
                               insert.Item1.PerformClick()
                           Next
                           ' a second End.pdf, from another folder, is added as itself
                           Answer = MakePdf(Path.Combine(NewFolder(), "End.pdf"), "Other end")
                           f.btnDocAddToENd.PerformClick()
                           Dim pages = PdfText(f.GDcurrentPDF).Split(ChrW(12)).Select(Function(p) p.Trim).Where(Function(p) p <> "")
                           Assert.Equal({"Before", "Before too", "Page one", "After", "After too", "Before2", "Before2 too", "Page two", "After2", "After2 too", "Page three", "End", "End too", "Other end"}, pages)
                           ' an image or a PDF that cannot be read gets no node
                           Dim nodes As Integer = DocNodes(f).Count
                           For Each bad As String In {Guid.NewGuid.ToString("N") & ".png", "damaged.pdf"}
                               Answer = Path.Combine(NewFolder(), bad)
                               File.WriteAllText(Answer, "%PDF-1.4 cut short")
                               f.btnDocAddToENd.PerformClick()
                               Assert.Equal(nodes, DocNodes(f).Count)
                           Next
                       End Sub)
    End Sub

    ''' <summary>The privacy patterns of the starter database reach the pattern search and the inspection.</summary>
    <Fact>
    Public Sub SSNPatternIsFoundByThePatternSearchAndTheInspection()
        Dim pdf As String = MakePdf(Path.Combine(NewFolder(), "two-ssns.pdf"), "Mine 123-45-6789 and yours 987-65-4321")
        WithMainWindow(Sub(f)
                           OpenFile(f, pdf)
                           Dim combo = CType(Field(f, "comboRegex"), ComboBox)
                           f.TabControlLeft.SelectedTab = CType(Field(f, "TabItemPrivacy"), DevComponents.DotNetBar.TabItem)
                           combo.SelectedIndex = combo.FindStringExact("SSN")
                           Field(f, "btnPatternSearch").PerformClick()
                           Dim found = f.lstSearchResults.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToList
                           Assert.Contains("123-45-6789", found)
                           Assert.Contains("987-65-4321", found)
                           f.lstSearchResults.Items.Clear()
                           Field(f, "btnPrivacyInspect").PerformClick()
                           found = f.lstSearchResults.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToList
                           Assert.Contains("123-45-6789", found)
                           Assert.Contains("987-65-4321", found)
                           Assert.NotEmpty(CType(Field(f, "AdvTreeIDInspector"), DevComponents.AdvTree.AdvTree).Nodes(0).Nodes)
                       End Sub)
    End Sub

    ''' <summary>
    ''' A searchable scan (a page-sized image under its text) that holds more SSNs than the search's 51 first
    ''' slots: the pattern search lists every one.
    ''' </summary>
    <Fact>
    Public Sub EverySSNOfAScannedPageWithMoreThanFiftyOneIsFound()
        Dim dir As String = NewFolder(), file As String = Path.Combine(dir, "many-ssns.pdf"), scan As String = Path.Combine(dir, "scan.png")
        Dim ssns = Enumerable.Range(10, 56).Select(Function(n) "123-45-67" & n.ToString).ToList
        Using b As New Bitmap(850, 1100), g As Graphics = Graphics.FromImage(b)
            b.SetResolution(100, 100)
            g.Clear(Color.White)
            b.Save(scan, Imaging.ImageFormat.Png)
        End Using
        Dim pdf As New GdPicture14.GdPicturePDF
        pdf.NewPDF()
        pdf.AddImageFromGdPictureImage(New GdPicture14.GdPictureImaging().CreateGdPictureImageFromFile(scan), False, True)
        pdf.SetTextSize(12)
        For row As Integer = 0 To 13
            pdf.DrawText("Arial", 72, 740 - row * 20, String.Join("  ", ssns.Skip(row * 4).Take(4)))
        Next
        pdf.SaveToFile(file)
        pdf.CloseDocument()
        WithMainWindow(Sub(f)
                           OpenFile(f, file)
                           Dim combo = CType(Field(f, "comboRegex"), ComboBox)
                           f.TabControlLeft.SelectedTab = CType(Field(f, "TabItemPrivacy"), DevComponents.DotNetBar.TabItem)
                           combo.SelectedIndex = combo.FindStringExact("SSN")
                           Field(f, "btnPatternSearch").PerformClick()
                           Dim found = f.lstSearchResults.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToList
                           Assert.Equal(ssns, found.OrderBy(Function(s) s).ToList)
                       End Sub)
    End Sub

    ''' <summary>A PDF that LibreOffice writes from a DOCX of the given lines (a form feed starts a new page).</summary>
    Private Shared Function LibreOfficePdf(dir As String, ParamArray lines As String()) As String
        File.WriteAllLines(Path.Combine(dir, "record.txt"), lines)
        For Each target As String In {"docx record.txt", "pdf record.docx"}
            Dim p As Process = Process.Start(New ProcessStartInfo("soffice", "-env:UserInstallation=file://" & dir & "/lo --headless --convert-to " & target) With {.WorkingDirectory = dir, .UseShellExecute = False})
            Assert.True(p.WaitForExit(180000), "soffice did not finish")
        Next
        Return Path.Combine(dir, "record.pdf")
    End Function

    ''' <summary>
    ''' A LibreOffice-made PDF whose first page is blank: its pages are taken as image pages, the SSN search
    ''' OCRs them, and approving the matches with the white mask takes both SSNs out of the text page: no digit
    ''' stays on the page rendered at 200 dpi (a white box leaves what it misses for tesseract to read; a black one reads as ink).
    ''' </summary>
    <Fact>
    Public Sub ApprovedSSNsAreRedactedFromTheOCRPage()
        Dim pdf As String = LibreOfficePdf(NewFolder(), ChrW(12) & "Employee record", "Mine 123-45-6789 and yours 987-65-4321", "Contact: john.doe@example.com")
        WithMainWindow(Sub(f)
                           OpenFile(f, pdf)
                           Dim combo = CType(Field(f, "comboRegex"), ComboBox)
                           f.TabControlLeft.SelectedTab = CType(Field(f, "TabItemPrivacy"), DevComponents.DotNetBar.TabItem)
                           combo.SelectedIndex = combo.FindStringExact("SSN")
                           CType(Field(f, "rbAllPages"), RadioButton).Checked = True
                           Field(f, "btnPatternSearch").PerformClick()
                           Assert.Equal(2, f.lstSearchResults.Items.Count)
                           f.rbRedactWhite.Checked = True
                           Field(f, "btnPatternApprove").PerformClick()
                           Dim text As String = PdfText(f.GDcurrentPDF)
                           Assert.DoesNotContain("123-45-6789", text)
                           Assert.DoesNotContain("987-65-4321", text)
                           Assert.DoesNotMatch("\d", PdfText(f.GDcurrentPDF, 2))
                       End Sub)
    End Sub

    ''' <summary>
    ''' A pattern saved on the ID Inspector tab is deleted with the button beside the pattern list; the workflow's
    ''' patterns stay in both lists, and the SSN search still finds the SSNs.
    ''' </summary>
    <Fact>
    Public Sub APatternSavedOnTheIDInspectorTabIsDeletedWithTheButtonBesideIt()
        Dim name As String = "Pattern" & Guid.NewGuid.ToString("N").Substring(0, 8)
        Dim pdf As String = MakePdf(Path.Combine(NewFolder(), "two-ssns.pdf"), "Mine 123-45-6789 and yours 987-65-4321")
        WithMainWindow(Sub(f)
                           OpenFile(f, pdf)
                           f.RibbonTabSettings.PerformClick()
                           f.TabSettingsIDInspector.PerformClick()
                           f.btnNewPrivacyPattern.PerformClick()
                           f.btnNewRedactionPattern.PerformClick()
                           f.txtPrivacyName.Text = name
                           f.txtPrivacyScript.Text = "\d{9}"
                           f.btnPrivacySaveNewPattern.PerformClick()
                           Assert.True(f.ComboPatterns.FindStringExact(name) >= 0)
                           f.ComboPatterns.SelectedIndex = f.ComboPatterns.FindStringExact(name)
                           Assert.Same(f.ComboPatterns.Parent, f.btnScriptDelete.Parent)
                           Assert.True(f.TabSettingsIDInspector.AttachedControl.Contains(f.btnScriptDelete))
                           f.btnScriptDelete.PerformClick()
                           Assert.Equal(-1, f.ComboPatterns.FindStringExact(name))
                           Dim combo = CType(Field(f, "comboRegex"), ComboBox)
                           For Each pattern As String In {"SSN", "Email", "Credit Card"}
                               Assert.True(combo.FindStringExact(pattern) >= 0 AndAlso f.ComboPatterns.FindStringExact(pattern) >= 0, pattern)
                           Next
                           f.RibbonTabPrivacy.PerformClick()
                           combo.SelectedIndex = combo.FindStringExact("SSN")
                           Field(f, "btnPatternSearch").PerformClick()
                           Dim found = f.lstSearchResults.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToList
                           Assert.Contains("123-45-6789", found)
                           Assert.Contains("987-65-4321", found)
                       End Sub)
    End Sub

    ''' <summary>
    ''' Code 128 separator pages split the opened document (a split starts on each page with a barcode), also
    ''' when a first run looked for Code 39 only; saving the splits is refused in restricted mode.
    ''' </summary>
    <Fact>
    Public Sub BarcodeSeparatorsSplitTheDocument()
        Dim pdf As String = MakePdf(Path.Combine(NewFolder(), "batch.pdf"), "", "Document one", "", "Document two")
        WithMainWindow(Sub(f)
                           OpenFile(f, pdf)
                           f.chkMineForBarcodes.Checked = True
                           f.BC39.Checked = True
                           f.BC128.Checked = False
                           CType(Field(f, "btnProcessSplits"), DevComponents.DotNetBar.ButtonItem).PerformClick()
                           f.BC39.Checked = False
                           f.BC128.Checked = True
                           CType(Field(f, "btnProcessSplits"), DevComponents.DotNetBar.ButtonItem).PerformClick()
                           Dim splits = CType(Field(f, "TreeGXSplit"), DevComponents.Tree.TreeGX).Nodes(0).Nodes.Cast(Of DevComponents.Tree.Node).ToList
                           Assert.Equal({"split|1|null|null|1|2", "split|3|null|null|2|2"}, splits.Select(Function(n) n.DataKeyString))
                           f.btnSaveSplits.PerformClick()
                           Assert.True(WaitFor(Function() Shown.Any(Function(m) m.Contains("only available with licensed versions"))))
                       End Sub)
    End Sub

    ''' <summary>A feed folder of two pages for the scanner stand-in (setting ScannerFeedFolder).</summary>
    Private Shared Function ScannerFeed() As String
        Dim feed As String = NewFolder()
        For Each name As String In {"page1.png", "page2.png"}
            Using b As New Bitmap(850, 1100), g As Graphics = Graphics.FromImage(b)
                b.SetResolution(100, 100)
                g.Clear(Color.White)
                g.DrawString(name, New Font(FontFamily.GenericSansSerif, 30), Brushes.Black, 100, 100)
                b.Save(Path.Combine(feed, name), Imaging.ImageFormat.Png)
            End Using
        Next
        Return feed
    End Function

    ''' <summary>The scanner stand-in's source hands over the pages of its feed folder; they join the open document.</summary>
    <Fact>
    Public Sub ScannedPagesAreAddedToTheOpenDocument()
        Dim pdf As String = MakePdf(Path.Combine(NewFolder(), "cover.pdf"), "Cover letter")
        Environment.SetEnvironmentVariable("ScannerFeedFolder", ScannerFeed())
        Try
            WithMainWindow(Sub(f)
                               OpenFile(f, pdf)
                               f.btnDocScan.PerformClick()
                               Assert.Equal(3, f.GDcurrentPDF.GetPageCount)
                               Assert.Equal(3, f.ThumbPages2.ItemCount)
                               Assert.Equal(2, DocNodes(f).Count)
                           End Sub)
        Finally
            Environment.SetEnvironmentVariable("ScannerFeedFolder", Nothing)
        End Try
    End Sub

    ''' <summary>A scan as the first action after the start makes the project of the feed folder's pages.</summary>
    <Fact>
    Public Sub ScanAsTheFirstActionStartsTheProject()
        Environment.SetEnvironmentVariable("ScannerFeedFolder", ScannerFeed())
        Try
            WithMainWindow(Sub(f)
                               f.btnDocScan.PerformClick()
                               Assert.Equal(2, f.GDcurrentPDF.GetPageCount)
                               Assert.Equal(2, f.ThumbPages2.ItemCount)
                           End Sub)
        Finally
            Environment.SetEnvironmentVariable("ScannerFeedFolder", Nothing)
        End Try
    End Sub
End Class
