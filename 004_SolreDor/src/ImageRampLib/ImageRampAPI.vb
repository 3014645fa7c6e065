Namespace ImageRampLib
    ''' <summary>
    ''' The OCR services that ModCCP uses for region and page OCR (OCRNicomClipboard, OCRNicomZone,
    ''' OCRTesseractClipboard and the enhancement options): those of EldaDorLib.EldaDorAPI.
    ''' </summary>
    Public Class ImageRampAPI
        Inherits EldaDorLib.EldaDorAPI
    End Class

    ''' <summary>A region of a page, in pixels.</summary>
    Public Structure LOCATION_COORDINATES
        Public Left As Integer
        Public Top As Integer
        Public Width As Integer
        Public Height As Integer
    End Structure
End Namespace
