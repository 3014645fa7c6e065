Namespace Classes
    ''' <summary>Enumerations shared by the screens and the worker.</summary>
    Public Class Enums
        ''' <summary>
        ''' Barcode types of a document type, as the bit flags that DocTypeProps.Type holds and that
        ''' the barcode readers test (1 Code 39, 2 EAN/UPC, 4 Code 128, 16 Interleaved 2 of 5 ...).
        ''' </summary>
        Public Enum BarcodeType As Long
            Code39 = 1
            UPC = 2
            Code128 = 4
            CODE25INT = 16
            CODABAR = 32
            PatchCode = 64
            PDF417 = 128
            DataMatrix = 256
            QRCode = 512
        End Enum
    End Class
End Namespace
