Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Drawing.Imaging
Imports System.Drawing
Imports QlmLicenseLib
Imports System.Drawing.Rectangle
Imports System.Drawing.Text
Imports System.Threading
Imports System.Drawing.Font
Imports nsoftware.CloudStorage
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RestSharp
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports SautinSoft
Imports System.Text.Encoding
Imports Microsoft.SharePoint.Client

Partial Public Class clsWorkerThread
#Region "Convert to PDF/TIF"
    ''' <summary>
    ''' Renders each PDF page, cleans it and appends it to inDocItem.ImageFile as a multipage TIFF.
    ''' Returns the page count, or 0 if the PDF cannot be opened, a page cannot be rendered or
    ''' written, or an exception occurs.
    ''' </summary>
    Public Function ConvertPDF2TIF(ByRef oGdPDF As GdPicture14.GdPicturePDF, ByRef inDocItem As BatchItems,
                              ByVal iscolor As Boolean, ByVal Progressbar As System.Windows.Forms.ProgressBar, ByVal pagelabel As System.Windows.Forms.Label, ByRef strDocType As String,
                              ByRef strException As String) As Integer

        Dim PageCount As Integer
        Dim hNewImage As Integer
        Dim hOrigRender As Integer
        Dim cloneImage As Integer
        Try
            Dim strInFile As String = inDocItem.sourcefile
            ' Non-PDF sources are read from their PDF copy in PDFFile.
            If Path.GetExtension(inDocItem.sourcefile).ToLower <> ".pdf" Then
                strInFile = inDocItem.PDFFile
            End If


            If strInFile <> "" Then
                Using oGdImaging As New GdPicture14.GdPictureImaging
                Dim outFile As String = inDocItem.ImageFile
                Dim BlankRatio As Single
                Dim whiteCount As Single
                Dim blackCount As Single
                Dim errorStatus As GdPicture14.GdPictureStatus
                Dim iComp As GdPicture14.TiffCompression
                errorStatus = GdPicture14.GdPictureStatus.OK
                WriteThreadLog("ConvertPDF2TIF:", 3)
                ' CCITT4 only stores 1 bpp pages, so any colour or greyscale output switches to
                ' JPEG compression.
                If iscolor Or _PDFGreyscale Or _PDFColor Then
                    iComp = GdPicture14.TiffCompression.TiffCompressionJPEG
                Else
                    iComp = GdPicture14.TiffCompression.TiffCompressionCCITT4
                End If
                If oGdPDF.LoadFromFile(strInFile) = GdPicture14.GdPictureStatus.OK Then
                    PageCount = oGdPDF.GetPageCount

                    strDocType = GetDocType(oGdPDF)
                    If Not IsNothing(Progressbar) Then
                        Progressbar.Maximum = oGdPDF.GetPageCount
                    End If
                    Dim pageindex As Integer = 0
                    If DocTypePropsArray(_ThreadId).enhanceProps.PerformAdaptiveBinarization Then
                        NotifyStatus("   Performing 2D adaptive thresholding threshold=" & DocTypePropsArray(_ThreadId).enhanceProps.AdvThreshold.ToString &
                                     " ,Sensitivity=" & DocTypePropsArray(_ThreadId).enhanceProps.AdvSensitivity.ToString & " ,Kernel=" & DocTypePropsArray(_ThreadId).enhanceProps.AdvSmoothKernel.ToString)
                    End If


                    'call the select ROI rectangle procedure


                    SetGDROIFull()

                    ' Set once per file here, whereas EnhanceTIF resets ROI and OCR parameters on
                    ' every page.
                    SetOcrParameters("ABCDEFGHIJKLMNOPQRSTUVWXYZ1234567890.")


                    For pagenum As Integer = 1 To PageCount

                        ' Stops at the first page whose render or TIFF write did not return OK.
                        If errorStatus <> GdPicture14.GdPictureStatus.OK Then Exit For
                        oGdPDF.SelectPage(pagenum) ' Select the page you want to render in a Bitmap object.
                        NotifyProgress("PDF2TIF" & ControlChars.NewLine & " page:" & pagenum.ToString)
                        If Not IsNothing(Progressbar) Then Progressbar.Value = pagenum
                        ' Pumps pending window messages so the progress bar and labels redraw
                        ' during the loop.
                        Application.DoEvents()
                        If _extractimages Then
                            If oGdPDF.GetPageImageCount > 1 Then
                                NotifyStatus("Warning: More than 1 image found on page " & pagenum.ToString)
                            End If
                            ' Only the first embedded image is taken, even when the warning above
                            ' fires.
                            hOrigRender = oGdPDF.ExtractPageImage(1)
                        Else
                            hOrigRender = oGdPDF.RenderPageToGdPictureImage(ModCCP.IRSession.RenderDPI, True) ' Render the page in a Bitmap object.
                        End If

                        If DocTypePropsArray(_ThreadId).enhanceProps.PerformAdaptiveBinarization Then
                            ' Sensitivity is stored as a percentage, e.g. AdvSensitivity 35 is
                            ' passed as 0.35.
                            oGdImaging.ConvertTo1BppSauvola(hOrigRender, DocTypePropsArray(_ThreadId).enhanceProps.AdvSensitivity / 100, DocTypePropsArray(_ThreadId).enhanceProps.AdvThreshold, DocTypePropsArray(_ThreadId).enhanceProps.AdvSmoothKernel) 'Bitonal beautification for pages of a multipage TIFF bitmap
                        ElseIf _PDFGreyscale Then
                            oGdImaging.ConvertTo8BppGrayScale(hOrigRender)
                        ElseIf Not _PDFColor Then
                            oGdImaging.ConvertTo1BppAT(hOrigRender) ' Set the Bitmap in 1 Bit per pixel with an auto-threshold algorithm
                        End If
                        If DocTypePropsArray(_ThreadId).enhanceProps.RemoveSpeckles Then
                            oGdImaging.FxBitonalDespeckleAdvanced(hOrigRender, GdPicture14.DespeckleType.DespeckleWhite, DocTypePropsArray(_ThreadId).enhanceProps.DespeckleStrength)
                        End If
                        If DocTypePropsArray(_ThreadId).enhanceProps.StraightenPage Then
                            oGdImaging.AutoDeskew(hOrigRender)
                        End If
                        If DocTypePropsArray(_ThreadId).enhanceProps.AutoCrop Then
                            oGdImaging.CropBlackBorders(hOrigRender, 75, 1) 'Crop black borders from a bitmap
                            oGdImaging.CropWhiteBorders(hOrigRender, 99) 'Crop white borders from a bitmap
                        End If
                        If DocTypePropsArray(_ThreadId).enhanceProps.AutoRotate Then 'get orientation and apply rotation for page, not entire document
                            Dim itemOrientation As Integer = 0
                            Dim width As Integer = GDImaging.GetWidth(hOrigRender)
                            Dim height As Integer = GDImaging.GetHeight(hOrigRender)
                            ' OCR runs on a clone of the full page, so orientation detection does
                            ' not alter the image being saved.
                            _document(_ThreadId).ImageId = _gdPictureImaging(_ThreadId).CreateClonedGdPictureImageArea(hOrigRender, 0, 0, width, height) 'this will work because ROI is set to whole image.
                            _gdPictureOcr(_ThreadId).SetImage(_document(_ThreadId).ImageId)
                            If _gdPictureOcr(_ThreadId).GetStat() = GdPicture14.GdPictureStatus.OK Then
                                itemOrientation = _gdPictureOcr(_ThreadId).GetOrientation
                            End If
                            ' Each branch turns the page back by the detected angle, e.g. a
                            ' detected 90 is corrected with a 270 rotation.
                            If itemOrientation = 90 Then
                                GDImaging.Rotate(hOrigRender, RotateFlipType.Rotate270FlipNone)
                                NotifyStatus("   Rotated page " & pagenum.ToString & " 90 degrees")
                            ElseIf itemOrientation = 180 Then
                                GDImaging.Rotate(hOrigRender, RotateFlipType.Rotate180FlipNone)
                                NotifyStatus("   Rotated page " & pagenum.ToString & " 180 degrees")
                            ElseIf itemOrientation = 270 Then
                                GDImaging.Rotate(hOrigRender, RotateFlipType.Rotate90FlipNone)
                                NotifyStatus("   Rotated Page " & pagenum.ToString & " 270 degrees")
                            End If
                            ' This stores the detected orientation, not the rotation that was
                            ' applied.
                            threadPages(pagenum).RotationAngle = itemOrientation
                            _document(_ThreadId).DiscardOcrResult()
                            _document(_ThreadId).Close()
                        Else
                            threadPages(pagenum).RotationAngle = 0
                        End If
                        If DocTypePropsArray(_ThreadId).enhanceProps.RemoveBlankPages Then
                            If DocTypePropsArray(_ThreadId).PDFColor Or DocTypePropsArray(_ThreadId).PDFGreyscale Then

                                ' Colour and greyscale pages are binarised on a clone so the pure
                                ' white and black counts mean something while the saved page keeps
                                ' its depth.
                                cloneImage = oGdImaging.CreateClonedGdPictureImage(hOrigRender)
                                oGdImaging.ConvertTo1BppSauvola(cloneImage, 0.35) 'Bitonal beautification for pages of a multipage TIFF bitmap
                                whiteCount = oGdImaging.CountColor(cloneImage, Color.White)
                                blackCount = oGdImaging.CountColor(cloneImage, Color.Black)
                            Else
                                whiteCount = oGdImaging.CountColor(hOrigRender, Color.White)
                                blackCount = oGdImaging.CountColor(hOrigRender, Color.Black)
                            End If
                            ' With blackCount at least 1, a page with white pixels always scores
                            ' below 1.
                            If blackCount <= 0 Then
                                blackCount = 1
                            End If
                            If whiteCount <= 0 Then whiteCount = 1
                            ' Share of white exceeding black, e.g. 990000 white and 10000 black
                            ' give (990000 - 10000) / 990000, about 0.99. Higher means emptier.
                            BlankRatio = (whiteCount - blackCount) / whiteCount
                            threadPages(pagenum).BlankRatio = BlankRatio
                        Else
                            ' 1 is stored when scoring is off, which is above any ratio the
                            ' formula yields for a page with white pixels.
                            threadPages(pagenum).BlankRatio = 1
                        End If
                        pageindex = pageindex + 1
                        ' A zero handle marks a failed render. The status saved here ends the loop
                        ' at the next page.
                        If hOrigRender = 0 Then
                            errorStatus = oGdPDF.GetStat()
                            NotifyError("Error: PDF rendering on page " & pagenum.ToString & " failed. " & errorStatus.ToString)
                        End If


                        ' Unlicensed sessions stamp a red label near the top and 150 px above the
                        ' bottom of every page.
                        If Not CurrentUser.Authorized Then

                            Dim oFontStyle As System.Drawing.FontStyle = FontStyle.Bold
                            oGdImaging.DrawText(hOrigRender, "EldaDor Trial", 50, 100, 50, oFontStyle, Color.Red, "Arial", False)
                            Dim rendHeight As Integer = oGdImaging.GetHeight(hOrigRender)
                            oGdImaging.DrawText(hOrigRender, "EldaDor Trial", 50, rendHeight - 150, 50, oFontStyle, Color.Red, "Arial", False)
                        End If

                        ' The first page's handle opens the multipage file and must stay alive
                        ' until TiffCloseMultiPageFile. Later pages are appended and released at
                        ' once.
                        If pagenum = 1 Then
                            hNewImage = hOrigRender
                            errorStatus = oGdImaging.TiffSaveAsMultiPageFile(hNewImage, outFile, iComp) 'start outfile
                            oGdImaging.ReleaseGdPictureImage(cloneImage)
                        Else
                            errorStatus = oGdImaging.TiffAddToMultiPageFile(hNewImage, hOrigRender) 'add to output file
                            System.Threading.Thread.Sleep(_sleepWait)
                            oGdImaging.ReleaseGdPictureImage(hOrigRender) ' When finished, release the Bitmap object to free memory.
                            oGdImaging.ReleaseGdPictureImage(cloneImage) ' When finished, release the Bitmap object to free memory.
                        End If
                    Next
                    If Not IsNothing(Progressbar) Then Progressbar.Value = 0
                    ' The file is closed before its first-page handle is released.
                    oGdImaging.TiffCloseMultiPageFile(hNewImage)
                    oGdImaging.ReleaseGdPictureImage(hNewImage) ' When finished, release the Bitmap object to free memory.
                    oGdImaging.ReleaseGdPictureImage(cloneImage) ' When finished, release the Bitmap object to free memory.
                    _gdPictureOcr(_ThreadId).ReleaseOCRResults()

                    ' pageindex counts pages that passed through the loop, so a mismatch means the
                    ' loop ended early.
                    If pageindex <> PageCount Then
                        NotifyError("   ***Error: PDF Rendering page count " & pageindex.ToString & " does not match inbound page count " & PageCount.ToString)
                        outFile = ""

                    End If
                    If errorStatus = GdPicture14.GdPictureStatus.OK Then
                        oGdPDF.CloseDocument()
                        System.Threading.Thread.Sleep(_sleepWait)
                        oGdPDF.ClearCachedResources()
                        Return PageCount
                    Else
                        NotifyStatus("  Failed to Convert to PDF" & errorStatus.ToString)
                        oGdPDF.CloseDocument()
                        strException = "Failed to Convert to PDF " & errorStatus.ToString
                        Return 0
                    End If
                Else
                    NotifyStatus("   Can't open PDF file: " & strInFile & ControlChars.NewLine & " " & oGdPDF.GetStat.ToString)
                    ' 0 signals that the PDF could not be opened.
                    Return 0
                End If
                End Using


            Else
                NotifyStatus("   No File available to convert.")
            End If
            strException = ""
            Return PageCount
        Catch ex As Exception
            ' Exceptions return 0 and pass the full exception text back through strException.
            NotifyError("ConvertPDF2TIF" & ex.ToString)
            strException = ex.ToString
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Cleans every page of a multipage TIFF into a new CCITT4 TIFF in the temp folder named after
    ''' GUIID, and points inDocItem.ImageFile at it. If a page fails, it returns 0 and leaves
    ''' ImageFile as it was.
    ''' </summary>
    Public Function EnhanceTIF(ByRef inDocItem As BatchItems, iscolor As Boolean, ByRef strException As String) As Integer

        Dim PageCount As Integer
        Dim hOrigImage As Integer
        Dim hNewImage As Integer
        Dim hCloneImage As Integer
        Try
            Dim strInFile As String = inDocItem.sourcefile
            If strInFile <> "" Then
                Using oGdImaging As New GdPicture14.GdPictureImaging
                Dim outFile As String = Temp_Path() & inDocItem.GUIID.ToString & ".tif"
                Dim BlankRatio As Single
                Dim whiteCount As Single
                Dim blackCount As Single
                Dim blankImage As Integer
                Dim errorStatus As GdPicture14.GdPictureStatus
                Dim iComp As GdPicture14.TiffCompression
                errorStatus = GdPicture14.GdPictureStatus.OK
                WriteThreadLog("EnhanceTIF:", 3)
                ' CCITT4 is always valid here because every page is binarised below.
                iComp = GdPicture14.TiffCompression.TiffCompressionCCITT4
                hOrigImage = oGdImaging.CreateGdPictureImageFromFile(strInFile)
                If oGdImaging.GetStat = GdPicture14.GdPictureStatus.OK Then
                    PageCount = oGdImaging.GetPageCount(hOrigImage)
                    Dim pageindex As Integer = 0
                    If DocTypePropsArray(_ThreadId).enhanceProps.PerformAdaptiveBinarization Then
                        NotifyStatus("   Performing 2D adaptive thresholding threshold=" & DocTypePropsArray(_ThreadId).enhanceProps.AdvThreshold.ToString &
                                     " ,Sensitivity=" & DocTypePropsArray(_ThreadId).enhanceProps.AdvSensitivity.ToString & " ,Kernel=" & DocTypePropsArray(_ThreadId).enhanceProps.AdvSmoothKernel.ToString)
                    End If
                    For pagenum As Integer = 1 To PageCount
                        If errorStatus <> GdPicture14.GdPictureStatus.OK Then Exit For
                        oGdImaging.SelectPage(hOrigImage, pagenum)
                        ' Each page is processed on a clone, so the loaded source TIFF stays
                        ' unchanged until it is released after the loop.
                        blankImage = oGdImaging.CreateClonedGdPictureImage(hOrigImage)
                        NotifyProgress("EnhanceTIF" & ControlChars.NewLine & " page:" & pagenum.ToString)
                        Application.DoEvents()
                        ' Adaptive binarisation always runs here, whatever
                        ' PerformAdaptiveBinarization is set to.
                        oGdImaging.ConvertTo1BppSauvola(blankImage, DocTypePropsArray(_ThreadId).enhanceProps.AdvSensitivity / 100, DocTypePropsArray(_ThreadId).enhanceProps.AdvThreshold, DocTypePropsArray(_ThreadId).enhanceProps.AdvSmoothKernel) 'Bitonal beautification for pages of a multipage TIFF bitmap

                        If DocTypePropsArray(_ThreadId).enhanceProps.RemoveSpeckles Then
                            oGdImaging.FxBitonalDespeckleAdvanced(blankImage, GdPicture14.DespeckleType.DespeckleWhite, DocTypePropsArray(_ThreadId).enhanceProps.DespeckleStrength)
                        End If
                        If DocTypePropsArray(_ThreadId).enhanceProps.StraightenPage Then
                            oGdImaging.AutoDeskew(blankImage)
                        End If
                        If DocTypePropsArray(_ThreadId).enhanceProps.AutoCrop Then
                            oGdImaging.CropBlackBorders(blankImage, 75, 1) 'Crop black borders from a bitmap
                            oGdImaging.CropWhiteBorders(blankImage, 99) 'Crop white borders from a bitmap
                        End If
                        If DocTypePropsArray(_ThreadId).enhanceProps.AutoRotate Then 'get orientation and apply rotation for page, not entire document
                            Dim itemOrientation As Integer = 0
                            SetGDROIFull()

                            SetOcrParameters("ABCDEFGHIJKLMNOPQRSTUVWXYZ1234567890.")

                            Dim width As Integer = GDImaging.GetWidth(blankImage)
                            Dim height As Integer = GDImaging.GetHeight(blankImage)
                            ' Unlike ConvertPDF2TIF, OCR reads the working page itself rather than
                            ' a clone.
                            _document(_ThreadId).ImageId = blankImage
                            _gdPictureOcr(_ThreadId).SetImage(_document(_ThreadId).ImageId)
                            If _gdPictureOcr(_ThreadId).GetStat() = GdPicture14.GdPictureStatus.OK Then
                                itemOrientation = _gdPictureOcr(_ThreadId).GetOrientation
                            End If
                            If itemOrientation = 90 Then
                                GDImaging.Rotate(blankImage, RotateFlipType.Rotate270FlipNone)
                                NotifyStatus("   Rotated page " & pagenum.ToString & " 90 degrees")
                            ElseIf itemOrientation = 180 Then
                                GDImaging.Rotate(blankImage, RotateFlipType.Rotate180FlipNone)
                                NotifyStatus("   Rotated page " & pagenum.ToString & " 180 degrees")
                            ElseIf itemOrientation = 270 Then
                                GDImaging.Rotate(blankImage, RotateFlipType.Rotate90FlipNone)
                                NotifyStatus("   Rotated Page " & pagenum.ToString & " 270 degrees")
                            End If
                            threadPages(pagenum).RotationAngle = itemOrientation
                            _document(_ThreadId).DiscardOcrResult()
                            _document(_ThreadId).Close()
                        Else
                            threadPages(pagenum).RotationAngle = 0
                        End If
                        If DocTypePropsArray(_ThreadId).enhanceProps.RemoveBlankPages Then
                            If DocTypePropsArray(_ThreadId).PDFColor Or DocTypePropsArray(_ThreadId).PDFGreyscale Then
                                hCloneImage = oGdImaging.CreateClonedGdPictureImage(blankImage)
                                oGdImaging.ConvertTo1BppSauvola(hCloneImage, 0.35) 'Bitonal beautification for pages of a multipage TIFF bitmap
                                whiteCount = oGdImaging.CountColor(hCloneImage, Color.White)
                                blackCount = oGdImaging.CountColor(hCloneImage, Color.Black)
                            Else
                                whiteCount = oGdImaging.CountColor(blankImage, Color.White)
                                blackCount = oGdImaging.CountColor(blankImage, Color.Black)
                            End If
                            If blackCount <= 0 Then
                                blackCount = 1
                            End If
                            If whiteCount <= 0 Then whiteCount = 1
                            BlankRatio = (whiteCount - blackCount) / whiteCount
                            threadPages(pagenum).BlankRatio = BlankRatio
                        Else
                            threadPages(pagenum).BlankRatio = 1
                        End If
                        pageindex = pageindex + 1
                        If blankImage = 0 Then
                            errorStatus = oGdImaging.GetStat()
                            NotifyError("Error: TIF Enhancement on page " & pagenum.ToString & " failed. " & errorStatus.ToString)
                        End If
                        ' As in ConvertPDF2TIF, the first page's handle owns the output file until
                        ' it is closed.
                        If pagenum = 1 Then
                            hNewImage = blankImage
                            errorStatus = oGdImaging.TiffSaveAsMultiPageFile(hNewImage, outFile, iComp) 'start outfile
                            oGdImaging.ReleaseGdPictureImage(hCloneImage)
                        Else
                            errorStatus = oGdImaging.TiffAddToMultiPageFile(hNewImage, blankImage) 'add to output file
                            System.Threading.Thread.Sleep(_sleepWait)
                            oGdImaging.ReleaseGdPictureImage(blankImage) ' When finished, release the Bitmap object to free memory.
                            oGdImaging.ReleaseGdPictureImage(hCloneImage) ' When finished, release the Bitmap object to free memory.
                        End If
                    Next
                    oGdImaging.TiffCloseMultiPageFile(hNewImage)
                    oGdImaging.ReleaseGdPictureImage(blankImage) ' When finished, release the Bitmap object to free memory.
                    oGdImaging.ReleaseGdPictureImage(hCloneImage) ' When finished, release the Bitmap object to free memory.

                    oGdImaging.ReleaseGdPictureImage(hNewImage) ' When finished, release the Bitmap object to free memory.
                    oGdImaging.ReleaseGdPictureImage(hOrigImage) ' When finished, release the Bitmap object to free memory.
                    If pageindex <> PageCount Then
                        NotifyError("   ***Error: PDF Rendering page count " & pageindex.ToString & " does not match inbound page count " & PageCount.ToString)
                        outFile = ""

                    End If
                    If errorStatus <> GdPicture14.GdPictureStatus.OK Or outFile = "" Then
                        NotifyStatus("   Failed to Enhance TIF " & errorStatus.ToString)
                        strException = "Failed to Enhance TIF " & errorStatus.ToString
                        Return 0
                    End If
                    inDocItem.ImageFile = outFile

                Else
                    NotifyStatus("   Can't open TIF file: " & strInFile & ControlChars.NewLine & " " & oGdImaging.GetStat.ToString)
                    Return 0
                End If
                End Using
            Else
                NotifyStatus("   No File available to Enhance.")
            End If
            strException = ""
            ' 0 pages is returned when sourcefile is empty.
            Return PageCount
        Catch ex As Exception
            NotifyError("EnhanceTIF" & ex.ToString)
            strException = ex.ToString
            Return 0
        End Try
    End Function

#End Region


#Region "Save Splits"
    ''' <summary>
    ''' Returns False when a split should be treated as unreliable. Confidence, result and zone
    ''' strings are pipe-delimited, with one field per zone or barcode.
    ''' </summary>
    Private Function chkDocConfidence(inOCRConfidence As String, inBarConfidence As String, inbarResults As String, ConfThreshold As Integer, inMandatoryZones As String) As Boolean
        Try
            Dim strConfArray() As String = New String(10) {}
            Dim strMandatoryZones() As String = New String(10) {}
            Dim strTextResultsarray() As String = New String(10) {}


            If IsNothing(inBarConfidence) Then
                inBarConfidence = ""
            End If
            If IsNothing(inOCRConfidence) Then
                inOCRConfidence = ""
            End If
            If inOCRConfidence.ToLower.Contains("no regex") Then
                Return False
            End If
            ' A trailing "|" is dropped so Split does not add an empty last field, e.g. "85|90|"
            ' becomes "85|90".
            If Microsoft.VisualBasic.Right(inOCRConfidence, 1) = "|" Then
                inOCRConfidence = Microsoft.VisualBasic.Left(inOCRConfidence, inOCRConfidence.Length - 1)
            End If
            If Microsoft.VisualBasic.Right(inBarConfidence, 1) = "|" Then
                inBarConfidence = Microsoft.VisualBasic.Left(inBarConfidence, inBarConfidence.Length - 1)
            End If
            If MiningProps(_ThreadId).TextMining Then

                If inOCRConfidence <> "" Then
                    strConfArray = inOCRConfidence.Split("|")
                    strTextResultsarray = inOCRConfidence.Split("|")
                    ' inMandatoryZones must have at least as many fields as the confidence string.
                    ' Otherwise the index throws, and the catch below returns False.
                    strMandatoryZones = inMandatoryZones.Split("|")
                    Dim counter As Integer
                    For counter = 0 To strConfArray.Length - 1
                        ' Only zones flagged "1" are checked. Each one needs a non-empty value and
                        ' a confidence at or above ConfThreshold.
                        If strMandatoryZones(counter) = "1" Then
                            If strTextResultsarray(counter).Length = 0 Then
                                Return False
                            End If
                            If strConfArray.Length() >= counter + 1 Then
                                If strTextResultsarray(counter).Length = 0 Then
                                    Return False
                                End If

                                ' A non-numeric confidence is not compared, so it passes this
                                ' zone.
                                If IsNumeric(strConfArray(counter)) Then
                                    If CDbl(strConfArray(counter)) < ConfThreshold Then
                                        Return False
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            If MiningProps(_ThreadId).BarcodeMining And inBarConfidence <> "" Then
                strConfArray = inBarConfidence.Split("|")
                strTextResultsarray = inbarResults.Split("|")
                Dim counter As Integer
                ' At most the first three barcodes are checked. A position is checked only when
                ' a field exists there, so with 3 fields positions 0 to 2 are tested.
                For counter = 0 To 2
                    If strConfArray.Length() > counter Then
                        If strTextResultsarray(counter).Length = 0 Then
                            Return False
                        End If
                        If IsNumeric(strConfArray(counter)) Then
                            ' Barcode confidence uses a scaled threshold, e.g. ConfThreshold 80
                            ' gives 4.
                            If CDbl(strConfArray(counter)) < (ConfThreshold / 20) Then
                                Return False
                            End If
                        End If
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            ' Any exception, including a Nothing inbarResults, counts as a failed check.
            NotifyError("    chkDocConfidence:" & ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Splits the document into page ranges using per-page barcode or regex data, saves each range
    ''' and records its mining results. Returns False when the first page lacks the expected
    ''' barcodes or an exception occurs.
    ''' </summary>
    Public Function SplitandRelease(ByRef inDocument As BatchItems, InemailID As String) As Boolean

        Dim bIsEmailSplit As Boolean = False

        Try

            Dim strIn As String
            Dim strOut As String = ""

            Dim OCRConfidence As String
            Dim strBarData As String = ""
            Dim strRegexData As String = ""
            Dim strRegexFields As String = ""
            Dim bCoverPage As Boolean = False
            Dim startPage As Integer = 0
            Dim countpages As Integer = 1
            Dim strNewName As String = ""
            Dim strGUID As String = inDocument.GUIID
            Dim numPages As Integer = inDocument.PageCount

            Dim pgCtr As Integer = 1

            Dim intBarCodes As Integer = 1
            Dim strRenamefield As String = MiningProps(_ThreadId).FileRenameString
            Dim strFolderfield As String = MiningProps(_ThreadId).FolderString

            ' Marks the source document as storing splits before any split is written.
            WriteThreadLog("   SplitandRelease:", 3)
            ModDB.dbUpdateDocumentStatus(strGUID, "Completed", "Storing Splits", 0)
            strIn = "" : strOut = ModuleComm.Batch_Path & "\" & System.IO.Path.GetFileName(strIn)
            bCoverPage = False : countpages = 0 : startPage = 1
            Dim strPreviousBarData As String = ""
            NotifyStatus("   Saving Split Documents")
            For pgCtr = 1 To numPages

                ' Reset on every page so a value changed for one split does not carry into the
                ' next.
                strFolderfield = MiningProps(_ThreadId).FolderString
                strRenamefield = MiningProps(_ThreadId).FileRenameString

                System.Windows.Forms.Application.DoEvents()
                strBarData = ""
                If MiningProps(_ThreadId).BarcodeMining Then
                    If Not IsNothing(threadPages(pgCtr).Barcodes) Then

                        strBarData = threadPages(pgCtr).Barcodes
                    End If
                    OCRConfidence = threadPages(pgCtr).Confidence
                ElseIf MiningProps(_ThreadId).TextMining Then
                    strBarData = threadPages(pgCtr).RegexResults
                    OCRConfidence = threadPages(pgCtr).Confidence
                    ' A bare "|" or "||" holds only empty regex fields, so it is treated as no
                    ' data.
                    If strBarData = "|" Then
                        strBarData = ""
                    End If
                    If strBarData = "||" Then
                        strBarData = ""
                    End If
                End If
                intBarCodes = 0
                ' Split always returns at least one element, so a page with no barcode or regex
                ' data still counts as 1 here and never 0.
                intBarCodes = strBarData.Split("|"c).Length



                ' Only the first page is checked. When FindMultiple is on and it carries fewer
                ' fields than ExpectedBarcodeCount, the whole document is refused before any split
                ' is saved.
                If pgCtr = 1 And intBarCodes < DocTypePropsArray(_ThreadId).ExpectedBarcodeCount And DocTypePropsArray(_ThreadId).FindMultiple Then
                    Return False
                End If
                Dim barcodefound As Boolean = False


                If MiningProps(_ThreadId).BarcodeMining Then
                    ' This writes to the shared DocTypePropsArray entry, so the replacement "|"
                    ' stays in effect for later pages and for later documents on this thread.
                    If DocTypePropsArray(_ThreadId).BarDelimiter = DocTypePropsArray(_ThreadId).SplitOnContainingString Then
                        DocTypePropsArray(_ThreadId).SplitOnContainingString = "|"
                    End If
                    If DocTypePropsArray(_ThreadId).SplitIfContains And InStr(strBarData.ToLower, Trim(DocTypePropsArray(_ThreadId).SplitOnContainingString).ToLower, CompareMethod.Text) > 0 Then
                        barcodefound = True
                    End If
                End If

                If DocTypePropsArray(_ThreadId).SplitIfContains And DocTypePropsArray(_ThreadId).RegexPattern <> "" Then
                    strBarData = GetRegexExpression(DocTypePropsArray(_ThreadId).RegexPattern, strBarData)
                    barcodefound = True
                End If
                ' Order matters because the first matching branch wins. Each of the first four
                ' branches adds the page to the current split. Only the Else branch closes the
                ' pending split and starts a new one at this page.
                If strBarData = "" And DocTypePropsArray(_ThreadId).SplitEveryN = False Then
                    countpages = countpages + 1
                ElseIf strBarData = strPreviousBarData And DocTypePropsArray(_ThreadId).SplitOnCommon = False Then
                    countpages = countpages + 1
                ElseIf DocTypePropsArray(_ThreadId).SplitIfContains And barcodefound = False Then
                    countpages = countpages + 1
                ElseIf DocTypePropsArray(_ThreadId).CoverPage And countpages = 0 And threadPages(2).Barcodes = "" Then
                    countpages = countpages + 1
                    bCoverPage = True
                Else
                    ' A split is written once pages have accumulated, the pages before the first
                    ' split start included. A start on page 1 therefore writes nothing.
                    If countpages > 0 And Not (DocTypePropsArray(_ThreadId).CoverPage And countpages = 1) Then
                        If DocTypePropsArray(_ThreadId).SplitEveryN And bIsEmailSplit = True Then
                            OCRConfidence = threadPages(1).Confidence
                            strRegexFields = threadPages(1).RegexResults
                            strRegexData = threadPages(1).Barcodes
                        Else
                            OCRConfidence = threadPages(startPage).Confidence
                            strRegexFields = threadPages(startPage).RegexResults
                            strRegexData = threadPages(startPage).Barcodes
                        End If
                        ' Each saved split gets a new GUID, and this GUID is the key its mining
                        ' results are stored under.
                        strGUID = System.Guid.NewGuid.ToString

                        strNewName = Temp_Path() & "\" & strGUID & ".pdf"

                        Dim Errordesc As String = ""
                        Dim errorString As String = ""

                        If MiningProps(_ThreadId).BarcodeMining Then
                            ' With SplitEveryN, a split of at least SplitCount pages that has no
                            ' barcode on its start page is still saved, flagged, and routed to
                            ' rejection.
                            If strRegexData = "" And DocTypePropsArray(_ThreadId).SplitEveryN And countpages >= DocTypePropsArray(_ThreadId).SplitCount Then
                                If SaveDocSplits(inDocument, startPage, startPage + countpages - 1, True) Then
                                    If countpages = 1 Then
                                        errorString = "No barcodes found on page " & startPage.ToString & " when expected every page."
                                    Else
                                        errorString = "No barcodes found on page " & startPage.ToString & " when expected every " & countpages.ToString & " pages."
                                    End If
                                    RejectFile(inDocument, strNewName, Errordesc, errorString)

                                    NotifyStatus("   " & errorString)

                                End If
                            ElseIf Not IsNothing(strRegexData) AndAlso strRegexData.ToLower.StartsWith("nobarcodes") Then
                                errorString = "No barcode found on first page "
                                SaveDocSplits(inDocument, startPage, startPage + countpages - 1, True)
                                RejectFile(inDocument, inDocument.infilename, Errordesc, errorString)
                                ModDB.dbUpdateDocumentStatus(inDocument.GUIID, "QC", errorString, 0)
                                NotifyStatus("   File Rejected:" & errorString)
                            ElseIf SaveDocSplits(inDocument, startPage, startPage + countpages - 1, False, strGUID) Then
                                ' A fixed 300 ms pause follows each save before the database
                                ' update.
                                System.Threading.Thread.Sleep(300)
                                If MiningProps(_ThreadId).TextMining Then
                                    ModDB.dbUpdateDocumentOCRMining(strGUID, strRegexFields, OCRConfidence, strRenamefield, strFolderfield)
                                ElseIf MiningProps(_ThreadId).BarcodeMining Then
                                    ModDB.dbUpdateDocumentBarMining(strGUID, strRegexData, OCRConfidence, strRenamefield, strFolderfield)
                                End If
                            End If
                        ElseIf MiningProps(_ThreadId).TextMining Then
                            If SaveDocSplits(inDocument, startPage, startPage + countpages - 1, False, strGUID) Then
                                System.Threading.Thread.Sleep(300)
                                If MiningProps(_ThreadId).TextMining Then
                                    ModDB.dbUpdateDocumentOCRMining(strGUID, strRegexFields, OCRConfidence, strRenamefield, strFolderfield)
                                ElseIf MiningProps(_ThreadId).BarcodeMining Then
                                    ModDB.dbUpdateDocumentBarMining(strGUID, strRegexData, OCRConfidence, strRenamefield, strFolderfield)
                                End If
                            End If
                        End If

                        System.Threading.Thread.Sleep(300)
                    End If
                    ' The page that triggered the break becomes page 1 of the next split.
                    countpages = 1 ' prime the countpage to 1 to include this page in the new split file.
                    startPage = pgCtr 'set the next new start page to this one
                    strRegexData = threadPages(pgCtr).Barcodes
                    strRegexFields = threadPages(pgCtr).RegexFields
                    bCoverPage = True
                    ' The comparison value changes only when a new split starts, so later pages
                    ' repeating this data join it rather than splitting again.
                    strPreviousBarData = strBarData

                End If


            Next
            ' The loop only flushes a split when the next one begins, so the last split is always
            ' written here.
            OCRConfidence = threadPages(startPage).Confidence

            If countpages > 0 Then

                strGUID = System.Guid.NewGuid.ToString
                strNewName = Temp_Path() & strGUID & ".pdf"

                ' Unlike inside the loop, text and barcode mining are tested separately here, so
                ' both records can be written for the last split.
                If SaveDocSplits(inDocument, startPage, startPage + countpages - 1, False, strGUID) Then
                    System.Threading.Thread.Sleep(300)
                    If MiningProps(_ThreadId).TextMining Then
                        strRegexFields = threadPages(startPage).RegexResults
                        ModDB.dbUpdateDocumentOCRMining(strGUID, strRegexFields, OCRConfidence, strRenamefield, strFolderfield)
                    End If
                    If MiningProps(_ThreadId).BarcodeMining Then
                        strRegexFields = threadPages(startPage).Barcodes
                        ModDB.dbUpdateDocumentBarMining(strGUID, strRegexFields, OCRConfidence, strRenamefield, strFolderfield)
                    End If
                End If


                System.Threading.Thread.Sleep(300)
            End If


            Return True
        Catch ex As Exception
            ' Any exception returns False, even after earlier SaveDocSplits calls have already run
            ' for this document.
            WriteThreadLog("   SplitandSave error: " & ex.Message, 1)
            Return False
        End Try


    End Function
#End Region
End Class
