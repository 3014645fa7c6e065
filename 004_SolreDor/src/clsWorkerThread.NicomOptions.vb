' Configures a per-thread OCR engine before it processes any work: it loads the base settings from
' Config.dat and then overrides individual options from this worker's flags. The engine and its
' configuration object are looked up in shared arrays by _ThreadId, so each worker changes only
' its own slot. Settings not touched here keep their values from the loaded file.
Imports System.IO
Imports System.Drawing.Text
Imports GdPicture14
Imports Microsoft.SharePoint.Client
Imports Newtonsoft.Json
Imports RestSharp.Serialization

Partial Public Class clsWorkerThread

    Private Sub LoadNicomOptions()
        WriteThreadLog("LoadNicomOptions:", 3)
        Dim tInt As Integer = 0
        tInt = IROCR(_ThreadId).Cfg_LoadOptions(IRCFGObj(_ThreadId), "Config.dat")
        ' A result above &H70000000 counts as an error code, but only &H70000001 (file not found)
        ' stops the method; any other error code falls through and the options are still applied.
        If tInt > &H70000000 Then
            If tInt = &H70000001 Then
                WriteThreadLog("LanmeRixOCR COnfig file Not found", 1)
                Exit Sub
            End If
        End If

        tInt = IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "Saver/PDF/ImageLayer", "1")
        IROCR(_ThreadId).Cfg_setOption(IRCFGObj(_ThreadId), 0, "Zoning/FindBarcodes", "0")

        If _OCRFast Then
            'Setting Fast Mode
            IROCR(_ThreadId).Cfg_setOption(IRCFGObj(_ThreadId), 0, "Main/FastMode", "1")
        Else
            tInt = IROCR(_ThreadId).Cfg_setOption(IRCFGObj(_ThreadId), 0, "Main/FastMode", "0")
        End If

        'Setting Detect Column Type
        If _ocrOneColumn Then
            IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "Zoning/OneColumn", "1")
        Else
            IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "Zoning/OneColumn", "0")
        End If

        'Setting orientation correct
        If _autoRotate Then
            IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "ImgAlizer/AutoRotate", "1")
        Else
            IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "ImgAlizer/AutoRotate", "0")
        End If

        'Setting text chars
        Dim StrCustomSet As String = ""
        ' The flags each add a fixed block, in this order. For example, numeric plus upper yields
        ' "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ", 36 characters.
        If _OCRisNumeric Then
            StrCustomSet = StrCustomSet & "0123456789"
        End If
        If _OCRisLower Then
            StrCustomSet = StrCustomSet & "abcdefghijklmnopqrstuvwxyz"
        End If
        If _OCRisUpper Then
            StrCustomSet = StrCustomSet & "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        End If
        If _OCRisOther Then
            StrCustomSet = StrCustomSet & "!@#$%^&*()-_=+;:,.<>/?`~'" & Chr(34)
        End If
        ' Special characters are appended as they are, so characters already in the set may appear
        ' twice.
        If _OCRSpecialChars <> "" Then
            StrCustomSet = StrCustomSet & _OCRSpecialChars
        End If
        ' With no flags and no special characters, EnabledChars is not set and stays as loaded.
        If StrCustomSet <> "" Then
            IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "Main/EnabledChars", StrCustomSet)
        End If

        If _OCRDespeckle Then
            IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "ImgAlizer/NoiseFilter", "1")
        Else
            IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "ImgAlizer/NoiseFilter", "0")
        End If

        Dim tempVal As Integer
        ' One flag drives all three PixLines options.
        If _OCRRemoveGridLines Then
            tempVal = "1"
        Else
            tempVal = "0"
        End If
        IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "PixLines/RemoveLines", tempVal)
        IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "PixLines/FindHorLines", tempVal)
        IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "PixLines/FindVerLines", tempVal)

        If _OCRRemUnderlines Then
            tempVal = "1"
        Else
            tempVal = "0"
        End If
        IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "Linezer/FindUnderlines", tempVal)

        ' The garbage value is chosen here but applied after the gray-mode block, so tempVal must
        ' not be reused in between.
        If _OCRRemGarbage Then
            tempVal = "1"
        Else
            tempVal = "0"
        End If
        ' Mono output gets a fixed threshold of 250 together with Graymode 2; otherwise Graymode 1
        ' is used.
        If _PDFSaveIsMono Then
            IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "Binarizer/SimpleThr", "250")
            tInt = IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "Main/Graymode", "2")
        Else
            tInt = IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "Main/Graymode", "1")
        End If
        IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "Linezer/RemoveGarbage", tempVal)
        'Setting garbage to none to assure reducing garbage 
        IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "WordAlizer/TextQual", "-1")
        IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "Main/NumKernels", "0")
    End Sub

End Class
