' Turns a loaded GdPicture PDF and its thumbnail and tree views into saved PDF files, either one
' output file or one file per split. It also does OCR, page-type classification, regex search and
' redaction, bookmark copying, token-based file naming and mailing of saved splits. State is
' shared through module fields: PDFSettings, IRSession, OCRSettings and CurrentUser steer every
' save, and the global command strings carry a typed prefix from one keystroke of the command
' parser to the next. Page kinds travel as "|"-separated keys in thumbnail items and tree nodes,
' and GetDataKey2 reads field 4 of them to decide whether a page is cloned, rasterised or sent to
' OCR. gdSaveDocSplitsToPDF builds names through GetFileName, ReplaceSpecialCharacters and
' RemoveRelativeSegments and records each saved path in myDocs, which SendgridMail then attaches,
' so the save has to run before the mail.
Imports System.IO
Imports System.Text.RegularExpressions
Imports GdPicture14
Imports DevComponents.Tree

''' <summary>
''' Every member here is shared at module level, so each structure field below exists once for the
''' whole program. Because they are Structures, reading one into a local variable makes a copy, and
''' changes only stick when written through the module field itself.
''' </summary>
Module ModCCP
    Public TotalFileSize As Double
    Public TotalDocCOunt As Integer
    Public selectedPage As Integer
    Public ThresholdPage As Integer
    Public selectedDoc As Integer
    ''' <summary>
    ''' Canonical name of the command being typed. OACompleteCommand rewrites it, and OAParseZoom
    ''' appends keystrokes to it while a zoom prefix is still ambiguous.
    ''' </summary>
    Public G_activeCommand As String
    ''' <summary>
    ''' Keys typed so far for the current command. oaParseCommand appends each key to it and keeps
    ''' it between keystrokes until the prefix names exactly one command.
    ''' </summary>
    Public G_ActiveString As String
    ''' <summary>
    ''' Comma-led list of command words, rebuilt on every oaParseCommand call. The leading comma
    ''' lets a search for "," plus the typed text match only at the start of a word.
    ''' </summary>
    Public G_CommandList As String

    ''' <summary>
    ''' Returns the ImageRampTemp folder under the user's temp path, creating it on first use. The
    ''' returned path ends in a backslash, so callers can append a file name and write scratch files
    ''' without any checks of their own.
    ''' </summary>
    Public Function Temp_Path() As String
        Dim imageRampTempdir As String
        ' Path.Combine joins the folder name to the system temp path; the trailing backslash
        ' inside the literal is kept in the result.
        imageRampTempdir = Path.Combine(Path.GetTempPath, "ImageRampTemp\")
        ' The existence check runs on every call, so the folder is recreated whenever it has been
        ' removed between calls.
        If Directory.Exists(imageRampTempdir) = False Then
            Directory.CreateDirectory(imageRampTempdir)
        End If
        Temp_Path = imageRampTempdir
    End Function
    ''' <summary>
    ''' Returns the base directory of the running AppDomain, the folder the application was started
    ''' from.
    ''' </summary>
    Public Function App_Path() As String
        App_Path = AppDomain.CurrentDomain.BaseDirectory
    End Function
    ''' <summary>
    ''' Builds the current local date as year, month and day joined by "-", with month and day
    ''' padded to two digits. Month 3 gives "03" and day 7 gives "07". Any failure returns an empty
    ''' string.
    ''' </summary>
    Private Function getSysDate() As String
        Dim returnval As String
        Dim estMonth As String
        Dim estDay As String
        Try
            returnval = ""
            Dim estDate As Date = Now()
            ' Padding is done by hand: a value below 10 gets a leading "0", and larger values are
            ' converted to text unchanged.
            If Month(estDate) < 10 Then
                estMonth = "0" & Month(estDate)
            Else
                estMonth = Month(estDate)
            End If
            If DateAndTime.Day(estDate) < 10 Then
                estDay = "0" & DateAndTime.Day(estDate)
            Else
                estDay = DateAndTime.Day(estDate)
            End If
            returnval = Year(estDate) & "-" & estMonth & "-" & estDay
            getSysDate = returnval
        Catch ex As Exception
            getSysDate = ""
        End Try
    End Function
    ''' <summary>
    ''' Logs the name of a non-OK GdPicture status at log level 1 and ignores OK. Callers can
    ''' therefore pass every status through it without checking it first.
    ''' </summary>
    Public Sub GDException(inModule As String, inStatus As GdPictureStatus)
        If inStatus <> GdPictureStatus.OK Then
            ' The log text holds only the enum name of the status, after a fixed prefix.
            Dim strMessage As String = ": Error  saving " & inStatus.ToString
            WriteLog(strMessage, 1)
        End If
    End Sub
    ''' <summary>
    ''' Session-wide settings and licence flags. Within this module, RenderDPI sets every
    ''' rasterising resolution, DateFormat shapes the %Date token, MailUser and MailPWD form the
    ''' SMTP login, and RedationEnabled takes part in the split-save page branch.
    ''' </summary>
    Public Structure IRSessionDef
        Dim Authorized As Boolean
        Dim needsActivation As Boolean
        Dim FeatureSet As Integer
        Dim featureSet1 As Integer
        Dim ActivationKey As String
        Dim LicenseKey As String
        Dim isPerpetual As Boolean
        Dim isEvaluation As Boolean
        Dim isFreemium As Boolean
        Dim EvaluationRemainingDays As Integer
        Dim EvaluationExpired As Boolean
        Dim returnMSG As String
        Dim ProEdition As Boolean
        Dim EntEdition As Boolean
        Dim CloudServices As Boolean
        Dim Searching As Boolean
        Dim DBIndexing As Boolean
        Dim FileIndexing As Boolean
        Dim QCIndexing As Boolean
        Dim FormManager As Boolean
        Dim DBViewOnly As Boolean
        Dim loggingLevel As Integer
        Dim Enhance As Boolean
        Dim Barcode As Boolean
        Dim SeparationPage As Boolean
        Dim ClientOnly As Boolean
        Dim ProcessFolder As Boolean
        Dim PDFConvert As Boolean
        Dim Settings As Boolean
        Dim SQLServicesDB As Boolean
        Dim SQLServer As String
        Dim SQLPassword As String
        Dim SQLConn As String
        Dim OCRLanguage As String
        Dim RedationEnabled As Boolean
        Dim StructureEnabled As Boolean
        Dim isAutoSeparate As Boolean
        Dim OrderServices As Boolean
        Dim RenderDPI As Integer
        Dim DocSizeLimit As Integer
        Dim DocSizeManager As Boolean
        ''' <summary>
        ''' When empty, GetFileName writes dates as month-day-year joined by dashes. Otherwise this
        ''' string is passed to Format as a .NET date pattern.
        ''' </summary>
        Dim DateFormat As String
        Dim inBoxFolder As String
        Dim InBoxAuthentication As String
        Dim TrainingURL As String
        Dim ProductName As String
        Dim MouseWheelMode As Integer
        Dim mailServer As String
        Dim mailPort As Integer
        Dim MailUser As String
        Dim MailPWD As String
        Dim MailEnableSSL As Boolean
        Dim mailOutlook As Boolean
        Dim controlPrivacyInfractions As Boolean
        Dim AuditDBType As String
        Dim AuditSQLServer As String
        Dim AuditSQLDBName As String
        Dim AuditUserName As String
        Dim AuditUserPWD As String
        Dim AuditAccessPath As String
        Dim PrivacyMethod As Integer
        Dim DITCSQLServer As String
        Dim DITCSQLDBName As String
        Dim DITCUserName As String
        Dim DITCUserPWD As String
        Dim ClassifyDocTypes As Boolean
        Dim SleepWait As Integer
        Dim EnableTracing As Boolean
        Dim ProcessSubFolders As Boolean
        Dim MiningProfile As String
        Dim WatchFolders As Boolean
        Dim Language As String
        Dim RejectToQA As Boolean
        Dim RejectToSource As Boolean
        Dim RejectToDest As Boolean
        Dim QAFolder As String
        Dim TimerWatchDelay As Integer
        Dim watchDITC As Boolean
        Dim BatchCount As Integer
        Dim BackupFolder As String
        Dim SelectedProfileName As String
        Dim OneDriveAuth As String
        Dim GoogleDriveAuth As String
        Dim DropBoxAuth As String
        Dim BoxAuth As String
        Dim AzureAuth As String
        Dim OneDriveExpires As Date
        Dim googleDriveExpires As Date
        Dim dropBoxExpires As Date
        Dim BoxExpires As Date
        Dim AzureExpires As Date
        Dim SharepointURI As String
        Dim SharepointUser As String
        Dim SharepointPwd As String
        Dim SharepointFolder As String
        Dim strCloudType As String
        Dim strCloudID As String
        Dim strCloudName As String
        Dim isPrivacy As Boolean
        Dim ZoneOCR As Boolean
        Dim CloudStorage As Boolean
        Dim dbSearch As Boolean
        Dim LoadQConClick As Boolean
        Dim Bookmarking As Boolean
        Dim PDFColor As Boolean
        Dim PDFGreyscale As Boolean
        Dim PDFSaveIsMono As Boolean
        Dim AuditInfractions As Boolean
        Dim AuditDetails As Boolean
        Dim AppendToExisting As Boolean
        Dim SequenceFileName As Boolean
    End Structure
    Public Structure PDFHeader
        Dim Author As String
        Dim Keywords As String
        Dim Title As String
        Dim Subject As String
        Dim Description As String
    End Structure
    Public Structure DocInfo
        Dim FileName As String
        Dim DocTitle As String
        Dim FileSize As Double
        Dim Pagecount As Integer
        Dim HasText As Boolean
        Dim PageHeader As String
        Dim IsDeleted As Boolean
        Dim writeDate As Date
        Dim accessDate As Date
        Dim Author As String
        Dim DocPassword As String
        Dim CurrentPageTag As String
        Dim BookMarkCount As Integer
        Dim ROILeft As Single
        Dim ROITop As Single
        Dim ROIWidth As Single
        Dim ROIHeight As Single
        Dim isPDF As Boolean
        Dim GDImageID As Integer
        Dim isIndexing As Boolean
        Dim SplitNumber As Integer
        Dim GUIID As String
        Dim ActiveImage As String
        Dim SourcePDF As String
        Dim OriginalFile As String
        Dim IsBarcodeExtracted As Boolean
    End Structure
    ''' <summary>
    ''' OCR options. gdExtractOCRTextbyRegion compares OCRMode case-insensitively with "tesseract",
    ''' and any other text selects the other OCR call. An unset (Nothing) mode makes ToLower throw,
    ''' which that function turns into an empty result.
    ''' </summary>
    Public Structure OCRStructure
        Dim OCRMode As String
        Dim OCRFast As Boolean
        Dim OCRMinWidth As Integer
        Dim OCRMinHeight As Integer
        Dim OCRMaxWidth As Integer
        Dim OCRMaxHeight As Integer
        Dim OCRThickenCharacters As Boolean
        Dim OCRAdaptiveThreshold As Boolean
        Dim OCRRemoveGridLines As Boolean
        Dim OCRDespeckle As Boolean
        Dim OCRisUpper As Boolean
        Dim OCRisLower As Boolean
        Dim OCRisNumeric As Boolean
        Dim OCRisOthers As Boolean
        Dim OCRSpecialChars As String
        Dim OCRSpecialNumericChars As String
        Dim OCRRemGarbage As Boolean
        Dim OCRRemUnderlines As Boolean
        Dim OCRLocation As String
        Dim OCRThreaded As Boolean
        Dim OCRLanguage As String
        Dim OCRAutoRotate As Boolean
        Dim OCRInvertText As Boolean
        Dim OCRSmooth As Boolean
        Dim isPortuguese As Boolean
        Dim isFrench As Boolean
        Dim isItalian As Boolean
        Dim isGerman As Boolean
        Dim isSpanish As Boolean
        Dim isDutch As Boolean
    End Structure
    ''' <summary>
    ''' Current user. Authorized decides whether saved pages get the "Trial License" stamp. UserName
    ''' becomes the PDF author, and FirstName, LastName and UserID fill the %FName, %LName and %UID
    ''' name tokens. EmailAddress becomes the mail sender.
    ''' </summary>
    Public Structure UserDef
        Dim Authorized As Boolean
        Dim EmailAddress As String
        Dim UserName As String
        Dim LicenseExpires As Date
        Dim UserID As String
        Dim LicenseType As String
        Dim DocsRemaining As Integer
        Dim FirstName As String
        Dim LastName As String
        Dim Company As String
        Dim Dealer As String
        Dim DealerURL As String
        Dim isRegistered As Boolean
        Dim CurrentProject As String
        Dim ServicesAvailable As Boolean
    End Structure
    ''' <summary>Page properties of a split; declared for the workers' page loops, which hold no members of it yet.</summary>
    Public Class clsPageProps
    End Class
    Public Structure WatchFolderSvcOBJ
        Dim Folder As String
        Dim Profile As String
        Dim Output As String
        Dim Backup As String
        Dim CanWatchFolder As Boolean
    End Structure
    ''' <summary>
    ''' Output options shared by both save functions. PDFEncryptType selects the cipher by code 1 to
    ''' 4, and PDFUserPassword and PDFPassword are passed in the user- and owner-password positions
    ''' of SaveToFile. Any Disallow flag, PDFEncrypt or PDFLinearize sends a save through the
    ''' encrypting overload.
    ''' </summary>
    Public Structure PDFStructure

        Dim PDFDisallowPrint As Boolean
        Dim PDFDisallowCutCopy As Boolean
        Dim PDFDisallowModify As Boolean
        Dim PDFLinearize As Boolean
        Dim PDFEncrypt As Boolean
        Dim PDFEncryptType As Integer
        Dim PDFPassword As String
        Dim PDFUserPassword As String
        Dim PDFOwnerPassword As String
        Dim PDFBookMarkPages As Boolean
        Dim PDFBookMarkSplits As Boolean
        Dim PDFBookmarkDocuments As Boolean
        Dim SaveToPDFA As Boolean
        Dim SearchablePDF As Boolean
        Dim SavetoPDFHeader As Boolean
        Dim PDFBookMarkPattern As String
        Dim PDFDisallowAccessibility As Boolean

    End Structure
    ''' <summary>
    ''' These five instances are the shared state the functions below read. gdSaveToPDF may also
    ''' write PDFSettings.PDFUserPassword, so its value can change as a side effect of saving.
    ''' </summary>
    Public PDFSettings As New PDFStructure
    Public IRSession As New IRSessionDef
    Public CurrentDoc As New DocInfo
    Public CurrentUser As New UserDef
    Public OCRSettings As New OCRStructure
    ''' <summary>
    ''' Writes one PDF per child of the tree's first root node, holding that split's page range from
    ''' inGDPDF, under MiningProps.DestinationFolder with a name built from MiningProps templates.
    ''' It returns how many splits were processed, so three child nodes give 3. An empty tree shows
    ''' a message and returns 0, and any exception is logged and returns 0. A nonzero numSelected
    ''' limits output to pages whose "selected" private tag is "1".
    ''' </summary>
    Public Function gdSaveDocSplitsToPDF(intree As TreeGX, inGDPDF As GdPicturePDF, Optional AppendtoExisting As Boolean = False, Optional numSelected As Integer = 0) As Integer
        Dim i As Integer
        Dim m As Integer, n As Integer
        Dim OutFile As String
        Dim tempgdPDF As New GdPicturePDF
        Dim outPDF2 As New GdPicturePDF
        Try
            Dim j As Integer
            Dim status As GdPictureStatus
            Dim outPDF As GdPicturePDF
            Dim PDFSubject As String = ""
            Dim gdImageID As Integer
            Dim delString As String
            Dim pageCount As Integer
            Dim outText As String
            Dim tmpPageStart As String = ""
            Dim tmpPageEnd As String = ""
            Dim splitStart As Integer
            Dim splitEnd As Integer
            Dim searchPDFText As Boolean
            Dim mytreeNode As Node
            Dim strPat As String
            Dim tmpArry() As String
            Dim b As Integer
            Dim strFolder As String = ""
            Dim folderPath As String

            outPDF2.SetAuthor(CurrentUser.UserName)
            outPDF2.SetTitle(PDFSubject)
            outPDF2.SetProducer("LanmeRix LLC")
            ' Only the children of Nodes(0) are splits. The root node itself names no pages.
            If intree.Nodes(0).Nodes.Count = 0 Then
                MsgBox("No documents are prepared for splitting")
                Return 0
            End If
            ' Split b reads myDocs(b + 1), so myDocs is 1-based and must hold at least as many
            ' entries as there are child nodes.
            For b = 0 To intree.Nodes(0).Nodes.Count - 1
                ' Each split starts a fresh document in outPDF2. It is PDF/A-1a when SaveToPDFA is
                ' set, whereas gdSaveToPDF uses PDF/A-3b for the same setting.
                If PDFSettings.SaveToPDFA Then
                    outPDF2.NewPDF(PdfConformance.PDF_A_1a)
                Else
                    outPDF2.NewPDF()
                End If
                mytreeNode = intree.Nodes(0).Nodes(b)
                ' An empty rename template is filled in inside MiningProps itself, so the default
                ' stays for later calls. GetFileName matches tokens without regard to case, so
                ' this expands to the date (per IRSession.DateFormat) followed by HHmmssfff.
                If MiningProps.FileRenameString = "" Then
                    MiningProps.FileRenameString = "%date-%time"
                End If
                ' The node's Tag is split into barcodes on "|", and the split's AllRegexData
                ' supplies %regexN values. ".pdf" is appended after expansion, so a template must
                ' not carry its own extension.
                OutFile = GetFileName(MiningProps.FileRenameString, mytreeNode.Tag, "|", "", myDocs(b + 1).AllRegexData) & ".pdf"
                ' With isFolder True, backslashes survive and a template can name subfolders. "/",
                ' ":" and the other reserved characters become "_" first.
                OutFile = ReplaceSpecialCharacters(OutFile, True)
                ' %doc and %split both become the zero-based split index, so the first split is
                ' numbered "0" here. GetOutputString numbers %split differently.
                OutFile = Replace(OutFile, "%doc", b.ToString)
                OutFile = Replace(OutFile, "%split", b.ToString)
                ' Drops empty, "." and ".." segments, so "..\a\.\b.pdf" becomes "a\b.pdf". Because
                ' ":" was already replaced, the result stays a relative path that is then joined
                ' to DestinationFolder.
                OutFile = RemoveRelativeSegments(OutFile)

                ' The folder template cuts the tag into barcodes with DocTypeProps.BarDelimiter,
                ' whereas the file name above always uses "|".
                strFolder = GetFileName(MiningProps.FolderString, mytreeNode.Tag, DocTypeProps.BarDelimiter, "", myDocs(b + 1).AllRegexData)
                strFolder = ReplaceSpecialCharacters(strFolder, True)
                strFolder = Replace(strFolder, "%doc", b.ToString)
                strFolder = Replace(strFolder, "%split", b.ToString)
                strFolder = RemoveRelativeSegments(strFolder)

                ' An empty folder result puts the file straight into DestinationFolder. Otherwise
                ' the subfolder is created first, and CreateDirectory also builds any missing
                ' intermediate folders.
                If strFolder <> "" Then
                    If Not Directory.Exists(MiningProps.DestinationFolder & "\" & strFolder) Then
                        Directory.CreateDirectory(MiningProps.DestinationFolder & "\" & strFolder)
                    End If
                    OutFile = MiningProps.DestinationFolder & "\" & strFolder & "\" & OutFile

                Else
                    OutFile = MiningProps.DestinationFolder & "\" & OutFile
                End If
                ' DataKeyString holds "|"-separated fields with the start page in field 1, and
                ' Cells(1) holds the page count, so start 4 with count 3 covers pages 4 to 6. A
                ' key with two fields or fewer leaves splitStart and splitEnd at the previous
                ' split's values.
                tmpArry = mytreeNode.DataKeyString.Split("|")
                If tmpArry.Length > 2 Then

                    tmpPageStart = tmpArry(1)
                    splitStart = CInt(tmpPageStart)
                    tmpPageEnd = mytreeNode.Cells(1).Text
                    ' Both the start field and the cell text must parse as integers. Otherwise
                    ' CInt throws, and the whole run ends in the Catch with 0.
                    splitEnd = splitStart + CInt(tmpPageEnd) - 1
                End If
                ' %page is replaced on the first pass through this loop, so later passes find no
                ' token. For pages 4 to 6 the name therefore carries "4".
                For i = splitStart To splitEnd
                    OutFile = Replace(OutFile, "%page", i.ToString)
                    strFolder = Replace(strFolder, "%page", i.ToString)
                    ' SelectPage must come first, because GetPagePrivateTag reads the tag of the
                    ' selected page.
                    inGDPDF.SelectPage(i)

                    ' With numSelected 0 every page in the range is taken. Otherwise only pages
                    ' whose "selected" private tag is "1" are copied.
                    If numSelected = 0 Or inGDPDF.GetPagePrivateTag("selected") = "1" Then
                        If False And Not IRSession.RedationEnabled Then
                            j = inGDPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True)
                            outPDF2.AddImageFromGdPictureImage(j, False, True)
                            If Not CurrentUser.Authorized Then

                                outPDF2.SetTextSize(40)
                                outPDF2.DrawText("Arial", 50, 50, "Trial License")
                                outPDF2.DrawText("Arial", 50, CInt(outPDF2.GetPageHeight() - 50), "Trial License")
                            End If

                        Else

                            ' The first page of a split is skipped when DocTypeProps.RemoveSepPage
                            ' is set. For a one-page split that leaves no pages to copy, and a
                            ' warning box is shown instead.
                            If i = splitStart Then
                                If Not DocTypeProps.RemoveSepPage Then
                                    outPDF2.ClonePage(inGDPDF, i)
                                ElseIf splitStart = splitEnd Then
                                    MsgBox("Warning, you have Separation Pages Enabled and this is only 1 page")
                                End If
                            Else
                                outPDF2.ClonePage(inGDPDF, i)
                            End If
                            ' For unlicensed users "Trial License" is drawn twice at text size 40,
                            ' at y 50 and at page height minus 50, on the page just cloned.
                            If Not CurrentUser.Authorized Then
                                outPDF2.SetTextSize(40)
                                outPDF2.DrawText("Arial", 50, 50, "Trial License")
                                outPDF2.DrawText("Arial", 50, CInt(outPDF2.GetPageHeight() - 50), "Trial License")
                            End If
                        End If
                    End If
                Next
                ' splitName is what SendgridMail attaches, so it is set once %page is replaced and
                ' names the file saved below.
                myDocs(b + 1).splitName = OutFile
                PDFSettings.PDFEncrypt = PDFSettings.PDFEncrypt
                ' Any permission restriction, encryption or linearisation sends the save through
                ' the encrypting SaveToFile overload, and otherwise the plain one is used. Each
                ' allow flag is the inverse of its Disallow setting; allowCopy and allowPrinting
                ' are each passed twice, and the fixed True, True and False fill the other
                ' permission positions.
                If PDFSettings.PDFDisallowCutCopy Or PDFSettings.PDFDisallowModify _
                 Or PDFSettings.PDFDisallowPrint Or PDFSettings.PDFEncrypt Or PDFSettings.PDFLinearize Then
                    Dim allowPrinting As Boolean = PDFSettings.PDFDisallowPrint = False '0 = print, 1 = disallow

                    Dim allowCopy As Boolean = PDFSettings.PDFDisallowCutCopy = False
                    Dim notEncrypt As Boolean = PDFSettings.PDFEncrypt = False
                    Dim allowModify As Boolean = PDFSettings.PDFDisallowModify = False


                    Dim encType As PdfEncryption = PdfEncryption.PdfEncryptionNone
                    ' Cipher codes: 3 is AES-128, 2 is RC4-128, 4 is AES-256 and 1 is RC4-40. Any
                    ' other value also gives RC4-40 here, while gdSaveToPDF falls back to AES-256.
                    If PDFSettings.PDFEncryptType = 3 Then
                        encType = PdfEncryption.PdfEncryption128BitAES
                    ElseIf PDFSettings.PDFEncryptType = 2 Then
                        encType = PdfEncryption.PdfEncryption128BitRC4
                    ElseIf PDFSettings.PDFEncryptType = 4 Then
                        encType = PdfEncryption.PdfEncryption256BitAES
                    ElseIf PDFSettings.PDFEncryptType = 1 Then
                        encType = PdfEncryption.PdfEncryption40BitRC4
                    Else
                        encType = PdfEncryption.PdfEncryption40BitRC4
                    End If
                    ' With no owner password set, frmSave is shown modally and the save continues
                    ' only after it closes. The SaveToFile calls below read PDFSettings as it
                    ' stands at that point.
                    If PDFSettings.PDFPassword = "" Then
                        Dim mydia As New frmSave
                        mydia.ShowDialog()
                    End If

                    ' Appending writes the new pages to tmpPDF.pdf in the temp folder, then merges
                    ' the existing file first and the new pages second back into OutFile. Every
                    ' append reuses that one temporary name, so two appends must not run at the
                    ' same time.
                    If AppendtoExisting = True Then
                        If System.IO.File.Exists(OutFile) Then
                            status = outPDF2.SaveToFile(Temp_Path() & "\tmpPDF.pdf", encType, PDFSettings.PDFUserPassword, PDFSettings.PDFPassword, allowPrinting, allowCopy, allowModify, True, True, allowCopy, False, allowPrinting)
                            status = outPDF2.Merge2Documents(OutFile, Temp_Path() & "\tmpPDF.pdf", OutFile)
                            ' A failed save or merge is only logged through GDException, and the
                            ' loop carries on with the next split.
                            If Not status = GdPictureStatus.OK Then
                                GDException("gdSavetoPDF", status)
                            End If
                        Else
                            status = outPDF2.SaveToFile(OutFile, encType, PDFSettings.PDFUserPassword, PDFSettings.PDFPassword, allowPrinting, allowCopy, allowModify, True, True, allowCopy, False, allowPrinting)
                            If Not status = GdPictureStatus.OK Then
                                GDException("gdSavetoPDF", status)
                            End If
                        End If
                    Else
                        status = outPDF2.SaveToFile(OutFile, encType, PDFSettings.PDFUserPassword, PDFSettings.PDFPassword, allowPrinting, allowCopy, allowModify, True, True, allowCopy, False, allowPrinting)
                        If Not status = GdPictureStatus.OK Then
                            GDException("gdSavetoPDF", status)
                        End If
                    End If

                Else
                    If AppendtoExisting = True Then
                        If System.IO.File.Exists(OutFile) Then
                            outPDF2.SaveToFile(Temp_Path() & "\tmpPDF.pdf", True)
                            status = outPDF2.Merge2Documents(OutFile, Temp_Path() & "\tmpPDF.pdf", OutFile)
                            If Not status = GdPictureStatus.OK Then
                                GDException("gdSavetoPDF", status)
                            End If
                            outPDF2.CloseDocument()
                        Else
                            status = outPDF2.SaveToFile(OutFile)
                            If Not status = GdPictureStatus.OK Then
                                GDException("gdSavetoPDF", status)
                            End If
                        End If
                    Else
                        status = outPDF2.SaveToFile(OutFile)
                        If Not status = GdPictureStatus.OK Then
                            GDException("gdSavetoPDF", status)
                        End If
                    End If

                End If
                ' The log line is written after each split whatever the save status was.
                ' CloseDocument releases the split before the next NewPDF.
                WriteLog("  gdtiftoPDF Saved to " & System.IO.Path.GetFileName(OutFile), 1)
                outPDF2.CloseDocument()

            Next
            ' When the For loop finishes, b equals the child count, and that count is the value
            ' returned.
            Return b
        Catch ex As Exception
            WriteLog("gdSavetPDF " & Err.Description, 1)
            Return 0
        Finally
            ' Finally disposes both GdPicturePDF objects on every exit, including the early return
            ' for an empty tree and the Catch path.
            tempgdPDF.Dispose()
            outPDF2.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Splits on both slash kinds and drops each segment that is empty or only dots and spaces once
    ''' trimmed, then rejoins with backslashes. For example, "a//b/../c" gives "a\b\c". Kept
    ''' segments keep their own text, so "..x" survives unchanged.
    ''' </summary>
    Private Function RemoveRelativeSegments(inPath As String) As String
        Dim parts As New System.Collections.Generic.List(Of String)
        For Each part As String In inPath.Split(New Char() {"\"c, "/"c})
            If part.Trim().Trim("."c).Trim() <> "" Then
                parts.Add(part)
            End If
        Next
        Return String.Join("\", parts)
    End Function
    ''' <summary>
    ''' Copies the pages of inGDPDF, or only the selected ones when numSelected is nonzero, into one
    ''' new PDF at outFile. Pages tagged as redacted are rasterised, and bookmarks, compression and
    ''' permissions are applied. It returns True when it reaches the end; a non-OK save status is
    ''' only logged, and False comes only from an exception.
    ''' </summary>
    Public Function gdSaveToPDF(outFile As String, ByRef inGDPDF As GdPicturePDF, ByRef gdthumbs As ThumbnailEx, Optional AppendtoExisting As Boolean = False, Optional numSelected As Integer = 0) As Boolean
        Dim blnisOCRPage As Boolean = False
        Dim j As Integer
        Dim pageCount As Integer
        Dim PDFTitle As String
        Dim OCRText As String
        Dim status As GdPictureStatus
        Dim tmpPDF As GdPictureImaging
        Dim tempgdPDF As GdPicturePDF
        Dim ocrgdPDF As GdPicturePDF
        Dim tmpFileName As String
        Dim strcode As String
        Dim strsegmentcode As String
        Dim gdtiffID As Integer

        Try
            ocrgdPDF = New GdPicturePDF
            tmpPDF = New GdPictureImaging
            ' The output's title is outFile's name without folder or extension.
            PDFTitle = Path.GetFileNameWithoutExtension(outFile)
            Dim outPDF2 As New GdPicturePDF
            ' PDF/A-3b is used for this whole-document save.
            If PDFSettings.SaveToPDFA Then
                outPDF2.NewPDF(PdfConformance.PDF_A_3b)
            Else
                outPDF2.NewPDF()
            End If
            outPDF2.SetAuthor(CurrentUser.UserName)
            outPDF2.SetTitle(PDFTitle)
            outPDF2.SetProducer("LanmeRix LLC")

            pageCount = inGDPDF.GetPageCount()
            ' Page j (1-based) pairs with thumbnail item j - 1 (0-based), so the thumbnail control
            ' must list the pages in document order.
            For j = 1 To pageCount
                inGDPDF.SelectPage(j)

                If numSelected = 0 Or inGDPDF.GetPagePrivateTag("selected") = "1" Then

                    strcode = gdthumbs.GetItemTag(j - 1)
                    ' Field 4 of the thumbnail tag holds the page kind. Any value containing
                    ' "redacted" is rendered at RenderDPI and added as an uncompressed image, so
                    ' only the rendered pixels reach the output and not the page's own text. Every
                    ' other page is cloned as it is.
                    strsegmentcode = GetDataKey2(strcode, 4)
                    If strsegmentcode.Contains("redacted") Then
                        gdtiffID = inGDPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True)
                        outPDF2.AddImageFromGdPictureImage(gdtiffID, PdfAdvancedImageCompression.PdfAdvancedImageCompressionNone)
                    Else
                        outPDF2.ClonePage(inGDPDF, j)

                    End If

                    If Not CurrentUser.Authorized Then
                        outPDF2.SetTextSize(40)
                        outPDF2.DrawText("Arial", 50, 50, "Trial License")
                        outPDF2.DrawText("Arial", 50, CInt(outPDF2.GetPageHeight() - 50), "Trial License")
                    End If
                End If
                tmpPDF.ReleaseGdPictureImage(gdtiffID)

            Next

            ' Bookmarks are copied only when the source has some. This also keeps SaveBookmarks
            ' from showing its "no bookmarks" message on every save.
            If inGDPDF.GetBookmarkCount() > 0 Then
                SaveBookmarks(inGDPDF, outPDF2)
            End If
            ' Bitonal images are compressed with Flate and colour images with JPEG once
            ' compression is enabled. These settings take effect at the SaveToFile calls below.
            outPDF2.SetCompressionForBitonalImage(PdfCompression.PdfCompressionFlate)
            outPDF2.SetCompressionForColorImage((PdfCompression.PdfCompressionJPEG))
            outPDF2.EnableCompression(True)
            ' Uses the same trigger and allow-flag inversion as gdSaveDocSplitsToPDF, but unknown
            ' cipher codes fall back to AES-256 here.
            If PDFSettings.PDFDisallowCutCopy Or PDFSettings.PDFDisallowModify _
                 Or PDFSettings.PDFDisallowPrint Or PDFSettings.PDFEncrypt Or PDFSettings.PDFLinearize Then

                Dim allowPrinting As Boolean = PDFSettings.PDFDisallowPrint = False '0 = print, 1 = disallow
                Dim allowCopy As Boolean = PDFSettings.PDFDisallowCutCopy = False
                Dim notEncrypt As Boolean = PDFSettings.PDFEncrypt = False
                Dim allowModify As Boolean = PDFSettings.PDFDisallowModify = False
                Dim encType As PdfEncryption = PdfEncryption.PdfEncryptionNone
                If PDFSettings.PDFEncryptType = 3 Then
                    encType = PdfEncryption.PdfEncryption128BitAES
                ElseIf PDFSettings.PDFEncryptType = 2 Then
                    encType = PdfEncryption.PdfEncryption128BitRC4
                ElseIf PDFSettings.PDFEncryptType = 4 Then
                    encType = PdfEncryption.PdfEncryption256BitAES
                ElseIf PDFSettings.PDFEncryptType = 1 Then
                    encType = PdfEncryption.PdfEncryption40BitRC4
                Else
                    encType = PdfEncryption.PdfEncryption256BitAES
                End If
                ' With no owner password set, frmSave is shown modally before the encrypted save.
                If PDFSettings.PDFPassword = "" Then
                    Dim mydia As New frmSave
                    mydia.ShowDialog()
                End If
                ' An empty user password is set to the owner password, and the value is written
                ' into PDFSettings, so it stays in place for later saves.
                If PDFSettings.PDFUserPassword = "" Then
                    PDFSettings.PDFUserPassword = PDFSettings.PDFPassword
                End If

                If AppendtoExisting = True Then
                    If System.IO.File.Exists(outFile) Then
                        status = outPDF2.SaveToFile(Temp_Path() & "\tmpPDF.pdf", encType, PDFSettings.PDFUserPassword, PDFSettings.PDFPassword, allowPrinting, allowCopy, allowModify, True, True, allowCopy, False, allowPrinting)
                        status = outPDF2.Merge2Documents(outFile, Temp_Path() & "\tmpPDF.pdf", outFile)
                        If Not status = GdPictureStatus.OK Then
                            GDException("gdSavetoPDF", status)
                        End If
                    Else
                        status = outPDF2.SaveToFile(outFile, encType, PDFSettings.PDFUserPassword, PDFSettings.PDFPassword, allowPrinting, allowCopy, allowModify, True, True, allowCopy, False, allowPrinting)
                        If Not status = GdPictureStatus.OK Then
                            GDException("gdSavetoPDF", status)
                        End If
                    End If
                Else
                    status = outPDF2.SaveToFile(outFile, encType, PDFSettings.PDFUserPassword, PDFSettings.PDFPassword, allowPrinting, allowCopy, allowModify, True, True, allowCopy, False, allowPrinting)
                    If Not status = GdPictureStatus.OK Then
                        GDException("gdSavetoPDF", status)
                    End If
                End If

            Else
                If AppendtoExisting = True Then
                    If System.IO.File.Exists(outFile) Then
                        outPDF2.SaveToFile(Temp_Path() & "\tmpPDF.pdf", True)
                        status = outPDF2.Merge2Documents(outFile, Temp_Path() & "\tmpPDF.pdf", outFile)
                        If Not status = GdPictureStatus.OK Then
                            GDException("gdSavetoPDF", status)
                        End If
                        outPDF2.CloseDocument()
                    Else
                        status = outPDF2.SaveToFile(outFile)


                        If Not status = GdPictureStatus.OK Then
                            GDException("gdSavetoPDF", status)
                        End If
                    End If
                Else
                    ' Without appending, an existing unencrypted target is not overwritten:
                    ' GetSequFileName picks a numbered name such as "name_00001.pdf", and the log
                    ' line below shows that new name. The encrypted branch above saves over an
                    ' existing file.
                    If System.IO.File.Exists(outFile) Then
                        outFile = GetSequFileName(outFile)
                    End If
                    status = outPDF2.SaveToFile(outFile)

                    If Not status = GdPictureStatus.OK Then
                        GDException("gdSavetoPDF", status)
                    End If
                End If

            End If
            outPDF2.CloseDocument()
            outPDF2.Dispose()
            WriteLog("  PDF Saved to " & System.IO.Path.GetFileName(outFile), 1)
            outPDF2.CloseDocument()
            outPDF2 = Nothing
            Return True
        Catch ex As Exception
            WriteLog("gdSavetPDF " & Err.Description, 1)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rebuilds the bookmark tree of SourcePDF in destPDF. It walks the top-level items and three
    ''' nested levels below each, creating every child under the ID its copied parent received.
    ''' Items nested deeper are not visited, and exceptions are swallowed.
    ''' </summary>
    Public Sub SaveBookmarks(SourcePDF As GdPicturePDF, ByRef destPDF As GdPicturePDF)
        Dim mystatus As GdPictureStatus
        Try

            Dim BookmarkID As Integer = 0
            Dim curBookmarkID As Integer
            Dim strURI As String
            Dim strFile As String
            BookmarkID = SourcePDF.GetBookmarkRootID()
            curBookmarkID = 0
            Dim titles As String = "SaveBookmarks"

            ' GetStat reports the status of the last GdPicture call, here GetBookmarkRootID. A
            ' document without an outline gives PropertyNotFound, which leads to the message box
            ' below.
            mystatus = SourcePDF.GetStat()
            Dim curRootid As Integer = 0
            If mystatus = GdPictureStatus.OK Then
                ' Retrieve all the bookmark items of the PDF document
                While BookmarkID <> 0 And mystatus = GdPictureStatus.OK

                    ' Parent 0 makes the copy a top-level item, and the ID returned becomes the
                    ' parent for the copies of its children.
                    curRootid = SaveBookmarkItem(SourcePDF, destPDF, BookmarkID, 0, 0)
                    ' Check the possibility of a bookmark children
                    If SourcePDF.GetBookmarkChildCount(BookmarkID) > 0 Then
                        Dim curchildSub1ID1 As Integer = 0
                        ' Retrieve all the bookmark subitems of a parent bookmark
                        Dim SourceChildID As Integer = SourcePDF.GetBookmarkFirstChildID(BookmarkID)
                        ' Each level re-reads GetStat after every navigation call, so an error
                        ' while walking a level ends that level's loop. The enclosing loop then
                        ' resumes with its own next item.
                        mystatus = SourcePDF.GetStat()
                        While mystatus = GdPictureStatus.OK AndAlso SourceChildID > 0
                            curchildSub1ID1 = SaveBookmarkItem(SourcePDF, destPDF, SourceChildID, curRootid, 0)
                            If SourcePDF.GetBookmarkChildCount(SourceChildID) > 0 Then


                                Dim curchildSub2ID1 As Integer = 0
                                ' Retrieve all the bookmark items of the PDF document

                                Dim browseSUBID As Integer = SourcePDF.GetBookmarkFirstChildID(SourceChildID)
                                mystatus = SourcePDF.GetStat()
                                While mystatus = GdPictureStatus.OK AndAlso browseSUBID > 0
                                    curchildSub2ID1 = SaveBookmarkItem(SourcePDF, destPDF, browseSUBID, curchildSub1ID1, 0)

                                    If SourcePDF.GetBookmarkChildCount(browseSUBID) > 0 Then
                                        Dim curchildSub3ID1 As Integer = 0
                                        ' Retrieve all the bookmark items of the PDF document

                                        Dim browseChildID As Integer = SourcePDF.GetBookmarkFirstChildID(browseSUBID)
                                        mystatus = SourcePDF.GetStat()
                                        While mystatus = GdPictureStatus.OK AndAlso browseChildID > 0
                                            ' The ID of a fourth-level copy is not used further,
                                            ' since no deeper level is read.
                                            curchildSub3ID1 = SaveBookmarkItem(SourcePDF, destPDF, browseChildID, curchildSub2ID1, 0)

                                            browseChildID = SourcePDF.GetBookmarkNextID(browseChildID)
                                            mystatus = SourcePDF.GetStat()
                                        End While
                                    End If

                                    browseSUBID = SourcePDF.GetBookmarkNextID(browseSUBID)
                                    mystatus = SourcePDF.GetStat()
                                End While


                            End If

                            SourceChildID = SourcePDF.GetBookmarkNextID(SourceChildID)
                            mystatus = SourcePDF.GetStat()
                        End While
                    End If

                    BookmarkID = SourcePDF.GetBookmarkNextID(BookmarkID)
                    mystatus = SourcePDF.GetStat()
                End While

                mystatus = SourcePDF.GetStat()

            Else
                If mystatus = GdPictureStatus.PropertyNotFound Then
                    MessageBox.Show("This PDF document doesn't contain any bookmarks.", titles)
                Else
                    MessageBox.Show("The GetBookMarkRootID() method has failed with the status: " + mystatus.ToString(), titles)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Copies one bookmark's title and action into outpdf under parent inRoot and returns the new
    ''' bookmark's ID. When the action cannot be read or is of another kind, nothing is created and
    ''' 0 is returned, so that item's children are then created with parent 0. A positive
    ''' intPageOffset shifts page targets, and the callers here pass 0.
    ''' </summary>
    Public Function SaveBookmarkItem(inPDF As GdPicturePDF, ByRef outpdf As GdPicturePDF, InID As Integer, inRoot As Integer, intPageOffset As Integer) As Integer
        Dim strbmark As String
        Dim bmID As Integer
        Dim newbmID As Integer
        Dim ActionType As PdfActionType
        Dim myID As Integer = 0
        Dim appFile As String = ""
        Dim docFile As String = ""
        Dim directory As String = ""
        Dim status As GdPictureStatus
        Dim NewWindow As Boolean
        Dim LaunchOperation As PdfActionLaunchOperation = Nothing
        Dim intPage As Integer = -1

        strbmark = inPDF.GetBookmarkTitle(InID)
        bmID = inPDF.GetBookmarkActionID(InID)

        ' The action type is compared by its numeric codes in the Select below.
        ActionType = inPDF.GetActionType(bmID)

        myID = 0

        Select Case ActionType
            ' Codes 0, 9 and 18 are read as page destinations. The copy always uses the XYZ
            ' destination type with the source's page, position, scale and angle, whatever type
            ' the source had.
            Case 0, 9, 18

                Dim actionGoToType As PdfDestinationType = -1
                Dim pageNumber As Integer = -1
                Dim posX As Single = 0.0F
                Dim posY As Single = 0.0F
                Dim scaleX As Single = 0.0F
                Dim scaleY As Single = 0.0F
                Dim angle As Single = 0.0F
                status = inPDF.GetActionPageDestination(bmID, actionGoToType, intPage, posX, posY, scaleX, scaleY, angle)
                ' An offset of 0 or less leaves the page as read; page 2 with offset 5 would
                ' become 7.
                If intPageOffset > 0 Then
                    intPage = intPage + intPageOffset
                End If
                If status = GdPictureStatus.OK Then
                    myID = outpdf.NewActionGoTo(PdfDestinationType.PdfDestinationTypeXYZ, intPage, posX, posY, scaleX, scaleY, angle)
                    newbmID = outpdf.NewBookmark(inRoot, strbmark)
                    outpdf.SetBookmarkAction(newbmID, myID)
                End If
            ' Code 3 is copied as a launch action with its application, document, directory,
            ' operation and new-window flag, and only when reading it succeeded.
            Case 3
                status = inPDF.GetActionLaunchDestination(bmID, appFile, docFile, directory, LaunchOperation, NewWindow)
                If (status = GdPictureStatus.OK) Then
                    myID = outpdf.NewActionLaunch(appFile, docFile, directory, LaunchOperation, NewWindow)
                    newbmID = outpdf.NewBookmark(inRoot, strbmark)
                    outpdf.SetBookmarkAction(newbmID, myID)
                End If
                intPage = -1


            Case 11 '' javascript
                myID = 0
                intPage = -1
        End Select
        Return newbmID
    End Function
    ''' <summary>
    ''' Renders page inPage, runs OCR on the given rectangle and returns the last match of strRegex
    ''' in the recognised text. It returns "" when nothing matches or when any step fails.
    ''' </summary>
    Public Function gdExtractOCRTextbyRegion(ByRef inGDPDF As GdPicturePDF, inPage As Integer, strRegex As String, sleft As Single, singletop As Single, swidth As Single, sheight As Single) As String
        Try
            Dim selectedPageWidth As Single
            Dim selectedPageheight As Single
            Dim pageTop As Single
            Dim pageLeft As Single
            Dim pageHeight As Single
            Dim pageWidth As Single
            Dim outTiff As Integer
            Dim gdImage As Integer
            Dim PDFImage As GdPicturePDF
            Dim gdpic As GdPictureImaging
            Dim imgrampInst As New ImageRampLib.ImageRampAPI
            Dim status1 As Integer
            Dim outtext As String = ""
            Dim TiffName As String
            Dim PDFName As String
            PDFImage = New GdPicturePDF
            gdpic = New GdPictureImaging
            inGDPDF.SelectPage(inPage)

            ' The page is rendered at IRSession.RenderDPI, so the rectangle has to be given in
            ' pixels of that rendering.
            gdImage = inGDPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True)
            TiffName = Temp_Path() & "\ocrPage" & inPage.ToString & ".tif"
            PDFName = Temp_Path() & "\ocrPage" & inPage.ToString & ".pdf"


            selectedPageheight = gdpic.GetHeight(gdImage)
            selectedPageWidth = gdpic.GetWidth(gdImage)
            ' Each coordinate is divided and then multiplied by the same image dimension, so it
            ' passes through unchanged; top 300 on a 3300-pixel-high image stays 300. The
            ' rectangle is therefore used as pixel coordinates exactly as passed.
            pageTop = singletop / selectedPageheight * gdpic.GetHeight(gdImage)
            pageLeft = sleft / selectedPageWidth * gdpic.GetWidth(gdImage)
            pageHeight = sheight / selectedPageheight * gdpic.GetHeight(gdImage)
            pageWidth = swidth / selectedPageWidth * gdpic.GetWidth(gdImage)
            imgrampInst.OCRThickenCharacters = False
            imgrampInst.OCRRemUnderlines = False
            imgrampInst.OCRRemoveGridLines = True

            ' The clip is written as a CCITT Group 4 TIFF named ocrClip.tif in the temp folder and
            ' also copied to the system clipboard. Both images are released before OCR starts. The
            ' file name is fixed, so two calls must not overlap.
            Dim myclip As Integer = gdpic.CreateClonedGdPictureImageArea(gdImage, pageLeft, pageTop, pageWidth, pageHeight)
            gdpic.SaveAsTIFF(myclip, Temp_Path() & "\ocrClip.tif", TiffCompression.TiffCompressionCCITT4)
            gdpic.CopyToClipboard(myclip)
            gdpic.ReleaseGdPictureImage(myclip)
            gdpic.ReleaseGdPictureImage(gdImage)

            imgrampInst.OCRThickenCharacters = False
            imgrampInst.OCRRemUnderlines = False
            imgrampInst.OCRRemoveGridLines = True
            ' An OCRMode of "tesseract", in any case, uses OCRTesseractClipboard. Every other mode
            ' uses OCRNicomClipboard on the same file.
            If OCRSettings.OCRMode.ToLower = "tesseract" Then
                outtext = imgrampInst.OCRTesseractClipboard(Temp_Path() & "\ocrClip.tif")
            Else
                outtext = imgrampInst.OCRNicomClipboard(Temp_Path() & "\ocrClip.tif", 0, "")
            End If

            Try
                Dim ROptions As System.Text.RegularExpressions.RegexOptions = SetRegexOptions()
                Dim r As New Regex(strRegex, ROptions)
                Dim patternfirst As String = ""
                Dim m As Match = Nothing
                Dim mycount As Integer = 0
                ' patternfirst is overwritten on every match, so matches "A1" then "B2" return
                ' "B2". With no matches, m stays Nothing and the method returns "".
                For Each m In r.Matches(outtext)
                    patternfirst = m.Value
                    mycount += 1
                Next
                If IsNothing(m) Then
                    Return ""

                End If
                If m.Success Then
                    Return patternfirst
                Else
                    Return ""

                End If
            Catch ex As Exception
                ' An invalid pattern shows a message box and falls through to return "".
                MsgBox("GetRegexHits: " & ex.Message)
            End Try
            Return ""
        Catch ex As Exception
            WriteLog("gdOCRtPDF " & Err.Description, 1)

            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Replaces each image-only page of inGDPDF with an OCRed copy made from a rendered TIFF,
    ''' keeping page order and page count. A page counts as image-only by its thumbnail tag, or by
    ''' GetDocType when the tag says "pdf". Pages whose OCR call returns False stay as they were,
    ''' and any exception ends the run and is logged.
    ''' </summary>
    Public Sub gdOCRToPDF(ByRef inGDPDF As GdPicturePDF, ByRef gdthumbs As ThumbnailEx, Optional numSelected As Integer = 0)
        Try
            Dim j As Integer
            Dim gdtiffID As Integer
            Dim OutFile As String
            Dim SourceFile As String
            Dim gdPDF As New GdPicturePDF
            Dim gdpic As GdPictureImaging
            Dim strCode As String
            Dim strsegmentcode As String
            Dim pagecount As Integer
            Dim imgrampInst As New ImageRampLib.ImageRampAPI

            gdpic = New GdPictureImaging
            pagecount = inGDPDF.GetPageCount()
            For j = 1 To pagecount
                inGDPDF.SelectPage(j)

                strCode = gdthumbs.GetItemTag(j - 1)
                strsegmentcode = GetDataKey2(strCode, 4)
                ' A "pdf" tag is refined by inspecting the selected page, so "pdfimage" pages join
                ' "image" and "redacted" ones below. "pdftext", "pdtext" and "pdfocr" pages are
                ' left alone.
                If strsegmentcode = "pdf" Then
                    strsegmentcode = GetDocType(inGDPDF)
                End If
                If numSelected = 0 Or inGDPDF.GetPagePrivateTag("selected") = "1" Then
                    If strsegmentcode = "image" Or strsegmentcode = "redacted" Or strsegmentcode = "pdfimage" Then
                        ' The thumbnail is shown selected while its page is worked on and cleared
                        ' once the page is done.
                        gdthumbs.SetItemSelectState(j - 1, True)
                        inGDPDF.SelectPage(j)
                        gdtiffID = inGDPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True)
                        ' Each page gets its own ocrPage<j>.tif and ocrPage<j>.pdf in the temp
                        ' folder, named by its page number.
                        SourceFile = Temp_Path() & "\ocrPage" & j.ToString & ".tif"
                        OutFile = Temp_Path() & "\ocrPage" & j.ToString & ".pdf"
                        gdpic.SaveAsTIFF(gdtiffID, SourceFile, TiffCompression.TiffCompressionCCITT4)
                        gdpic.ReleaseGdPictureImage(gdtiffID)

                        imgrampInst.OCRThickenCharacters = False
                        imgrampInst.OCRRemUnderlines = False
                        imgrampInst.OCRRemoveGridLines = True

                        ' OCRNicomZone with "fullpage" turns the TIFF into OutFile. On success,
                        ' the new first page is cloned to the end, swapped into position j, and
                        ' the old page, now last, is deleted. With 5 pages and j = 2, the clone
                        ' becomes page 6, the swap moves the original to 6, and the delete leaves
                        ' 5 pages again, which the loop's fixed pagecount relies on.
                        If imgrampInst.OCRNicomZone("fullpage", SourceFile, 1, 1, OutFile) Then
                            gdPDF.LoadFromFile(OutFile, True)
                            inGDPDF.ClonePage(gdPDF, 1)
                            inGDPDF.SwapPages(inGDPDF.GetPageCount(), j)
                            inGDPDF.DeletePage(inGDPDF.GetPageCount())
                            ' Only "|image" becomes "|ocr", so "a|b|c|d|image" gives
                            ' "a|b|c|d|ocr". Tags ending in "redacted" keep their text.
                            strCode = Replace(strCode, "|image", "|ocr")
                            gdthumbs.SetItemTag(j - 1, strCode)
                            gdPDF.CloseDocument()
                        End If
                        gdPDF.CloseDocument()

                        gdthumbs.SetItemSelectState(j - 1, False)

                    End If

                End If
            Next
            WriteLog("  gdOCRtPDF Saved to ", 1)

        Catch ex As Exception
            WriteLog("gdOCRtPDF " & Err.Description, 1)

        End Try
    End Sub
    ''' <summary>
    ''' Classifies a file by its extension, ignoring case: DOCX and RTF give "text", HTML gives
    ''' "html", TIFF, JPEG and PNG give "image", and PDF is loaded and passed to GetDocType. Other
    ''' extensions give "", and an exception gives Nothing.
    ''' </summary>
    Public Function GetDocTypeByFile(inFile As String) As String
        Try
            Dim strdocType As String = ""
            Dim gdPDF As New GdPicturePDF
            Select Case System.IO.Path.GetExtension(inFile).ToUpper
                Case ".DOCX", ".RTF"
                    strdocType = "text"
                Case ".HTML", ".HTM"
                    strdocType = "html"
                Case ".TIF", ".TIFF", ".JPG", ".JPEG", ".PNG"
                    strdocType = "image"
                Case ".PDF"
                    ' GetDocType inspects whichever page is selected right after loading, and the
                    ' document is closed as soon as the type is known.
                    gdPDF.LoadFromFile(inFile)
                    strdocType = GetDocType(gdPDF)
                    gdPDF.CloseDocument()
            End Select
            Return strdocType
        Catch ex As Exception
            Return Nothing

        End Try

    End Function
    ''' <summary>
    ''' Classifies the currently selected page of InPDF. A page without text is "pdfimage", and a
    ''' page with text is "pdftext", or "pdtext" when IsPageImage is True. It becomes "pdfocr" when
    ''' its single image covers the page to within about 0.5% both ways. Callers compare these
    ''' strings exactly, so "pdtext" and "pdftext" are different kinds. Exceptions give Nothing.
    ''' </summary>
    Public Function GetDocType(InPDF As GdPicturePDF) As String
        Try
            Dim strDocType As String
            Dim singleTop As Single
            Dim singleLeft As Single
            Dim singleWidth As Single
            Dim singleHeight As Single
            Dim singlerotate As Single
            Dim singleSkew As Single
            Dim pageWidth As Single
            Dim pageHeight As Single
            Dim eWidth As Single
            Dim eHeight As Single
            strDocType = "pdfimage"
            If InPDF.IsPageImage() = True Then
                strDocType = "pdfimage"
                If InPDF.PageHasText() = True Then
                    strDocType = "pdtext"
                    If InPDF.GetPageImageCount = 1 Then
                        ' SetMeasurementUnit changes the unit of the whole document object, so
                        ' later callers on the same InPDF see the change. IRSearchPDFtoRegex sets
                        ' inches itself before it measures.
                        InPDF.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitUndefined)

                        InPDF.GetPageImageSize(0, eWidth, eHeight)
                        InPDF.GetPageImageCoordinates(0, singleTop, singleLeft, singleWidth, singleHeight, singlerotate, singleSkew)
                        pageWidth = InPDF.GetPageWidth
                        pageHeight = InPDF.GetPageHeight
                        ' All four ratios must be at least 0.995, which holds only when image and
                        ' page sizes differ by under about 0.5% either way. A 612 by 792 page with
                        ' a 611 by 792 image passes (611/612 ≈ 0.9984), while a 600-wide image
                        ' fails (600/612 ≈ 0.980).
                        If pageWidth / singleWidth >= 0.995 And pageHeight / singleHeight >= 0.995 And singleWidth / pageWidth >= 0.995 And singleHeight / pageHeight >= 0.995 Then
                            strDocType = "pdfocr"
                        End If
                    End If
                End If
            Else
                ' A page whose text is empty keeps the default "pdfimage".
                If InPDF.GetPageText <> "" Then
                    strDocType = "pdftext"
                    If InPDF.GetPageImageCount = 1 Then
                        InPDF.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitUndefined)
                        InPDF.GetPageImageSize(0, eWidth, eHeight)
                        InPDF.GetPageImageCoordinates(0, singleTop, singleLeft, singleWidth, singleHeight, singlerotate, singleSkew)
                        pageWidth = InPDF.GetPageWidth
                        pageHeight = InPDF.GetPageHeight
                        If pageWidth / singleWidth >= 0.995 And pageHeight / singleHeight >= 0.995 And singleWidth / pageWidth >= 0.995 And singleHeight / pageHeight >= 0.995 Then
                            strDocType = "pdfocr"
                        End If
                    End If
                End If
            End If
            Return strDocType

        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Expands date, time, page, sequence, barcode and field tokens in inoriginalString, matching
    ''' them without regard to case. A blank template and any runtime error both give "". A result
    ''' that ends up empty becomes the date plus HHmmssfff unless AllowReturnEmptyString is True.
    ''' Barcodes and fields are split on "|" here.
    ''' </summary>
    Public Function GetOutputString(inoriginalString As String, inBarcode As String, inFields As String, inDelimiter As String, Optional AllowReturnEmptyString As Boolean = False, Optional locPageCount As String = "1") As String

        Dim numBarcodes As String
        Dim BarCodes() As String
        Dim locFields() As String
        Dim replaceCount As Integer
        Dim charCount As Integer
        Dim tmpInString As String
        'date functions
        Dim strCurrDate As String
        Dim estMonth As String
        Dim estDay As String
        Dim strCurrMinute As String
        Dim myDate As Date

        ' Templates that are empty or hold only spaces return "" before any token work, even when
        ' AllowReturnEmptyString is False.
        If Trim(inoriginalString) = "" Then
            Return ""
        End If
        numBarcodes = "0"
        tmpInString = inoriginalString
        ' From here on, any runtime error jumps to errorhandle, which returns "".
        On Error GoTo errorhandle

        myDate = Now()
        'Get the current date based on local time.

        If Month(myDate) < 10 Then
            estMonth = "0" & Month(myDate)
        Else
            estMonth = Month(myDate)
        End If
        If DateAndTime.Day(myDate) < 10 Then
            estDay = "0" & DateAndTime.Day(myDate)
        Else
            estDay = DateAndTime.Day(myDate)
        End If
        ' Dates here are year-month-day, unlike GetFileName, which defaults to month-day-year.
        strCurrDate = Year(myDate) & "-" & estMonth & "-" & estDay

        tmpInString = Replace(tmpInString, "%date", strCurrDate, , , CompareMethod.Text)
        ' %page takes locPageCount, which defaults to "1", while [page] below always becomes "1".
        tmpInString = Replace(tmpInString, "%page", locPageCount, , , CompareMethod.Text)
        ' One call increments the shared ActiveFile.SplitNumber once, however many %seq or %split
        ' tokens appear, and both kinds get the same new value. SplitNumber 4 with "%seq-%split"
        ' gives "5-5" and leaves the counter at 5.
        If tmpInString.ToLower.Contains("%seq") Or tmpInString.ToLower.Contains("%split") Then
            ActiveFile.SplitNumber += 1
            tmpInString = Replace(tmpInString, "%seq", ActiveFile.SplitNumber.ToString, , , CompareMethod.Text)
            tmpInString = Replace(tmpInString, "%split", ActiveFile.SplitNumber.ToString, , , CompareMethod.Text)
        End If

        tmpInString = Replace(tmpInString, "[date]", strCurrDate, , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "[page]", "1", , , CompareMethod.Text)
        ' %utctime uses UTC hours, minutes and seconds, while %time below uses local time with
        ' milliseconds.
        If InStr(tmpInString, "%utctime", CompareMethod.Text) > 0 Then
            strCurrMinute = Format(DateTime.UtcNow, "HHmmss")
            tmpInString = Replace(tmpInString, "%utctime", strCurrMinute, , , CompareMethod.Text)
            replaceCount += 1
        End If
        If InStr(tmpInString, "%time", CompareMethod.Text) > 0 Then
            strCurrMinute = Format(Now(), "HHmmssfff")
            tmpInString = Replace(tmpInString, "%time", strCurrMinute, , , CompareMethod.Text)
            replaceCount += 1
        End If
        If InStr(tmpInString, "%hour", CompareMethod.Text) > 0 Then
            strCurrMinute = Format(Now(), "HH")
            tmpInString = Replace(tmpInString, "%hour", strCurrMinute, , , CompareMethod.Text)
            replaceCount += 1
        End If
        If InStr(tmpInString, "%minute", CompareMethod.Text) > 0 Then
            strCurrMinute = Format(Now(), "mm")
            tmpInString = Replace(tmpInString, "%minute", strCurrMinute, , , CompareMethod.Text)
            replaceCount += 1

        End If
        ' %fields becomes the date, a dash and local HHmmssfff; it is not filled from the field
        ' values.
        If InStr(tmpInString, "%fields", CompareMethod.Text) > 0 Then
            strCurrMinute = Format(Now(), "HHmmssfff")
            tmpInString = Replace(tmpInString, "%fields", strCurrDate & "-" & strCurrMinute, , , CompareMethod.Text)
            replaceCount += 1
        End If
        If InStr(tmpInString, "[time]", CompareMethod.Text) > 0 Then
            strCurrMinute = Format(Now(), "HHmmssfff")
            tmpInString = Replace(tmpInString, "[time]", strCurrMinute, , , CompareMethod.Text)
            replaceCount += 1
        End If

        ' Both arrays hold sixteen entries, 0 to 15, matching the copy limit below; later
        ' barcodes or fields are ignored.
        Dim localAtBarCode(15) As String
        Dim localAtZone(15) As String
        For charCount = 0 To UBound((localAtBarCode))
            localAtBarCode(charCount) = ""
        Next
        For charCount = 0 To UBound(localAtZone)
            localAtZone(charCount) = ""
        Next

        'Barcode
        If Trim(inBarcode) <> "" Then
            BarCodes = Split(inBarcode, "|")
            ' numBarcodes counts every "|" part, including parts past the sixteenth that are not
            ' copied. "A||B" counts 3, with an empty second barcode.
            numBarcodes = (UBound(BarCodes) + 1).ToString
            For charCount = 0 To UBound(BarCodes)
                ' Leaving the loop once index 15 is written keeps the copy within the sixteen
                ' slots.
                localAtBarCode(charCount) = BarCodes(charCount)
                If charCount >= 15 Then
                    Exit For
                End If
            Next
        End If
        'fields
        If Trim(inFields) <> "" Then
            locFields = Split(inFields, "|")
            For charCount = 0 To UBound(locFields)
                localAtZone(charCount) = locFields(charCount)
                If charCount >= 15 Then
                    Exit For
                End If
            Next
        End If
        ' With no barcodes, %NumBarcodes becomes "0".
        tmpInString = Replace(tmpInString, "%NumBarcodes", numBarcodes, , , CompareMethod.Text)

        ' Slot 0 is the first barcode here, so "A|B" maps [Barcode1], %bar1 and %Barcode1 to "A".
        ' GetFileName shifts its list by one instead.
        tmpInString = Replace(tmpInString, "[Barcode1]", localAtBarCode(0), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "[Barcode2]", localAtBarCode(1), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "[Barcode3]", localAtBarCode(2), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "[Barcode4]", localAtBarCode(3), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "[Barcode5]", localAtBarCode(4), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "[Barcode6]", localAtBarCode(5), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "[Barcode7]", localAtBarCode(6), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "[Barcode8]", localAtBarCode(7), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "[Barcode9]", localAtBarCode(8), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "[Barcode10]", localAtBarCode(9), , , CompareMethod.Text)
        ' %bar10 is replaced before %bar1, so "%bar10" is not consumed as "%bar1" followed by "0".
        ' The same order is used for %Barcode10, %field10 and %zone10 below.
        tmpInString = Replace(tmpInString, "%bar10", localAtBarCode(9), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%bar1", localAtBarCode(0), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%bar2", localAtBarCode(1), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%bar3", localAtBarCode(2), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%bar4", localAtBarCode(3), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%bar5", localAtBarCode(4), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%bar6", localAtBarCode(5), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%bar7", localAtBarCode(6), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%bar8", localAtBarCode(7), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%bar9", localAtBarCode(8), , , CompareMethod.Text)


        tmpInString = Replace(tmpInString, "%Barcode10", localAtBarCode(9), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%Barcode1", localAtBarCode(0), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%Barcode2", localAtBarCode(1), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%Barcode3", localAtBarCode(2), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%Barcode4", localAtBarCode(3), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%Barcode5", localAtBarCode(4), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%Barcode6", localAtBarCode(5), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%Barcode7", localAtBarCode(6), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%Barcode8", localAtBarCode(7), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%Barcode9", localAtBarCode(8), , , CompareMethod.Text)
        ' Both all-barcodes tokens take the raw input with its "|" separators still in it.
        tmpInString = Replace(tmpInString, "%AllBarcodes", inBarcode, , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%AllBars", inBarcode, , , CompareMethod.Text)

        tmpInString = Replace(tmpInString, "%field10", localAtZone(9), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%field1", localAtZone(0), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%field2", localAtZone(1), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%field3", localAtZone(2), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%field4", localAtZone(3), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%field5", localAtZone(4), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%field6", localAtZone(5), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%field7", localAtZone(6), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%field8", localAtZone(7), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%field9", localAtZone(8), , , CompareMethod.Text)

        tmpInString = Replace(tmpInString, "%zone10", localAtZone(9), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%zone1", localAtZone(0), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%zone2", localAtZone(1), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%zone3", localAtZone(2), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%zone4", localAtZone(3), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%zone5", localAtZone(4), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%zone6", localAtZone(5), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%zone7", localAtZone(6), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%zone8", localAtZone(7), , , CompareMethod.Text)
        tmpInString = Replace(tmpInString, "%zone9", localAtZone(8), , , CompareMethod.Text)

        ' A template that expands to nothing, such as "%bar1" with no barcodes, becomes the date
        ' and HHmmssfff here unless empty results were allowed.
        If tmpInString = "" And Not AllowReturnEmptyString Then
            tmpInString = strCurrDate & " " & Format(Now(), "HHmmssfff")
        End If


        Return tmpInString


errorhandle:
        Return ""

    End Function
    ''' <summary>
    ''' Returns the zero-based field inItem of a "|"-separated key; item 4 of "a|b|c|d|image" is
    ''' "image". Nothing input, too few fields or any error give "".
    ''' </summary>
    Private Function GetDataKey2(ByVal inString As String, ByVal inItem As Integer) As String

        Try
            Dim splitarray() As String
            If IsNothing(inString) Then
                Return ""
            End If

            splitarray = inString.Split("|")
            If splitarray.Length > inItem Then
                Return splitarray(inItem)
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""

        End Try
    End Function
    ''' <summary>
    ''' Returns True when the lower-cased text is one of the listed command words or zoom forms. The
    ''' empty Case branches only keep the True set at the start.
    ''' </summary>
    Private Function OAIsCommand(ByVal incmd As String) As Boolean
        Dim mycmd As String
        OAIsCommand = True
        mycmd = LCase(incmd)
        Select Case mycmd
            Case "zoom ext", "zoom extents", "zoom e"         'Zoom extents
            Case "zoom in", "zin", "zoom i"                    'Zoom In

            Case "zoom out", "zout", "zoom o"                   'Zoom Out

            Case "cut", "copy", "paste"                           'Cut, copy and paste
            Case "deskew"
            Case "despeckle"
            Case "crop"
            Case "batch"
            Case "line", "arc", "arrow", "box", "ellipse", "text", "dimension", "circle", "sketch", "highlight" 'Drawing entities
            Case "polygon", "rubout", "erase"         'Polyline
            Case "width"

            Case "print"
            Case "undo"
            Case "save"
            Case "layer"
            Case "open"
            Case "close"

            Case "exit"
            Case "export"
            Case "next"
            Case "turn"
            Case "invert"
            Case "voptions"
            Case "toptions"
            Case "about"
            Case "measure"
            Case "rotate"
            Case Else
                OAIsCommand = False
        End Select


    End Function
    ''' <summary>
    ''' Appends the typed key, upper-cased, to G_activeCommand and searches the zoom list for ","
    ''' plus the lower-cased result. A single match completes the command through OACompleteCommand,
    ''' several matches keep the text for the next key, and no match beeps and returns False.
    ''' </summary>
    Private Function OAParseZoom(ByVal InKey As Integer) As Boolean
        Dim MyCList As String
        Dim ActiveString As String
        Dim locStr As Long
        Dim locNext As Long

        'Won't execute, Zoom or Regen alone
        MyCList = ",zoom in,zoom out,zoom ext,zoom win"
        ' Chr(InKey) treats the key code as a character code before it is upper-cased.
        ActiveString = G_activeCommand & UCase(Chr(InKey))

        'Does the key match any in List
        locStr = InStr(1, MyCList, "," & LCase(ActiveString))

        If locStr > 0 Then
            'look for another, other than itself
            OAParseZoom = True
            ' The second search starts one past the first hit, which skips that hit's comma, so
            ' finding a second hit means the prefix is shared. "zoom " matches all four entries,
            ' while "zoom i" matches only "zoom in".
            locNext = locStr + 1
            locNext = InStr(locNext, MyCList, "," & LCase(ActiveString), CompareMethod.Text)

            If locNext = 0 Then
                G_ActiveString = ActiveString

                Call OACompleteCommand(G_ActiveString)
            Else
                G_ActiveString = ActiveString
                G_activeCommand = ActiveString
            End If
        Else
            'no match
            OAParseZoom = False
            Beep()
        End If

    End Function
    ''' <summary>
    ''' Same prefix test as OAParseZoom, but against G_CommandList and G_ActiveString, and applied
    ''' only to the text after the first space.
    ''' </summary>
    Private Function oaParseCommand(ByVal InKey As Integer) As Boolean
        'Does the key match any in List
        Dim locStr As Long
        Dim locNext As Long
        Dim locSpace As Long
        Dim ActiveString As String
        G_CommandList = ",zoom,cut,copy,paste,width,erase,rubout"
        G_CommandList = G_CommandList & ",line,text,circle,arc,sketch,highlight,polygon,ellipse,box,arrow,dimension"
        G_CommandList = G_CommandList & ",open,save,print,undo"
        G_CommandList = G_CommandList & ",deskew,despeckle,crop,approve"

        ActiveString = G_ActiveString & UCase(Chr(InKey))
        ' Everything up to and including the first space is dropped, so "ZOOM I" is tested as "I".
        locSpace = InStr(1, ActiveString, " ")
        If locSpace > 0 Then
            ActiveString = Microsoft.VisualBasic.Right(ActiveString, Len(ActiveString) - locSpace)
        End If

        locStr = InStr(1, G_CommandList, "," & LCase(ActiveString))
        ' For example, "C" matches cut, copy and circle and is kept for the next key; "CU" then
        ' matches only cut, and OACompleteCommand turns it into "CUt".
        If locStr > 0 Then
            oaParseCommand = True
            'look for another, other than itself
            locNext = locStr + 1
            locNext = InStr(locNext, G_CommandList, "," & LCase(ActiveString), CompareMethod.Text)

            If locNext = 0 Then
                G_ActiveString = ActiveString

                Call OACompleteCommand(G_ActiveString)
            Else
                G_ActiveString = ActiveString
                G_activeCommand = ActiveString
            End If
        Else
            'no match
            oaParseCommand = False
            Beep()
        End If

    End Function
    ''' <summary>
    ''' Makes text usable as a file or folder name. "*" becomes a space, the characters Windows
    ''' forbids in names become "_" ("\" only when isFolder is False), and control characters below
    ''' code 32 become spaces. "a:b\c" gives "a_b_c" as a file name and "a_b\c" as a folder path.
    ''' Any error returns the input unchanged.
    ''' </summary>
    Public Function ReplaceSpecialCharacters(ByVal InputText As String, Optional isFolder As Boolean = False) As String

        Dim textArray As String
        Dim counter As Integer
        Dim singleChar As String
        Dim MyAsc As Integer
        Dim MyCount As Integer
        MyCount = 0
        singleChar = ""
        MyAsc = 0
        Dim tmpText As String = InputText
        textArray = ""
        Try
            'remove OS restricted characters
            tmpText = Replace(tmpText, "*", " ")
            If Not isFolder Then
                tmpText = Replace(tmpText, "\", "_")
            End If
            tmpText = Replace(tmpText, "/", "_")
            tmpText = Replace(tmpText, ":", "_")        'Not permitted in filename
            tmpText = Replace(tmpText, "?", "_")        'Not permitted in filename
            tmpText = Replace(tmpText, "<", "_")        'Not permitted in filename
            tmpText = Replace(tmpText, ">", "_")        'Not permitted in filename
            ' "|" becomes "_" as well, so a delimiter left inside a barcode value cannot reach the
            ' file name.
            tmpText = Replace(tmpText, "|", "_")        'Not permitted in filename
            tmpText = Replace(tmpText, Chr(34), "_")        'Not permitted in filename

            '****************************************************************************
            'Removes invalid url characters like alarms and NewLines
            '****************************************************************************

            'Now get rid of any ascii characters less than space.
            For MyCount = 1 To Len(tmpText)
                ' Each character maps to exactly one output character, so the result always has
                ' the input's length.
                singleChar = Mid(tmpText, MyCount, 1)

                MyAsc = Asc(singleChar)
                If MyAsc < 32 Then
                    textArray = textArray & " "
                Else
                    textArray = textArray & singleChar
                End If

            Next MyCount

            Return textArray
        Catch
            Return InputText
        End Try

    End Function
    ''' <summary>
    ''' Maps a typed prefix to its full command name, whose capital letters mark the shortest prefix
    ''' accepted. It then rewrites G_activeCommand as the typed part in capitals followed by the
    ''' rest of the name in lower case, so "cu" gives "CUt". A prefix with no matching Case leaves
    ''' G_activeCommand as it was.
    ''' </summary>
    Private Sub OACompleteCommand(ByVal incmd As String)
        On Error GoTo errorhandle2
        Dim mystring As String

        Select Case LCase(incmd)
            Case "ap", "app", "appr", "appro", "approv", "approve"
                G_activeCommand = "APprove"
            Case "arc"
                G_activeCommand = "ARC"
            Case "arr", "arro", "arrow"
                G_activeCommand = "ARRow"
            Case "b", "bo", "box"
                G_activeCommand = "Box"
            Case "ci", "cir", "circ", "circl", "circle"
                G_activeCommand = "CIrcle"
            Case "co", "cop", "copy"
                G_activeCommand = "COpy"
            Case "cr", "cro", "crop"
                G_activeCommand = "CRop"
            Case "cu", "cut"
                G_activeCommand = "CUt"
            Case "desk", "deske", "deskew"
                G_activeCommand = "DESKew"
            Case "desp", "despe", "despec", "despeck", "despeckl", "despeckle"
                G_activeCommand = "DESPeckle"

            Case "z", "zo", "zoo", "zoom"
                G_activeCommand = "Zoom"
            Case "l", "li", "lin"
                G_activeCommand = "Line"
            Case "zoom i", "zoom in"
                G_activeCommand = "Zoom In"
            Case "zoom o", "zoom ou", "zoom out"
                G_activeCommand = "Zoom Out"
            Case "zoom e", "zoom ex", "zoom ext"
                G_activeCommand = "Zoom EXtents"
            Case "zoom w", "zoom wi", "zoom win"
                G_activeCommand = "Zoom win"
            Case "ex", "exp", "expo", "expor", "export"
                G_activeCommand = "EXport"
            Case "el", "ell", "elli", "ellip", "ellips", "ellipse"
                G_activeCommand = "ELlipse"
            Case "h", "hi", "hig", "high", "highli", "highlig", "highligh", "highlight"
                G_activeCommand = "highlight"
            Case "pr", "pri", "prin", "print"
                G_activeCommand = "Print"
            Case "er", "era", "eras", "erase"
                G_activeCommand = "ERase"
            Case "n", "ne", "nex", "next"
                G_activeCommand = "Next"
            Case "me", "mea", "meas", "measu", "measur", "measure"
                G_activeCommand = "Measure"
            Case "sa", "sav", "save"
                G_activeCommand = "Save"
            Case "sk", "ske", "sket", "sketc", "sketch"
                G_activeCommand = "Sketch"
            Case "t", "te", "tex", "text"
                G_activeCommand = "Text"
            Case "pa", "pas", "past", "paste"
                G_activeCommand = "PAste"
            Case "po", "pol", "poly", "polyg", "polygo", "polygon"
                G_activeCommand = "POlygon"
            Case "r", "ru", "rub", "rubo", "rubou", "rubout"
                G_activeCommand = "Rubout"

            Case "di", "dim", "dime", "dimen", "dimens", "dimensi", "dimensio", "dimension"
                G_activeCommand = "Dimension"
            Case "o", "op", "ope", "open"
                G_activeCommand = "Open"
            Case "u", "un", "und", "undo"
                G_activeCommand = "undo"

            Case "w", "wi", "wid", "widt", "width"
                G_activeCommand = "Width"
            Case Else
                'do nothing
        End Select
        'Update the View and Command Line if OK
        If G_activeCommand <> "" Then
            ' If the stored name is shorter than the typed text, Right gets a negative length and
            ' raises an error, and errorhandle2 handles it by leaving the sub.
            mystring = UCase(G_ActiveString) & LCase(Right(G_activeCommand, Len(G_activeCommand) - Len(G_ActiveString)))
            G_activeCommand = mystring
        End If

        Exit Sub
errorhandle2:

    End Sub
    ''' <summary>
    ''' Tidies OCR text: it collapses runs of CRLF line breaks, turns tabs into spaces, collapses
    ''' repeated spaces, removes a space after each CRLF and trims the ends. Nothing or any error
    ''' gives "". instring is late-bound, so the argument must be a String for Contains to work.
    ''' </summary>
    Public Function PrepareOCRString(ByVal instring As Object) As String
        Try
            If IsNothing(instring) Then
                Return ""
            End If

            'removes line feeds
            Do While instring.Contains(vbCrLf & vbCrLf)
                ' Replacing until none remain reduces "a", three CRLFs, "b" to a single CRLF
                ' between the two letters.
                instring = Replace(instring, vbCrLf & vbCrLf, vbCrLf)
            Loop
            'removes tabs
            Do While instring.Contains(vbTab)
                ' Tabs become spaces before the double-space pass, so "a", two tabs, "b" ends as
                ' "a b".
                instring = Replace(instring, vbTab, " ")

            Loop
            'removes double spaces
            Do While instring.Contains("  ")
                instring = Replace(instring, "  ", " ")

            Loop
            'removes start of line spaces
            Do While instring.Contains(vbCrLf & " ")
                ' Only CRLF line breaks are handled, so bare LF passes through. A line holding a
                ' single space becomes an empty line, which the earlier pass no longer collapses.
                instring = Replace(instring, vbCrLf & " ", vbCrLf)

            Loop
            ' VB Trim removes spaces only, so leading or trailing line breaks remain in the
            ' result.
            instring = Trim(instring)
            Return instring
        Catch ex As Exception
            Return ""

        End Try

    End Function
    ''' <summary>
    ''' Expands a file-name template, matching tokens without regard to case. Date, time, user and
    ''' up to five regex values come first, and barcode tokens follow when inBarcode is not empty.
    ''' Any runtime error returns "".
    ''' </summary>
    Public Function GetFileName(inRenameString As String, inBarcode As String, inDelimiter As String, originalFileName As String, INRegex As String, Optional pageNum As Integer = 1) As String


        Dim FileNameArray(15) As String
        Dim outStringVal As String
        outStringVal = inRenameString
        Dim i As Integer
        Dim strCurrDate As String
        Dim myDate As Date
        Dim estMonth As String
        Dim CurrYear As String
        Dim estDay As String
        Dim strTime As String
        On Error GoTo errorhandle
        myDate = Now()
        'Get the current date based on local time.

        If Month(myDate) < 10 Then
            estMonth = "0" & Month(myDate)
        Else
            estMonth = Month(myDate)
        End If
        CurrYear = Year(myDate)
        If DateAndTime.Day(myDate) < 10 Then
            estDay = "0" & DateAndTime.Day(myDate)
        Else
            estDay = DateAndTime.Day(myDate)
        End If
        strCurrDate = estMonth & estDay & Year(myDate)
        ' An empty DateFormat gives month-day-year joined by dashes, such as "03-07-" plus the
        ' year. Otherwise DateFormat is a .NET format pattern applied to the current local time.
        If IRSession.DateFormat = "" Then
            strCurrDate = estMonth & "-" & estDay & "-" & Year(myDate)
        Else
            strCurrDate = Format(myDate, IRSession.DateFormat)
        End If
        ' [Time] and %Time are HHmmssfff, and %Hour and %Minute are two-digit local values.
        strTime = Format(Now(), "HHmmssfff")
        Dim strHour As String = Format(Now(), "HH")
        Dim minutes As String = Format(Now(), "mm")

        outStringVal = Replace(outStringVal, "[BaseName]", originalFileName, , , CompareMethod.Text)
        outStringVal = Replace(outStringVal, "%Filename", originalFileName, , , CompareMethod.Text)
        outStringVal = Replace(outStringVal, "[Date]", strCurrDate, , , CompareMethod.Text)
        outStringVal = Replace(outStringVal, "[Time]", strTime, , , CompareMethod.Text)
        outStringVal = Replace(outStringVal, "%BaseName", originalFileName, , , CompareMethod.Text)
        outStringVal = Replace(outStringVal, "%Date", strCurrDate, , , CompareMethod.Text)
        outStringVal = Replace(outStringVal, "%Year", CurrYear, , , CompareMethod.Text)
        outStringVal = Replace(outStringVal, "%Month", estMonth, , , CompareMethod.Text)
        outStringVal = Replace(outStringVal, "%Time", strTime, , , CompareMethod.Text)
        outStringVal = Replace(outStringVal, "%Hour", strHour, , , CompareMethod.Text)
        outStringVal = Replace(outStringVal, "%Minute", minutes, , , CompareMethod.Text)
        outStringVal = Replace(outStringVal, "%LName", CurrentUser.LastName, , , CompareMethod.Text)
        outStringVal = Replace(outStringVal, "%FName", CurrentUser.FirstName, , , CompareMethod.Text)
        outStringVal = Replace(outStringVal, "%UID", CurrentUser.UserID, , , CompareMethod.Text)
        ' Up to five "|"-separated regex values fill %regexN, %fieldN and %zoneN for N from 1 to
        ' 5. Each nested check stops once the values run out, so tokens beyond the supplied count
        ' remain in the text.
        If INRegex <> "" Then
            Dim tmpRegex() As String = INRegex.Split("|")
            If UBound((tmpRegex)) < 0 Then
            Else
                outStringVal = Replace(outStringVal, "%regex1", tmpRegex(0), , , CompareMethod.Text)
                outStringVal = Replace(outStringVal, "%field1", tmpRegex(0), , , CompareMethod.Text)
                outStringVal = Replace(outStringVal, "%zone1", tmpRegex(0), , , CompareMethod.Text)

                If UBound((tmpRegex)) < 1 Then
                Else
                    outStringVal = Replace(outStringVal, "%regex2", tmpRegex(1), , , CompareMethod.Text)
                    outStringVal = Replace(outStringVal, "%field2", tmpRegex(1), , , CompareMethod.Text)
                    outStringVal = Replace(outStringVal, "%zone2", tmpRegex(1), , , CompareMethod.Text)

                    If UBound((tmpRegex)) < 2 Then
                    Else
                        outStringVal = Replace(outStringVal, "%regex3", tmpRegex(2), , , CompareMethod.Text)
                        outStringVal = Replace(outStringVal, "%field3", tmpRegex(2), , , CompareMethod.Text)
                        outStringVal = Replace(outStringVal, "%zone3", tmpRegex(2), , , CompareMethod.Text)

                        If UBound((tmpRegex)) < 3 Then
                        Else
                            outStringVal = Replace(outStringVal, "%regex4", tmpRegex(3), , , CompareMethod.Text)
                            outStringVal = Replace(outStringVal, "%field4", tmpRegex(3), , , CompareMethod.Text)
                            outStringVal = Replace(outStringVal, "%zone4", tmpRegex(3), , , CompareMethod.Text)

                            If UBound((tmpRegex)) < 4 Then
                            Else
                                outStringVal = Replace(outStringVal, "%regex5", tmpRegex(4), , , CompareMethod.Text)
                                outStringVal = Replace(outStringVal, "%field5", tmpRegex(4), , , CompareMethod.Text)
                                outStringVal = Replace(outStringVal, "%zone5", tmpRegex(4), , , CompareMethod.Text)

                            End If
                        End If
                    End If
                End If
            End If
        End If
        If inBarcode <> "" Then
            For i = 0 To UBound((FileNameArray))
                FileNameArray(i) = ""
            Next i
            'Barcode
            If Trim(inBarcode) <> "" Then
                If inDelimiter <> "" Then
                    ' The trimmed delimiter becomes "|", and a leading "|" is added when missing,
                    ' so slot 0 stays empty and %barcode1 is the first barcode. "INV7;ACME" with
                    ' ";" gives slot 1 "INV7" and slot 2 "ACME".
                    inBarcode = Replace(inBarcode, Trim(inDelimiter), "|", , , CompareMethod.Text)
                End If
                If Left(inBarcode, 1) <> "|" Then
                    inBarcode = "|" & inBarcode
                End If
                Dim barcodeelements() As String = Split(inBarcode, "|")
                For i = 0 To UBound(barcodeelements)
                    FileNameArray(i) = barcodeelements(i)
                    ' Leaving the loop once index 15 is written keeps within FileNameArray's
                    ' sixteen slots.
                    If i >= 15 Then
                        Exit For
                    End If

                Next

                ' %numbarcodes takes the loop counter's value as it stands after the loop.
                outStringVal = Replace(outStringVal, "%numbarcodes", i.ToString, , , CompareMethod.Text)
            End If

            ' %barcode10 and %bar10 are replaced before their single-digit forms, so the longer
            ' token is not cut short.
            outStringVal = Replace(outStringVal, "%barcode10", FileNameArray(10), , , CompareMethod.Text)
            outStringVal = Replace(outStringVal, "%barcode1", FileNameArray(1), , , CompareMethod.Text)

            outStringVal = Replace(outStringVal, "%Barcode2", FileNameArray(2), , , CompareMethod.Text)
            outStringVal = Replace(outStringVal, "%Barcode3", FileNameArray(3), , , CompareMethod.Text)
            outStringVal = Replace(outStringVal, "%Barcode4", FileNameArray(4), , , CompareMethod.Text)
            outStringVal = Replace(outStringVal, "%Barcode5", FileNameArray(5), , , CompareMethod.Text)
            outStringVal = Replace(outStringVal, "%Barcode6", FileNameArray(6), , , CompareMethod.Text)
            outStringVal = Replace(outStringVal, "%Barcode7", FileNameArray(7), , , CompareMethod.Text)
            outStringVal = Replace(outStringVal, "%Barcode8", FileNameArray(8), , , CompareMethod.Text)
            outStringVal = Replace(outStringVal, "%Barcode9", FileNameArray(9), , , CompareMethod.Text)

            outStringVal = Replace(outStringVal, "%bar10", FileNameArray(10), , , CompareMethod.Text)
            outStringVal = Replace(outStringVal, "%Bar1", FileNameArray(1), , , CompareMethod.Text)
            outStringVal = Replace(outStringVal, "%Bar2", FileNameArray(2), , , CompareMethod.Text)
            outStringVal = Replace(outStringVal, "%Bar3", FileNameArray(3), , , CompareMethod.Text)
            outStringVal = Replace(outStringVal, "%Bar4", FileNameArray(4), , , CompareMethod.Text)
            outStringVal = Replace(outStringVal, "%Bar5", FileNameArray(5), , , CompareMethod.Text)
            outStringVal = Replace(outStringVal, "%Bar6", FileNameArray(6), , , CompareMethod.Text)
            outStringVal = Replace(outStringVal, "%Bar7", FileNameArray(7), , , CompareMethod.Text)
            outStringVal = Replace(outStringVal, "%Bar9", FileNameArray(9), , , CompareMethod.Text)
            outStringVal = Replace(outStringVal, "%Bar8", FileNameArray(8), , , CompareMethod.Text)

            outStringVal = Replace(outStringVal, "[barcode1]", FileNameArray(1), , , CompareMethod.Text)
            outStringVal = Replace(outStringVal, "[Barcode2]", FileNameArray(2), , , CompareMethod.Text)
            outStringVal = Replace(outStringVal, "[Barcode3]", FileNameArray(3), , , CompareMethod.Text)
            outStringVal = Replace(outStringVal, "[Barcode4]", FileNameArray(4), , , CompareMethod.Text)
            outStringVal = Replace(outStringVal, "[Barcode5]", FileNameArray(5), , , CompareMethod.Text)
            outStringVal = Replace(outStringVal, "[Barcode6]", FileNameArray(6), , , CompareMethod.Text)
            outStringVal = Replace(outStringVal, "[Barcode7]", FileNameArray(7), , , CompareMethod.Text)
            outStringVal = Replace(outStringVal, "[Barcode8]", FileNameArray(8), , , CompareMethod.Text)
            outStringVal = Replace(outStringVal, "[Barcode9]", FileNameArray(9), , , CompareMethod.Text)
            outStringVal = Replace(outStringVal, "[barcode10]", FileNameArray(10), , , CompareMethod.Text)
        End If

        If IsNothing(outStringVal) Then
            outStringVal = ""
        End If
        ' A template left entirely unchanged that starts with "%bar" (a case-sensitive check)
        ' returns "". A barcode-only name with no barcodes therefore gives an empty name instead
        ' of the literal token.
        If outStringVal = inRenameString And outStringVal.StartsWith("%bar") Then
            outStringVal = ""
        End If
        GetFileName = outStringVal
        Exit Function
errorhandle:
        GetFileName = ""
    End Function
    Public blnIsWatching As Boolean = False
    ''' <summary>
    ''' Finds each regex match in the selected page's text and covers every occurrence of the
    ''' matched text with a line of inRedactColor as thick as the text's height. It returns True
    ''' when nothing was covered and False once at least one line was drawn.
    ''' </summary>
    Public Function IRSearchPDFtoRegex(ByRef Pagenum As Integer, byRefSearchAllPages As Boolean, ByRef inregexString As String, ByRef inPDF As GdPicturePDF, ByRef inRedactColor As Color) As Boolean
        Dim blnNoMatches As Boolean = False
        Dim blnSearchComplete As Boolean = False
        Dim ItemsRedacted As Integer = 0
        Dim singleTop As Single
        Dim singleLeft As Single
        Dim singleWidth As Single
        Dim singleHeight As Single
        Dim theString As String
        Dim outStrings() As String
        ReDim outStrings(50)
        ' Each match has "xx" removed, as a regex, before it is searched for. outStrings starts
        ' with 51 slots, and GetRegexHits grows it when needed.
        Dim mymatchcount As Integer = GetRegexHits(inPDF.GetPageText(), inregexString, outStrings, "xx")
        Dim stringStart As Integer = 1
        Dim pageText As String = inPDF.GetPageText()
        ' Inches are set because SearchText's box and DrawLine both use the document's current
        ' unit.
        inPDF.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitInch)
        For I As Integer = 0 To mymatchcount - 1
            theString = outStrings(I)
            Dim maskString As String = New String("x"c, theString.Length)
            pageText = Replace(pageText, theString, maskString)
            blnSearchComplete = False
            stringStart = 1
            Do While Not blnSearchComplete
                ' stringStart is the occurrence number. It starts at 1 and rises after each hit
                ' until SearchText finds no further occurrence.
                If inPDF.SearchText(theString, stringStart, False, True, singleLeft, singleTop, singleWidth, singleHeight) Then
                    ItemsRedacted = ItemsRedacted + 1
                    inPDF.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitInch)
                    inPDF.SetLineColor(inRedactColor)
                    inPDF.SetLineWidth(singleHeight)

                    Dim myY As Single
                    ' The line runs through the vertical centre of the found box, with y measured
                    ' from the page bottom. An 11-inch page with top 2 and height 0.2 gives y = 11
                    ' − 2 − 0.1 = 8.9.
                    myY = inPDF.GetPageHeight - singleTop - singleHeight / 2
                    inPDF.DrawLine(singleLeft, myY, singleLeft + singleWidth, myY)
                    stringStart = stringStart + 1
                    blnNoMatches = True

                Else
                    blnSearchComplete = True

                End If
            Loop

        Next
        If Not blnNoMatches Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Fills Patterns from index 0 with each match, growing it when needed, and returns the count.
    ''' An invalid pattern shows a message box and returns 0.
    ''' </summary>
    Private Function GetRegexHits(ByVal inSearch As String, ByVal myRegex As String, ByRef Patterns() As String, ByVal RemoveWord As String) As Integer
        Dim mypattern As String
        Try
            Dim Myoptions As RegexOptions = SetRegexOptions()
            Dim r As New Regex(myRegex, Myoptions)

            Dim m As Match = Nothing
            Dim mycount As Integer = 0
            For Each m In r.Matches(inSearch)
                mypattern = m.Value
                If RemoveWord <> "" Then
                    ' RemoveWord is itself a regex pattern, so characters such as "." in it match
                    ' any character.
                    mypattern = System.Text.RegularExpressions.Regex.Replace(mypattern, RemoveWord, "")

                End If
                Dim dupExists As Boolean = False
                ' The array grows one slot at a time, and duplicate matches are stored again.
                If mycount > UBound(Patterns) Then ReDim Preserve Patterns(mycount)
                Patterns(mycount) = mypattern
                mycount += 1
            Next
            If IsNothing(m) Then
                Return 0

            End If
            If m.Success Then
                Return mycount
            Else
                Return 0
            End If

        Catch ex As Exception
            MsgBox("GetRegexHits: " & ex.Message)
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Always returns Compiled, IgnoreCase and IgnorePatternWhitespace. With
    ''' IgnorePatternWhitespace, literal spaces in a pattern are ignored and "#" starts a comment,
    ''' so "INV 12" matches "INV12" but not "INV 12", and a space must be written as "\s" or "[ ]".
    ''' Compiled builds IL for each new Regex, and the callers here build one per call.
    ''' </summary>
    Public Function SetRegexOptions() As RegexOptions

        Dim _Options As RegexOptions = RegexOptions.Compiled
        Dim IgnoreCase As Boolean = True
        If IgnoreCase Then
            _Options = _Options Or RegexOptions.IgnoreCase
        End If
        Dim IgnoreWhiteSpace As Boolean = True
        If IgnoreWhiteSpace Then
            _Options = _Options Or RegexOptions.IgnorePatternWhitespace
        End If
        Return _Options

    End Function
    ''' <summary>
    ''' Sends an HTML mail to the comma-separated recipients and CC list, attaching the saved splits
    ''' myDocs(1) to myDocs(Sendcount), over SMTP on port 587 with IRSession's mail login. It
    ''' returns True on success, while any failure is logged and returns False. The strEmailFrom
    ''' argument is replaced by CurrentUser.EmailAddress, or by a fixed sender when that is empty.
    ''' </summary>
    Public Function SendgridMail(Sendcount As Integer, blnEnableSSL As Boolean, sendto As String, body As String, subject As String, strEmailFrom As String, strCC As String) As Boolean
        Dim myMessage As New System.Net.Mail.MailMessage
        Dim smtp As System.Net.Mail.SmtpClient = Nothing
        Try
            Dim tmpPath As String
            Dim mypdfPath As String
            tmpPath = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
            Dim mmArray() As String

            If CurrentUser.EmailAddress = "" Then
                strEmailFrom = "info@sender.example"
            Else
                strEmailFrom = CurrentUser.EmailAddress

            End If
            myMessage.From = New System.Net.Mail.MailAddress(strEmailFrom)

            ' Each comma-separated part is added as its own address. An empty part, as left by a
            ' trailing comma, makes Add throw, and the send fails with False.
            mmArray = sendto.Split(",")
            For Each SendAccount As String In mmArray
                myMessage.To.Add(SendAccount)

            Next
            myMessage.Subject = subject
            ' strCC must not be Nothing, since its Length is read. An empty string skips CC.
            If strCC.Length > 0 Then
                mmArray = strCC.Split(",")
                For Each SendAccount As String In mmArray

                    myMessage.CC.Add(SendAccount)
                Next
            End If
            Dim strmessagebody As String = ""
            ' The body is prefixed with "<BR>" and sent as HTML, so plain text in body is
            ' interpreted as HTML markup.
            strmessagebody = "<BR>"
            strmessagebody = strmessagebody & body

            myMessage.Body = strmessagebody

            myMessage.IsBodyHtml = True
            ' myDocs is read from index 1, matching gdSaveDocSplitsToPDF, and each file must still
            ' exist when attached.
            For Z As Integer = 1 To Sendcount
                ' With Sendcount 0 the loop does not run and the mail goes out without
                ' attachments. Any missing file makes the Attachment constructor throw.
                myMessage.Attachments.Add(New System.Net.Mail.Attachment(myDocs(Z).splitName))
            Next
            smtp = New System.Net.Mail.SmtpClient
            smtp.UseDefaultCredentials = False

            smtp.Credentials = New System.Net.NetworkCredential(IRSession.MailUser, IRSession.MailPWD)

            smtp.Port = 587
            smtp.Host = "smtp.sendgrid.com"
            ' SSL is off unless blnEnableSSL is True.
            smtp.EnableSsl = False
            If blnEnableSSL Then
                smtp.EnableSsl = True
            End If
            smtp.Send(myMessage)

            Return True
        Catch ex As Exception

            WriteLog("Error Sending email through " & IREmail.SMTPServer & " for " & vbCrLf & " (" & Err.Description & ")", 1)

            Dim msgboxstring As String = "Email Send failed: " & ex.Message
            Return False

        Finally
            ' Disposing the message also disposes its attachments, which releases the split files
            ' for other use.
            myMessage.Dispose()
            If smtp IsNot Nothing Then smtp.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns a name in the same folder with a five-digit "_NNNNN" suffix one above the highest
    ''' suffix already used for that base name. With report_00003.pdf and report_00007.pdf present,
    ''' "report.pdf" gives "report_00008.pdf". Errors return OrigFileName.
    ''' </summary>
    Public Function GetSequFileName(OrigFileName As String) As String
        Dim directory As String
        Try

            Dim BaseFileName As String
            Dim tmpFileExtension As String
            Dim tmpFileNumber As Integer
            Dim tmpBaseFileNumbr As Integer
            Dim tmpBaseName As String
            Dim tmpNumCount As Integer
            Dim FileCount As Integer
            Dim tmpNumPattern As String
            Dim FoundFiles As String
            Dim strtmpFileNumber As String = ""
            Dim strTime As String
            strTime = Format(Now(), "HHmmssfff")

            directory = IO.Path.GetDirectoryName(OrigFileName)
            BaseFileName = IO.Path.GetFileNameWithoutExtension(OrigFileName)
            tmpFileExtension = IO.Path.GetExtension(OrigFileName)
            tmpBaseName = BaseFileName
            tmpNumCount = InStrRev(BaseFileName, "_")
            ' A trailing "_" plus exactly five digits is treated as an earlier suffix and removed,
            ' so "report_00003" continues the "report" series. "report_12" keeps its tail and
            ' becomes "report_12_00001".
            If tmpNumCount > 1 Then

                Dim tmpIndex As Integer = 0
                Dim tmpstrarray() As String
                tmpstrarray = Split(BaseFileName, "_")
                tmpIndex = UBound(tmpstrarray)
                strtmpFileNumber = tmpstrarray(tmpIndex)
                If IsNumeric(strtmpFileNumber) Then
                    If Len(strtmpFileNumber) = 5 Then
                        tmpBaseName = Left(BaseFileName, tmpNumCount - 1)
                    End If
                End If
            End If

            Dim NewDir As New IO.DirectoryInfo(directory)
            Dim file As System.IO.FileInfo
            tmpFileNumber = 0
            FoundFiles = ""


            ' The pattern matches every file starting with the base name, whatever its extension,
            ' so "report_00009.docx" also counts toward the highest number.
            For Each file In NewDir.GetFiles(tmpBaseName & "*")
                FoundFiles = file.Name
                FoundFiles = System.IO.Path.GetFileNameWithoutExtension(FoundFiles)
                tmpBaseFileNumbr = getFileNumber(FoundFiles, tmpBaseName)

                If tmpBaseFileNumbr > tmpFileNumber Then
                    tmpFileNumber = tmpBaseFileNumbr
                End If

            Next
            FileCount = tmpFileNumber + 1
            ' The number is padded to five digits: 8 becomes "00008" and 123 becomes "00123". From
            ' 10000 on it is written as it is, so 100000 gets six digits.
            If FileCount < 10 Then
                tmpNumPattern = "0000" & FileCount
            ElseIf FileCount < 100 Then
                tmpNumPattern = "000" & FileCount
            ElseIf FileCount < 1000 Then
                tmpNumPattern = "00" & FileCount
            ElseIf FileCount < 10000 Then
                tmpNumPattern = "0" & FileCount
            Else
                tmpNumPattern = FileCount
            End If
            Return directory & "\" & tmpBaseName & "_" & tmpNumPattern & tmpFileExtension

        Catch ex As Exception
            Return OrigFileName
        End Try
    End Function
    ''' <summary>
    ''' Returns the number after the last "_" when the part before it equals BaseFileName without
    ''' regard to case, and 0 otherwise. "Report_00004" with base "report" gives 4, while
    ''' "report_x_00004" gives 0.
    ''' </summary>
    Public Function getFileNumber(strFileName As String, BaseFileName As String) As Integer
        Dim tmpNumPattern As Integer = 0
        Dim strtmpFileNumber As String = ""
        tmpNumPattern = InStrRev(strFileName, "_")
        If tmpNumPattern > 1 Then
            If LCase(BaseFileName) = LCase(Left(strFileName, tmpNumPattern - 1)) Then
                Dim tmpIndex As Integer = 0
                Dim tmpstrarray() As String
                tmpstrarray = Split(strFileName, "_")
                tmpIndex = UBound(tmpstrarray)
                strtmpFileNumber = tmpstrarray(tmpIndex)
                If IsNumeric(strtmpFileNumber) Then
                    Return CInt(strtmpFileNumber)
                End If
            End If
        End If
        Return "0"
    End Function
    ''' <summary>
    ''' Returns True when Inpattern builds as a Regex with default options, not with the
    ''' SetRegexOptions set the search functions use. The result is an Object holding a Boolean.
    ''' </summary>
    Function ValidateRegex(ByVal Inpattern As String)
        Try
            Dim myRegex As Regex = New Regex(Inpattern)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Takes the text before the first ":" and drops its first five characters, so "abcdeXYZ:10"
    ''' gives "XYZ". Five characters or fewer, or Nothing input, give "".
    ''' </summary>
    Public Function GetAnchorString(inZoneLoc As String) As String
        Try
            Dim mytmpStringparts() As String
            mytmpStringparts = inZoneLoc.Split(":")
            Dim outString As String = ""
            If mytmpStringparts(0).Length > 5 Then
                outString = Right(mytmpStringparts(0), mytmpStringparts(0).Length - 5)
            End If

            Return outString
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Module
