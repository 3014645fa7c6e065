Imports SolreDor.Ocr
Imports SolreDor.ModuleStartUp
Imports Newtonsoft.Json
Imports System.IO
Imports System.Drawing
Imports System.Text.RegularExpressions
Imports System.Threading
Imports nsoftware
Imports System.Data.OleDb

Partial Public Class clsWorkerThread

    ''' <summary>
    ''' Renders or extracts each PDF page, applies the document type's enhancement settings and
    ''' records rotation and blank ratio per page. All pages are written into one multipage TIFF at
    ''' the item's ImageFile path.
    ''' </summary>
    Public Function ConvertPDF2TIF(ByRef oGdPDF As GdPicture14.GdPicturePDF, ByRef inDocItem As BatchItems, ByVal iscolor As Boolean,
                     ByVal Progressbar As ProgressBar, ByVal pagelabel As Label, ByRef strDocType As String, ByRef strException As String) As Integer
        Dim thisDoc, thisPage As Integer
        Dim thisObject As Integer
        Dim gdImage
        Dim ImageFilePath As String
        Dim gdPicture As GdPicture14.GdPictureImaging
        Dim addImage As Integer
        Dim blackCount, whiteCount, BlankRatio As Single
        Dim compressType As GdPicture14.TiffCompression
        Try

            Dim pdfSourceFile As String = inDocItem.sourcefile

            ' Non-PDF sources are rendered from the item's PDFFile instead.
            If Path.GetExtension(inDocItem.sourcefile).ToLower <> ".pdf" Then
                pdfSourceFile = inDocItem.PDFFile
            End If

            If pdfSourceFile <> "" Then
                gdPicture = New GdPicture14.GdPictureImaging
                ImageFilePath = inDocItem.ImageFile
                Dim status As GdPicture14.GdPictureStatus = Nothing
                WriteThreadLog("ConvertPDF2TIF:", 3)
                _PDFGreyscale = IRSession.PDFGreyscale
                _PDFColor = IRSession.PDFColor
                ' CCITT Group 4 stores only 1-bit images, so JPEG is chosen whenever pages may
                ' stay colour or greyscale.
                If iscolor = True Or _PDFGreyscale Or _PDFColor Then
                    compressType = GdPicture14.TiffCompression.TiffCompressionJPEG
                Else
                    compressType = GdPicture14.TiffCompression.TiffCompressionCCITT4
                End If
                With inDocItem
                    If oGdPDF.LoadFromFile(pdfSourceFile, False) = GdPicture14.GdPictureStatus.OK Then

                        thisDoc = oGdPDF.GetPageCount

                        strDocType = GetDocType(oGdPDF)
                        If IsNothing(Progressbar) = False Then
                            Progressbar.Maximum = oGdPDF.GetPageCount
                        End If

                        Dim object_PDFImage As Integer
                        Dim imageCounter As Integer = 0

                        If DocTypePropsArray(_ThreadId).enhanceProps.PerformAdaptiveBinarization Then

                            NotifyStatus("   Performing 2D adaptive thresholding threshold=" & DocTypePropsArray(_ThreadId).enhanceProps.AdvThreshold.ToString & " ,Sensitivity=" & DocTypePropsArray(_ThreadId).enhanceProps.AdvSensitivity.ToString & " ,Kernel=" & DocTypePropsArray(_ThreadId).enhanceProps.AdvSmoothKernel.ToString)
                        End If
                        For thisPage = 1 To thisDoc
                            ' Once a save returns a non-OK status, every remaining page is skipped
                            ' rather than the loop exiting. The skipped pages leave imageCounter
                            ' short of the page count, which the check after the loop reports.
                            If status <> GdPicture14.GdPictureStatus.OK Then
                                Continue For
                            End If

                            oGdPDF.SelectPage(thisPage)
                            NotifyProgress("PDF2TIF" & vbCrLf & " page:" & thisPage.ToString)
                            If Not IsNothing(Progressbar) Then
                                Progressbar.Value = thisPage
                            End If
                            ' Lets the message loop run so the progress bar and labels repaint
                            ' during long batches.
                            Application.DoEvents()


                            ' With image extraction on, the page's first image is used as it is.
                            ' Otherwise the page is rendered at the session DPI.
                            If _extractimages Then
                                If oGdPDF.GetPageImageCount > 1 Then
                                    NotifyStatus("Warning: More than 1 image found on page " & thisPage.ToString)
                                End If
                                object_PDFImage = oGdPDF.ExtractPageImage(1)
                            Else
                                object_PDFImage = oGdPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True, 0)
                            End If

                            ' Adaptive binarization takes precedence over the greyscale setting.
                            ' Plain 1-bit conversion happens only when neither greyscale nor
                            ' colour is set, and colour pages without adaptive binarization are
                            ' saved as rendered. AdvSensitivity is a percentage, so 35 becomes
                            ' 0.35.
                            If DocTypePropsArray(_ThreadId).enhanceProps.PerformAdaptiveBinarization Then
                                gdPicture.ConvertTo1BppSauvola(object_PDFImage, DocTypePropsArray(_ThreadId).enhanceProps.AdvSensitivity / 100, DocTypePropsArray(_ThreadId).enhanceProps.AdvThreshold, DocTypePropsArray(_ThreadId).enhanceProps.AdvSmoothKernel)
                            ElseIf _PDFGreyscale Then
                                gdPicture.ConvertTo8BppGrayScale(object_PDFImage)
                            ElseIf _PDFColor = False Then
                                gdPicture.ConvertTo1BppAT(object_PDFImage)
                            End If
                            ' Despeckle, deskew, crop and rotation run in this order on the same
                            ' image, so orientation detection sees the cleaned, straightened and
                            ' cropped page.
                            If DocTypePropsArray(_ThreadId).enhanceProps.RemoveSpeckles Then
                                gdPicture.FxBitonalDespeckleAdvanced(object_PDFImage, GdPicture14.DespeckleType.DespeckleTypeWeak, DocTypePropsArray(_ThreadId).enhanceProps.DespeckleStrength)
                            End If
                            If DocTypePropsArray(_ThreadId).enhanceProps.StraightenPage Then
                                gdPicture.AutoDeskew(object_PDFImage)
                            End If

                            ' Black borders are removed before white margins.
                            If DocTypePropsArray(_ThreadId).enhanceProps.AutoCrop Then
                                gdPicture.CropBlackBorders(object_PDFImage, 75, 1)
                                gdPicture.CropWhiteBorders(object_PDFImage, 99)
                            End If

                            If DocTypePropsArray(_ThreadId).enhanceProps.AutoRotate Then
                                Dim itemOrientation As Integer = 0
                                SetGDROIFull()
                                ' Orientation detection reads only uppercase letters, digits and
                                ' periods.
                                SetOcrParameters("ABCDEFGHIJKLMNOPQRSTUVWXYZ1234567890.")
                                Dim w As Integer = GDImaging.GetWidth(object_PDFImage)
                                Dim h As Integer = GDImaging.GetHeight(object_PDFImage)
                                ' OCR runs on a full-size clone of the page, while the rotation is
                                ' applied to the page itself.
                                _document(_ThreadId).ImageId = _gdPictureImaging(_ThreadId).CreateClonedGdPictureImageArea(object_PDFImage, 0, 0, w, h)

                                _gdPictureOcr(_ThreadId).SetImage(_document(_ThreadId).ImageId)

                                If _gdPictureOcr(_ThreadId).GetStat = GdPicture14.GdPictureStatus.OK Then
                                    itemOrientation = _gdPictureOcr(_ThreadId).GetOrientation()
                                End If
                                ' Each detected angle is undone with the complementary clockwise
                                ' turn, so 90 and 270 swap. The detected angle, or 0 when the OCR
                                ' status is not OK, is stored for the page.
                                If itemOrientation = 90 Then
                                    GDImaging.Rotate(object_PDFImage, RotateFlipType.Rotate270FlipNone)
                                    NotifyStatus("   Rotated page " & thisPage.ToString & " 90 degrees")
                                ElseIf itemOrientation = 180 Then
                                    GDImaging.Rotate(object_PDFImage, RotateFlipType.Rotate180FlipNone)
                                    NotifyStatus("   Rotated page " & thisPage.ToString & " 180 degrees")
                                ElseIf itemOrientation = 270 Then
                                    GDImaging.Rotate(object_PDFImage, RotateFlipType.Rotate90FlipNone)
                                    NotifyStatus("   Rotated Page " & thisPage.ToString & " 270 degrees")
                                End If
                                threadPages(thisPage).RotationAngle = itemOrientation
                                _document(_ThreadId).DiscardOcrResult()
                                _document(_ThreadId).Close()
                            Else
                                threadPages(thisPage).RotationAngle = 0
                            End If
                            If DocTypePropsArray(_ThreadId).enhanceProps.RemoveBlankPages Then
                                ' Colour and greyscale pages are measured on a clone binarized at
                                ' sensitivity 0.35, so the image written to the TIFF keeps its
                                ' depth. The clone is released after the page is saved.
                                If IRSession.PDFColor Or IRSession.PDFGreyscale Then
                                    'coonvert to b&w base on adaptive binarization threshold
                                    thisObject = gdPicture.CreateClonedGdPictureImage(object_PDFImage)
                                    gdPicture.ConvertTo1BppSauvola(thisObject, 0.35)
                                    whiteCount = gdPicture.CountColor(thisObject, Color.White)
                                    blackCount = gdPicture.CountColor(thisObject, Color.Black)
                                Else
                                    'get count of black pixels vs count of white pixels on page
                                    whiteCount = gdPicture.CountColor(object_PDFImage, Color.White)
                                    blackCount = gdPicture.CountColor(object_PDFImage, Color.Black)
                                End If

                                'compare count of black pixels to count of white pixels
                                If blackCount <= 0 Then
                                    blackCount = 1
                                End If
                                If whiteCount <= 0 Then whiteCount = 1

                                ' The blank ratio is (white - black) / white. For example, 950,000
                                ' white and 50,000 black pixels give 0.947. A page with no black
                                ' pixels counts black as 1, so 1,000,000 white pixels give
                                ' 0.999999. Pages not checked for blankness get exactly 1.
                                BlankRatio = (whiteCount - blackCount) / whiteCount


                                threadPages(thisPage).BlankRatio = BlankRatio
                            Else
                                threadPages(thisPage).BlankRatio = 1
                            End If

                            imageCounter += 1

                            If object_PDFImage = 0 Then
                                status = oGdPDF.GetStat()
                                NotifyError("Error: PDF rendering on page " & thisPage.ToString & " failed. " & status.ToString)
                            End If

                            ' Page 1 creates the file, and its image handle becomes addImage, the
                            ' handle every later page is appended through. That first image is
                            ' released only after TiffCloseMultiPageFile below, while later pages
                            ' are released as soon as they are appended.
                            If thisPage = 1 Then
                                'save tif file - creates the tif file and sets the multipage initialization.
                                addImage = object_PDFImage
                                status = gdPicture.TiffSaveAsMultiPageFile(addImage, ImageFilePath, compressType)
                                gdPicture.ReleaseGdPictureImage(thisObject)

                            Else
                                'Add images on existing tiff file.
                                status = gdPicture.TiffAddToMultiPageFile(addImage, object_PDFImage)

                                System.Threading.Thread.Sleep(_sleepWait)

                                'Flush the memory of the images
                                gdPicture.ReleaseGdPictureImage(object_PDFImage)
                                gdPicture.ReleaseGdPictureImage(thisObject)
                            End If
                        Next
                        If Not IsNothing(Progressbar) Then
                            Progressbar.Value = 0
                        End If
                        ' Closing the multipage file finishes the TIFF before the first-page image
                        ' behind addImage is released.
                        gdPicture.TiffCloseMultiPageFile(addImage)

                        gdPicture.ReleaseGdPictureImage(addImage)
                        gdPicture.ReleaseGdPictureImage(thisObject)


                        _gdPictureOcr(_ThreadId).ReleaseOCRResults()

                        If imageCounter <> thisDoc Then
                            NotifyError("   ***Error: PDF Rendering page count " & imageCounter.ToString & " does not match inbound page count " & thisDoc.ToString)
                            ImageFilePath = ""
                        End If
                        ' 0 comes back when the PDF can't be opened, a page fails, an exception
                        ' is caught, or no file was given.
                        If status = GdPicture14.GdPictureStatus.OK Then
                            oGdPDF.CloseDocument()

                            NotifyStatus("   Rendered " & imageCounter.ToString & " page(s).")
                            System.Threading.Thread.Sleep(_sleepWait)
                            'Clean the oGdPDF resources
                            oGdPDF.ClearCachedResources()
                            Return thisDoc
                        Else
                            NotifyStatus("  Failed to Convert to PDF" & status.ToString)

                            oGdPDF.CloseDocument()

                            strException = "Failed to Convert to PDF " & status.ToString
                            Return 0
                        End If
                    Else
                        NotifyStatus("   Can't open PDF file: " & pdfSourceFile & vbCrLf & " " & oGdPDF.GetStat().ToString)

                        Return 0

                    End If
                End With
            Else
                NotifyStatus("   No File available to convert.")
                GoTo BailOut
            End If
BailOut:
            strException = ""
            Return thisDoc

        Catch ex As Exception
            NotifyError("ConvertPDF2TIF" & ex.ToString)
            strException = ex.ToString
        Finally
            If gdPicture IsNot Nothing Then gdPicture.Dispose()
        End Try
        Return 0
    End Function

    Public Function EnhanceTIF(ByRef inDocItem As BatchItems, ByVal iscolor As Boolean, ByRef strException As String) As Integer
        Dim thisDoc, thisPage As Integer
        Dim pageCount As Integer
        Dim thisObject As Integer
        Dim blankObject As Integer
        Dim gdImage
        Dim ImageFilePath As String
        Dim gdPicture As GdPicture14.GdPictureImaging
        Dim addImage As Integer
        Dim blackCount, whiteCount, BlankRatio As Single
        Dim compressType As GdPicture14.TiffCompression
        Try

            Dim filetoProcess As String = inDocItem.sourcefile

            If filetoProcess <> "" Then
                gdPicture = New GdPicture14.GdPictureImaging
                Dim newImageFilePath As String
                ' The enhanced pages go to a new GUID-named file in the temp folder, and the
                ' source TIFF is only read. ImageFile is pointed at the new file after the loop.
                newImageFilePath = Temp_Path() & inDocItem.GUIID.ToString & ".tif"
                ImageFilePath = inDocItem.sourcefile
                Dim status As GdPicture14.GdPictureStatus = Nothing
                WriteThreadLog("EnhanceTIF:", 3)

                ' Every page is binarized below regardless of settings, so CCITT Group 4 always
                ' fits the output.
                compressType = GdPicture14.TiffCompression.TiffCompressionCCITT4

                thisDoc = gdPicture.CreateGdPictureImageFromFile(filetoProcess)

                If gdPicture.GetStat = GdPicture14.GdPictureStatus.OK Then
                    pageCount = gdPicture.GetPageCount(thisDoc)
                    Dim imageCounter As Integer = 0

                    If DocTypePropsArray(_ThreadId).enhanceProps.PerformAdaptiveBinarization Then
                        NotifyStatus("   Performing 2D adaptive thresholding threshold=" & DocTypePropsArray(_ThreadId).enhanceProps.AdvThreshold.ToString & " ,Sensitivity=" & DocTypePropsArray(_ThreadId).enhanceProps.AdvSensitivity.ToString & " ,Kernel=" & DocTypePropsArray(_ThreadId).enhanceProps.AdvSmoothKernel.ToString)
                    End If
                    For thisPage = 1 To pageCount
                        If status <> GdPicture14.GdPictureStatus.OK Then
                            Continue For
                        End If

                        gdPicture.SelectPage(thisDoc, thisPage)
                        ' Each page is selected in the source image and cloned. The edits apply to
                        ' the clone, while thisDoc stays the unchanged multipage source until it
                        ' is released after the loop.
                        thisObject = gdPicture.CreateClonedGdPictureImage(thisDoc)
                        NotifyProgress("EnhanceTIF" & vbCrLf & " page:" & thisPage.ToString)

                        Application.DoEvents()

                        gdPicture.ConvertTo1BppSauvola(thisObject, DocTypePropsArray(_ThreadId).enhanceProps.AdvSensitivity / 100, DocTypePropsArray(_ThreadId).enhanceProps.AdvThreshold, DocTypePropsArray(_ThreadId).enhanceProps.AdvSmoothKernel)

                        If DocTypePropsArray(_ThreadId).enhanceProps.RemoveSpeckles Then
                            gdPicture.FxBitonalDespeckleAdvanced(thisObject, GdPicture14.DespeckleType.DespeckleTypeWeak, DocTypePropsArray(_ThreadId).enhanceProps.DespeckleStrength)
                        End If
                        If DocTypePropsArray(_ThreadId).enhanceProps.StraightenPage Then
                            gdPicture.AutoDeskew(thisObject)
                        End If

                        If DocTypePropsArray(_ThreadId).enhanceProps.AutoCrop Then
                            gdPicture.CropBlackBorders(thisObject, 75, 1)
                            gdPicture.CropWhiteBorders(thisObject, 99)
                        End If

                        ' Here OCR reads the working page itself rather than a clone, so the
                        ' rotation lands on the same image that was analysed.
                        If DocTypePropsArray(_ThreadId).enhanceProps.AutoRotate Then
                            Dim itemOrientation As Integer = 0
                            SetGDROIFull()
                            SetOcrParameters("ABCDEFGHIJKLMNOPQRSTUVWXYZ1234567890.")
                            Dim w As Integer = GDImaging.GetWidth(thisObject)
                            Dim h As Integer = GDImaging.GetHeight(thisObject)
                            _document(_ThreadId).ImageId = thisObject

                            _gdPictureOcr(_ThreadId).SetImage(_document(_ThreadId).ImageId)

                            If _gdPictureOcr(_ThreadId).GetStat = GdPicture14.GdPictureStatus.OK Then
                                itemOrientation = _gdPictureOcr(_ThreadId).GetOrientation()
                            End If
                            If itemOrientation = 90 Then
                                GDImaging.Rotate(thisObject, RotateFlipType.Rotate270FlipNone)
                                NotifyStatus("   Rotated page " & thisPage.ToString & " 90 degrees")
                            ElseIf itemOrientation = 180 Then
                                GDImaging.Rotate(thisObject, RotateFlipType.Rotate180FlipNone)
                                NotifyStatus("   Rotated page " & thisPage.ToString & " 180 degrees")
                            ElseIf itemOrientation = 270 Then
                                GDImaging.Rotate(thisObject, RotateFlipType.Rotate90FlipNone)
                                NotifyStatus("   Rotated Page " & thisPage.ToString & " 270 degrees")
                            End If
                            threadPages(thisPage).RotationAngle = itemOrientation
                            _document(_ThreadId).DiscardOcrResult()
                            _document(_ThreadId).Close()
                        Else
                            threadPages(thisPage).RotationAngle = 0
                        End If
                        If DocTypePropsArray(_ThreadId).enhanceProps.RemoveBlankPages Then
                            If IRSession.PDFColor Or IRSession.PDFGreyscale Then
                                'convert to b&w based on adaptive binarization threshold
                                blankObject = gdPicture.CreateClonedGdPictureImage(thisObject)
                                gdPicture.ConvertTo1BppSauvola(blankObject, 0.35)
                                whiteCount = gdPicture.CountColor(blankObject, Color.White)
                                blackCount = gdPicture.CountColor(blankObject, Color.Black)
                            Else
                                'get count of black pixels vs count of white pixels on page
                                whiteCount = gdPicture.CountColor(thisObject, Color.White)
                                blackCount = gdPicture.CountColor(thisObject, Color.Black)
                            End If

                            'compare count of black pixels to count of white pixels
                            If blackCount <= 0 Then
                                blackCount = 1
                            End If
                            If whiteCount <= 0 Then whiteCount = 1
                            BlankRatio = (whiteCount - blackCount) / whiteCount

                            threadPages(thisPage).BlankRatio = BlankRatio
                        Else
                            threadPages(thisPage).BlankRatio = 1
                        End If

                        imageCounter += 1

                        If thisObject = 0 Then
                            status = gdPicture.GetStat()
                            NotifyError("Error: TIF Enhancement on page " & thisPage.ToString & " failed. " & status.ToString)
                        End If

                        If thisPage = 1 Then
                            'save tif file - creates the tif file and sets the multipage initialization.
                            addImage = thisObject
                            status = gdPicture.TiffSaveAsMultiPageFile(addImage, newImageFilePath, compressType)
                            gdPicture.ReleaseGdPictureImage(blankObject)

                        Else
                            'Add images on existing tiff file.
                            status = gdPicture.TiffAddToMultiPageFile(addImage, thisObject)

                            System.Threading.Thread.Sleep(_sleepWait)

                            'Flush the memory of the images
                            gdPicture.ReleaseGdPictureImage(thisObject)
                            gdPicture.ReleaseGdPictureImage(blankObject)
                        End If
                    Next

                    gdPicture.TiffCloseMultiPageFile(addImage)

                    gdPicture.ReleaseGdPictureImage(thisObject)
                    gdPicture.ReleaseGdPictureImage(blankObject)
                    gdPicture.ReleaseGdPictureImage(addImage)

                    gdPicture.ReleaseGdPictureImage(thisDoc)

                    If imageCounter <> pageCount Then
                        NotifyError("   ***Error: PDF Rendering page count " & imageCounter.ToString & " does not match inbound page count " & pageCount.ToString)
                        newImageFilePath = ""
                    End If
                    If status <> GdPicture14.GdPictureStatus.OK Or newImageFilePath = "" Then
                        NotifyStatus("   Failed to Enhance TIF " & status.ToString)
                        strException = "Failed to Enhance TIF " & status.ToString
                        Return 0
                    End If

                    inDocItem.ImageFile = newImageFilePath
                Else
                    NotifyStatus("   Can't open TIF file: " & filetoProcess & vbCrLf & " " & gdPicture.GetStat().ToString)

                    Return 0

                End If

            Else
                NotifyStatus("   No File available to Enhance.")
                GoTo BailOut
            End If
' This is reached after a normal run as well and returns the TIFF page count. It is 0 when no file
' name was given.
BailOut:
            strException = ""
            Return pageCount

        Catch ex As Exception
            NotifyError("EnhanceTIF" & ex.ToString)
            strException = ex.ToString
        Finally
            If gdPicture IsNot Nothing Then gdPicture.Dispose()
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Returns True only when every checked zone has a value and any numeric confidence is at or
    ''' above the threshold. Any failure, including an exception, gives False. Confidence strings
    ''' are pipe-separated, one entry per zone.
    ''' </summary>
    Private Function chkDocConfidence(ByVal inOCRConfidence As String, ByVal inBarConfidence As String,
                                      ByVal inbarResults As String, ByVal ConfThreshold As Integer, ByVal inMandatoryZones As String) As Boolean
        Try

            Dim ConfElements(10) As String
            Dim RegexElements(10) As String
            Dim MandatoryElements(10) As String
            Dim cnt As Integer
            Dim confvalue As Double

            If IsNothing(inBarConfidence) Then
                inBarConfidence = ""
            End If
            If IsNothing(inOCRConfidence) Then
                inOCRConfidence = ""
            End If

            ' A "no regex" marker in any letter case fails the document before any zone is
            ' checked.
            If inOCRConfidence.ToLower.Contains("no regex") Then
                Return False
            End If
            ' A trailing pipe is dropped so Split does not yield an empty last entry. For example,
            ' "90|85|" becomes two entries, not three.
            If Right(inOCRConfidence, 1) = "|" Then
                inOCRConfidence = Left(inOCRConfidence, inOCRConfidence.Length - 1)
            End If
            If Right(inBarConfidence, 1) = "|" Then
                inBarConfidence = Left(inBarConfidence, inBarConfidence.Length - 1)
            End If

            If MiningProps(_ThreadId).TextMining Then
                If inOCRConfidence <> "" Then
                    ConfElements = inOCRConfidence.Split(CChar("|"))

                    RegexElements = inOCRConfidence.Split(CChar("|"))
                    MandatoryElements = (inMandatoryZones.Split(CChar("|")))

                    ' Only zones flagged "1" in the mandatory list are checked, and non-numeric
                    ' confidences are not compared. If the mandatory list has fewer entries than
                    ' the confidences, the index throws and the catch returns False.
                    For cnt = 0 To ConfElements.Length - 1
                        If MandatoryElements(cnt) = "1" Then

                            If RegexElements(cnt).Length = 0 Then
                                Return False
                            ElseIf ConfElements.Length >= cnt + 1 Then
                                If RegexElements(cnt).Length = 0 Then
                                    Return False
                                End If
                                If IsNumeric(ConfElements(cnt)) Then
                                    confvalue = CDbl(ConfElements(cnt))
                                    If confvalue < ConfThreshold Then
                                        Return False
                                    End If
                                End If
                            End If

                        End If
                    Next
                End If
            End If

            If MiningProps(_ThreadId).BarcodeMining And inBarConfidence <> "" Then
                ConfElements = inBarConfidence.Split(CChar("|"))
                RegexElements = (inbarResults.Split(CChar("|")))
                ' At most the first three barcode entries are checked, and entry cnt is checked
                ' when it exists. With two entries, both are checked.
                For cnt = 0 To 2
                    If ConfElements.Length > cnt Then
                        If RegexElements(cnt).Length = 0 Then
                            Return False
                        End If
                        If IsNumeric(ConfElements(cnt)) Then
                            confvalue = CDbl(ConfElements(cnt))
                            ' Barcode confidence is compared against a twentieth of the threshold.
                            ' For example, a threshold of 80 rejects barcode confidences below 4.
                            If confvalue < ConfThreshold / 20 Then
                                Return False
                            End If
                        End If
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            NotifyError("    chkDocConfidence:" & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Walks the batch pages in order, groups them into documents and saves each group with its
    ''' mined values. Returns False when the first page lacks the expected number of values while
    ''' FindMultiple is set, or on any exception.
    ''' </summary>
    Public Function SplitandRelease(ByRef inDocument As BatchItems, ByVal InemailID As String) As Boolean


        Dim rResults As String
        Dim localpath As String = ""
        Dim pagebarcodes As String = ""
        Dim lastpagebarcodes As String = ""
        Dim ParseString As String = ""
        Dim cnt As Integer
        Dim MatchFound As Boolean = False
        Dim matchcount As Integer = 0
        Dim newMatchcount As Integer = 1
        Dim firstbarcodes As String = ""
        Dim pageRegexresults As String = ""
        Dim confResults As String
        Dim Progressbar As ProgressBar
        Dim pagelabel As Label
        Dim DocId As String
        Dim absInFiledir As String
        Dim RelPath As String
        Dim PageErrorSummary As String
        Dim inMasterGUIID As String

        Dim rejectError As String
        Dim cPages As Integer
        Dim iPage As Integer
        Dim strLastInspectedValue As String
        Dim strAtomicDocumentMinedValue As String
        Dim boolStartNewDocumentSplit As Boolean
        Dim FileRenameString As String
        Dim FolderString As String
        Dim barresultscount As Integer
        Dim newStart As Boolean = False

        Try

            localpath = ""
            inMasterGUIID = inDocument.GUIID
            cPages = inDocument.PageCount
            FileRenameString = MiningProps(_ThreadId).FileRenameString()
            FolderString = MiningProps(_ThreadId).FolderString()

            barresultscount = 1
            rResults = ""
            WriteThreadLog("SplitandRelease:", 3)
            Dim oCurItem As PageResults
            Progressbar = Nothing
            pagelabel = Nothing

            localpath = ""
            DocId = inMasterGUIID
            ModDB.dbUpdateDocumentStatus(inMasterGUIID, "Completed", "Storing Splits", 0)
            ParseString = ""

            localpath = Batch_Path() & "\" & Path.GetFileName(localpath)
            MatchFound = False
            matchcount = 0
            newMatchcount = 1
            pageRegexresults = ""
            confResults = ""


            NotifyStatus("   Storing Release Split Documents")
            For iPage = 1 To cPages
                FolderString = MiningProps(_ThreadId).FolderString
                FileRenameString = MiningProps(_ThreadId).FileRenameString
                Application.DoEvents()

                ParseString = ""
                If MiningProps(_ThreadId).BarcodeMining Then
                    If Not IsNothing(threadPages(iPage).Barcodes) Then
                        ParseString = threadPages(iPage).Barcodes
                    End If
                    confResults = threadPages(iPage).Confidence
                ElseIf MiningProps(_ThreadId).TextMining Then
                    ParseString = threadPages(iPage).RegexResults
                    confResults = threadPages(iPage).Confidence
                End If

                barresultscount = 0
                ' Splitting an empty string still yields one element, so a page with no values
                ' counts as 1.
                barresultscount = ParseString.Split(CChar("|")).Length

                If iPage = 1 And barresultscount < DocTypePropsArray(_ThreadId).ExpectedBarcodeCount And DocTypePropsArray(_ThreadId).FindMultiple Then
                    Return False
                End If

                ' The replacement is written back into the shared per-thread properties, so it
                ' also applies to later pages and later batches on this thread.
                If DocTypePropsArray(_ThreadId).BarDelimiter = DocTypePropsArray(_ThreadId).SplitOnCOntainingString Then
                    DocTypePropsArray(_ThreadId).SplitOnCOntainingString = "|"
                End If
                Dim foundSplitContains As Boolean = False
                ' The match ignores case and surrounding spaces in the split string.
                If DocTypePropsArray(_ThreadId).SplitIfContains And InStr(ParseString.ToLower, Trim(DocTypePropsArray(_ThreadId).SplitOnCOntainingString).ToLower, CompareMethod.Text) > 0 Then
                    foundSplitContains = True
                End If
                ' A page continues the current document when it has no values (unless splitting
                ' every N pages), when it repeats the first page's values with SplitOnCommon, or
                ' when it lacks the split string with SplitIfContains. Any other page starts a new
                ' document.
                If ParseString = "" And DocTypePropsArray(_ThreadId).SplitEveryN = False Then
                    matchcount = matchcount + 1
                ElseIf ParseString = firstbarcodes And DocTypePropsArray(_ThreadId).SplitOnCommon Then
                    matchcount = matchcount + 1
                ElseIf DocTypePropsArray(_ThreadId).SplitIfContains And foundSplitContains = False Then
                    matchcount = matchcount + 1
                Else

                    ' A new start page closes the previous document, which spans pages
                    ' newMatchcount to newMatchcount + matchcount - 1. For example, a start of 3
                    ' with a count of 4 gives pages 3 to 6.
                    If MatchFound Or matchcount > 0 Then
                        'PAges found so save them to DB
                        If matchcount > 0 Then
                            If (DocTypePropsArray(_ThreadId).SplitEveryN And newStart) Then
                                strLastInspectedValue = ""

                                oCurItem = Nothing
                                oCurItem = threadPages(1)
                                confResults = threadPages(1).Confidence
                                pageRegexresults = threadPages(1).RegexResults
                                lastpagebarcodes = threadPages(1).Barcodes
                            Else
                                strLastInspectedValue = ""


                                oCurItem = Nothing
                                oCurItem = threadPages(newMatchcount)
                                confResults = threadPages(newMatchcount).Confidence
                                pageRegexresults = threadPages(newMatchcount).RegexResults
                                lastpagebarcodes = threadPages(newMatchcount).Barcodes
                            End If

                            Dim newid As String
                            newid = System.Guid.NewGuid().ToString
                            localpath = Temp_Path() & "\" & newid & ".pdf"
                            Dim rejectFilename As String = ""
                            Dim ErrorName As String = ""
                            ' With SplitEveryN, a group of at least SplitCount pages without
                            ' barcodes is stored flagged, then rejected with a message.
                            If lastpagebarcodes = "" And DocTypePropsArray(_ThreadId).SplitEveryN And matchcount >= DocTypePropsArray(_ThreadId).SplitCount Then
                                If ThreadSaveDocSPlitsToDITC(inDocument, newMatchcount, newMatchcount + matchcount - 1, True) Then
                                    If matchcount = 1 Then
                                        ErrorName = "No barcodes found on page " & newMatchcount.ToString & " when expected every page."
                                    Else
                                        ErrorName = "No barcodes found on page " & newMatchcount.ToString & " when expected every " & matchcount.ToString & " pages."
                                    End If

                                    RejectFile(inDocument, localpath, rejectFilename, ErrorName)
                                    NotifyStatus("   " & ErrorName)
                                End If
                            ElseIf lastpagebarcodes IsNot Nothing AndAlso lastpagebarcodes.ToLower.StartsWith("nobarcodes") Then
                                ErrorName = "No barcode found on first page "


                                ThreadSaveDocSPlitsToDITC(inDocument, newMatchcount, newMatchcount + matchcount - 1, True)

                                RejectFile(inDocument, inDocument.infilename, rejectFilename, ErrorName)
                                ModDB.dbUpdateDocumentStatus(inDocument.GUIID, "QC", ErrorName, 0)
                                NotifyStatus("   File Rejected:" & ErrorName)
                            ElseIf ThreadSaveDocSPlitsToDITC(inDocument, newMatchcount, newMatchcount + matchcount - 1, False, newid) = True Then
                                Thread.Sleep(300)
                                If MiningProps(_ThreadId).TextMining Then
                                    ModDB.dbUpdateDocumentOCRMining(newid, pageRegexresults, confResults, FileRenameString, FolderString)
                                ElseIf MiningProps(_ThreadId).BarcodeMining Then
                                    ModDB.dbUpdateDocumentBarMining(newid, lastpagebarcodes, confResults, FileRenameString, FolderString)
                                End If


                            End If
                            Thread.Sleep(300)

                        End If
                    End If
                    ' The current page becomes the start of the next document, and its values
                    ' become the reference for SplitOnCommon.
                    matchcount = 1
                    newMatchcount = iPage
                    lastpagebarcodes = threadPages(iPage).Barcodes
                    pageRegexresults = threadPages(iPage).RegexFields
                    MatchFound = True
                    firstbarcodes = ParseString
                End If

            Next
            ' The last open document is saved after the loop. If no page ever started a document,
            ' newMatchcount stays 1 and matchcount equals the page count, so the whole batch is
            ' saved as one document.
            oCurItem = threadPages(newMatchcount)
            confResults = threadPages(newMatchcount).Confidence

            If matchcount > 0 Then
                'PAges found so save them to DB

                Dim newid As String
                newid = System.Guid.NewGuid().ToString
                localpath = Temp_Path() & newid & ".pdf"
                PageErrorSummary = ""
                If ThreadSaveDocSPlitsToDITC(inDocument, newMatchcount, newMatchcount + matchcount - 1, False, newid) = True Then
                    Thread.Sleep(300)
                    ' Unlike in the loop, text and barcode values are both written here when both
                    ' mining types are on.
                    If MiningProps(_ThreadId).TextMining Then
                        pageRegexresults = threadPages(newMatchcount).RegexResults
                        ModDB.dbUpdateDocumentOCRMining(newid, pageRegexresults, confResults, FileRenameString, FolderString)
                    End If
                    If MiningProps(_ThreadId).BarcodeMining Then
                        pageRegexresults = threadPages(newMatchcount).Barcodes
                        ModDB.dbUpdateDocumentBarMining(newid, pageRegexresults, confResults, FileRenameString, FolderString)
                    End If
                End If

                Thread.Sleep(300)
            End If

            Return True
        Catch ex As Exception
            WriteThreadLog("   SplitandSave error: " & ex.Message, 1)
            Return False
        End Try
    End Function

End Class
