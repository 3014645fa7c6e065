Imports GdPicture14
Imports Newtonsoft.Json
Imports RestSharp
Imports System.IO
Imports System.Security.Cryptography
Imports System.Net.Http
Imports SautinSoft.Document
Imports SautinSoft


Partial Public Class clsWorkerThread


    ''' <summary>
    ''' Copies '*' from each pattern position onto the same source position. For example "AB12" with
    ''' "**.." gives "**12". A pattern shorter than the source raises an exception and the source
    ''' comes back unchanged; extra pattern characters are ignored.
    ''' </summary>
    Private Function ReplaceCharacters(InSource As String, inPattern As String) As String
        Dim result As String
        Try
            Dim J As Integer
            Dim cArry() As Char
            Dim pArry() As Char
            Dim caryLen As Integer
            Dim pArryLen As Integer

            cArry = InSource.ToCharArray
            pArry = inPattern.ToCharArray

            caryLen = cArry.Length
            pArryLen = pArry.Length

            For J = 0 To cArry.Length - 1
                If pArry(J) = "*" Then cArry(J) = "*"
            Next

            result = CStr(cArry)

        Catch ex As Exception
            result = InSource
        End Try
        Return result
    End Function



    Private Function OCRPDF(ByRef inPDF As GdPicturePDF) As Boolean
        Dim inImg As New GdPictureImaging
        Dim ocrPagePDF As New GdPicturePDF
        Dim pgImageID As Integer
        Try

            Dim inPage As Integer
            Dim outpage As Integer

            ' This is read once; each replacement keeps the count the same, so every original page
            ' is visited exactly once.
            outpage = inPDF.GetPageCount()

            WriteThreadLog("OCRPDF:", 3)
            For inPage = 1 To outpage
                System.Windows.Forms.Application.DoEvents()
                inPDF.SelectPage(inPage)
                pgImageID = inPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True)
                inImg.ConvertTo1Bpp(pgImageID)
                ' CCITT4 is bilevel, so the engine always receives a black-and-white TIFF. Each
                ' thread's temp file is overwritten for every page.
                Dim saveStatus As GdPictureStatus = inImg.SaveAsTIFF(pgImageID, Temp_Path() & "\ocrClip" & _ThreadId & ".tif", TiffCompression.TiffCompressionCCITT4)
                inImg.ReleaseGdPictureImage(pgImageID)
                pgImageID = 0
                If saveStatus <> GdPictureStatus.OK Then Continue For

                ' If the save or OCR fails, the page is left as rendered and the loop moves on.
                If Me.OCRNicom(Temp_Path() & "\ocrClip" & _ThreadId & ".tif", Temp_Path() & "\ocrpage" & _ThreadId & ".pdf") Then
                    ocrPagePDF.LoadFromFile(Temp_Path() & "\ocrpage" & _ThreadId & ".pdf", True)
                    inPDF.ClonePage(ocrPagePDF, 1)
                    ' The OCR page was appended last, so swapping it into place and deleting the
                    ' last page keeps the page count unchanged, which keeps the loop bound
                    ' captured above valid.
                    inPDF.SwapPages(inPage, inPDF.GetPageCount())
                    inPDF.DeletePage(inPDF.GetPageCount())
                    ocrPagePDF.CloseDocument()
                End If
            Next

            Return True
        Catch ex As Exception
            NotifyError("   OCRPDF:" & ex.Message)
            Return False
        Finally
            If pgImageID <> 0 Then inImg.ReleaseGdPictureImage(pgImageID)
            ocrPagePDF.CloseDocument()
            ocrPagePDF.Dispose()
            inImg.Dispose()
        End Try
    End Function


    Private Sub LoadNicomOptions()
        Dim STB As String
        Dim retval As Integer
        Dim OptVal As Integer


        WriteThreadLog("LoadNicomOptions:", 3)
        retval = IROCR(_ThreadId).Cfg_LoadOptions(IRCFGObj(_ThreadId), "Config.dat")
        ' Only the code 1879048193 stops option setup; other return values fall through and every
        ' option below is still set.
        If retval > 1879048192 Then
            If retval = 1879048193 Then
                WriteThreadLog("LanmeRixOCR COnfig file Not found", 1)
                ' Returning here leaves the engine with whatever options it already had.
                Return
            End If
        End If

        ' the following ensures that even if the user has non-multipage output format
        ' selected, the OCR will always produce a PDF. This is required for code see in
        ' subroutine getwordsFromPDF that restores the actual pdf page that is OCR'd
        ' therefor the filename must be a PDF
        retval = IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "Saver/PDF/ImageLayer", "1")
        IROCR(_ThreadId).Cfg_setOption(IRCFGObj(_ThreadId), 0, "Zoning/FindBarcodes", "0")

        If _OCRFast Then
            IROCR(_ThreadId).Cfg_setOption(IRCFGObj(_ThreadId), 0, "Main/FastMode", "1")
        Else
            retval = IROCR(_ThreadId).Cfg_setOption(IRCFGObj(_ThreadId), 0, "Main/FastMode", "0")
        End If

        If _ocrOneColumn Then
            IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "Zoning/OneColumn", "1")
        Else
            IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "Zoning/OneColumn", "0")
        End If

        If _autoRotate Then
            IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "ImgAlizer/AutoRotate", "1")
        Else
            IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "ImgAlizer/AutoRotate", "0")
        End If

        ' With every flag off and no special characters, EnabledChars is never set and the loaded
        ' config value stays.
        STB = ""
        ' object here to let us easily expand the work to handle future char type(s)
        If _OCRisNumeric Then STB = STB & "0123456789"
        If _OCRisLower Then STB = STB & "abcdefghijklmnopqrstuvwxyz"
        If _OCRisUpper Then STB = STB & "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        If _OCRisOther Then STB = STB & "!@#$%^&*()-_=+;:,.<>/?`~'" & Chr(34)
        ' Special characters are appended as given, so they may repeat characters already added.
        If _OCRSpecialChars <> "" Then STB = STB & _OCRSpecialChars

        ' if no chars passed to OCR then use the default
        If STB <> "" Then
            IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "Main/EnabledChars", STB)
        End If


        If _OCRDespeckle Then
            IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "ImgAlizer/NoiseFilter", "1")
        Else
            IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "ImgAlizer/NoiseFilter", "0")
        End If

        ' remove lines
        If _OCRRemoveGridLines Then
            OptVal = "1"
        Else
            OptVal = "0"
        End If

        IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "PixLines/RemoveLines", OptVal)

        IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "PixLines/FindHorLines", OptVal)

        IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "PixLines/FindVerLines", OptVal)

        ' remove underlines
        If _OCRRemUnderlines Then
            OptVal = "1"
        Else
            OptVal = "0"
        End If

        IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "Linezer/FindUnderlines", OptVal)

        ' remove garbage
        If _OCRRemGarbage Then
            OptVal = "1"
        Else
            OptVal = "0"
        End If

        ' mono pdfs require higher gray mode value as increased fuzz causes
        ' white text within shaded boxes
        ' this must be done before setting the gray mode.
        If DocTypePropsArray(_ThreadId).PDFSaveIsMono = True Then
            IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "Binarizer/SimpleThr", "250")
            retval = IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "Main/Graymode", "2")
        Else
            retval = IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "Main/Graymode", "1")
        End If


        ' OptVal still holds the garbage choice, since the gray mode block between does not change
        ' it.
        IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "Linezer/RemoveGarbage", OptVal)
        IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "WordAlizer/TextQual", "-1")
        IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "Main/NumKernels", "0")

    End Sub



End Class
