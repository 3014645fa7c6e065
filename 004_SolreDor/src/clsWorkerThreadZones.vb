' Adds two jobs to the worker: reading the mining zones of a file with the LanmeRix engine, and
' classifying a document against loaded ADR templates. Both work on per-worker slots indexed by
' _ThreadId: the engine and its handles, the GdPicture imaging object and the threadPages results.
' The zone reader creates the engine on first use through InitializeOCRThread. It then fills each
' page's LanmeRixOCR, LanmeRixConfidence, RegexResults and Confidence. The classifier writes the
' document type back into the BatchItems it is given and to the database.
Imports System.IO
Imports GdPicture14

Partial Public Class clsWorkerThread

    ''' <summary>
    ''' Creates this worker's LanmeRix engine with its config, recognition, image and saver handles,
    ''' which CloseOCRThread releases (the saver with the engine). A failure is logged and leaves
    ''' the handles at 0.
    ''' </summary>
    Private Sub InitializeOCRThread()
        Try
            WriteThreadLog("InitializeOCRThread:", 3)
            IROCR(_ThreadId) = New NSOCRLib.NSOCR
            IROCR(_ThreadId).Engine_Initialize()
            IROCR(_ThreadId).Cfg_Create(IRCFGObj(_ThreadId))
            ' LoadNicomOptions runs after the config handle exists and before the recognition
            ' object is built from that config.
            LoadNicomOptions()
            IROCR(_ThreadId).ocr_Create(IRCFGObj(_ThreadId), IRocrObj(_ThreadId))
            IROCR(_ThreadId).Img_Create(IRocrObj(_ThreadId), IRImgObj(_ThreadId))
            IROCR(_ThreadId).Svr_Create(IRCFGObj(_ThreadId), 1, IRSVRObj(_ThreadId))
        Catch ex As Exception
            WriteThreadLog("InitializeOCRThread: " & ex.Message, 1)
        End Try
    End Sub

    ''' <summary>
    ''' The LanmeRix counterpart of ReadOCRTessThreadMiningZones: every zone of pages 1 to pagecount
    ''' is read by this worker's LanmeRix engine into LanmeRixOCR and LanmeRixConfidence ("|" lists
    ''' in zone order), which also become the page's RegexResults and Confidence.
    ''' </summary>
    Private Function ReadLanmeRixOCRMiningZones(ByVal inFileName As String, ByVal pagecount As Integer, ByRef inFields() As ModuleStartUp.structTextMining, ByRef strMessage As String, ByVal inProgress As ProgressBar) As Boolean
        Dim x1, y1, x2, y2, zonePage As Integer
        Try
            WriteThreadLog("ReadLanmeRixOCRMiningZones:", 3)
            ' The engine is created once per worker slot; later calls reuse the same handles.
            If IsNothing(IROCR(_ThreadId)) Then InitializeOCRThread()
            If IROCR(_ThreadId).Img_LoadFile(IRImgObj(_ThreadId), inFileName) <> 0 Then
                strMessage = "LanmeRixOCR could not load " & Path.GetFileName(inFileName)
                WriteThreadLog(strMessage, 1)
                Return False
            End If
            ' The requested count is capped at the loaded image's page count. For example, asking
            ' for 5 pages of a 3-page image reads 3 pages.
            pagecount = Math.Min(pagecount, CInt(IROCR(_ThreadId).Img_GetPageCount(IRImgObj(_ThreadId))))
            For selPage = 1 To pagecount
                Dim ocrText As String = ""
                Dim ocrConf As String = ""
                For x = 1 To 9
                    ' Only fields 1 to 9 are read. A field with no location or a location of 3
                    ' characters or fewer adds nothing to the lists, so a list position counts
                    ' only the zones actually read.
                    If IsNothing(inFields(x).zoneLocation) OrElse inFields(x).zoneLocation.Length <= 3 Then Continue For
                    GetZoneLocations(inFields(x).zoneLocation, x1, y1, x2, y2, zonePage, MiningProps(_ThreadId).AnchorLeft, MiningProps(_ThreadId).AnchorTop)
                    Dim blkObj As Integer = 0
                    Dim zoneText As String = ""
                    Dim lineText As String = ""
                    ' Clearing old blocks first makes the page pass recognise only this zone's
                    ' rectangle.
                    IROCR(_ThreadId).Img_DeleteAllBlocks(IRImgObj(_ThreadId))
                    IROCR(_ThreadId).Img_AddBlock(IRImgObj(_ThreadId), x1, y1, x2, y2, blkObj)
                    ' The engine numbers pages from 0, hence selPage - 1, with a count of 1 page.
                    IROCR(_ThreadId).Ocr_ProcessPages(IRImgObj(_ThreadId), IRSVRObj(_ThreadId), selPage - 1, 1, 0, 0)
                    For line = 0 To IROCR(_ThreadId).Blk_getLineCnt(blkObj) - 1
                        IROCR(_ThreadId).Blk_getLineText(blkObj, line, lineText)
                        ' Lines are joined with CRLF, with no separator before the first line.
                        zoneText &= If(zoneText = "", "", vbCrLf) & lineText
                    Next
                    Dim level As Integer = If(zoneText = "", 0, GetQualityofBlock(blkObj, zoneText))
                    If inFields(x).RegexRule <> "" Then zoneText = GetRegexExpression(inFields(x).RegexRule, zoneText)
                    zoneText = CleanupResults(zoneText, DocTypePropsArray(_ThreadId).SplitIfContains, DocTypePropsArray(_ThreadId).SplitOnContainingString)
                    If IsNothing(zoneText) Then zoneText = ""
                    If DocTypePropsArray(_ThreadId).enhanceProps.zoneRemoveSpaces Then zoneText = Replace(zoneText, " ", "")
                    ' A zone left empty by the regex or the cleanup always reports confidence 0,
                    ' even if its raw OCR scored higher.
                    If zoneText = "" Then level = 0
                    ocrText &= zoneText & "|"
                    ocrConf &= level.ToString & "|"
                Next
                ' TrimEnd strips every trailing "|", so trailing empty zones vanish too. For
                ' example, "A||" becomes "A" while its confidence list might stay "80|0" before
                ' trimming.
                threadPages(selPage).LanmeRixOCR = ocrText.TrimEnd("|"c)
                threadPages(selPage).LanmeRixConfidence = ocrConf.TrimEnd("|"c)
                ' These copies replace any RegexResults and Confidence the page already had.
                threadPages(selPage).RegexResults = threadPages(selPage).LanmeRixOCR
                threadPages(selPage).Confidence = threadPages(selPage).LanmeRixConfidence
                strMessage = "LanmeRixOCR Page " & selPage.ToString & ":" & threadPages(selPage).RegexResults & ",(Confidence:" & threadPages(selPage).Confidence & ")"
                If threadPages(selPage).RegexResults.Length > 0 Then NotifyStatus("   " & strMessage)
            Next
            Return True
        Catch ex As Exception
            ' Pages finished before an exception keep their results, although the function returns
            ' False.
            strMessage = "ReadLanmeRixOCRMiningZones: " & ex.Message
            WriteThreadLog(strMessage, 1)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Matches every page of the document against the ADR templates LoadADRTemplate loaded. The
    ''' best template of page 1 becomes the document type; each page's match is logged. Returns
    ''' False when no template is loaded or the document cannot be read.
    ''' </summary>
    Private Function ClassifyCurrentDocument(ByRef inDoc As BatchItems) As Boolean
        Dim imaging As GdPictureImaging = _gdPictureImaging(_ThreadId)
        Dim docImage As Integer = 0
        Try
            If imaging.ADRGetTemplateCount = 0 Then
                NotifyStatus("   No classification templates loaded for " & inDoc.ProfileName)
                Return False
            End If
            docImage = imaging.CreateGdPictureImageFromFile(inDoc.ImageFile)
            If docImage = 0 Then Return False
            Dim pages As Integer = imaging.GetPageCount(docImage)
            For page = 1 To pages
                imaging.SelectPage(docImage, page)
                Dim templateTag As String = "NotClassified"
                Dim bestScore As Double = 0
                ' Each template's last confidence is read only when a closer template was found.
                ' The strictly highest wins, so a score must exceed 0 to replace "NotClassified".
                If imaging.ADRGetCloserTemplateForGdPictureImage(docImage) <> 0 Then
                    For t = 1 To imaging.ADRGetTemplateCount
                        Dim templateID As Integer = imaging.ADRGetTemplateID(t)
                        ' Scores are rounded to 2 decimals before comparison, so 87.456 and 87.459
                        ' both become 87.46 and the earlier template keeps the tag.
                        Dim score As Double = Math.Round(imaging.ADRGetLastConfidenceFromTemplate(templateID), 2)
                        If score > bestScore Then
                            bestScore = score
                            templateTag = imaging.ADRGetTemplateTag(templateID)
                        End If
                    Next
                End If
                NotifyStatus("   Page " & page.ToString & " classified as " & templateTag & " (" & bestScore.ToString & ")")
                ' Later pages are only reported; page 1 alone decides the document type.
                If page = 1 Then inDoc.docType = templateTag
            Next
            dbUpdateDocumentType(inDoc.GUIID, inDoc.docType, pages)
            Return True
        Catch ex As Exception
            WriteThreadLog("ClassifyCurrentDocument: " & ex.Message, 1)
            Return False
        Finally
            ' Finally also runs on the early returns; it is skipped when the image was never
            ' created.
            If docImage <> 0 Then imaging.ReleaseGdPictureImage(docImage)
        End Try
    End Function

End Class
