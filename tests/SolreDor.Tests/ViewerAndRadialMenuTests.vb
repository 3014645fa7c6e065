Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports SolreDor

''' <summary>The main window's viewer: a rectangle drawn in area-selection mode on a page without text is read by OCR.</summary>
Public Class ViewerAndRadialMenuTests
    ''' <summary>The id that the next image gets (the images are numbered in the order they are made).</summary>
    Private Shared Function NextImageId(png As String) As Integer
        Dim imaging As New GdPicture14.GdPictureImaging, id As Integer = imaging.CreateGdPictureImageFromFile(png)
        imaging.ReleaseGdPictureImage(id)
        Return id + 1
    End Function

    ''' <summary>After an OCR selection on a page without text, the page rendered at 300 dpi for it is not kept.</summary>
    <Fact>
    Public Sub AnOcrSelectionKeepsNoPageImage()
        Dim name As String = "/tmp/" & Guid.NewGuid.ToString("N"), pdf As String = name & ".pdf", png As String = name & ".png"
        Dim doc As New GdPicture14.GdPicturePDF
        doc.NewPDF() : doc.NewPage(612, 792) : doc.SaveToFile(pdf) : doc.CloseDocument()
        Using b As New Bitmap(4, 4)
            b.Save(png, Imaging.ImageFormat.Png)
        End Using
        Dim kept As New List(Of Integer)
        Try
            OnSta(Sub()
                      Using f As frmMain = OpenMainWindow()
                          PickFile(pdf)
                          f.btnDocsOpenFile.PerformClick()
                          Assert.Equal(1, f.GdViewer1.PageCount)
                          Dim first As Integer = NextImageId(png)
                          f.GdViewer1.MouseMode = GdPicture14.ViewerMouseMode.ViewerMouseModeAreaSelection
                          Dim x1, y1, x2, y2 As Integer
                          f.GdViewer1.CoordDocumentInchToViewerPixel(1.0F, 1.0F, x1, y1)
                          f.GdViewer1.CoordDocumentInchToViewerPixel(4.0F, 2.0F, x2, y2)
                          For Each ev In {("OnMouseDown", x1, y1), ("OnMouseMove", x2, y2), ("OnMouseUp", x2, y2)}
                              GetType(Control).GetMethod(ev.Item1, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f.GdViewer1, {New MouseEventArgs(MouseButtons.Left, 1, ev.Item2, ev.Item3, 0)})
                          Next
                          Assert.True(WaitFor(Function() Shown.Any(Function(m) m.Contains("No OCR text was found in this area"))), String.Join(" / ", Shown))
                          Dim imaging As New GdPicture14.GdPictureImaging
                          For id As Integer = first To NextImageId(png) - 2
                              If imaging.GetWidth(id) >= 2550 Then kept.Add(id)
                          Next
                      End Using
                  End Sub)
            Assert.Empty(kept)
        Finally
            File.Delete(pdf) : File.Delete(png)
        End Try
    End Sub
End Class
