Imports GdPicture14

Namespace Ocr
    ''' <summary>
    ''' The image being read by an OCR engine and the id of its current OCR result. Close drops both
    ''' references; the image itself stays with its owner.
    ''' </summary>
    Public Class Document
        Private ReadOnly _gdPictureImaging As GdPictureImaging
        Private ReadOnly _gdPictureOcr As GdPictureOCR

        Public Property ImageId As Integer
        Public Property OcrResultId As String = ""

        Public Sub New(ByVal inImaging As GdPictureImaging, ByVal inOcr As GdPictureOCR)
            _gdPictureImaging = inImaging
            _gdPictureOcr = inOcr
        End Sub

        ''' <summary>The text of the current result, one line of words per text line.</summary>
        Public ReadOnly Property OCRResult As String
            Get
                If String.IsNullOrEmpty(OcrResultId) Then Return ""
                Dim sb As New System.Text.StringBuilder
                Dim word As Integer = 0
                For line As Integer = 0 To _gdPictureOcr.GetTextLineCount(OcrResultId) - 1
                    Dim words As New List(Of String)
                    For w As Integer = 1 To _gdPictureOcr.GetTextLineWordCount(OcrResultId, line)
                        words.Add(_gdPictureOcr.GetWordValue(OcrResultId, word))
                        word += 1
                    Next
                    sb.AppendLine(String.Join(" ", words))
                Next
                Return sb.ToString.TrimEnd()
            End Get
        End Property

        Public Sub DiscardOcrResult()
            If Not String.IsNullOrEmpty(OcrResultId) Then _gdPictureOcr.ReleaseOCRResults()
            OcrResultId = ""
        End Sub

        Public Sub Close()
            DiscardOcrResult()
            ImageId = 0
        End Sub
    End Class
End Namespace
