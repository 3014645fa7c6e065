''' <summary>
''' Shown while an OCR run finishes. The engine call made before ShowDialog returns only when the
''' pages are processed, so the form closes as soon as it is shown and reports res 0 (no error).
''' </summary>
Public Class frmProcessing
    Public OCRmode As Integer
    Public res As Integer

    Private Sub frmProcessing_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If OCRmode = 1 Then lblProcessing.Text = "OCR processing..."
        Application.DoEvents()
        res = 0
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
