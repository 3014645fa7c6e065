Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports SolreDor
Imports SolreDor.ModCCP
Imports SolreDor.ModuleStartUp

''' <summary>
''' The composer's document jobs in the main window (issue 15), used as a user does: files picked in
''' the open and folder dialogs, a drag on the viewer, the search, split and scan buttons.
''' </summary>
Public Class ComposerJobTests
    Private Shared Answer As String
    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    Private Shared Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "solredor-tests", Guid.NewGuid.ToString("N"))).FullName
    End Function

    ''' <summary>A PDF with one line of text on each page (an empty line: a Code 128 separator page).</summary>
    Private Shared Function MakePdf(file As String, ParamArray lines As String()) As String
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

    ''' <summary>Answers the file and folder dialogs with Answer, and Yes to a Yes/No question.</summary>
    Private Shared Sub AnswerDialogs(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
            If f.GetType.Name = "DialogForm" Then
                Dim owner As Object = f.GetType.GetField("owner", Flags).GetValue(f)
                If TypeOf owner Is FolderBrowserDialog Then
                    GetType(FolderBrowserDialog).GetField("selectedPath", Flags).SetValue(owner, Answer)
                    CType(GetType(FolderBrowserDialog).GetField("okButton", Flags).GetValue(owner), Button).PerformClick()
                ElseIf TypeOf owner Is FileDialog Then
                    CType(GetType(FileDialog).GetField("fileNameComboBox", Flags).GetValue(owner), ComboBox).Text = Answer
                    CType(GetType(FileDialog).GetField("openSaveButton", Flags).GetValue(owner), Button).PerformClick()
                End If
            ElseIf f.GetType.Name = "MessageBoxForm" AndAlso CInt(f.GetType.GetField("msgbox_buttons", Flags).GetValue(f)) = MessageBoxButtons.YesNo Then
                f.DialogResult = DialogResult.Yes
            End If
        Next
    End Sub

    ''' <summary>The main window as Sub main opens it, with a user answering the dialogs.</summary>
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
End Class
