Imports System.Data.SqlClient


Imports GdPicture14
Imports DevComponents.DotNetBar
Imports System.ComponentModel.ByteConverter
Imports System.Threading.Thread
Imports System.ComponentModel
Imports System.Xml.XPath
Imports nsoftware.CloudStorage

Partial Public Class clsWorkerThread






#Region "OCRPages"

#Region "Nicom OCR"

    ''' <summary>
    ''' Returns False on a load failure, an OCR or save error code, or any exception.
    ''' </summary>
    Function OCRNicom(ByVal inFile As String, ByVal OutputFilePath As String) As Boolean
        Dim i As Integer

        InitializeNicomSoft()
        If NsOCR Is Nothing Then
            WriteThreadLog("Error creating OCR engine", 1)
            Return False
        End If
        i = NsOCR.Img_LoadFile(ImgObj, inFile)

        If i <> 0 Then
            WriteThreadLog("Error loading image file into OCR engine", 1)
            NsOCR.Img_Unload(ImgObj)
            Return False
        End If

        NsOCR.Img_DeleteAllBlocks(ImgObj)
        LoadNicomOptions()

        Try

            i = NsOCR.Img_GetPageCount(ImgObj)

            ' Any server object left from an earlier call is destroyed before a new one is
            ' created.
            If SvrObj <> Nothing Then NsOCR.Svr_Destroy(SvrObj)

            i = NsOCR.Svr_Create(CfgObj, 1, SvrObj)

            Dim frmOCR As New frmProcessing
            frmOCR.OCRmode = 1


            i = NsOCR.Ocr_ProcessPages(ImgObj, SvrObj, 0, -1, 0, 1)
            ' ShowDialog blocks until the processing form closes. The result checked next comes
            ' from frmOCR.res, which replaces the value returned by Ocr_ProcessPages.
            frmOCR.ShowDialog()

            ' Codes above &H70000000 are treated as errors. This one is only logged, because the
            ' code that decides the outcome is read from the form below.
            If i > &H70000000 Then
                WriteThreadLog("Img_OCR" & i.ToString, 1)
            End If

            i = frmOCR.res
            frmOCR.Dispose()

            If i > &H70000000 Then
                WriteThreadLog("Svr_SaveToFile" & i.ToString, 1)
                NsOCR.Img_Unload(ImgObj)
                Return False
            End If


            ' Id &H4 gets the output name without extension, so "C:\Out\Batch1.pdf" gives
            ' "Batch1".
            NsOCR.Svr_SetDocumentInfo(SvrObj, &H4, System.IO.Path.GetFileNameWithoutExtension(OutputFilePath))
            NsOCR.Svr_SetDocumentInfo(SvrObj, &H3, "LanmeRix")
            NsOCR.Svr_SetDocumentInfo(SvrObj, &H2, "ImageRamp Batch")


            ' Svr_SaveToFile writes into this folder, so the folder must exist first.
            If Not System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(OutputFilePath)) Then _
                System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(OutputFilePath))

            If _AppendToExisting Then

                If System.IO.File.Exists(OutputFilePath) Then
                    ' The fixed temp file is removed before saving, so the merge never picks up an
                    ' earlier run's output. File.Delete does not throw when the file is absent.
                    System.IO.File.Delete(Temp_Path() & "\tempPDF.pdf")
                    i = NsOCR.Svr_SaveToFile(SvrObj, Temp_Path() & "\tempPDF.pdf")

                    MergePDF(OutputFilePath, Temp_Path() & "\tempPDF.pdf")

                Else
                    i = NsOCR.Svr_SaveToFile(SvrObj, OutputFilePath)
                End If
            Else
                i = NsOCR.Svr_SaveToFile(SvrObj, OutputFilePath)
            End If


            ' The image is unloaded before the save result is checked, so it is released on both
            ' outcomes from here on.
            NsOCR.Img_Unload(ImgObj)

            ' This checks the Svr_SaveToFile code, and in append mode it is the code for the temp
            ' save.
            If i > &H70000000 Then
                WriteThreadLog("LanmeRixOCR Save Pages Error " & i.ToString, 1)
                Return False
            End If

            Return True

        Catch ex As Exception
            NsOCR.Img_Unload(ImgObj)
            DBAddException("NicomOSR", "OCRProcessing", "InitializeNicomSoft", ex.Message)
            Return False

        End Try
    End Function

    Sub InitializeNicomSoft()
        Dim i As Integer

        Try
            ' Objects from an earlier call are destroyed and both handles cleared first, so the
            ' block below runs on every call and a new engine and config object are created each time.
            If NsOCR IsNot Nothing Then
                If ImgObj <> Nothing Then NsOCR.Img_Destroy(ImgObj)
                If OcrObj <> Nothing Then NsOCR.Ocr_Destroy(OcrObj)
                If SvrObj <> Nothing Then NsOCR.Svr_Destroy(SvrObj)
                SvrObj = Nothing
                If CfgObj <> Nothing Then NsOCR.Cfg_Destroy(CfgObj)
                NsOCR.Engine_Uninitialize()
            End If
            CfgObj = Nothing
            ImgObj = Nothing

            If CfgObj = Nothing Then
                NsOCR = New NSOCRLib.NSOCR
                NsOCR.Engine_setlicensekey("YOUR-NSOCR-LICENSE-KEY")

                NsOCR.Engine_Initialize()
                NsOCR.Cfg_Create(CfgObj)

                i = NsOCR.Cfg_LoadOptions(CfgObj, "Config.dat")

            End If

            i = NsOCR.ocr_Create(CfgObj, OcrObj)
            ' Creation failures are only logged, and execution continues with whatever handles
            ' were returned.
            If i <> 0 Then
                DBAddException("NicomOSR", "OCRObjects", "InitializeNicomSoft", "Error creating OCR Object")
            End If

            i = NsOCR.Img_Create(OcrObj, ImgObj)
            If i <> 0 Then
                DBAddException("NicomOSR", "OCRObjects", "InitializeNicomSoft", "Error creating Image Object")
            End If

        Catch ex As Exception

            Dim newline As String = vbCrLf
            NsOCR = Nothing

            MessageBox.Show("Cannot create OCR instance. Possible reasons:" & newline & _
            " OCR dll is missing." & newline & _
            " -The OCR dll was not registered with Regsvr32.")

        End Try

    End Sub
#End Region

#Region "Gdpicture OCR"

    Private Sub InitTessOCR()
        WriteThreadLog("   InitTessOCR", 3)
        _gdPictureImaging(_ThreadId) = New GdPicture14.GdPictureImaging
        _gdPictureOcr(_ThreadId) = New GdPicture14.GdPictureOCR
        _document(_ThreadId) = New Ocr.Document(_gdPictureImaging(_ThreadId), _gdPictureOcr(_ThreadId))

        threadGDPDF(_ThreadId) = New GdPicture14.GdPicturePDF
        _gdPictureOcr(_ThreadId).MaxThreadCount = 1
        ' Handlers attach to the new PDF object, so each call wires up only the instance just
        ' created.
        AddHandler threadGDPDF(_ThreadId).OcrPagesProgress, AddressOf OcrPagesProgress
        AddHandler threadGDPDF(_ThreadId).BeforePageOcr, AddressOf BeforePageOcr
        AddHandler threadGDPDF(_ThreadId).OcrPagesDone, AddressOf OcrPagesDone
    End Sub

    Private Sub SetTessLanguages()

        Try
            WriteThreadLog("   SetTessLanguages", 3)
            ' English is always added. A failing AddLanguage ends the list there, because the
            ' exception is swallowed.
            _gdPictureOcr(_ThreadId).AddLanguage(OCRLanguage.English)

            If ModCCP.OCRSettings.isPortuguese Then _gdPictureOcr(_ThreadId).AddLanguage(GdPicture14.OCRLanguage.portuguese)
            If ModCCP.OCRSettings.isDutch Then _gdPictureOcr(_ThreadId).AddLanguage(GdPicture14.OCRLanguage.dutch)
            If ModCCP.OCRSettings.isFrench Then _gdPictureOcr(_ThreadId).AddLanguage(GdPicture14.OCRLanguage.french)
            If ModCCP.OCRSettings.isGerman Then _gdPictureOcr(_ThreadId).AddLanguage(GdPicture14.OCRLanguage.german)
            If ModCCP.OCRSettings.isItalian Then _gdPictureOcr(_ThreadId).AddLanguage(GdPicture14.OCRLanguage.italian)
            If ModCCP.OCRSettings.isSpanish Then _gdPictureOcr(_ThreadId).AddLanguage(GdPicture14.OCRLanguage.spanish)
        Catch ex As Exception

        End Try


    End Sub


    ''' <summary>
    ''' Returns "" on failure or exception. On an engine error ocrConfidence is set to 0 and
    ''' ocrAngle is left unchanged.
    ''' </summary>
    Private Function StartOCR(ByVal imgid As Integer, ByRef inpage As Integer, ByRef ocrConfidence As Single, ByRef ocrAngle As Integer, ByVal OCRChars As String) As String

        Try
            _document(_ThreadId).ImageId = imgid
            ' This is the same call as SetGDROIFull. It clears any region left by SetGDROI from an
            ' earlier read.
            _gdPictureOcr(_ThreadId).SetROI(0, 0, 0, 0)

            SetOcrParameters(OCRChars)

            Dim objTime As New Stopwatch

            Dim result As String = ""
            objTime.Start()

            _document(_ThreadId).OcrResultId = _gdPictureOcr(_ThreadId).RunOCR

            objTime.Stop()


            If _gdPictureOcr(_ThreadId).GetStat = GdPicture14.GdPictureStatus.OK Then
                result = _document(_ThreadId).OCRResult
                ocrAngle = _gdPictureOcr(_ThreadId).GetOrientation
                ocrConfidence = _gdPictureOcr(_ThreadId).GetAverageWordConfidence(_document(_ThreadId).OcrResultId)
            Else
                result = ""
                ocrConfidence = 0
            End If

            ' The text, orientation and confidence must be read before the result is discarded and
            ' the document closed.
            _document(_ThreadId).DiscardOcrResult()

            _document(_ThreadId).Close()

            If IsNothing(result) Then Return ""

            ' Each check below removes only one leading character, so order matters. For vbCrLf &
            ' "ABC", the vbCrLf check drops only the carriage return, and the vbLf check then
            ' drops the line feed, giving "ABC". For "-_X", the underscore check misses, the dash
            ' is removed, and "_X" is kept.
            result = PrepareOCRString(result)
            If result.Length > 0 Then
                If result.StartsWith("_") Then result = Microsoft.VisualBasic.Right(result, result.Length - 1)
                If result.StartsWith("-") Then result = Microsoft.VisualBasic.Right(result, result.Length - 1)
                If result.StartsWith(vbCrLf) Then result = Microsoft.VisualBasic.Right(result, result.Length - 1)
                If result.StartsWith(vbLf) Then result = Microsoft.VisualBasic.Right(result, result.Length - 1)
                result = Trim(result)

            End If


            Return result

        Catch ex As Exception
            Return ""
        End Try

    End Function


    Private Function GDTessOCRPages(ByVal inGDPicture As GdPicture14.GdPicturePDF, ByRef strException As String) As Boolean

        Dim _StartTime As DateTime
        Dim _SumTime As System.TimeSpan

        Try

            If (ModCCP.OCRSettings.OCRMode.ToLower.Contains("tess") Or ModCCP.OCRSettings.OCRMode.ToLower.Contains("dual")) Then
                NotifyStatus("   OCRing this document using Google Tesseract")
            Else
                NotifyStatus("   OCRing this document using LanmeRix OCR")
            End If

            NotifyProgress("OCRing")



            _StartTime = DateTime.Now

            ' "*" asks for all pages. ModCCP.App_Path must end with a path separator, because
            ' "ocr" is appended directly.
            inGDPicture.OcrPages("*", 1, "eng", ModCCP.App_Path & "ocr", "", IRSession.RenderDPI)
            _SumTime = DateTime.Now - _StartTime
            ' Whole minutes include the hours, so a run of 1 h 2 min 5 s reports "62 minutes, 5 secs".
            NotifyStatus("   OCRing completed in " & Math.Floor(_SumTime.TotalMinutes).ToString & " minutes, " & _SumTime.Seconds.ToString & " secs")

            Return True

        Catch ex As Exception
            strException = ex.Message
            Return False
        End Try

    End Function

    Private Sub BeforePageOcr(ByVal pageNo As Integer, ByRef cancel As Boolean)

    End Sub
    Private Sub OcrPagesProgress(ByVal status As GdPicture14.GdPictureStatus, ByVal pageNo As Integer, ByVal processed As Integer, ByVal count As Integer, ByRef cancel As Boolean)

        If (ModCCP.OCRSettings.OCRMode.ToLower.Contains("tess") Or ModCCP.OCRSettings.OCRMode.ToLower.Contains("dual")) Then
            NotifyProgress("OCRing" & vbCrLf & "Page " & processed.ToString & " of " & count.ToString)
        Else
            NotifyProgress("dOCRing" & vbCrLf & "Page " & processed.ToString & " of " & count.ToString)
        End If



        ' Setting _cancellationPending stops later failing pages from asking again once the user
        ' chooses to cancel. Answering No leaves it False, so the next error prompts again.
        If status <> GdPicture14.GdPictureStatus.OK And _cancellationPending = False Then
            If MessageBox.Show(String.Format("An error occured on page {0}. Do you want to cancel the process? Status: {1}", pageNo, status.ToString()), "error", MessageBoxButtons.YesNo, MessageBoxIcon.[Error]) = DialogResult.Yes Then
                cancel = True
                _cancellationPending = True
            End If
        End If
    End Sub

    Private Sub OcrPagesDone(ByVal status As GdPicture14.GdPictureStatus)

        If status = GdPicture14.GdPictureStatus.OK Then
            NotifyProgress("OCR Done")
        Else
            NotifyError("An error occured. Status: " & status.ToString())
        End If

    End Sub


    Private Sub SetOcrParameters(ByVal ocrChars As String)


        _gdPictureOcr(_ThreadId).SetImage(_document(_ThreadId).ImageId)

        'This property permits to indicate to the OCR engine if the image is a standard document or a particular one. DocumentStandard is the default and recommended setting : it combines a quality OCR with a reasonable speed of execution.
        'If you set this property to DocumentEnhanced, engine will run a more precise but slower OCR process. 
        'Following lines will help you to determine which setting to use
        _gdPictureOcr(_ThreadId).Context = OCRContext.DocumentStandard

        'Default=True. This property is only useful if you run OCR on a noisy image. The loaded image seems clean. 
        _gdPictureOcr(_ThreadId).EnableVigorousDespeckle = _OCRDespeckle

        'Default=0,01 - Minimum=0 - Maximum=0,999...    Reduces the penalty applied on non-dictionary words. When this property is set to the default value  0,01  or to higher values (such as 0,1 or 0,01 ), the OCR engine favors dictionary values and intensively uses the internal dictionaries. We recommend the following values: 
        '  *  From  0,1  to  0,2   if OCR doesn't return as many words than expected. 
        'From  0.01  to zero  if you use a restricted dictionary. 
        _gdPictureOcr(_ThreadId).LanguageModelPenaltyNonDictWords = 0.15F


        'Default=0,005 - Minimum=0 - Maximum=0,999... Reduces the penalty applied on rare words. GdPicture.NET favors most common words by applying a penalty hen running the OCR.This property permits to control the penalty applied when the OCR engine return rare words. When this property is set to the default value  0,005 , the OCR engine returns as many as words possible, medium or rare words. 
        '   *    From  0,01  (100) to  0,01  (1000) if  the document doesn't contain rare words ( GdPictureOCR .LoadFreqWordsDictionary  set to  False  and GdPictureOCR .LoadMainDictionary set to True ). When the property is set to high values, rare words may be detected but some common words may also not be detected. 
        '  *    To zero  if you prefer a constant detection, avoid detection of true words and you use a restricted dictionary. Common and rare dictionary words will be equally detected. 
        _gdPictureOcr(_ThreadId).LanguageModelPenaltyNonFreqDictWords = 0.1F

        'In order to run the OCR process, we need to set the resource folder which contains the OCR language files. Please notice that you will NOT be able to run the OCR process if you don't set and initialize the resource folder with the following property.
        _gdPictureOcr(_ThreadId).ResourceFolder = ModCCP.App_Path & ("ocr")

        'Default=True. Indicates if the OCR engine must use the default dictionary during OCR process. We recommend to set this property to True.
        _gdPictureOcr(_ThreadId).LoadMainDictionary = False
        'Default=True. Indicates if the OCR engine must use the "most frequent words" dictionary during OCR process. In other words, the OCR engine accepts to recognize words that don't belongs to the default dictionary but we recommend this setting to True only if the dictionary doesn't contain too many rare words.

        'False seems to return better confidence levels
        _gdPictureOcr(_ThreadId).LoadFreqWordsDictionary = False


        'Instructs the OCR engine to autodetect orientation of text in the sub-image.
        _gdPictureOcr(_ThreadId).EnableOrientationDetection = _autoRotate

        'Instructs the OCR engine to autodetect skew in the sub-image.
        _gdPictureOcr(_ThreadId).EnableSkewDetection = _OCRRemGarbage

        'If this property is set to True (default value), document is automatically pre-processed by GdPicture.NET in order to turn color and gray document to black and white and this pre-processing process may help to improve the overall OCR result.
        _gdPictureOcr(_ThreadId).EnablePreprocessing = False

        'Resets the internal list of dictionaries (Keywords, Last names, First names, etc)
        _gdPictureOcr(_ThreadId).ResetSelectedDictionaries()

        SetTessLanguages()

        'Gets or sets the global mode of the OCR engine.
        _gdPictureOcr(_ThreadId).OCRMode = GdPicture14.OCRMode.OCRModeReadSingleWord

        'Gets or sets the current set of recognizable symbols (the alphabet) as a string.
        _gdPictureOcr(_ThreadId).CharacterSet = ocrChars

    End Sub

    Private Sub SetGDROI(ByVal inROI As Rectangle)
        _gdPictureOcr(_ThreadId).SetROI(inROI.X, inROI.Y, inROI.Width, inROI.Height)
    End Sub

    Private Sub SetGDROIMiningDef(ByVal inMP As MiningDef)
        _gdPictureOcr(_ThreadId).SetROI(inMP.AnchorROI.X, inMP.AnchorROI.Y, inMP.AnchorROI.Width, inMP.AnchorROI.Height)
    End Sub

    Private Sub SetGDROIFull()
        _gdPictureOcr(_ThreadId).SetROI(0, 0, 0, 0)
    End Sub

    Private Function GetSelectedLanguages() As GdPicture14.OCRLanguage()

        ' The upper bound is 1, so the array has two elements: English, and the enum value 0.
        Return New GdPicture14.OCRLanguage(1) {CType([Enum].Parse(GetType(GdPicture14.OCRLanguage), "English"), GdPicture14.OCRLanguage), 0}

    End Function

    ''' <summary>
    ''' Characters are appended in a fixed order with no de-duplication. Numeric plus upper gives 36
    ''' characters. With no flags set and no special characters the result is "".
    ''' </summary>
    Private Function GetCharacterSet() As String
        Dim tmpCS As String = ""

        If _OCRisNumeric Then
            tmpCS = tmpCS & "0123456789"
        End If
        If _OCRisLower Then
            tmpCS = tmpCS & "abcdefghijklmnopqrstuvwxyz"
        End If
        If _OCRisUpper Then
            tmpCS = tmpCS & "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        End If
        If _OCRisOther Then
            ' The doubled quote inside the literal is one double-quote character, so this set ends
            ' with ' and ".
            tmpCS = tmpCS & "!@#$%^&*()-_=+;:,.<>/?`~'"""
        End If
        If Not _OCRSpecialChars = "" Then
            tmpCS = tmpCS & _OCRSpecialChars
        End If

        Return tmpCS
    End Function

#End Region


#End Region
    Public Function GetThreadFolderName(ByVal inoriginalString As String, ByVal inbarcode As String, ByVal infields As String, ByVal InPage As String, ByVal inSourceFile As String) As String

        Try


            Dim tString As String = ""

            tString = GetThreadOutputString(inoriginalString, inbarcode, infields, "|", False, "1")

            ' An empty template result becomes a new GUID, so the folder name is never empty at
            ' this point.
            If tString = "" Then tString = Guid.NewGuid.ToString


            ' Replace compares case-sensitively, while the Contains checks lowercase the text.
            ' Only %page, %Page, %filename, %Filename and %FileName are substituted. "%PAGE"
            ' passes the check but stays in the name.
            If tString.ToLower.Contains("%page") Then tString = Replace(tString, "%page", InPage.ToString)
            If tString.ToLower.Contains("%filename") Then
                tString = Replace(tString, "%filename", System.IO.Path.GetFileNameWithoutExtension(inSourceFile))
                tString = Replace(tString, "%Filename", System.IO.Path.GetFileNameWithoutExtension(inSourceFile))
                tString = Replace(tString, "%FileName", System.IO.Path.GetFileNameWithoutExtension(inSourceFile))
            End If

            ' This catches "%Page", which the first pass left in place because it only replaced
            ' the lower-case spelling.
            If tString.ToLower.Contains("%page") Then
                tString = Replace(tString, "%Page", InPage.ToString)
                tString = Replace(tString, "%page", InPage.ToString)
            End If

            ' This runs after every substitution, so text taken from the source file name and page
            ' also goes through it.
            tString = ReplaceSpecialCharacters(tString, True)

            Return tString
        Catch
            ' Any exception yields an empty string, so callers must handle "" as a failed name.
            Return ""
        End Try

    End Function


End Class
