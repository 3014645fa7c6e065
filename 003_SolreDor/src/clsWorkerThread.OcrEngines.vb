' Runs OCR for one worker thread through two engines: NSOCR handles (server, config, OCR and
' image) and GdPicture objects kept in arrays indexed by _ThreadId. InitTessOCR must run first for
' the thread's slot, because StartOCR, SetOcrParameters and the ROI helpers all read those array
' entries. StartOCR applies parameters through SetOcrParameters, which clears and re-adds
' languages through SetTessLanguages, then recognises one image and cleans the text.
' GDTessOCRPages OCRs a whole PDF, and the handlers wired in InitTessOCR report progress.
' GetCharacterSet and GetThreadFolderName build strings from the thread's settings.
Imports System.IO
Imports System.Data.SqlClient
Imports SolreDor.ModuleStartUp
Imports GdPicture14


Partial Public Class clsWorkerThread

    Public Sub InitializeNicomSoft()
        Try
            If NsOCR IsNot Nothing Then
                ' A handle of 0 means the object was never created. Handles are destroyed before
                ' Engine_Uninitialize: server, then image, OCR and config.
                If SvrObj <> 0 Then NsOCR.Svr_Destroy(SvrObj)
                SvrObj = 0
                If ImgObj <> 0 Then NsOCR.Img_Destroy(ImgObj)
                If OcrObj <> 0 Then NsOCR.Ocr_Destroy(OcrObj)
                If CfgObj <> 0 Then NsOCR.Cfg_Destroy(CfgObj)
                NsOCR.Engine_Uninitialize()
            End If
            CfgObj = 0
            ImgObj = 0

            ' CfgObj is zeroed just above, so this block runs on every call and creates a new
            ' NSOCR object and config each time; the previous ones are destroyed above.
            If CfgObj = 0 Then  ' If config hasn't been created

                NsOCR = New NSOCRLib.NSOCR  ' Create nsOCR object 
                NsOCR.Engine_setlicensekey("YOUR-NSOCR-LICENSE-KEY") ' Set nsOcr license
                NsOCR.Engine_Initialize()
                Dim lngResult As Integer

                ' Cfg_Create fills CfgObj with the new handle. The options file name has no
                ' folder, so it resolves against the current directory.
                NsOCR.Cfg_Create(CfgObj)    'Create Config Object

                'Load Options On Config Object
                lngResult = NsOCR.Cfg_LoadOptions(CfgObj, "Config.dat")

            End If
            Dim retstr As Integer
            ' The OCR object is built from the config and the image object from the OCR object, so
            ' this order must hold. A failure is only logged to the database, and execution
            ' continues.
            retstr = NsOCR.ocr_Create(CfgObj, OcrObj) 'Create OCR Object
            If retstr <> 0 Then
                DBAddException("NicomOSR", "OCRObjects", "InitializeNicomSoft", "Error creating OCR Object")
            End If

            retstr = NsOCR.Img_Create(OcrObj, ImgObj) 'Create Img Object
            If retstr <> 0 Then
                DBAddException("NicomOSR", "OCRObjects", "InitializeNicomSoft", "Error creating Image Object")
            End If
        Catch ex As Exception
            ' Clearing NsOCR means the next call skips the teardown block, because its guard
            ' checks for Nothing.
            NsOCR = Nothing
            Dim NL As String = Chr(13) & Chr(10)
            Dim msg As String = "Cannot create OCR instance. Possible reasons:" & NL _
                & " OCR dll is missing." & NL _
                & " -The OCR dll was not registered with Regsvr32."
            MessageBox.Show(msg)
        End Try
    End Sub

    Private Sub InitTessOCR()
        WriteThreadLog("   InitTessOCR", 3)
        ' Each call replaces this thread's slot. The Document wraps the imaging and OCR objects
        ' just created, so all three must be created together.
        _gdPictureImaging(_ThreadId) = New GdPicture14.GdPictureImaging()
        _gdPictureOcr(_ThreadId) = New GdPicture14.GdPictureOCR()
        _document(_ThreadId) = New Ocr.Document(_gdPictureImaging(_ThreadId), _gdPictureOcr(_ThreadId))
        threadGDPDF(_ThreadId) = New GdPicture14.GdPicturePDF()
        ' Limits this worker's OCR instance to one internal thread.
        _gdPictureOcr(_ThreadId).MaxThreadCount = 1

        ' The handlers are attached to the PDF object created above, so a later InitTessOCR call
        ' wires the new object and not the old one.
        AddHandler threadGDPDF(_ThreadId).OcrPagesProgress, AddressOf OcrPagesProgress
        AddHandler threadGDPDF(_ThreadId).BeforePageOcr, AddressOf BeforePageOcr
        AddHandler threadGDPDF(_ThreadId).OcrPagesDone, AddressOf OcrPagesDone
    End Sub

    Private Sub SetTessLanguages()
        ' An exception is swallowed, so a failing AddLanguage leaves every later language unadded
        ' without notice.
        Try
            WriteThreadLog("   SetTessLanguages", 3)

            ' English is always added; each other language is added only when its OCRSettings flag
            ' is set.
            _gdPictureOcr(_ThreadId).AddLanguage(OCRLanguage.LanguageEnglish)

            If OCRSettings.isPortuguese Then
                _gdPictureOcr(_ThreadId).AddLanguage(OCRLanguage.LanguagePortuguese)
            End If

            If OCRSettings.isDutch Then
                _gdPictureOcr(_ThreadId).AddLanguage(OCRLanguage.LanguageDutch)
            End If


            If OCRSettings.isFrench Then
                _gdPictureOcr(_ThreadId).AddLanguage(OCRLanguage.LanguageFrench)
            End If


            If OCRSettings.isGerman Then
                _gdPictureOcr(_ThreadId).AddLanguage(OCRLanguage.LanguageGerman)
            End If


            If OCRSettings.isItalian Then
                _gdPictureOcr(_ThreadId).AddLanguage(OCRLanguage.LanguageItalian)
            End If


            If OCRSettings.isSpanish Then
                _gdPictureOcr(_ThreadId).AddLanguage(OCRLanguage.LanguageSpanish)
            End If


        Catch ex As Exception

        End Try
    End Sub


    Private Function StartOCR(imgid As Integer, ByRef inpage As Integer, ByRef ocrConfidence As Single, ByRef ocrAngle As Integer, OCRChars As String) As String
        Try

            ' The image is assigned on each call, because the document is closed at the end of
            ' every run.
            _document(_ThreadId).ImageId = imgid
            ' A zero rectangle means the whole image, so any region set before this call by the
            ' SetGDROI helpers does not apply to this run.
            _gdPictureOcr(_ThreadId).SetROI(0, 0, 0, 0) ' reset ROI
            SetOcrParameters(OCRChars)
            Dim timer As New Stopwatch()
            Dim output As String = ""
            timer.Start()
            _document(_ThreadId).OcrResultId = _gdPictureOcr(_ThreadId).RunOCR()
            timer.Stop()

            ' On a failed status the text is blank and confidence is 0, while ocrAngle and inpage
            ' keep the caller's values.
            If _gdPictureOcr(_ThreadId).GetStat() = GdPictureStatus.OK Then ' Check status
                output = _document(_ThreadId).OCRResult
                ocrAngle = _gdPictureOcr(_ThreadId).GetOrientation()
                ocrConfidence = _gdPictureOcr(_ThreadId).GetAverageWordConfidence(_document(_ThreadId).OcrResultId)
            Else
                output = ""
                ocrConfidence = 0
            End If

            ' The result is discarded and the document closed on every path that reaches here, so
            ' the next call starts from an empty document.
            _document(_ThreadId).DiscardOcrResult()
            _document(_ThreadId).Close()
            If IsNothing(output) Then
                Return ""
            End If

            output = PrepareOCRString(output)
            If output.Length > 0 Then
                ' Each leading character is stripped at most once, in this order. vbNewLine is CR
                ' LF, and removing one character leaves the LF for the next check. Example: "_-"
                ' CR LF "ABC " becomes "-" CR LF "ABC ", then CR LF "ABC ", then LF "ABC ", then
                ' "ABC ", and finally "ABC".
                If output.StartsWith("_") Then
                    output = Right(output, output.Length - 1)
                End If
                If output.StartsWith("-") Then
                    output = Right(output, output.Length - 1)
                End If
                If output.StartsWith(vbNewLine) Then
                    output = Right(output, output.Length - 1)
                End If
                If output.StartsWith(vbLf) Then
                    output = Right(output, output.Length - 1)
                End If
                output = Trim(output)
            End If
            Return output
        Catch ex As Exception
            Return ""
        End Try

    End Function

    Private Function GDTessOCRPages(inGDPicture As GdPicture14.GdPicturePDF, ByRef strException As String) As Boolean

        Try

            ' The mode text is matched without regard to case, and it changes only the status
            ' message: the OcrPages call is the same.
            If OCRSettings.OCRMode.ToLower.Contains("tess") = True Or OCRSettings.OCRMode.ToLower.Contains("dual") = True Then

                NotifyStatus("   OCRing this document using Google Tesseract")
            Else

                NotifyStatus("   OCRing this document using LanmeRix OCR")
            End If
            NotifyProgress("OCRing")
            Dim startTime As Date = Date.Now
            ' OcrPages gets the "*" page selector, one thread, English, the app's ocr resource
            ' folder, an empty character list and the session's render DPI. Progress arrives
            ' through OcrPagesProgress and OcrPagesDone.
            inGDPicture.OcrPages("*", 1, "eng", App_Path() & "ocr", "", IRSession.RenderDPI)
            Dim endTime As Date = Date.Now
            Dim elapsed As TimeSpan = endTime - startTime
            ' Whole minutes include the hours, so a run of 65 min 10 s reads "65 minutes, 10 secs".
            NotifyStatus("   OCRing completed in " & Math.Floor(elapsed.TotalMinutes).ToString & " minutes, " & elapsed.Seconds.ToString & " secs")
            Return True
        Catch ex As Exception
            ' On any exception the message goes back through strException and the function returns
            ' False.
            strException = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' An empty handler leaves cancel unchanged, so every page proceeds.
    ''' </summary>
    Private Sub BeforePageOcr(ByVal pageNo As Integer, ByRef cancel As Boolean)
    End Sub
    Private Sub OcrPagesProgress(status As GdPicture14.GdPictureStatus, pageNo As Integer, processed As Integer, count As Integer, ByRef cancel As Boolean)


        ' Modes containing "tess" or "dual" report "OCRing"; all other modes report "dOCRing".
        ' Example: processed 2, count 5 shows "Page 2 of 5".
        If OCRSettings.OCRMode.ToLower.Contains("tess") = True Or OCRSettings.OCRMode.ToLower.Contains("dual") = True Then

            NotifyProgress("OCRing" & vbNewLine & "Page " & processed.ToString & " of " & count.ToString)
        Else
            NotifyProgress("dOCRing" & vbNewLine & "Page " & processed.ToString & " of " & count.ToString)
        End If
        If status <> GdPictureStatus.OK Then
            ' After a Yes answer, _cancellationPending stays True and later page errors raise no
            ' prompt. After a No answer, the next failing page prompts again.
            If Not (_cancellationPending) Then
                If MessageBox.Show("An error occured on page " & pageNo.ToString & ". Do you want to cancel the process? Status: " & status.ToString(), "error", MessageBoxButtons.YesNo, MessageBoxIcon.Error) = DialogResult.Yes Then
                    ' Actually cancel the processing
                    cancel = True
                    _cancellationPending = True
                End If


            End If
        End If
    End Sub
    ''' <summary>
    ''' Raised once for the batch: OK reports completion, and any other status goes to NotifyError.
    ''' </summary>
    Private Sub OcrPagesDone(status As GdPicture14.GdPictureStatus)
        If (status = GdPictureStatus.OK) Then
            NotifyProgress("OCR Done")

        Else

            NotifyError("An error occured. Status: " & status.ToString())
        End If

    End Sub

    Private Sub SetOcrParameters(ocrChars As String)
        ' Binds the engine to the document's current image, so ImageId must be set first, as
        ' StartOCR does.
        _gdPictureOcr(_ThreadId).SetImage(_document(_ThreadId).ImageId)
        _gdPictureOcr(_ThreadId).Context = OCRContext.OCRContextDocument
        _gdPictureOcr(_ThreadId).EnableVigorousDespeckle = _OCRDespeckle
        _gdPictureOcr(_ThreadId).LanguageModelPenaltyNonDictWords = 0.15F
        _gdPictureOcr(_ThreadId).LanguageModelPenaltyNonFreqDictWords = 0.1F

        ' Ensure to always specify the location of the OCR resources
        _gdPictureOcr(_ThreadId).ResourceFolder = App_Path() & "ocr"    ' !!! IMPORTANT !!!

        ' If you do not need to have the best OCR engine performances,
        ' you can disable the loading of both dictionaries (improve the loading time)
        _gdPictureOcr(_ThreadId).LoadMainDictionary = False
        _gdPictureOcr(_ThreadId).LoadFreqWordsDictionary = False

        _gdPictureOcr(_ThreadId).EnableOrientationDetection = _autoRotate
        ' Skew detection follows the _OCRRemGarbage flag, while orientation detection follows
        ' _autoRotate.
        _gdPictureOcr(_ThreadId).EnableSkewDetection = _OCRRemGarbage
        _gdPictureOcr(_ThreadId).EnablePreprocessing = False
        ' Clear languages list and add new selected languages
        _gdPictureOcr(_ThreadId).ResetSelectedDictionaries()
        SetTessLanguages()
        _gdPictureOcr(_ThreadId).OCRMode = OCRMode.AdvancedOCRMode
        _gdPictureOcr(_ThreadId).CharacterSet = ocrChars


    End Sub

    ''' <summary>
    ''' Passes the rectangle's X, Y, Width and Height straight to the engine; a zero-size rectangle,
    ''' as in SetGDROIFull, selects the whole image.
    ''' </summary>
    Private Sub SetGDROI(inROI As Rectangle)
        _gdPictureOcr(_ThreadId).SetROI(inROI.X, inROI.Y, inROI.Width, inROI.Height)
    End Sub

    Private Sub SetGDROIMiningDef(inMP As ModuleStartUp.MiningDef)
        ' Only the mining definition's AnchorROI is used.
        _gdPictureOcr(_ThreadId).SetROI(inMP.AnchorROI.X, inMP.AnchorROI.Y, inMP.AnchorROI.Width, inMP.AnchorROI.Height)

    End Sub

    Private Sub SetGDROIFull()
        _gdPictureOcr(_ThreadId).SetROI(0, 0, 0, 0)
    End Sub

    Private Function GetSelectedLanguages() As GdPicture14.OCRLanguage()
        ' The bound 1 gives two elements; only index 0 is set, to English, and index 1 keeps the
        ' enum's default value of zero.
        Dim tessLanguages(1) As GdPicture14.OCRLanguage


        Dim tessCounter As Integer = 0

        tessLanguages(0) = System.Enum.Parse(GetType(GdPicture14.OCRLanguage), "LanguageEnglish")
        Return tessLanguages
    End Function

    Private Function GetCharacterSet() As String
        Dim ocrChars As String = ""
        ' Groups are appended in a fixed order and duplicates are kept. Example: numeric and upper
        ' set with special "-" gives the ten digits, then A to Z, then "-". With all flags off and
        ' no special characters, the result is an empty string.
        If _OCRisNumeric Then ocrChars = ocrChars & "0123456789"
        If _OCRisLower Then ocrChars = ocrChars & "abcdefghijklmnopqrstuvwxyz"
        If _OCRisUpper Then ocrChars = ocrChars & "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        If _OCRisOther Then ocrChars = ocrChars & "!@#$%^&*()-_=+;:,.<>/?`~'" & Chr(34)
        If _OCRSpecialChars <> "" Then ocrChars = ocrChars & _OCRSpecialChars
        Return ocrChars

    End Function

    Public Function GetThreadFolderName(inoriginalString As String, inbarcode As String, infields As String, InPage As String, inSourceFile As String) As String
        Try
            Dim retVal As String = ""
            ' When the template expands to nothing, a new GUID is used so the name is still
            ' unique.
            retVal = GetThreadOutputString(inoriginalString, inbarcode, infields, "|", False, "1")
            If retVal = "" Then retVal = Guid.NewGuid.ToString

            ' The checks ignore case, but VB Replace here matches case exactly. Lowercase "%page"
            ' is replaced first and "%Page" in the later block; "%filename", "%Filename" and
            ' "%FileName" are replaced. A spelling such as "%PAGE" passes the check but stays in
            ' the name. Example: "Inv_%Page_%FileName" with page "3" and source "C:\in\scan.pdf"
            ' gives "Inv_3_scan".
            If retVal.ToLower.Contains("%page") Then
                retVal = Replace(retVal, "%page", InPage.ToString)
            End If

            If retVal.ToLower.Contains("%filename") Then
                retVal = Replace(retVal, "%filename", Path.GetFileNameWithoutExtension(inSourceFile))
                retVal = Replace(retVal, "%Filename", Path.GetFileNameWithoutExtension(inSourceFile))
                retVal = Replace(retVal, "%FileName", Path.GetFileNameWithoutExtension(inSourceFile))
            End If

            If retVal.ToLower.Contains("%page") Then
                retVal = Replace(retVal, "%Page", InPage.ToString)
                retVal = Replace(retVal, "%page", InPage.ToString)
            End If
            ' Placeholders are expanded before special characters are replaced. Any exception in
            ' this method returns an empty string.
            retVal = ReplaceSpecialCharacters(retVal, True)

            Return retVal
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class
