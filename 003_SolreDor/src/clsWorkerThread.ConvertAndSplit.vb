Imports System.IO
Imports GdPicture14
Imports System.Net.Mail
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading
Imports Newtonsoft.Json.Linq
Partial Public Class clsWorkerThread

    ''' <summary>
    ''' Renders or extracts each PDF page, enhances it per this thread's document type and writes
    ''' all pages to one multi-page TIFF at ImageFile. A non-PDF source uses the item's PDFFile.
    ''' Returns pagecount once every page is written. Returns 0 when no file is given, the PDF
    ''' cannot be opened, a page cannot be rendered or written, or an exception is caught, and
    ''' strException then holds the error text.
    ''' </summary>
    Public Function ConvertPDF2TIF(ByRef oGdPDF As GdPicture14.GdPicturePDF, ByRef inDocItem As BatchItems, iscolor As Boolean, Progressbar As ProgressBar, pagelabel As Label, ByRef strDocType As String, ByRef strException As String) As Integer
        Try
            Dim pagecount As Integer
            Dim docfile As String = inDocItem.sourcefile
            If Path.GetExtension(inDocItem.sourcefile).ToLower <> ".pdf" Then
                docfile = inDocItem.PDFFile
            End If
            If docfile <> "" Then
                Using _gdPicture As GdPictureImaging = New GdPictureImaging()
                Dim pdfpath As String = inDocItem.ImageFile
                Dim ImageId As Integer
                Dim pdfpageNumber As Integer
                Dim totalpixels As Single
                Dim blankpixels As Single
                Dim blankPagePercent As Single
                Dim AllImageID As Integer
                Dim whiteImage As Integer
                Dim status As GdPictureStatus = GdPictureStatus.OK
                Dim Compression As GdPicture14.TiffCompression
                WriteThreadLog("ConvertPDF2TIF:", 3)
                ' CCITT Group 4 holds only 1-bit images, so whenever colour or greyscale output is
                ' possible the pages are stored as JPEG instead.
                If iscolor = True Or _PDFGreyscale = True Or _PDFColor = True Then
                    Compression = TiffCompression.TiffCompressionJPEG
                Else
                    Compression = TiffCompression.TiffCompressionCCITT4
                End If
                If oGdPDF.LoadFromFile(docfile) = GdPictureStatus.OK Then
                    pagecount = oGdPDF.GetPageCount
                    strDocType = GetDocType(oGdPDF)
                    ' Progressbar and pagelabel may be Nothing. The bar is only touched when
                    ' present.
                    If Not IsNothing(Progressbar) Then Progressbar.Maximum = oGdPDF.GetPageCount
                    Dim pagesprocessed As Integer = 0
                    If DocTypePropsArray(_ThreadId).enhanceProps.PerformAdaptiveBinarization = True Then NotifyStatus("   Performing 2D adaptive thresholding threshold=" & DocTypePropsArray(_ThreadId).enhanceProps.AdvThreshold.ToString & " ,Sensitivity=" & DocTypePropsArray(_ThreadId).enhanceProps.AdvSensitivity.ToString & " ,Kernel=" & DocTypePropsArray(_ThreadId).enhanceProps.AdvSmoothKernel.ToString)
                    ' Region and OCR settings are applied once here and are used by the
                    ' orientation check on every page.
                    SetGDROIFull()
                    SetOcrParameters("ABCDEFGHIJKLMNOPQRSTUVWXYZ1234567890.")
                    ' Pages are 1-based and threadPages is indexed by page number, so it needs an
                    ' entry for every page up to pagecount.
                    For pdfpageNumber = 1 To pagecount
                        ' After a failed render or save the remaining pages are skipped, but the
                        ' loop still runs, so pagesprocessed falls short and the page-count check
                        ' after the loop reports it.
                        If status = GdPictureStatus.OK Then
                            oGdPDF.SelectPage(pdfpageNumber)
                            NotifyProgress("PDF2TIF" & Chr(13) & Chr(10) & " page:" & pdfpageNumber.ToString)
                            If Not IsNothing(Progressbar) Then Progressbar.Value = pdfpageNumber
                            ' DoEvents lets the form repaint progress between pages.
                            Application.DoEvents()
                            If _extractimages Then
                                If oGdPDF.GetPageImageCount > 1 Then NotifyStatus("Warning: More than 1 image found on page " & pdfpageNumber.ToString)
                                ' With image extraction on, image 1 of the page is taken as stored
                                ' instead of rendering at RenderDPI.
                                ImageId = oGdPDF.ExtractPageImage(1)
                            Else
                                ImageId = oGdPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True)
                            End If
                            If DocTypePropsArray(_ThreadId).enhanceProps.PerformAdaptiveBinarization = True Then
                                ' AdvSensitivity is held as a percentage and passed as a fraction:
                                ' 35 becomes 0.35.
                                _gdPicture.ConvertTo1BppSauvola(ImageId, DocTypePropsArray(_ThreadId).enhanceProps.AdvSensitivity / 100, DocTypePropsArray(_ThreadId).enhanceProps.AdvThreshold, DocTypePropsArray(_ThreadId).enhanceProps.AdvSmoothKernel)
                            Else
                                If _PDFGreyscale Then
                                    _gdPicture.ConvertTo8BppGrayScale(ImageId)
                                Else
                                    If _PDFColor = False Then
                                        _gdPicture.ConvertTo1BppAT(ImageId)
                                    End If
                                End If
                            End If
                            If DocTypePropsArray(_ThreadId).enhanceProps.RemoveSpeckles Then _gdPicture.FxBitonalDespeckleAdvanced(ImageId, DespeckleType.DespeckleDotsUsingConnectedComponents, DocTypePropsArray(_ThreadId).enhanceProps.DespeckleStrength)
                            If DocTypePropsArray(_ThreadId).enhanceProps.StraightenPage Then _gdPicture.AutoDeskew(ImageId)
                            If DocTypePropsArray(_ThreadId).enhanceProps.AutoCrop = True Then
                                ' Black borders are cropped first, so the white margin they
                                ' enclosed can then be removed by the white crop.
                                _gdPicture.CropBlackBorders(ImageId, 75, 1)
                                _gdPicture.CropWhiteBorders(ImageId, 99)
                            End If
                            If DocTypePropsArray(_ThreadId).enhanceProps.AutoRotate Then
                                Dim width As Integer
                                Dim Height As Integer
                                Dim angle As Integer = 0

                                width = GDImaging.GetWidth(ImageId)
                                Height = GDImaging.GetHeight(ImageId)
                                ' Orientation is read from a clone in this thread's document slot,
                                ' so the page image is untouched until a rotation is chosen. The
                                ' slot is discarded and closed after use.
                                _document(_ThreadId).ImageId = _gdPictureImaging(_ThreadId).CreateClonedGdPictureImageArea(ImageId, 0, 0, width, Height)
                                _gdPictureOcr(_ThreadId).SetImage(_document(_ThreadId).ImageId)
                                If _gdPictureOcr(_ThreadId).GetStat = GdPictureStatus.OK Then angle = _gdPictureOcr(_ThreadId).GetOrientation()
                                ' The OCR engine reports how far the page is turned, and rotating
                                ' by the complement brings it upright: 90 maps to Rotate270 and
                                ' 270 to Rotate90.
                                If angle = 90 Then
                                    GDImaging.Rotate(ImageId, RotateFlipType.Rotate270FlipNone)
                                    NotifyStatus("   Rotated page " & pdfpageNumber.ToString & " 90 degrees")
                                ElseIf angle = 180 Then
                                    GDImaging.Rotate(ImageId, RotateFlipType.Rotate180FlipNone)
                                    NotifyStatus("   Rotated page " & pdfpageNumber.ToString & " 180 degrees")
                                ElseIf angle = 270 Then
                                    GDImaging.Rotate(ImageId, RotateFlipType.Rotate90FlipNone)
                                    NotifyStatus("   Rotated Page " & pdfpageNumber.ToString & " 270 degrees")
                                End If
                                ' The detected angle is stored, not the rotation applied. It is 0
                                ' when detection failed or the page is upright.
                                threadPages(pdfpageNumber).RotationAngle = angle
                                _document(_ThreadId).DiscardOcrResult()
                                _document(_ThreadId).Close()
                            Else
                                threadPages(pdfpageNumber).RotationAngle = 0
                            End If
                            If DocTypePropsArray(_ThreadId).enhanceProps.RemoveBlankPages Then
                                ' Colour and greyscale pages are scored on a bitonal clone,
                                ' because counting exact White and Black covers every pixel only
                                ' once the image has two colours.
                                If DocTypePropsArray(_ThreadId).PDFColor Or DocTypePropsArray(_ThreadId).PDFGreyscale Then
                                    whiteImage = _gdPicture.CreateClonedGdPictureImage(ImageId)
                                    _gdPicture.ConvertTo1BppSauvola(whiteImage, 0.35)
                                    blankpixels = _gdPicture.CountColor(whiteImage, Color.White)
                                    totalpixels = _gdPicture.CountColor(whiteImage, Color.Black)
                                Else
                                    blankpixels = _gdPicture.CountColor(ImageId, Color.White)
                                    totalpixels = _gdPicture.CountColor(ImageId, Color.Black)
                                End If
                                If totalpixels <= 0 Then totalpixels = 1
                                If blankpixels <= 0 Then blankpixels = 1
                                ' Share of white pixels left after subtracting black ones,
                                ' relative to white. Example: 980,000 white and 20,000 black give
                                ' (980,000 - 20,000) / 980,000 ≈ 0.98; more ink drives it lower.
                                blankPagePercent = (blankpixels - totalpixels) / blankpixels
                                threadPages(pdfpageNumber).BlankRatio = blankPagePercent
                            Else
                                ' With blank scoring off, every page is given ratio 1.
                                threadPages(pdfpageNumber).BlankRatio = 1
                            End If
                            pagesprocessed += 1
                            ' An image id of 0 marks a render failure. Its status is kept so that
                            ' later pages are skipped.
                            If ImageId = 0 Then
                                status = oGdPDF.GetStat
                                NotifyError("Error: PDF rendering on page " & pdfpageNumber.ToString & " failed. " & status.ToString)
                            End If

                            If CurrentUser.Authorized = False Then
                                Dim tempcolor As Integer = 10234
                                Dim trialStyle As FontStyle = FontStyle.Bold
                                Dim r As GdPictureStatus = _gdPicture.DrawText(ImageId, "EldaDor Trial", 50, 100, 50, trialStyle, Color.Red, "Arial")
                                Dim pageheight As Integer = _gdPicture.GetHeight(ImageId) - 150
                                r = _gdPicture.DrawText(ImageId, "EldaDor Trial", 50, pageheight, 50, trialStyle, Color.Red, "Arial")
                            End If
                            ' The first page's image becomes the multi-page handle and later pages
                            ' are appended to it, so it must stay alive until
                            ' TiffCloseMultiPageFile below. Each appended page is released at
                            ' once.
                            If pdfpageNumber = 1 Then
                                AllImageID = ImageId
                                status = _gdPicture.TiffSaveAsMultiPageFile(AllImageID, pdfpath, Compression)
                                _gdPicture.ReleaseGdPictureImage(whiteImage) ' Release white image memory.
                            Else
                                status = _gdPicture.TiffAddToMultiPageFile(AllImageID, ImageId)
                                Thread.Sleep(_sleepWait)
                                _gdPicture.ReleaseGdPictureImage(ImageId) ' Release image memory.
                                _gdPicture.ReleaseGdPictureImage(whiteImage) ' Release white image memory.
                            End If
                        End If
                    Next pdfpageNumber
                    If Not IsNothing(Progressbar) Then Progressbar.Value = 0
                    ' The multi-page file is closed before the handle image it was opened from is
                    ' released.
                    _gdPicture.TiffCloseMultiPageFile(AllImageID)
                    _gdPicture.ReleaseGdPictureImage(AllImageID) ' Release page image memory.
                    _gdPicture.ReleaseGdPictureImage(whiteImage) ' Release page image memory.
                    _gdPictureOcr(_ThreadId).ReleaseOCRResults()
                    If pagesprocessed <> pagecount Then
                        NotifyError("   ***Error: PDF Rendering page count " & pagesprocessed.ToString & " does not match inbound page count " & pagecount.ToString)
                        pdfpath = ""
                    End If
                    If status = GdPictureStatus.OK Then
                        oGdPDF.CloseDocument()
                        Thread.Sleep(_sleepWait)
                        oGdPDF.ClearCachedResources()
                        Return pagecount
                    Else
                        NotifyStatus("  Failed to Convert to PDF" & status.ToString)
                        oGdPDF.CloseDocument()
                        strException = "Failed to Convert to PDF " & status.ToString
                        Return 0
                    End If
                Else
                    NotifyStatus("   Can't open PDF file: " & docfile & vbCrLf & " " & oGdPDF.GetStat.ToString)
                    Return 0
                End If
                End Using
            Else
                NotifyStatus("   No File available to convert.")
            End If
            strException = ""
            Return pagecount
        Catch ex As Exception
            NotifyError("ConvertPDF2TIF" & ex.ToString)
            strException = ex.ToString
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Enhances every page of a TIFF into a new CCITT4 file under the temp path, named by the
    ''' item's GUID, and points ImageFile at it. Sauvola thresholding is always applied, and the
    ''' other steps follow the document type's enhance settings. Returns the page count, or 0 when
    ''' the file cannot be opened, a page fails (ImageFile is then left as it was) or an exception
    ''' is caught.
    ''' </summary>
    Public Function EnhanceTIF(ByRef inDocItem As BatchItems, iscolor As Boolean, ByRef strException As String) As Integer
        Try
            Dim pagecount As Integer
            Dim sourcefile As String = inDocItem.sourcefile
            If sourcefile <> "" Then
                Using _gdPicture As GdPictureImaging = New GdPictureImaging()
                Dim pdfpath As String = Temp_Path() & inDocItem.GUIID.ToString & ".tif"
                Dim SourceImageId As Integer
                Dim ImageId As Integer
                Dim whiteImage As Integer
                Dim pdfpageNumber As Integer
                Dim totalpixels As Single
                Dim blankpixels As Single
                Dim blankPagePercent As Single
                Dim AllImageId As Integer
                Dim status As GdPictureStatus = GdPictureStatus.OK
                Dim Compression As GdPicture14.TiffCompression
                WriteThreadLog("EnhanceTIF:", 3)
                ' Sauvola thresholding runs on every page below, so the output is always 1-bit and
                ' fits CCITT Group 4.
                Compression = TiffCompression.TiffCompressionCCITT4

                SourceImageId = _gdPicture.CreateGdPictureImageFromFile(sourcefile)
                If _gdPicture.GetStat = GdPictureStatus.OK Then
                    pagecount = _gdPicture.GetPageCount(SourceImageId)
                    Dim pagesprocessed As Integer = 0
                    If DocTypePropsArray(_ThreadId).enhanceProps.PerformAdaptiveBinarization = True Then NotifyStatus("   Performing 2D adaptive thresholding threshold=" & DocTypePropsArray(_ThreadId).enhanceProps.AdvThreshold.ToString & " ,Sensitivity=" & DocTypePropsArray(_ThreadId).enhanceProps.AdvSensitivity.ToString & " ,Kernel=" & DocTypePropsArray(_ThreadId).enhanceProps.AdvSmoothKernel.ToString)
                    For pdfpageNumber = 1 To pagecount
                        If status = GdPictureStatus.OK Then
                            _gdPicture.SelectPage(SourceImageId, pdfpageNumber)
                            ' Each page is worked on as a clone of the selected source page, which
                            ' leaves the loaded source intact for the next SelectPage.
                            ImageId = _gdPicture.CreateClonedGdPictureImage(SourceImageId)
                            NotifyProgress("EnhanceTIF" & Chr(13) & Chr(10) & " page:" & pdfpageNumber.ToString)
                            Application.DoEvents()
                            _gdPicture.ConvertTo1BppSauvola(ImageId, DocTypePropsArray(_ThreadId).enhanceProps.AdvSensitivity / 100, DocTypePropsArray(_ThreadId).enhanceProps.AdvThreshold, DocTypePropsArray(_ThreadId).enhanceProps.AdvSmoothKernel)
                            If DocTypePropsArray(_ThreadId).enhanceProps.RemoveSpeckles Then _gdPicture.FxBitonalDespeckleAdvanced(ImageId, DespeckleType.DespeckleDotsUsingConnectedComponents, DocTypePropsArray(_ThreadId).enhanceProps.DespeckleStrength)
                            If DocTypePropsArray(_ThreadId).enhanceProps.StraightenPage Then _gdPicture.AutoDeskew(ImageId)
                            If DocTypePropsArray(_ThreadId).enhanceProps.AutoCrop = True Then
                                _gdPicture.CropBlackBorders(ImageId, 75, 1)
                                _gdPicture.CropWhiteBorders(ImageId, 99)
                            End If
                            If DocTypePropsArray(_ThreadId).enhanceProps.AutoRotate Then

                                Dim width As Integer
                                Dim Height As Integer
                                Dim angle As Integer = 0
                                SetGDROIFull()
                                SetOcrParameters("ABCDEFGHIJKLMNOPQRSTUVWXYZ1234567890.")
                                width = GDImaging.GetWidth(ImageId)
                                Height = GDImaging.GetHeight(ImageId)
                                ' Here orientation is read from the page image itself rather than
                                ' from a clone.
                                _document(_ThreadId).ImageId = ImageId
                                _gdPictureOcr(_ThreadId).SetImage(_document(_ThreadId).ImageId)
                                If _gdPictureOcr(_ThreadId).GetStat = GdPictureStatus.OK Then angle = _gdPictureOcr(_ThreadId).GetOrientation()
                                If angle = 90 Then
                                    GDImaging.Rotate(ImageId, RotateFlipType.Rotate270FlipNone)
                                    NotifyStatus("   Rotated page " & pdfpageNumber.ToString & " 90 degrees")
                                ElseIf angle = 180 Then
                                    GDImaging.Rotate(ImageId, RotateFlipType.Rotate180FlipNone)
                                    NotifyStatus("   Rotated page " & pdfpageNumber.ToString & " 180 degrees")
                                ElseIf angle = 270 Then
                                    GDImaging.Rotate(ImageId, RotateFlipType.Rotate90FlipNone)
                                    NotifyStatus("   Rotated Page " & pdfpageNumber.ToString & " 270 degrees")
                                End If
                                threadPages(pdfpageNumber).RotationAngle = angle
                                _document(_ThreadId).DiscardOcrResult()
                                _document(_ThreadId).Close()
                            Else
                                threadPages(pdfpageNumber).RotationAngle = 0
                            End If
                            If DocTypePropsArray(_ThreadId).enhanceProps.RemoveBlankPages Then
                                If DocTypePropsArray(_ThreadId).PDFColor Or DocTypePropsArray(_ThreadId).PDFGreyscale Then
                                    whiteImage = _gdPicture.CreateClonedGdPictureImage(ImageId)
                                    _gdPicture.ConvertTo1BppSauvola(whiteImage, 0.35)
                                    blankpixels = _gdPicture.CountColor(whiteImage, Color.White)
                                    totalpixels = _gdPicture.CountColor(whiteImage, Color.Black)
                                Else
                                    blankpixels = _gdPicture.CountColor(ImageId, Color.White)
                                    totalpixels = _gdPicture.CountColor(ImageId, Color.Black)
                                End If
                                If totalpixels <= 0 Then totalpixels = 1
                                If blankpixels <= 0 Then blankpixels = 1
                                blankPagePercent = (blankpixels - totalpixels) / blankpixels
                                threadPages(pdfpageNumber).BlankRatio = blankPagePercent
                            Else
                                threadPages(pdfpageNumber).BlankRatio = 1
                            End If
                            pagesprocessed += 1
                            If ImageId = 0 Then
                                status = _gdPicture.GetStat
                                NotifyError("Error: TIF Enhancement on page " & pdfpageNumber.ToString & " failed. " & status.ToString)
                            End If
                            If pdfpageNumber = 1 Then
                                AllImageId = ImageId
                                status = _gdPicture.TiffSaveAsMultiPageFile(AllImageId, pdfpath, Compression)
                                _gdPicture.ReleaseGdPictureImage(whiteImage) ' Release white image memory.
                            Else
                                status = _gdPicture.TiffAddToMultiPageFile(AllImageId, ImageId)
                                Thread.Sleep(_sleepWait)
                                _gdPicture.ReleaseGdPictureImage(ImageId) ' Release image memory.
                                _gdPicture.ReleaseGdPictureImage(whiteImage) ' Release white image memory.
                            End If
                        End If
                    Next pdfpageNumber
                    _gdPicture.TiffCloseMultiPageFile(AllImageId)
                    _gdPicture.ReleaseGdPictureImage(ImageId)
                    _gdPicture.ReleaseGdPictureImage(whiteImage) ' Release white image memory.
                    _gdPicture.ReleaseGdPictureImage(AllImageId) ' Release page image memory.
                    _gdPicture.ReleaseGdPictureImage(SourceImageId)
                    If pagesprocessed <> pagecount Then
                        NotifyError("   ***Error: PDF Rendering page count " & pagesprocessed.ToString & " does not match inbound page count " & pagecount.ToString)
                        pdfpath = ""
                    End If
                    If status <> GdPictureStatus.OK Or pdfpath = "" Then
                        NotifyStatus("   Failed to Enhance TIF " & status.ToString)
                        strException = "Failed to Enhance TIF " & status.ToString
                        Return 0
                    End If
                    inDocItem.ImageFile = pdfpath
                Else
                    NotifyStatus("   Can't open TIF file: " & sourcefile & vbCrLf & " " & _gdPicture.GetStat.ToString)
                    Return 0
                End If
                End Using
            Else
                NotifyStatus("   No File available to Enhance.")
            End If
            strException = ""
            Return pagecount
        Catch ex As Exception
            NotifyError("EnhanceTIF" & ex.ToString)
            strException = ex.ToString
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Inputs are pipe-separated lists. Returns True only when every mandatory OCR confidence and
    ''' the checked barcode confidences reach the threshold. Any exception, such as a list shorter
    ''' than the positions indexed, returns False.
    ''' </summary>
    Private Function chkDocConfidence(ByVal inOCRConfidence As String, ByVal inBarConfidence As String, ByVal inbarResults As String, ConfThreshold As Integer, ByVal inMandatoryZones As String) As Boolean
        Try
            Dim tempTokens(10) As String
            Dim tempConfidence(10) As String
            Dim tempResults(10) As String
            If IsNothing(inBarConfidence) Then inBarConfidence = ""
            If IsNothing(inOCRConfidence) Then inOCRConfidence = ""
            ' Any "no regex" marker fails the document before the other checks run.
            If inOCRConfidence.ToLower.Contains("no regex") Then Return False
            ' A trailing pipe would leave an empty last token after Split. Stripping it keeps
            ' "90|85|" to two tokens.
            If Right(inOCRConfidence, 1) = "|" Then inOCRConfidence = Left$(inOCRConfidence, inOCRConfidence.Length - 1)
            If Right(inBarConfidence, 1) = "|" Then inBarConfidence = Left$(inBarConfidence, inBarConfidence.Length - 1)
            'if we have regex fields - check OCR 
            If MiningProps(_ThreadId).TextMining = True Then
                If inOCRConfidence <> "" Then
                    tempTokens = inOCRConfidence.Split("|")
                    tempConfidence = inOCRConfidence.Split("|")
                    ' Mandatory flags line up by position with the confidence tokens, and "1"
                    ' marks a field that must pass. This list needs at least as many entries as
                    ' there are tokens, or indexing throws and the catch returns False.
                    tempResults = inMandatoryZones.Split("|")
                    For tokenCounter As Integer = 0 To tempTokens.Length - 1
                        If tempResults(tokenCounter) = "1" Then
                            If tempConfidence(tokenCounter).Length = 0 Then Return False
                            If tempTokens.Length >= tokenCounter + 1 Then
                                'if not numeric - can't compare - so dont move
                                If tempConfidence(tokenCounter).Length = 0 Then Return False
                                If IsNumeric(tempTokens(tokenCounter)) Then
                                    ' The string token is converted to a number for the
                                    ' comparison, so "72" against 80 fails. Non-numeric tokens
                                    ' pass.
                                    If tempTokens(tokenCounter) < ConfThreshold Then Return False
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            'if we have bar fields - check it fully  
            If MiningProps(_ThreadId).BarcodeMining = True And inBarConfidence <> "" Then
                tempTokens = inBarConfidence.Split("|")
                tempConfidence = inbarResults.Split("|")
                ' At most the first three barcode tokens are checked, each one that is there:
                ' with "9|8" both are compared.
                For tokenCounter As Integer = 0 To 2
                    If tempTokens.Length > tokenCounter Then
                        ' Here the list stands for barcode results. An empty result at the same
                        ' position fails the document.
                        If tempConfidence(tokenCounter).Length = 0 Then Return False
                        If IsNumeric(tempTokens(tokenCounter)) Then
                            ' Barcode confidences are compared against a twentieth of the
                            ' threshold, so a threshold of 80 needs at least 4.
                            If tempTokens(tokenCounter) < ConfThreshold / 20 Then Return False
                        End If
                    End If
                Next
            End If
            'if we made it to here its ok
            Return True
        Catch ex As Exception
            NotifyError("    chkDocConfidence:" & ex.Message)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Walks the pages in order and groups consecutive pages into split documents by barcode or
    ''' regex value. Each group is saved through SaveDocSPlits and its mining values are recorded
    ''' under a new GUID. Returns False when the first page carries fewer values than expected with
    ''' FindMultiple set, or when an exception is caught.
    ''' </summary>
    Public Function SplitandRelease(ByRef inDocument As BatchItems, InemailID As String) As Boolean
        Dim splitdocs As Boolean = False
        Try
            Dim outfilename As String = ""
            Dim OriginalFilename As String = ""
            Dim barcodes As String = ""
            Dim CommonRegex As String = ""
            Dim zone As String = ""
            Dim regexmined As Boolean = False
            Dim pagecount As Integer = 0
            Dim startpos As Integer = 1
            Dim regexresults As String = ""
            Dim barresults As String = ""
            Dim barTypes As String = ""
            Dim barconfidence As String
            Dim docguid As String = inDocument.GUIID
            Dim newguiid As String
            Dim result As Boolean
            Dim totalpagecount As Integer = inDocument.PageCount
            Dim releasefile As String = inDocument.PDFFile
            Dim docProfileName As String = inDocument.ProfileName
            Dim docrow As Integer
            Dim renamestring As String = MiningProps(_ThreadId).FileRenameString
            Dim FolderString As String = MiningProps(_ThreadId).FolderString
            Dim RelCount As Integer = 1
            WriteThreadLog("   SplitandRelease:", 3)
            barcodes = ""
            dbUpdateDocumentStatus(docguid, "Completed", "Storing Splits", 0)
            outfilename = Batch_Path() & "\" & Path.GetFileName(outfilename)
            regexmined = False
            pagecount = 0
            startpos = 1
            regexresults = ""
            barresults = ""
            barTypes = ""
            zone = ""
            NotifyStatus("   Storing Release Split Documents")
            For docrow = 1 To totalpagecount
                FolderString = MiningProps(_ThreadId).FolderString
                renamestring = MiningProps(_ThreadId).FileRenameString
                System.Windows.Forms.Application.DoEvents()
                zone = ""
                If MiningProps(_ThreadId).BarcodeMining Then
                    If Not IsNothing(threadPages(docrow).Barcodes) Then zone = threadPages(docrow).Barcodes
                    barconfidence = threadPages(docrow).Confidence
                ElseIf MiningProps(_ThreadId).TextMining Then
                    zone = threadPages(docrow).RegexResults
                    barconfidence = threadPages(docrow).Confidence
                    ' A zone of only pipes holds no values, so it is treated as empty and the page
                    ' joins the current group.
                    If zone = "|" Then zone = ""
                    If zone = "||" Then zone = ""
                End If
                RelCount = 0
                ' Split always yields at least one element, so RelCount is 1 even for an empty
                ' zone.
                Dim opdfzone() As String = zone.Split("|")
                RelCount = opdfzone.Length
                ' Only the first page is checked against ExpectedBarcodeCount.
                If docrow = 1 And RelCount < DocTypePropsArray(_ThreadId).ExpectedBarcodeCount And DocTypePropsArray(_ThreadId).FindMultiple = True Then
                    'Bad data
                    Return False
                End If
                Dim condsplitdone As Boolean = False
                If MiningProps(_ThreadId).BarcodeMining Then
                    ' This rewrites the thread's document-type settings, so the "|" replacement
                    ' stays in effect for later documents on the same thread.
                    If DocTypePropsArray(_ThreadId).BarDelimiter = DocTypePropsArray(_ThreadId).SplitOnCOntainingString Then DocTypePropsArray(_ThreadId).SplitOnCOntainingString = "|"
                    If DocTypePropsArray(_ThreadId).SplitIfContains = True And InStr(zone.ToLower, Trim(DocTypePropsArray(_ThreadId).SplitOnCOntainingString).ToLower, CompareMethod.Text) > 0 Then
                        condsplitdone = True
                    End If
                End If
                If DocTypePropsArray(_ThreadId).SplitIfContains = True And DocTypePropsArray(_ThreadId).RegexPattern <> "" Then
                    ' With a regex, the zone is reduced to its match before the comparisons below.
                    ' The split condition counts as met whatever the match.
                    zone = GetRegexExpression(DocTypePropsArray(_ThreadId).RegexPattern, zone)
                    condsplitdone = True
                End If
                ' Each branch below adds the page to the current group. A page that reaches the
                ' final Else marks a split point.
                If zone = "" And DocTypePropsArray(_ThreadId).SplitEveryN = False Then
                    pagecount += 1
                ElseIf zone = CommonRegex And DocTypePropsArray(_ThreadId).SplitOnCommon = False Then
                    pagecount += 1
                ElseIf DocTypePropsArray(_ThreadId).SplitIfContains = True And condsplitdone = False Then
                    pagecount += 1
                ElseIf DocTypePropsArray(_ThreadId).CoverPage = True And pagecount = 0 And threadPages(2).Barcodes = "" Then
                    pagecount += 1
                    regexmined = True
                    threadPages(1).Barcodes &= "|" & Path.GetFileNameWithoutExtension(inDocument.OriginalPDFFile)
                Else
                    If regexmined = True Or pagecount > 0 Then
                        Dim rest As Boolean
                        ' With CoverPage set, a pending group of exactly one page is not saved on
                        ' its own.
                        If pagecount > 0 And Not (DocTypePropsArray(_ThreadId).CoverPage = True And pagecount = 1) Then
                            If DocTypePropsArray(_ThreadId).SplitEveryN = True And splitdocs = True Then
                                barTypes = threadPages(1).BarcodeType
                                barconfidence = threadPages(1).Confidence
                                barresults = threadPages(1).RegexResults
                                barcodes = threadPages(1).Barcodes
                            Else
                                barTypes = threadPages(startpos).BarcodeType
                                barconfidence = threadPages(startpos).Confidence
                                barresults = threadPages(startpos).RegexResults
                                barcodes = threadPages(startpos).Barcodes
                            End If
                            ' Each saved group gets a new GUID, which keys its mining update.
                            newguiid = System.Guid.NewGuid.ToString
                            outfilename = Temp_Path() & "\" & newguiid & ".pdf"
                            Dim rejectfilename As String = ""
                            Dim errorstring As String = ""
                            If MiningProps(_ThreadId).BarcodeMining Then
                                ' With SplitEveryN, a group whose first page has no barcode is
                                ' saved with the reject flag and then rejected.
                                If barcodes = "" And DocTypePropsArray(_ThreadId).SplitEveryN = True And pagecount >= DocTypePropsArray(_ThreadId).SplitCount Then
                                    rest = SaveDocSPlits(inDocument, startpos, startpos + pagecount - 1, True)
                                    If rest = True Then
                                        If pagecount = 1 Then
                                            errorstring = "No barcodes found on page " & startpos.ToString & " when expected every page."
                                        Else
                                            errorstring = "No barcodes found on page " & startpos.ToString & " when expected every " & pagecount.ToString & " pages."
                                        End If
                                        RejectFile(inDocument, outfilename, rejectfilename, errorstring)
                                        NotifyStatus("   " & errorstring)
                                    End If
                                Else
                                    ' A "nobarcodes" prefix marks a group with no barcode on its
                                    ' first page. The range is saved with the reject flag and the
                                    ' source document is sent to QC.
                                    If Not IsNothing(barcodes) AndAlso barcodes.ToLower.StartsWith("nobarcodes") Then
                                        'reject
                                        errorstring = "No barcode found on first page "
                                        rest = SaveDocSPlits(inDocument, startpos, startpos + pagecount - 1, True)

                                        RejectFile(inDocument, inDocument.infilename, rejectfilename, errorstring)
                                        dbUpdateDocumentStatus(inDocument.GUIID, "QC", errorstring, 0)
                                        NotifyStatus("   File Rejected:" & errorstring)
                                    Else
                                        'Save 
                                        rest = SaveDocSPlits(inDocument, startpos, startpos + pagecount - 1, False, newguiid)
                                        If rest = True Then
                                            System.Threading.Thread.Sleep(300)
                                            If MiningProps(_ThreadId).TextMining Then
                                                dbUpdateDocumentOCRMining(newguiid, barresults, barconfidence, renamestring, FolderString)
                                            ElseIf MiningProps(_ThreadId).BarcodeMining Then
                                                dbUpdateDocumentBarMining(newguiid, barcodes, barconfidence, renamestring, FolderString)
                                            End If
                                        End If
                                    End If
                                End If
                            ElseIf MiningProps(_ThreadId).TextMining Then
                                rest = SaveDocSPlits(inDocument, startpos, startpos + pagecount - 1, False, newguiid)
                                If rest = True Then
                                    System.Threading.Thread.Sleep(300)
                                    If MiningProps(_ThreadId).TextMining Then
                                        dbUpdateDocumentOCRMining(newguiid, barresults, barconfidence, renamestring, FolderString)
                                    ElseIf MiningProps(_ThreadId).BarcodeMining Then
                                        dbUpdateDocumentBarMining(newguiid, barcodes, barconfidence, renamestring, FolderString)
                                    End If
                                End If
                            End If
                            System.Threading.Thread.Sleep(300)
                        End If
                    End If
                        ' The current page opens a new group, and its zone becomes the common
                        ' value compared against the pages that follow.
                        pagecount = 1
                        startpos = docrow
                        barcodes = threadPages(docrow).Barcodes
                        barresults = threadPages(docrow).RegexFields
                        regexmined = True
                        CommonRegex = zone
                End If
            Next
            ' The last group is still open after the loop and is saved here, from startpos to the
            ' final page.
            barTypes = threadPages(startpos).BarcodeType
            barconfidence = threadPages(startpos).Confidence
            If pagecount > 0 Then
                newguiid = System.Guid.NewGuid.ToString
                outfilename = Temp_Path() & newguiid & ".pdf"
                result = SaveDocSPlits(inDocument, startpos, startpos + pagecount - 1, False, newguiid)
                If result = True Then
                    System.Threading.Thread.Sleep(300)
                    ' Unlike inside the loop, both updates run here when both mining modes are on.
                    If MiningProps(_ThreadId).TextMining Then
                        barresults = threadPages(startpos).RegexResults
                        dbUpdateDocumentOCRMining(newguiid, barresults, barconfidence, renamestring, FolderString)
                    End If
                    If MiningProps(_ThreadId).BarcodeMining Then
                        barresults = threadPages(startpos).Barcodes
                        dbUpdateDocumentBarMining(newguiid, barresults, barconfidence, renamestring, FolderString)
                    End If
                End If
                System.Threading.Thread.Sleep(300)
            End If
            Return True

        Catch ex As Exception
            WriteThreadLog("   SplitandSave error: " & ex.Message, 1)
        End Try
        Return False
    End Function

End Class
