' Runs OCR over a loaded PDF one page at a time and sets up this worker thread's OCR engine
' options. OCRPDF renders each page to a 1-bit CCITT4 TIFF in the temp folder and hands it to
' OCRNicom. When that succeeds, it loads the resulting one-page PDF and puts that page in place of
' the original. LoadNicomOptions loads Config.dat into the thread's config object, then overrides
' options from the thread's flags and the document type's mono setting. ReplaceCharacters copies
' asterisk positions from a pattern onto a string. Temp file names include _ThreadId, so each
' thread works on its own files.
Imports SolreDor.ModCCP
Imports GdPicture14
Imports System.IO
Partial Public Class clsWorkerThread


    ''' <summary>
    ''' Puts an asterisk in the source wherever the pattern has one and keeps every other character,
    ''' so "ABCD" with pattern "A**D" gives "A**D". If the pattern is shorter than the source, the
    ''' indexing throws and the catch returns InSource unchanged. Extra pattern characters are
    ''' ignored.
    ''' </summary>
    Private Function ReplaceCharacters(ByVal InSource As String, ByVal inPattern As String) As String

        Try

            Dim ImSource() As Char = InSource.ToCharArray
            Dim ImPattern() As Char = inPattern.ToCharArray
            If ImSource.Length > ImPattern.Length Then

            End If

            Dim intC As Integer
            For intC = 0 To ImSource.Length - 1

                If ImPattern(intC) = "*" Then

                    ImSource(intC) = "*"c
                End If
            Next
            Return New String(ImSource)

        Catch ex As Exception
            Return InSource
        End Try
    End Function
    ''' <summary>
    ''' Pages are 1-based. The result is True even when some pages were skipped; it is False only
    ''' when an exception was logged through NotifyError.
    ''' </summary>
    Private Function OCRPDF(ByRef inPDF As GdPicturePDF) As Boolean

        Dim imgx As New GdPictureImaging
        Dim pdfx As New GdPicturePDF
        Dim imgID As Integer
        Try



            Dim pgcnt As Integer
            pgcnt = inPDF.GetPageCount()
            WriteThreadLog("OCRPDF:", 3)
            For cPage As Integer = 1 To pgcnt
                ' Keeps the Windows Forms message loop running during a long page loop.
                System.Windows.Forms.Application.DoEvents()

                inPDF.SelectPage(cPage)
                imgID = inPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True, 0)
                ' CCITT Group 4 compression needs a bilevel image, so the page is reduced to 1 bpp
                ' before saving.
                imgx.ConvertTo1Bpp(imgID)
                ' The same temp TIFF path is overwritten for every page.
                Dim saveStatus As GdPictureStatus = imgx.SaveAsTIFF(imgID, ModCCP.Temp_Path & "\ocrClip" & _ThreadId & ".tif", TiffCompression.TiffCompressionCCITT4)
                imgx.ReleaseGdPictureImage(imgID)
                ' Zeroing the ID stops the Finally block from releasing the image a second time.
                imgID = 0
                ' A page whose save or recognition fails keeps its original content.
                If saveStatus <> GdPictureStatus.OK Then Continue For
                If OCRNicom(Temp_Path & "\ocrClip" & _ThreadId & ".tif", ModCCP.Temp_Path & "\ocrpage" & _ThreadId & ".pdf") = True Then
                    pdfx.LoadFromFile(Temp_Path & "\ocrpage" & _ThreadId & ".pdf", True)
                    ' The OCR page is appended at the end, swapped into position cPage, and the
                    ' original, now last, is deleted. With 3 pages and cPage 2: clone makes 4
                    ' pages, swap exchanges pages 2 and 4, and deleting page 4 leaves 3. The page
                    ' count stays at pgcnt, so the loop bound remains valid.
                    inPDF.ClonePage(pdfx, 1)
                    inPDF.SwapPages(cPage, inPDF.GetPageCount)
                    inPDF.DeletePage(inPDF.GetPageCount)
                    pdfx.CloseDocument()

                End If


            Next
            Return True

        Catch ex As Exception
            NotifyError("   OCRPDF:" & ex.Message)
            Return False
        Finally
            If imgID <> 0 Then imgx.ReleaseGdPictureImage(imgID)
            pdfx.CloseDocument()
            pdfx.Dispose()
            imgx.Dispose()
        End Try
    End Function
#Region "OCRNicom"

    ''' <summary>
    ''' Engine and config objects are picked per thread by _ThreadId. The sub leaves early only on
    ''' return code &amp;H70000001; other codes above &amp;H70000000 fall through and the options
    ''' are still applied.
    ''' </summary>
    Private Sub LoadNicomOptions()

        Dim iTemp As Integer
        Dim isRunnable As Boolean = True
        Dim iValue As Integer
        WriteThreadLog("LoadNicomOptions:", 3)
        iTemp = IROCR(_ThreadId).Cfg_LoadOptions(IRCFGObj(_ThreadId), "Config.dat")
        If iTemp > &H70000000 Then
            If iTemp = &H70000001 Then
                WriteThreadLog("LanmeRixOCR COnfig file Not found", 1)
                isRunnable = False
                Exit Sub
            End If
        End If

        iTemp = IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "Saver/PDF/ImageLayer", "1")
        IROCR(_ThreadId).Cfg_setOption(IRCFGObj(_ThreadId), 0, "Zoning/FindBarcodes", "0")
        If _OCRFast = True Then
            IROCR(_ThreadId).Cfg_setOption(IRCFGObj(_ThreadId), 0, "Main/FastMode", "1")
        Else
            iTemp = IROCR(_ThreadId).Cfg_setOption(IRCFGObj(_ThreadId), 0, "Main/FastMode", "0")
        End If
        If _ocrOneColumn = True Then
            IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "Zoning/OneColumn", "1")
        Else
            IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "Zoning/OneColumn", "0")
        End If

        If _autoRotate = True Then
            IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "ImgAlizer/AutoRotate", "1")
        Else
            IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "ImgAlizer/AutoRotate", "0")
        End If
        ' The allowed-character list is built from the flags plus any special characters. If it
        ' ends up empty, EnabledChars is not set and the loaded config's value stays.
        Dim sChars As String = ""
        If _OCRisNumeric = True Then
            sChars = sChars & "0123456789"
        End If
        If _OCRisLower = True Then
            sChars = sChars & "abcdefghijklmnopqrstuvwxyz"
        End If
        If _OCRisUpper = True Then
            sChars = sChars & "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        End If
        If _OCRisOther = True Then
            sChars = sChars & "!@#$%^&*()-_=+;:,.<>/?`~'" & ChrW(34)

        End If
        If Not _OCRSpecialChars = "" Then
            sChars = sChars & _OCRSpecialChars
        End If
        If Not sChars = "" Then
            IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "Main/EnabledChars", sChars)
        End If

        If _OCRDespeckle = True Then
            IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "ImgAlizer/NoiseFilter", "1")
        Else
            IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "ImgAlizer/NoiseFilter", "0")
        End If


        If _OCRRemoveGridLines = True Then
            iValue = "1"
        Else
            iValue = "0"
        End If

        ' One flag drives line removal and both horizontal and vertical line finding.
        IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "PixLines/RemoveLines", iValue)
        IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "PixLines/FindHorLines", iValue)
        IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "PixLines/FindVerLines", iValue)

        If _OCRRemUnderlines = True Then
            iValue = "1"

        Else
            iValue = "0"

        End If

        IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "Linezer/FindUnderlines", iValue)

        ' This value is applied after the gray-mode step, at the RemoveGarbage option.
        If _OCRRemGarbage = True Then
            iValue = "1"
        Else
            iValue = "0"

        End If

        ' Mono output uses a simple binarization threshold of 250 with Graymode 2; otherwise
        ' Graymode is 1.
        If DocTypePropsArray(_ThreadId).PDFSaveIsMono = True Then
            IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "Binarizer/SimpleThr", "250")
            iTemp = IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "Main/Graymode", "2")
        Else
            iTemp = IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "Main/Graymode", "1")
        End If

        IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "Linezer/RemoveGarbage", iValue)

        IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "WordAlizer/TextQual", "-1")
        IROCR(_ThreadId).Cfg_SetOption(IRCFGObj(_ThreadId), 0, "Main/NumKernels", "0")

    End Sub
#End Region

End Class
