' Holds application-wide settings in public structures and module variables. Supplies the routines
' that build output PDFs, OCR pages, classify PDF pages, expand file-name templates, blank out
' regex hits and mail results. Every save builds a fresh GdPicturePDF: pages are cloned or
' rasterized from a source document, stamped when the user is not authorized, then saved with or
' without encryption, and optionally merged into an existing file. Split output reads page ranges
' from a tree control, builds names and folders with GetFileName and ReplaceSpecialCharacters, and
' checks them with IsPathInsideFolder. It records each saved path in myDocs so SendgridMail can
' attach those files afterwards. The OA routines form a small keyboard command parser that builds
' a command name letter by letter in the G_ globals.
Imports System.IO
Imports GdPicture14
Imports System.Drawing.Imaging
Imports System.Drawing
Imports DevComponents.Tree
Imports System.Text.RegularExpressions
Imports System.Net.Mail
Imports System.Math
Imports System.Net
Imports System.Windows.Forms
Imports SolreDor.ImageRampLib
Imports DevComponents.DotNetBar

Module ModCCP

#Region "Declaration of Globals"
    Public blnIsWatching As Boolean = False
    Public CurrentDoc As DocInfo = New DocInfo
    ''' <summary>
    ''' When Authorized is False, every page saved by the PDF routines gets two Trial License
    ''' stamps. UserName becomes the PDF author, and LastName, FirstName and UserID feed the %LName,
    ''' %FName and %UID tokens in GetFileName.
    ''' </summary>
    Public CurrentUser As UserDef = New UserDef
    ''' <summary>
    ''' Session-wide configuration that must be loaded before any save, OCR or mail call. This
    ''' module reads RenderDPI for every page render, DateFormat for file names, and MailUser and
    ''' MailPWD for sending.
    ''' </summary>
    Public IRSession As IRSessionDef = New IRSessionDef
    ''' <summary>
    ''' Both save routines read this for PDF/A, permissions, linearize and encryption. gdSaveToPDF
    ''' writes PDFUserPassword back into it when that field is empty, so the copied value persists
    ''' for later saves.
    ''' </summary>
    Public PDFSettings As PDFStructure = New PDFStructure
    ''' <summary>
    ''' Only OCRMode is read in this module. gdExtractOCRTextbyRegion lowercases it, so it must be
    ''' set before that call, and any value other than tesseract takes the other OCR path.
    ''' </summary>
    Public OCRSettings As OCRStructure = New OCRStructure
    Public TotalFileSize As Double
    Public TotalDocCOunt As Integer
    Public selectedPage As Integer
    Public ThresholdPage As Integer
    Public selectedDoc As Integer
    ''' <summary>
    ''' Shared state of the OA command parser: G_ActiveString holds the letters typed so far and
    ''' G_activeCommand the candidate or completed command name.
    ''' </summary>
    Public G_activeCommand As String
    Public G_ActiveString As String
    ''' <summary>
    ''' Comma-led list of command words that oaParseCommand rebuilds on every keystroke before
    ''' matching against it.
    ''' </summary>
    Public G_CommandLIst As String


#End Region
#Region "Structures"
    Public Structure WatchFolderSvcOBJ
        Public Folder As String
        Public Profile As String
        Public Output As String
        Public Backup As String
        Public CanWatchFolder As Boolean
    End Structure
    Structure PDFHeader
        Public Author As String
        Public Keywords As String
        Public Title As String
        Public Subject As String
        Public Description As String
    End Structure
    Structure OCRStructure
        Public OCRMode As String
        Public OCRFast As Boolean
        Public OCRMinWidth As Integer
        Public OCRMinHeight As Integer
        Public OCRMaxWidth As Integer
        Public OCRMaxHeight As Integer
        Public OCRThickenCharacters As Boolean
        Public OCRAdaptiveThreshold As Boolean
        Public OCRRemoveGridLines As Boolean
        Public OCRDespeckle As Boolean
        Public OCRisUpper As Boolean
        Public OCRisLower As Boolean
        Public OCRisNumeric As Boolean
        Public OCRisOthers As Boolean
        Public OCRSpecialChars As String
        Public OCRSpecialNumericChars As String
        Public OCRRemGarbage As Boolean
        Public OCRRemUnderlines As Boolean
        Public OCRLocation As String
        Public OCRThreaded As Boolean
        Public OCRLanguage As String
        Public OCRAutoRotate As Boolean
        Public OCrInvertText As Boolean
        Public OCRSmooth As Boolean
        Public isPortuguese As Boolean
        Public isFrench As Boolean
        Public isItalian As Boolean
        Public isGerman As Boolean
        Public isSpanish As Boolean
        Public isDutch As Boolean
    End Structure
    Public Structure UserDef
        Public Authorized As Boolean
        Public EmailAddress As String
        Public UserName As String

        Public LicenseExpires As Date
        Public UserID As String
        Public LicenseType As String
        Public DocsRemaining As Integer
        Public FirstName As String
        Public LastName As String
        Public Company As String
        Public Dealer As String
        Public DealerURL As String
        Public isRegistered As Boolean
        Public CurrentProject As String
        Public ServicesAvailable As Boolean
    End Structure
    Public Structure PDFStructure
        Public PDFDisallowPrint As Boolean
        Public PDFDisallowCutCopy As Boolean
        Public PDFDisallowModify As Boolean
        Public PDFLinearize As Boolean
        Public PDFEncrypt As Boolean
        ''' <summary>
        ''' Selects the cipher when an encrypted save runs: 1 is 40-bit RC4, 2 is 128-bit RC4, 3 is
        ''' 128-bit AES and 4 is 256-bit AES. Any other value falls back to 40-bit RC4 for split
        ''' output, but to 256-bit AES in gdSaveToPDF.
        ''' </summary>
        Public PDFEncryptType As Integer
        ''' <summary>
        ''' Passed to the encrypted save as the owner password. When it is empty, frmSave is shown
        ''' modally before saving. gdSaveToPDF also copies it into PDFUserPassword when that field
        ''' is empty.
        ''' </summary>
        Public PDFPassword As String
        Public PDFUserPassword As String
        Public PDFOwnerPassword As String
        Public PDFBookMarkPages As Boolean
        Public PDFBookMarkSplits As Boolean
        Public PDFBookmarkDocuments As Boolean
        Public SaveToPDFA As Boolean
        Public SearchablePDF As Boolean
        Public SavetoPDFHeader As Boolean
        Public PDFBookMarkPattern As String
    End Structure

    Public Structure DocInfo
        Public FileName As String
        Public DocTitle As String
        Public FileSize As Double
        Public Pagecount As Integer
        Public HasText As Boolean
        Public PageHeader As String
        Public IsDeleted As Boolean
        Public writeDate As DateTime
        Public accessDate As DateTime
        Public Author As String
        Public DocPassword As String
        Public CurrentPageTag As String
        Public BOokMarkCount As Integer
        Public ROILeft As Single
        Public ROITop As Single
        Public ROIWidth As Single
        Public ROIHeight As Single
        Public isPDF As Boolean
        Public GDImageID As Integer
        Public isIndexing As Boolean
    End Structure
    Public Structure IRSessionDef
        Public Authorized As Boolean
        Public needsActivation As Boolean
        Public FeatureSet As Integer
        Public featureSet1 As Integer
        Public ActivationKey As String
        Public LicenseKey As String
        Public isPerpetual As Boolean
        Public isEvaluation As Boolean
        Public isFreemium As Boolean
        Public EvaluationRemainingDays As Integer
        Public EvaluationExpired As Boolean
        Public returnMSG As String
        Public ProEdition As Boolean
        Public EntEdition As Boolean
        Public CloudServices As Boolean
        Public Searching As Boolean
        Public DBIndexing As Boolean
        Public FileIndexing As Boolean
        Public QCIndexing As Boolean
        Public FormManager As Boolean
        Public DBViewOnly As Boolean
        Public loggingLevel As Integer
        Public Enhance As Boolean
        Public Barcode As Boolean
        Public SeparationPage As Boolean
        Public ClientOnly As Boolean
        Public ProcessFolder As Boolean
        Public PDFConvert As Boolean
        Public Settings As Boolean
        Public SQLServicesDB As Boolean
        Public SQLServer As String
        Public SQLPassword As String
        Public SQLConn As String
        Public OCRLanguage As String
        Public RedationEnabled As Boolean
        Public StructureEnabled As Boolean
        Public isAutoSeparate As Boolean
        Public OrderServices As Boolean
        ''' <summary>
        ''' Resolution used for every page render in this module: rasterized redacted pages,
        ''' full-page OCR input and OCR region clips. Region coordinates given to
        ''' gdExtractOCRTextbyRegion depend on it.
        ''' </summary>
        Public RenderDPI As Integer
        Public DocSizeLimit As Integer
        Public DocSizeManager As Boolean
        ''' <summary>
        ''' When empty, GetFileName writes dates as mm-dd-yyyy. Otherwise the value is passed to
        ''' Format as a date pattern.
        ''' </summary>
        Public DateFormat As String
        Public inBoxFOlder As String
        Public InBoxAUthentication As String
        Public TrainingURL As String
        Public ProductName As String
        Public MouseWheelMode As Integer
        Public mailServer As String
        Public mailPort As Integer
        ''' <summary>
        ''' MailUser and MailPWD are the credentials SendgridMail hands to the SMTP client.
        ''' </summary>
        Public MailUser As String
        Public MailPWD As String
        Public MailEnableSSL As Boolean
        Public mailOutlook As Boolean
        Public controlPrivacyInfractions As Boolean
        Public AuditDBType As String
        Public AuditSQLServer As String
        Public AuditSQLDBName As String
        Public AuditUserName As String
        Public AuditUserPWD As String
        Public AUditAccessPath As String
        Public PrivacyMethod As Integer        '0 is on Field 1  is on Redact
        Public DITCSQLServer As String
        Public DITCSQLDBName As String
        Public DRATETROUserName As String
        Public DRATETROUserPWD As String
        Public ClassifyDocTypes As Boolean
        Public SleepWait As Integer
        Public EnableTracing As Boolean
        Public ProcessSubFolders As Boolean
        Public MiningProfile As String
        Public WatchFolders As Boolean
        Public Language As String
        Public RejectToQA As Boolean
        Public RejectToSource As Boolean
        Public RejectToDest As Boolean
        Public QAFolder As String
        Public TimerWatchDelay As Integer
        Public watchDRATETRO As Boolean
        Public BatchCount As Integer
        Public BackupFolder As String
        Public SelectedProfileName As String
        Public OneDriveAuth As String
        Public GoogleDriveAuth As String
        Public DropBoxAuth As String
        Public BoxAuth As String
        Public AzureAuth As String
        Public OneDriveExpires As DateTime
        Public googleDriveExpires As DateTime
        Public dropBoxExpires As DateTime
        Public BoxExpires As DateTime
        Public AzureExpires As DateTime
        Public SharepointURI As String
        Public SharepointUser As String
        Public SharepointPwd As String
        Public SharepointFolder As String
        Public strCloudType As String
        Public strCloudID As String
        Public strCloudName As String

    End Structure
#End Region

    ''' <summary>
    ''' Returns a scratch folder under the system temp path, ending in a backslash. Each call
    ''' creates the folder if it is missing, so callers can write tmpPDF.pdf and the OCR TIFFs
    ''' without checking first, even if the folder was deleted in between.
    ''' </summary>
    Public Function Temp_Path() As String
        Dim TempPath As String = Path.Combine(Path.GetTempPath(), "ImageRampTemp\")
        If Not Directory.Exists(TempPath) Then
            Directory.CreateDirectory(TempPath)
        End If
        Return TempPath
    End Function
    Public Function App_Path() As String
        Return AppDomain.CurrentDomain.BaseDirectory
    End Function
    ''' <summary>
    ''' Builds yyyy-mm-dd from the local clock. Month and day below 10 get a leading zero, so month
    ''' 3 becomes 03. Returns an empty string if anything throws.
    ''' </summary>
    Private Function getSysDate() As String
        Try
            Dim sysdate As Date = Now
            Dim mm As String
            Dim dd As String
            If Month(sysdate) < 10 Then
                mm = "0" & Month(sysdate)
            Else
                mm = Month(sysdate)
            End If
            If Day(sysdate) < 10 Then
                dd = "0" & Day(sysdate)
            Else
                dd = Day(sysdate)
            End If
            Dim strSysDate As String = Year(sysdate) & "-" & mm & "-" & dd
            Return strSysDate
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Logs the status name at level 1 only when it is not OK, so callers may pass any status. It
    ''' neither throws nor returns anything, so the caller's own result is not changed by a failed
    ''' status.
    ''' </summary>
    Public Sub GDException(ByVal inModule As String, ByVal inStatus As GdPictureStatus)
        If inStatus <> GdPictureStatus.OK Then
            WriteLog(": Error " & " saving " & inStatus.ToString, 1)
        End If
    End Sub
    ''' <summary>
    ''' Writes one PDF per child of the tree's first node; each child is a split naming a page range
    ''' of inGDPDF. For each split it builds the file name and subfolder from the profile templates
    ''' and copies that range into a new document. It stores the final path in myDocs(split +
    ''' 1).splitName and saves with the current PDFSettings. Returns the number of splits once the
    ''' loop finishes. Returns 0 when there are no splits or anything throws. GdPicture status
    ''' failures are only logged.
    ''' </summary>
    Public Function gdSaveDocSPlitsToPDF(ByVal intree As TreeGX, ByVal inGDPDF As GdPicturePDF, Optional ByVal AppendtoExisting As Boolean = False, Optional ByVal numSelected As Integer = 0) As Integer

        Dim intStart As Integer
        Dim intEnd As Integer
        Dim i As Integer
        Dim j As Integer
        Dim pdfVersion As String = ""
        Dim gdOCRPDFDOC As GdPicturePDF
        Dim gdOUTPUTPDFDOC As GdPicturePDF
        Dim gdTempPDF As GdPicturePDF
        Dim myStatus As GdPictureStatus
        Dim outFileName As String
        Dim mySplitNode As DevComponents.Tree.Node
        Dim resultFilePath As String = ""
        Dim SplitArray As String()
        Dim thisSplit As Integer
        Dim gddoctype As String = ""

        Try

            Dim ImgBuffer As Integer

            Dim DestinationFolder As String = ""
            gdTempPDF = New GdPicturePDF
            gdOUTPUTPDFDOC = New GdPicturePDF

            gdOUTPUTPDFDOC.SetAuthor(CurrentUser.UserName)
            gdOUTPUTPDFDOC.SetTitle(pdfVersion)
            gdOUTPUTPDFDOC.SetProducer("Sample Imaging Co")
            ' An empty split list stops with a message before any file is touched. Nodes(0) must
            ' exist, or the access throws and the catch returns 0.
            If intree.Nodes(0).Nodes.Count = 0 Then
                MsgBox("No documents are prepared for splitting")
                Return 0
            End If
            ' thisSplit counts tree nodes from 0 while myDocs is indexed from 1, hence thisSplit +
            ' 1 wherever myDocs is read or written.
            For thisSplit = 0 To intree.Nodes(0).Nodes.Count - 1
                ' The same document object is reset for each split. Split output uses PDF/A-1a,
                ' while gdSaveToPDF uses PDF/A-3b.
                If PDFSettings.SaveToPDFA Then
                    gdOUTPUTPDFDOC.NewPDF(PdfConformance.PDF_A_1a)
                Else
                    gdOUTPUTPDFDOC.NewPDF()
                End If

                mySplitNode = intree.Nodes(0).Nodes(thisSplit)
                ' An empty rename template is overwritten in the shared MiningProps with
                ' %date-%time. Later splits and later runs therefore see that default too.
                If ModuleStartUp.MiningProps.FileRenameString = "" Then
                    ModuleStartUp.MiningProps.FileRenameString = "%date-%time"
                End If
                ' The split node's Tag supplies the barcode text and myDocs supplies the regex
                ' values. The rename template splits barcodes on a fixed pipe, while the folder
                ' template below uses the profile's BarDelimiter.
                outFileName = GetFileName(ModuleStartUp.MiningProps.FileRenameString, mySplitNode.Tag, "|", "", myDocs(thisSplit + 1).AllRegexData) & ".pdf"

                ' Passing True keeps backslashes, so a template may produce nested names. %doc and
                ' %split then become the zero-based split index, so the third split writes 2.
                outFileName = ReplaceSpecialCharacters(outFileName, True)
                outFileName = Replace(outFileName, "%doc", thisSplit.ToString)
                outFileName = Replace(outFileName, "%split", thisSplit.ToString)
                resultFilePath = GetFileName(ModuleStartUp.MiningProps.FolderString, mySplitNode.Tag, ModuleStartUp.DocTypeProps.BarDelimiter, "", myDocs(thisSplit + 1).AllRegexData)
                resultFilePath = ReplaceSpecialCharacters(resultFilePath, True)
                resultFilePath = Replace(resultFilePath, "%doc", thisSplit.ToString)
                resultFilePath = Replace(resultFilePath, "%split", thisSplit.ToString)
                ' A non-empty folder result becomes a subfolder of DestinationFolder. It is
                ' checked for escaping through .. segments before the folder is created, and the
                ' IOException lands in the catch, which returns 0.
                If resultFilePath <> "" Then
                    If Not IsPathInsideFolder(ModuleStartUp.MiningProps.DestinationFolder, ModuleStartUp.MiningProps.DestinationFolder & "\" & resultFilePath) Then
                        Throw New IOException("Output folder is outside the destination folder: " & resultFilePath)
                    End If
                    If Not Directory.Exists(ModuleStartUp.MiningProps.DestinationFolder & "\" & resultFilePath) Then
                        Directory.CreateDirectory(ModuleStartUp.MiningProps.DestinationFolder & "\" & resultFilePath)
                    End If
                    outFileName = ModuleStartUp.MiningProps.DestinationFolder & "\" & resultFilePath & "\" & outFileName
                Else
                    outFileName = ModuleStartUp.MiningProps.DestinationFolder & "\" & outFileName
                End If
                ' The whole path is checked again, because the file name itself may carry .. or
                ' backslashes that ReplaceSpecialCharacters kept.
                If Not IsPathInsideFolder(ModuleStartUp.MiningProps.DestinationFolder, outFileName) Then
                    Throw New IOException("Output file is outside the destination folder: " & outFileName)
                End If

                ' DataKeyString holds pipe-separated fields: field 1 is the first page, and the
                ' text of Cells(1), held in DestinationFolder, is the page count. So start 4 with
                ' count 3 gives pages 4 to 6. With two or fewer fields, the range keeps what the
                ' previous split left, starting from 0 and 0.
                SplitArray = mySplitNode.DataKeyString.Split("|")
                If SplitArray.Length > 2 Then
                    intStart = CInt(SplitArray(1))
                    DestinationFolder = mySplitNode.Cells(1).Text
                    intEnd = intStart + CInt(DestinationFolder) - 1

                End If
                ' Only the first pass still finds %page, so the name carries the first page number
                ' of the range.
                For i = intStart To intEnd
                    outFileName = Replace(outFileName, "%page", i.ToString)
                    resultFilePath = Replace(resultFilePath, "%page", i.ToString)
                    inGDPDF.SelectPage(i)
                    ' With numSelected 0 every page in the range is copied. Otherwise only pages
                    ' whose private tag selected equals 1 are copied.
                    If numSelected = 0 Or inGDPDF.GetPagePrivateTag("selected") = "1" Then
                        If False And IRSession.RedationEnabled = False Then
                            ImgBuffer = inGDPDF.RenderPageToGdPictureImage(CSng(IRSession.RenderDPI), True, 0)
                            ' Add the page in the output PDF document
                            gdOUTPUTPDFDOC.AddImageFromGdPictureImage(ImgBuffer, False, True)
                            If CurrentUser.Authorized = False Then
                                gdOUTPUTPDFDOC.SetTextSize(40.0F)
                                gdOUTPUTPDFDOC.DrawText("Arial", 50, 50, "Trial License")
                                Dim mypos As Integer = gdOUTPUTPDFDOC.GetPageHeight - 50.0
                                gdOUTPUTPDFDOC.DrawText("Arial", 50, mypos, "Trial License")
                            End If
                        Else
                            ' With RemoveSepPage set, the first page of each range is treated as a
                            ' separator and not copied. A one-page range then warns and saves a
                            ' document with no cloned pages.
                            If i = intStart Then
                                If ModuleStartUp.DocTypeProps.RemoveSepPage = False Then
                                    gdOUTPUTPDFDOC.ClonePage(inGDPDF, i)
                                Else
                                    If intStart = intEnd Then
                                        MsgBox("Warning, you have Separation Pages Enabled and this is only 1 page")
                                    End If
                                End If
                            Else
                                gdOUTPUTPDFDOC.ClonePage(inGDPDF, i)
                            End If

                            ' Unlicensed output is stamped twice on the current page, at y 50 and
                            ' at page height minus 50, in 40-point Arial.
                            If CurrentUser.Authorized = False Then
                                gdOUTPUTPDFDOC.SetTextSize(40.0F)
                                gdOUTPUTPDFDOC.DrawText("Arial", 50, 50, "Trial License")
                                Dim mypos As Integer = gdOUTPUTPDFDOC.GetPageHeight - 50.0
                                gdOUTPUTPDFDOC.DrawText("Arial", 50, mypos, "Trial License")
                            End If
                        End If

                    End If

                Next ' page
                ' Set once %page is replaced, so it names the file saved below.
                myDocs(thisSplit + 1).splitName = outFileName
                PDFSettings.PDFEncrypt = PDFSettings.PDFEncrypt
                ' Any permission, encryption or linearize flag sends the save through the
                ' encrypted overload with the mapped cipher and both passwords. Otherwise a plain
                ' save is used.
                If PDFSettings.PDFDisallowCutCopy = True Or PDFSettings.PDFDisallowModify = True Or PDFSettings.PDFDisallowPrint = True Or PDFSettings.PDFEncrypt = True Or PDFSettings.PDFLinearize = True Then

                    Dim AllowPrint As Boolean
                    Dim allowcc As Boolean
                    Dim AllowModify As Boolean
                    Dim pdfLin As Boolean
                    Dim EncryptionType As PdfEncryption

                    AllowPrint = Not PDFSettings.PDFDisallowPrint ' .DisallowPrint
                    allowcc = Not PDFSettings.PDFDisallowCutCopy
                    AllowModify = Not PDFSettings.PDFDisallowModify
                    pdfLin = PDFSettings.PDFLinearize
                    If PDFSettings.PDFEncryptType = 3 Then
                        EncryptionType = PdfEncryption.PdfEncryption128BitAES
                    ElseIf PDFSettings.PDFEncryptType = 2 Then
                        EncryptionType = PdfEncryption.PdfEncryption128BitRC4
                    ElseIf PDFSettings.PDFEncryptType = 4 Then
                        EncryptionType = PdfEncryption.PdfEncryption256BitAES
                    ElseIf PDFSettings.PDFEncryptType = 1 Then
                        EncryptionType = PdfEncryption.PdfEncryption40BitRC4
                    Else
                        EncryptionType = PdfEncryption.PdfEncryption40BitRC4
                    End If
                    ' An empty owner password opens frmSave modally. The save then reads
                    ' PDFSettings again, so whatever the form leaves there is what gets used.
                    If PDFSettings.PDFPassword = "" Then
                        Dim mySave As New frmSave
                        mySave.ShowDialog()
                    End If

                    ' Appending saves the new split to tmpPDF.pdf in the temp folder, then merges
                    ' it with the existing file and writes the result back to the same path,
                    ' existing file first. Without an existing file it saves directly.
                    If AppendtoExisting = True Then
                        If File.Exists(outFileName) Then
                            myStatus = gdOUTPUTPDFDOC.SaveToFile(Temp_Path() & "\tmpPDF.pdf", EncryptionType, PDFSettings.PDFUserPassword, PDFSettings.PDFPassword, AllowPrint, allowcc, AllowModify, True, True, allowcc, False, AllowPrint)
                            myStatus = gdOUTPUTPDFDOC.Merge2Documents(outFileName, Temp_Path() & "\tmpPDF.pdf", outFileName)
                            If Not myStatus = GdPictureStatus.OK Then
                                GDException("gdSavetoPDF", myStatus)
                            End If
                        Else
                            myStatus = gdOUTPUTPDFDOC.SaveToFile(outFileName, EncryptionType, PDFSettings.PDFUserPassword, PDFSettings.PDFPassword, AllowPrint, allowcc, AllowModify, True, True, allowcc, False, AllowPrint)
                            If Not myStatus = GdPictureStatus.OK Then
                                GDException("gdSavetoPDF", myStatus)
                            End If
                        End If

                    Else
                        myStatus = gdOUTPUTPDFDOC.SaveToFile(outFileName, EncryptionType, PDFSettings.PDFUserPassword, PDFSettings.PDFPassword, AllowPrint, allowcc, AllowModify, True, True, allowcc, False, AllowPrint)
                        If Not myStatus = GdPictureStatus.OK Then
                            GDException("gdSavetoPDF", myStatus)
                        End If
                    End If
                Else
                    If AppendtoExisting = True Then
                        If File.Exists(outFileName) Then
                            gdOUTPUTPDFDOC.SaveToFile(Temp_Path() & "\tmpPDF.pdf", True)
                            myStatus = gdOUTPUTPDFDOC.Merge2Documents(outFileName, Temp_Path() & "\tmpPDF.pdf", outFileName)
                            If Not myStatus = GdPictureStatus.OK Then
                                GDException("gdSavetoPDF", myStatus)
                            End If
                            gdOUTPUTPDFDOC.CloseDocument()
                        Else
                            myStatus = gdOUTPUTPDFDOC.SaveToFile(outFileName)
                            If Not myStatus = GdPictureStatus.OK Then
                                GDException("gdSavetoPDF", myStatus)
                            End If
                        End If

                    Else
                        myStatus = gdOUTPUTPDFDOC.SaveToFile(outFileName)
                        If Not myStatus = GdPictureStatus.OK Then
                            GDException("gdSavetoPDF", myStatus)
                        End If
                    End If

                End If
                WriteLog("  gdtiftoPDF Saved to " & Path.GetFileName(outFileName), 1)
                ' Closing at the end of each split lets the next NewPDF start from an empty
                ' document on the reused object.
                gdOUTPUTPDFDOC.CloseDocument()
            Next 'each Split
            ' After a completed For loop, thisSplit is one past the last index, which equals the
            ' node count, so three splits return 3.
            Return thisSplit
        Catch ex As Exception
            WriteLog("gdSavetPDF: " & Err.Description, 1)
            Return 0
        Finally
            ' Both GdPicturePDF objects are disposed whether the loop finished or threw.
            If gdTempPDF IsNot Nothing Then gdTempPDF.Dispose()
            If gdOUTPUTPDFDOC IsNot Nothing Then gdOUTPUTPDFDOC.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Copies pages of inGDPDF into a new PDF at outFile, then restores bookmarks and applies
    ''' compression and PDFSettings permissions. Pages whose thumbnail tag field 4 contains redacted
    ''' are rendered to an image, so only pixels reach the output; other pages are cloned.
    ''' numSelected and AppendtoExisting work as in gdSaveDocSPlitsToPDF. Status failures are only
    ''' logged through GDException. False comes only from an exception.
    ''' </summary>
    Public Function gdSaveToPDF(ByVal outFile As String, ByRef inGDPDF As GdPicturePDF, ByRef gdthumbs As ThumbnailEx, Optional ByVal AppendtoExisting As Boolean = False, Optional ByVal numSelected As Integer = 0) As Boolean
        Dim pdfVersion As String = ""
        Dim gdOUTPUTPDFDOC As GdPicturePDF
        Dim myStatus As GdPictureStatus
        Dim gdTempPDF As GdPicturePDF
        Dim gdImaging As GdPicture14.GdPictureImaging
        Dim Outfilename As String
        Dim i As Integer
        Dim ImgBuffer As Integer
        Dim pageString As String
        Dim pageType As String
        Dim SavetoRedacted As Boolean = False

        Try
            ' Only the base name is kept here, and it is used as the PDF title.
            Outfilename = Path.GetFileNameWithoutExtension(outFile)
            gdTempPDF = New GdPicturePDF
            gdImaging = New GdPicture14.GdPictureImaging
            gdOUTPUTPDFDOC = New GdPicturePDF
            If PDFSettings.SaveToPDFA Then
                gdOUTPUTPDFDOC.NewPDF(PdfConformance.PDF_A_3b)
            Else
                gdOUTPUTPDFDOC.NewPDF()
            End If

            gdOUTPUTPDFDOC.SetAuthor(CurrentUser.UserName)
            gdOUTPUTPDFDOC.SetTitle(Outfilename)
            gdOUTPUTPDFDOC.SetProducer("Sample Imaging Co")
            For i = 1 To inGDPDF.GetPageCount
                inGDPDF.SelectPage(i)
                If numSelected = 0 Or inGDPDF.GetPagePrivateTag("selected") = "1" Then
                    ' Thumbnail items count from 0 while PDF pages count from 1, hence i - 1.
                    ' GetDataKey2 returns field 4 of the pipe-separated tag, or an empty string if
                    ' the tag is shorter.
                    pageString = GetDataKey2(gdthumbs.GetItemTag(i - 1), 4)
                    If (pageString.Contains("redacted")) Then
                        ImgBuffer = inGDPDF.RenderPageToGdPictureImage(CSng(IRSession.RenderDPI), True, 0)
                        gdOUTPUTPDFDOC.AddImageFromGdPictureImage(ImgBuffer, Nothing)
                    Else
                        gdOUTPUTPDFDOC.ClonePage(inGDPDF, i)
                    End If

                    If CurrentUser.Authorized = False Then
                        gdOUTPUTPDFDOC.SetTextSize(40.0F)
                        gdOUTPUTPDFDOC.DrawText("Arial", 50, 50, "Trial License")
                        Dim mypos As Integer = gdOUTPUTPDFDOC.GetPageHeight - 50.0
                        gdOUTPUTPDFDOC.DrawText("Arial", 50, mypos, "Trial License")
                    End If
                End If
                gdImaging.ReleaseGdPictureImage(ImgBuffer)
            Next
            ' Bookmarks are rebuilt after all pages exist, so the GoTo actions created by
            ' SaveBookmarkItem have target pages. They are skipped entirely when the source has
            ' none.
            If inGDPDF.GetBookmarkCount > 0 Then
                SaveBookmarks(inGDPDF, gdOUTPUTPDFDOC)

            End If

            ' Bitonal images use Flate and colour images use JPEG once compression is enabled.
            gdOUTPUTPDFDOC.SetCompressionForBitonalImage(PdfCompression.PdfCompressionFlate)
            gdOUTPUTPDFDOC.SetCompressionForColorImage(PdfCompression.PdfCompressionJPEG)
            gdOUTPUTPDFDOC.EnableCompression(True)
            If PDFSettings.PDFDisallowCutCopy = True Or PDFSettings.PDFDisallowModify = True Or PDFSettings.PDFDisallowPrint = True Or PDFSettings.PDFEncrypt = True Or PDFSettings.PDFLinearize = True Then

                Dim AllowPrint As Boolean
                Dim allowcc As Boolean
                Dim AllowModify As Boolean
                Dim pdfLin As Boolean
                Dim EncryptionType As PdfEncryption

                AllowPrint = Not PDFSettings.PDFDisallowPrint
                allowcc = Not PDFSettings.PDFDisallowCutCopy
                AllowModify = Not PDFSettings.PDFDisallowModify
                pdfLin = PDFSettings.PDFLinearize
                If PDFSettings.PDFEncryptType = 3 Then
                    EncryptionType = PdfEncryption.PdfEncryption128BitAES
                ElseIf PDFSettings.PDFEncryptType = 2 Then
                    EncryptionType = PdfEncryption.PdfEncryption128BitRC4
                ElseIf PDFSettings.PDFEncryptType = 4 Then
                    EncryptionType = PdfEncryption.PdfEncryption256BitAES
                ElseIf PDFSettings.PDFEncryptType = 1 Then
                    EncryptionType = PdfEncryption.PdfEncryption40BitRC4
                Else
                    EncryptionType = PdfEncryption.PdfEncryption256BitAES
                End If
                If PDFSettings.PDFPassword = "" Then
                    Dim mySave As New frmSave
                    mySave.ShowDialog()
                End If
                ' An empty user password takes the owner password, and the value is written back
                ' into PDFSettings, so it stays set for later saves.
                If PDFSettings.PDFUserPassword = "" Then
                    PDFSettings.PDFUserPassword = PDFSettings.PDFPassword
                End If
                If AppendtoExisting = True Then
                    If File.Exists(outFile) Then
                        myStatus = gdOUTPUTPDFDOC.SaveToFile(Temp_Path() & "\tmpPDF.pdf", EncryptionType, PDFSettings.PDFUserPassword, PDFSettings.PDFPassword, AllowPrint, allowcc, AllowModify, True, True, allowcc, False, AllowPrint)
                        myStatus = gdOUTPUTPDFDOC.Merge2Documents(outFile, Temp_Path() & "\tmpPDF.pdf", outFile)
                        If Not myStatus = GdPictureStatus.OK Then
                            GDException("gdSavetoPDF", myStatus)
                        End If
                    Else
                        myStatus = gdOUTPUTPDFDOC.SaveToFile(outFile, EncryptionType, PDFSettings.PDFUserPassword, PDFSettings.PDFPassword, AllowPrint, allowcc, AllowModify, True, True, allowcc, False, AllowPrint)
                        If Not myStatus = GdPictureStatus.OK Then
                            GDException("gdSavetoPDF", myStatus)
                        End If
                    End If

                Else
                    myStatus = gdOUTPUTPDFDOC.SaveToFile(outFile, EncryptionType, PDFSettings.PDFUserPassword, PDFSettings.PDFPassword, AllowPrint, allowcc, AllowModify, True, True, allowcc, False, AllowPrint)
                    If Not myStatus = GdPictureStatus.OK Then
                        GDException("gdSavetoPDF", myStatus)
                    End If
                End If
            Else 'No Encryption
                ' Appending without encryption follows the same temp-file merge as the encrypted
                ' branch.
                If AppendtoExisting = True Then
                    If File.Exists(outFile) Then
                        gdOUTPUTPDFDOC.SaveToFile(Temp_Path() & "\tmpPDF.pdf", True)
                        myStatus = gdOUTPUTPDFDOC.Merge2Documents(outFile, Temp_Path() & "\tmpPDF.pdf", outFile)
                        If Not myStatus = GdPictureStatus.OK Then '-------response
                            GDException("gdSavetoPDF", myStatus)
                        End If
                        gdOUTPUTPDFDOC.CloseDocument()
                    Else
                        myStatus = gdOUTPUTPDFDOC.SaveToFile(outFile)
                        If Not myStatus = GdPictureStatus.OK Then
                            GDException("gdSavetoPDF", myStatus)
                        End If
                    End If

                Else  'No Appending
                    ' Only this unencrypted, non-append path avoids overwriting. An existing
                    ' outFile is replaced by the next numbered name from GetSequFileName, so
                    ' scan.pdf becomes scan_00001.pdf when no numbered copies exist.
                    If File.Exists(outFile) Then
                        outFile = GetSequFileName(outFile)
                    End If
                    myStatus = gdOUTPUTPDFDOC.SaveToFile(outFile)
                    If Not myStatus = GdPictureStatus.OK Then
                        GDException("gdSavetoPDF", myStatus)
                    End If
                End If

            End If
            Call gdOUTPUTPDFDOC.CloseDocument()
            Call gdOUTPUTPDFDOC.Dispose()
            WriteLog("  PDF Saved to " & Path.GetFileName(outFile), 1)
            gdOUTPUTPDFDOC.CloseDocument()
            gdOUTPUTPDFDOC = Nothing
            Return True
        Catch ex As Exception
            WriteLog("gdSavetPDF: " & Err.Description, 1)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Copies the bookmark tree of SourcePDF into destPDF. It walks root siblings and then nested
    ''' children with GetBookmarkFirstChildID and GetBookmarkNextID, up to four levels; deeper
    ''' entries are not copied. Each level passes the ID that SaveBookmarkItem returned for its
    ''' parent, so when a parent could not be copied (ID 0) its children land at the root.
    ''' Exceptions are swallowed, leaving what was copied so far.
    ''' </summary>
    Public Sub SaveBookmarks(ByVal SourcePDF As GdPicturePDF, ByRef destPDF As GdPicturePDF)
        Try
            Dim BookmarkPageID As Integer
            Dim strFirstRoot As String = "SaveBookmarks"
            Dim ele As Integer
            Dim tmp As Integer
            'Get the first top root bookmark of the PDF document
            BookmarkPageID = SourcePDF.GetBookmarkRootID
            ' GetStat reports the outcome of the call just made, so it is read after every
            ' navigation call. Each loop ends as soon as it is not OK.
            Dim myStatus As GdPictureStatus = SourcePDF.GetStat
            tmp = 0
            'If the above method was successful, copy the bookmarks up to four levels deep
            If myStatus = GdPictureStatus.OK Then
                ' ID 0 marks the end of a sibling chain.
                While BookmarkPageID <> 0 And myStatus = GdPictureStatus.OK
                    ele = SaveBookmarkItem(SourcePDF, destPDF, BookmarkPageID, 0, 0)

                    If SourcePDF.GetBookmarkChildCount(BookmarkPageID) > 0 Then
                        'Return the identifier of the first child bookmark that can be concatenated
                        Dim NewEle As Integer
                        Dim lngFirstChild As Integer = SourcePDF.GetBookmarkFirstChildID(BookmarkPageID)
                        myStatus = SourcePDF.GetStat
                        While myStatus = GdPictureStatus.OK AndAlso lngFirstChild > 0
                            NewEle = SaveBookmarkItem(SourcePDF, destPDF, lngFirstChild, ele, 0)
                            If SourcePDF.GetBookmarkChildCount(lngFirstChild) > 0 Then


                                Dim lngChildChild As Integer = SourcePDF.GetBookmarkFirstChildID(lngFirstChild)
                                Dim newElechild As Integer
                                myStatus = SourcePDF.GetStat
                                While myStatus = GdPictureStatus.OK AndAlso lngChildChild > 0
                                    newElechild = SaveBookmarkItem(SourcePDF, destPDF, lngChildChild, NewEle, 0)
                                    If SourcePDF.GetBookmarkChildCount(lngChildChild) > 0 Then
                                        Dim lngChildchildchild As Integer = SourcePDF.GetBookmarkFirstChildID(lngChildChild)
                                        myStatus = SourcePDF.GetStat
                                        While myStatus = GdPictureStatus.OK AndAlso lngChildchildchild > 0
                                            SaveBookmarkItem(SourcePDF, destPDF, lngChildchildchild, newElechild, 0)
                                            lngChildchildchild = SourcePDF.GetBookmarkNextID(lngChildchildchild)
                                            myStatus = SourcePDF.GetStat
                                        End While
                                    End If
                                    lngChildChild = SourcePDF.GetBookmarkNextID(lngChildChild)
                                    myStatus = SourcePDF.GetStat
                                End While
                            End If
                            lngFirstChild = SourcePDF.GetBookmarkNextID(lngFirstChild)
                            myStatus = SourcePDF.GetStat
                        End While
                    End If
                    BookmarkPageID = SourcePDF.GetBookmarkNextID(BookmarkPageID)
                    myStatus = SourcePDF.GetStat
                End While
                myStatus = SourcePDF.GetStat

                'If there's no root bookmark, print a message in dialog box
            ElseIf myStatus = GdPictureStatus.BookmarkNotFound Then
                ' gdSaveToPDF only calls here when the bookmark count is above zero, so this
                ' message comes from other callers.
                MessageBox.Show("This PDF document doesn't contain any bookmarks.", strFirstRoot)
            Else
                MessageBox.Show("The GetBookMarkRootID() method has failed with the status: " & myStatus.ToString, strFirstRoot)
            End If

        Catch Ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Recreates one bookmark under inRoot in outpdf and returns its new ID, or 0 when nothing was
    ''' created. GoTo, Named and Unknown actions are read as a page destination and rebuilt as a Fit
    ''' GoTo with the same coordinates and zoom. Launch actions are copied field by field. ResetForm
    ''' and any other type create nothing.
    ''' </summary>
    Public Function SaveBookmarkItem(ByVal inPDF As GdPicturePDF, ByRef outpdf As GdPicturePDF, ByVal InID As Integer, ByVal inRoot As Integer, ByVal intPageOffset As Integer) As Integer

        Dim myBookMarkID As Integer
        Dim myActionID As Integer
        Dim myActionType As PdfActionType
        Dim strBook As String
        Dim strFile As String = ""
        Dim strcmd As String = ""
        Dim strAction As String = ""
        Dim myActionResult As GdPictureStatus
        Dim PageIndex As Integer
        Dim NewActionID As Integer = 0
        Dim LaunchOperation As PdfActionLaunchOperation
        Dim NewWindow As Boolean

        strBook = inPDF.GetBookmarkTitle(InID)   'Get the caption of the current bookmark item
        myActionID = inPDF.GetBookmarkActionID(InID)
        myActionType = inPDF.GetActionType(myActionID)
        PageIndex = -1
        Select Case myActionType
            Case PdfActionType.PdfActionTypeGoTo, PdfActionType.PdfActionTypeNamed, PdfActionType.PdfActionTypeUnknown
                Dim DestType As PdfDestinationType = CType(-1, PdfDestinationType)
                Dim destLeft As Single = 0
                Dim destBottom As Single = 0
                Dim destRight As Single = 0
                Dim destTop As Single = 0
                Dim destZoom As Single = 0
                myActionResult = inPDF.GetActionPageDestination(myActionID, DestType, PageIndex, destLeft, destBottom, destRight, destTop, destZoom)

                ' A positive offset shifts the target page, so page 3 with offset 10 points at
                ' page 13. Both callers in this module pass 0.
                If intPageOffset > 0 Then
                    PageIndex = PageIndex + intPageOffset
                End If
                ' A failed destination read leaves the item uncopied, and the function returns 0.
                If myActionResult <> GdPictureStatus.OK Then Exit Select

                ' Create a new Action on the specified location
                NewActionID = outpdf.NewActionGoTo(PdfDestinationType.PdfDestinationTypeFit, PageIndex, destLeft, destBottom, destRight, destTop, destZoom)


                ' Create a new bookmark into destPDF PDF document, under the parameter inRoot (0 as root is valid)
                myBookMarkID = outpdf.NewBookmark(inRoot, strBook)
                ' Set the action of the above bookmark
                outpdf.SetBookmarkAction(myBookMarkID, NewActionID)
            Case PdfActionType.PdfActionTypeLaunch
                myActionResult = inPDF.GetActionLaunchDestination(myActionID, strFile, strcmd, strAction, LaunchOperation, NewWindow)
                If myActionResult = GdPictureStatus.OK Then
                    ' Create a new Action on the specified location
                    NewActionID = outpdf.NewActionLaunch(strFile, strcmd, strAction, LaunchOperation, NewWindow)

                    ' Create a new bookmark into destPDF PDF document, under the parameter inRoot (0 as root is valid)
                    myBookMarkID = outpdf.NewBookmark(inRoot, strBook)
                    ' Set the action of the above bookmark
                    outpdf.SetBookmarkAction(myBookMarkID, NewActionID)

                End If
                PageIndex = -1
            Case PdfActionType.PdfActionTypeResetForm
                NewActionID = 0
                PageIndex = -1
        End Select
        ' myBookMarkID starts at 0, which SaveBookmarks then uses as the parent of any children,
        ' placing them at the root.
        Return myBookMarkID

    End Function
    ''' <summary>
    ''' Renders page inPage, clips a rectangle, OCRs the clip and returns the last regex match in
    ''' the recognized text, or an empty string. The clip is saved as ocrClip.tif in the temp folder
    ''' and also copied to the clipboard; both OCR calls read the TIFF path. Failures are logged and
    ''' return an empty string, while a bad pattern shows a message box first.
    ''' </summary>
    Public Function gdExtractOCRTextbyRegion(ByRef inGDPDF As GdPicture14.GdPicturePDF, ByVal inPage As Integer, ByVal strRegex As String, ByVal sleft As Single, ByVal singletop As Single, ByVal swidth As Single, ByVal sheight As Single) As String
        Dim ocrBuffer As Integer
        Dim gdPDF As GdPicturePDF
        Dim gdImaging As GdPictureImaging
        Dim ocrClippedbuffer As Integer
        Dim ocrtiffFile As String
        Dim ocrPdfFile As String
        Dim myStatus As GdPictureStatus
        Dim renderDPI As Integer
        Dim gdOcrPDF As GdPicturePDF
        Dim ImgHt As Single
        Dim imgwid As Single
        Dim gdOCRText As String = ""
        Dim RemWord As String = "ALL"
        Dim strOCR As String = ""
        Dim myIRLib As ImageRampAPI
        Dim pgTop As Single
        Dim pgLeft As Single
        Dim pgHeight As Single
        Dim pgWidth As Single


        Try

            gdPDF = New GdPicturePDF
            gdImaging = New GdPictureImaging
            myIRLib = New ImageRampAPI
            strOCR = ""

            inGDPDF.SelectPage(inPage)
            renderDPI = IRSession.RenderDPI
            ' The rectangle is applied to this render, so it must be measured at the same
            ' RenderDPI. At 300 DPI, a left edge of 600 lies two inches into the page.
            ocrBuffer = inGDPDF.RenderPageToGdPictureImage(renderDPI, True, 0)

            ocrtiffFile = Temp_Path() & "\ocrPage" & inPage.ToString & ".tif"
            ocrPdfFile = Temp_Path() & "\ocrPage" & inPage.ToString & ".pdf"

            ImgHt = gdImaging.GetHeight(ocrBuffer)
            imgwid = gdImaging.GetWidth(ocrBuffer)

            pgTop = singletop / ImgHt * gdImaging.GetHeight(ocrBuffer)
            pgLeft = sleft / imgwid * gdImaging.GetWidth(ocrBuffer)
            pgHeight = sheight / ImgHt * gdImaging.GetHeight(ocrBuffer)
            pgWidth = swidth / imgwid * gdImaging.GetWidth(ocrBuffer)

            myIRLib.OCRThickenCharacters = False
            myIRLib.OCRRemUnderlines = False
            myIRLib.OCRRemoveGridLines = True
            ' Only the clipped area is cloned; both image handles are released right after the
            ' TIFF is written, so nothing but the file feeds OCR.
            ocrClippedbuffer = gdImaging.CreateClonedGdPictureImageArea(ocrBuffer, pgLeft, pgTop, pgWidth, pgHeight)
            gdImaging.SaveAsTIFF(ocrClippedbuffer, Temp_Path() & "\ocrClip.tif", TiffCompression.TiffCompressionCCITT4)
            gdImaging.CopyToClipboard(ocrClippedbuffer)
            gdImaging.ReleaseGdPictureImage(ocrClippedbuffer)
            gdImaging.ReleaseGdPictureImage(ocrBuffer)
            myIRLib.OCRThickenCharacters = False
            myIRLib.OCRRemUnderlines = False
            myIRLib.OCRRemoveGridLines = True
            ' The mode is lowercased, so Tesseract and TESSERACT pick the same engine. A mode left
            ' as Nothing throws here, and the outer handler returns an empty string.
            If OCRSettings.OCRMode.ToLower = "tesseract" Then

                gdOCRText = myIRLib.OCRTesseractClipboard(Temp_Path() & "\ocrClip.tif")
            Else
                Dim sAngle As Integer
                Dim sCharErr As String = ""
                gdOCRText = myIRLib.OCRNicomClipboard(Temp_Path() & "\ocrClip.tif", sAngle, sCharErr)
            End If
            'now get the contents


            Try
                ' Patterns run with SetRegexOptions, so case and unescaped spaces in the pattern
                ' are ignored.
                Dim MyOpts As RegexOptions = SetRegexOptions()
                Dim myRegex = New Regex(strRegex, MyOpts)
                Dim result As String = ""
                Dim myMatch As Match = Nothing
                Dim i As Integer = 0
                ' Each match overwrites result, so when the text matches twice the second value is
                ' returned. myMatch stays Nothing when there is no match.
                For Each myMatch In myRegex.Matches(gdOCRText)
                    result = myMatch.Value
                    i += 1
                Next
                If IsNothing(myMatch) Then
                    Return ""
                End If
                If (myMatch.Success) Then
                    Return result
                Else
                    Return ""
                End If
            Catch ex As Exception
                MsgBox("GetRegexHits: " & ex.Message)
            End Try
            Return ""

        Catch ex As Exception
            WriteLog("gdOCRtPDF: " & Err.Description, 1)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Replaces each eligible page of inGDPDF in place with the one-page PDF the OCR call produces.
    ''' A page qualifies when its thumbnail tag type is image, redacted or pdfimage (pdf tags are
    ''' reclassified by GetDocType) and it passes the numSelected filter. The thumbnail is shown
    ''' selected while its page is processed. Its tag changes from |image to |ocr on success. Pages
    ''' whose OCR fails keep their content. An exception is logged and ends the loop.
    ''' </summary>
    Public Sub gdOCRToPDF(ByRef inGDPDF As GdPicture14.GdPicturePDF, ByRef gdthumbs As ThumbnailEx, Optional ByVal numSelected As Integer = 0)
        Dim ocrBuffer As Integer
        Dim gdPDF As GdPicture14.GdPicturePDF
        Dim gdImaging As GdPicture14.GdPictureImaging
        Dim PageCount As Integer
        Dim i As Integer
        Dim ocrtiffFile As String
        Dim ocrPdfFile As String
        Dim myStatus As GdPictureStatus
        Dim renderDPI As Integer
        Dim gdOcrPDF As GdPicturePDF
        Dim pageString As String
        Dim pageType As String
        Dim myIRLib As SolreDor.ImageRampLib.ImageRampAPI
        Try
            gdPDF = New GdPicture14.GdPicturePDF
            gdImaging = New GdPicture14.GdPictureImaging
            myIRLib = New SolreDor.ImageRampLib.ImageRampAPI

            PageCount = inGDPDF.GetPageCount
            For i = 1 To PageCount
                inGDPDF.SelectPage(i)
                pageString = gdthumbs.GetItemTag(i - 1)
                pageType = GetDataKey2(pageString, 4)
                ' GetDocType inspects the currently selected page, which the SelectPage above has
                ' made page i.
                If pageType = "pdf" Then
                    pageType = GetDocType(inGDPDF)
                End If
                If numSelected = 0 Or inGDPDF.GetPagePrivateTag("selected") = "1" Then
                    If (pageType = "image" Or pageType = "redacted" Or pageType = "pdfimage") Then
                        gdthumbs.SetItemSelectState(i - 1, True)
                        inGDPDF.SelectPage(i)
                        ocrBuffer = inGDPDF.RenderPageToGdPictureImage(CSng(IRSession.RenderDPI), True, 0)

                        ocrtiffFile = Temp_Path() & "\ocrPage" & i.ToString & ".tif"
                        ocrPdfFile = Temp_Path() & "\ocrPage" & i.ToString & ".pdf"

                        ' Each page gets its own ocrPage TIFF and PDF name in the temp folder, so
                        ' one page's files do not collide with another's.
                        gdImaging.SaveAsTIFF(ocrBuffer, ocrtiffFile, TiffCompression.TiffCompressionCCITT4)
                        gdImaging.ReleaseGdPictureImage(ocrBuffer)

                        myIRLib.OCRThickenCharacters = False
                        myIRLib.OCRRemUnderlines = False
                        myIRLib.OCRRemoveGridLines = True
                        ' On success, the OCR page is appended, swapped into position i, and the
                        ' old page, now last, is deleted. With 5 pages and i = 2, the clone
                        ' becomes page 6, swaps with page 2, and page 6 is removed, leaving 5
                        ' pages in order.
                        If myIRLib.OCRNicomZone("fullpage", ocrtiffFile, 1, 1, ocrPdfFile) = True Then
                            gdPDF.LoadFromFile(ocrPdfFile, True)
                            inGDPDF.ClonePage(gdPDF, 1)
                            inGDPDF.SwapPages(inGDPDF.GetPageCount, i)
                            inGDPDF.DeletePage(inGDPDF.GetPageCount)
                            ' Only the |image form is renamed; redacted and pdfimage tags keep
                            ' their text.
                            pageString = Replace(pageString, "|image", "|ocr")
                            gdthumbs.SetItemTag(i - 1, pageString)
                            gdPDF.CloseDocument()
                        End If
                        gdPDF.CloseDocument()
                        gdthumbs.SetItemSelectState(i - 1, False)
                    End If
                End If
            Next
            WriteLog("  gdOCRtPDF Saved to ", 1)
        Catch ex As Exception
            WriteLog("gdOCRtPDF: " & Err.Description, 1)
        End Try

    End Sub
    ''' <summary>
    ''' Classifies a file by upper-cased extension: DOCX and RTF give text, HTML and HTM give html,
    ''' TIF, TIFF, JPG, JPEG and PNG give image. PDF is loaded and classified by GetDocType on the
    ''' page selected after loading. Other extensions return an empty string, while an exception
    ''' returns Nothing, so callers must handle both.
    ''' </summary>
    Public Function GetDocTypeByFIle(ByVal inFile As String) As String
        Dim dotype As String = ""
        Dim inPDF As GdPicturePDF
        Dim strExt As String
        Try


            inPDF = New GdPicturePDF
            strExt = Path.GetExtension(inFile).ToUpper
            Select Case strExt
                Case ".DOCX", ".RTF"
                    dotype = "text"
                Case ".HTML", ".HTM"
                    dotype = "html"
                Case ".TIF", ".TIFF", ".JPG", ".JPEG", ".PNG"
                    dotype = "image"
                Case ".PDF"
                    inPDF.LoadFromFile(inFile, False)
                    dotype = GetDocType(inPDF)
                    inPDF.CloseDocument()
            End Select
            Return dotype
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Labels the selected page. The default is pdfimage. An image page with text gives pdtext, and
    ''' a non-image page with text gives pdftext. Either becomes pdfocr when the page holds exactly
    ''' one image covering it. Coverage needs width and height ratios of at least 0.995 both ways,
    ''' within about half a percent, so a 612-wide page with a 610-wide image passes (1.0033 and
    ''' 0.9967). Returns Nothing on any exception.
    ''' </summary>
    Public Function GetDocType(ByVal InPDF As GdPicture14.GdPicturePDF) As String

        Dim doctype As String
        Dim x As Single
        Dim y As Single
        Dim w As Single
        Dim h As Single
        Dim pgWid As Single
        Dim pgHt As Single
        Dim pgPicheight As Single
        Dim pgPicWidth As Single

        Try

            doctype = "pdfimage"

            If InPDF.IsPageImage Then
                doctype = "pdfimage"
                If InPDF.PageHasText Then
                    doctype = "pdtext"
                    If InPDF.GetPageImageCount = 1 Then
                        InPDF.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitUndefined)
                        InPDF.GetPageImageSize(0, pgPicWidth, pgPicheight)
                        InPDF.GetPageImageCoordinates(0, x, y, w, h, pgWid, pgHt)
                        If InPDF.GetPageWidth / w >= 0.995 And InPDF.GetPageHeight / h >= 0.995 And w / InPDF.GetPageWidth >= 0.995 And h / InPDF.GetPageHeight >= 0.995 Then
                            doctype = "pdfocr"
                        End If

                    End If

                End If
            Else
                ' A non-image page counts as text only when GetPageText is non-empty; a page with
                ' no text at all keeps the pdfimage default.
                If InPDF.GetPageText <> "" Then ' contains text
                    doctype = "pdftext"
                    If InPDF.GetPageImageCount = 1 Then
                        InPDF.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitUndefined)
                        InPDF.GetPageImageSize(0, pgPicWidth, pgPicheight)
                        InPDF.GetPageImageCoordinates(0, x, y, w, h, pgWid, pgHt)
                        If InPDF.GetPageWidth / w >= 0.995 And InPDF.GetPageHeight / h >= 0.995 And w / InPDF.GetPageWidth >= 0.995 And h / InPDF.GetPageHeight >= 0.995 Then
                            doctype = "pdfocr"
                        End If

                    End If
                End If



            End If


            Return doctype

        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Expands an output template by case-insensitive token replacement. Tokens cover date, page,
    ''' sequence and time parts, barcode values from a pipe-separated inBarcode, and field values
    ''' from a pipe-separated inFields. inDelimiter is not used for splitting here. A blank template
    ''' returns empty. A template that expands to empty returns date and time instead, unless
    ''' AllowReturnEmptyString is set.
    ''' </summary>
    Public Function GetOutputString(ByVal inoriginalString As String, ByVal inBarcode As String, ByVal inFields As String, ByVal inDelimiter As String, Optional ByVal AllowReturnEmptyString As Boolean = False, Optional ByVal locPageCount As String = "1") As String
        Dim intReplaced As Integer

        If Trim(inoriginalString) = "" Then
            Return ""
        End If
        Dim strNumBarcodes As String = "0"
        Dim strOutput As String
        strOutput = inoriginalString

        On Error GoTo ErrHandler
        Dim strDate As String
        Dim strTime As String
        Dim curDate As DateTime = Now
        Dim strmm As String
        If Month(curDate) < 10 Then
            strmm = "0" & Month(curDate)
        Else
            strmm = Month(curDate)
        End If
        Dim strdd As String
        If Day(curDate) < 10 Then
            strdd = "0" & Day(curDate)
        Else
            strdd = Day(curDate)
        End If
        strDate = Year(curDate) & "-" & strmm & "-" & strdd
        ' %date and [date] give yyyy-mm-dd, unlike GetFileName, which uses mm-dd-yyyy or
        ' IRSession.DateFormat.
        strOutput = Replace(strOutput, "%date", strDate, 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%page", locPageCount, 1, -1, CompareMethod.Text)

        Dim i As Integer
        ' Either %seq or %split bumps the shared ActiveFile.SplitNumber once per call, and both
        ' then get the same value. A template with neither leaves the counter alone.
        If strOutput.ToLower.Contains("%seq") Or strOutput.ToLower.Contains("%split") Then
            ModuleStartUp.ActiveFile.SplitNumber += 1
            strOutput = Replace(strOutput, "%seq", ModuleStartUp.ActiveFile.SplitNumber.ToString, 1, -1, CompareMethod.Text)
            strOutput = Replace(strOutput, "%split", ModuleStartUp.ActiveFile.SplitNumber.ToString, 1, -1, CompareMethod.Text)
        End If
        strOutput = Replace(strOutput, "[date]", strDate, 1, -1, CompareMethod.Text)
        ' [page] always becomes 1, whereas %page takes locPageCount.
        strOutput = Replace(strOutput, "[page]", "1", 1, -1, CompareMethod.Text)
        If InStr(strOutput, "%utctime", CompareMethod.Text) > 0 Then
            strTime = Format(DateTime.UtcNow, "HHmmss")
            strOutput = Replace(strOutput, "%utctime", strTime, 1, -1, CompareMethod.Text)
            intReplaced += 1
        End If
        ' %time carries milliseconds (HHmmssfff); %utctime carries seconds only, in UTC.
        If InStr(strOutput, "%time", CompareMethod.Text) > 0 Then
            strTime = Format(Now, "HHmmssfff")
            strOutput = Replace(strOutput, "%time", strTime, 1, -1, CompareMethod.Text)
            intReplaced += 1
        End If
        If InStr(strOutput, "%hour", CompareMethod.Text) > 0 Then
            strTime = Format(Now, "HH")
            strOutput = Replace(strOutput, "%hour", strTime, 1, -1, CompareMethod.Text)
            intReplaced += 1
        End If
        If InStr(strOutput, "%minute", CompareMethod.Text) > 0 Then
            strTime = Format(Now, "mm")
            strOutput = Replace(strOutput, "%minute", strTime, 1, -1, CompareMethod.Text)
            intReplaced += 1
        End If
        ' %fields holds no field data: it becomes the date, a hyphen and HHmmssfff.
        If InStr(strOutput, "%fields", CompareMethod.Text) > 0 Then
            strTime = Format(Now, "HHmmssfff")
            strOutput = Replace(strOutput, "%fields", strDate & "-" & strTime, 1, -1, CompareMethod.Text)
            intReplaced += 1
        End If
        If InStr(strOutput, "[time]", CompareMethod.Text) > 0 Then
            strTime = Format(Now, "HHmmssfff")
            strOutput = Replace(strOutput, "[time]", strTime, 1, -1, CompareMethod.Text)
            intReplaced += 1
        End If

        ' Both arrays hold 16 slots, 0 to 15, all blanked first, so missing parts replace their
        ' tokens with empty text. Extra parts are ignored, but %NumBarcodes counts every part, so
        ' a|b|c gives 3.
        Dim BarParts(15) As String
        Dim FieldParts(15) As String
        For i = 0 To UBound(BarParts)
            BarParts(i) = ""
        Next
        For i = 0 To UBound(FieldParts)
            FieldParts(i) = ""
        Next
        If Trim(inBarcode) <> "" Then
            Dim mybars As String() = Split(inBarcode, "|")
            strNumBarcodes = (UBound(mybars) + 1).ToString
            For i = 0 To UBound(mybars)
                BarParts(i) = mybars(i)
                If i >= 15 Then
                    Exit For
                End If
            Next
        End If
        If Trim(inFields) <> "" Then
            Dim myfields As String() = Split(inFields, "|")
            For i = 0 To UBound(myfields)
                FieldParts(i) = myfields(i)
                If i >= 15 Then
                    Exit For
                End If
            Next
        End If
        strOutput = Replace(strOutput, "%NumBarcodes", strNumBarcodes, 1, -1, CompareMethod.Text)
        ' Here the first barcode is slot 0. GetFileName instead prefixes a pipe, so its first
        ' barcode is slot 1.
        strOutput = Replace(strOutput, "[Barcode1]", BarParts(0), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "[Barcode2]", BarParts(1), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "[Barcode3]", BarParts(2), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "[Barcode4]", BarParts(3), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "[Barcode5]", BarParts(4), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "[Barcode6]", BarParts(5), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "[Barcode7]", BarParts(6), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "[Barcode8]", BarParts(7), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "[Barcode9]", BarParts(8), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "[Barcode10]", BarParts(9), 1, -1, CompareMethod.Text)
        ' Two-digit tokens go before one-digit ones, because replacing %bar1 first would turn
        ' %bar10 into the first value followed by 0. The same order holds for %Barcode, %field and
        ' %zone.
        strOutput = Replace(strOutput, "%bar10", BarParts(9), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%bar1", BarParts(0), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%bar2", BarParts(1), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%bar3", BarParts(2), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%bar4", BarParts(3), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%bar5", BarParts(4), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%bar6", BarParts(5), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%bar7", BarParts(6), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%bar8", BarParts(7), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%bar9", BarParts(8), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%Barcode10", BarParts(9), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%Barcode1", BarParts(0), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%Barcode2", BarParts(1), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%Barcode3", BarParts(2), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%Barcode4", BarParts(3), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%Barcode5", BarParts(4), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%Barcode6", BarParts(5), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%Barcode7", BarParts(6), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%Barcode8", BarParts(7), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%Barcode9", BarParts(8), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%AllBarcodes", inBarcode, 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%AllBars", inBarcode, 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%field10", FieldParts(9), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%field1", FieldParts(0), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%field2", FieldParts(1), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%field3", FieldParts(2), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%field4", FieldParts(3), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%field5", FieldParts(4), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%field6", FieldParts(5), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%field7", FieldParts(6), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%field8", FieldParts(7), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%field9", FieldParts(8), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%zone10", FieldParts(9), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%zone1", FieldParts(0), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%zone2", FieldParts(1), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%zone3", FieldParts(2), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%zone4", FieldParts(3), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%zone5", FieldParts(4), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%zone6", FieldParts(5), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%zone7", FieldParts(6), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%zone8", FieldParts(7), 1, -1, CompareMethod.Text)
        strOutput = Replace(strOutput, "%zone9", FieldParts(8), 1, -1, CompareMethod.Text)
        ' The fallback keeps an output name from ever being blank, unless the caller opts out.
        If strOutput = "" And Not AllowReturnEmptyString Then
            strOutput = strDate & " " & Format(Now, "HHmmssfff")
        End If
        Return strOutput

ErrHandler:
        Return GetOutputString
    End Function
    ''' <summary>
    ''' Returns field inItem, counted from 0, of a pipe-separated string. For example, a|b|c|d|image
    ''' with item 4 gives image. Nothing, too few fields or an exception give an empty string.
    ''' </summary>
    Private Function GetDataKey2(ByVal inString As String, ByVal inItem As Integer) As String

        Dim strSplit As String()

        Try
            If IsNothing(inString) Then
                Return ""
            End If


            strSplit = inString.Split("|")
            If strSplit.Length > inItem Then
                Return strSplit(inItem)
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try


    End Function

    ''' <summary>
    ''' Returns True when the lowercased text is one of the listed full command words, and False for
    ''' anything else, including partial words.
    ''' </summary>
    Private Function OAIsCommand(ByVal incmd As String) As Boolean
        ' see if the command is one of these
        OAIsCommand = False
        OAIsCommand = True

        Select Case Microsoft.VisualBasic.LCase(incmd)
            Case "zoom ext", "zoom extents", "zoom e", "zoom in", "zoom i", "zin", "zoom out", "zoom o", "zout", "cut", "copy", "paste", "deskew", "despeckle", "crop", "batch",
                 "line", "arc", "arrow", "box", "ellipse", "text", "dimension",
                 "circle", "sketch", "highlight", "polygon", "rubout", "erase",
                 "width", "print", "undo",
                 "save", "layer", "open", "close", "exit", "export",
                 "next", "turn", "invert", "voptions", "toptions", "about",
                 "measure", "rotate"
            Case Else
                OAIsCommand = False
        End Select

    End Function


    ''' <summary>
    ''' Appends the key, uppercased, to G_activeCommand and looks for it as a prefix in the zoom
    ''' list. A unique prefix completes the command, a shared one is kept as the candidate, and no
    ''' match beeps and returns False. For example, ZOOM O matches only zoom out and completes.
    ''' </summary>
    Private Function OAParseZoom(ByVal InKey As Integer) As Boolean

        Dim MyZooms As String
        Dim strNewCmd As String
        Dim temp As Long

        MyZooms = ",zoom in,zoom out,zoom ext,zoom win"
        strNewCmd = G_activeCommand & Microsoft.VisualBasic.UCase(Microsoft.VisualBasic.Chr(InKey))

        temp = Microsoft.VisualBasic.InStr(1, MyZooms, "," & Microsoft.VisualBasic.LCase(strNewCmd))
        If temp > 0 Then
            'good letters so far
            OAParseZoom = True
            ' A second occurrence after the first means the prefix is still ambiguous. ZOOM plus a
            ' space matches all four entries and waits for another key.
            If Microsoft.VisualBasic.InStr(temp + 1, MyZooms, "," & Microsoft.VisualBasic.LCase(strNewCmd), Microsoft.VisualBasic.CompareMethod.Text) = 0 Then
                ' full command found
                G_ActiveString = strNewCmd
                OACompleteCommand(G_ActiveString)
            Else
                ' candidate command so far...so far so good
                G_ActiveString = strNewCmd
                G_activeCommand = strNewCmd
            End If
        Else
            OAParseZoom = False
            Microsoft.VisualBasic.Beep()
        End If

    End Function

    ''' <summary>
    ''' Same prefix matching as OAParseZoom, but it builds on G_ActiveString and matches against the
    ''' general command list.
    ''' </summary>
    Private Function oaParseCommand(ByVal InKey As Integer) As Boolean

        Dim strNewCmd As String

        Dim pos As Long
        Dim pos2 As Long
        ' get the rest of the letters for this command.
        G_CommandLIst = ",zoom,cut,copy,paste,width,erase,rubout"
        G_CommandLIst = G_CommandLIst & ",line,text,circle,arc,sketch,highlight,polygon,ellipse,box,arrow,dimension"
        G_CommandLIst = G_CommandLIst & ",open,save,print,undo"
        G_CommandLIst = G_CommandLIst & ",deskew,despeckle,crop,approve"


        ' more letters to do.
        strNewCmd = G_ActiveString & Microsoft.VisualBasic.UCase(Microsoft.VisualBasic.Chr(InKey))
        pos2 = Microsoft.VisualBasic.InStr(1, strNewCmd, " ")
        If pos2 > 0 Then
            ' remove the space and text cursor ?
            strNewCmd = Microsoft.VisualBasic.Right(strNewCmd, Microsoft.VisualBasic.Len(strNewCmd) - pos2)
        End If
        ' does this letter belong to a valid command?
        pos = Microsoft.VisualBasic.InStr(1, G_CommandLIst, "," & Microsoft.VisualBasic.LCase(strNewCmd))
        If pos > 0 Then
            ' good letters so far
            oaParseCommand = True
            ' C is ambiguous (cut, copy, circle, crop) and is kept as a candidate. CU occurs once,
            ' so it goes to OACompleteCommand.
            If Microsoft.VisualBasic.InStr(pos + 1, G_CommandLIst, "," & Microsoft.VisualBasic.LCase(strNewCmd), Microsoft.VisualBasic.CompareMethod.Text) = 0 Then
                ' full command found
                G_ActiveString = strNewCmd
                OACompleteCommand(G_ActiveString)
            Else
                ' candidate command so far...so far so good
                G_ActiveString = strNewCmd
                G_activeCommand = strNewCmd
            End If
        Else
            oaParseCommand = False
            Microsoft.VisualBasic.Beep()
        End If

    End Function
    ''' <summary>
    ''' Makes text usable in a path. An asterisk becomes a space, and slash, colon, question mark,
    ''' angle brackets, pipe and double quote become underscores. Any character below code 32
    ''' becomes a space, so a:b?c gives a_b_c. With isFolder True the backslash is kept, so
    ''' templates can form subfolders; otherwise it becomes an underscore. An exception returns the
    ''' input unchanged.
    ''' </summary>
    Public Function ReplaceSpecialCharacters(ByVal InputText As String, Optional ByVal isFolder As Boolean = False) As String

        Dim i As Integer = 0
        Dim MyChar As String = ""
        Dim RetChar As String = InputText
        Dim OutChar As String = ""
        Try

            RetChar = Replace(RetChar, "*", " ")
            If isFolder = False Then
                RetChar = Replace(RetChar, "\", "_")
            End If
            RetChar = Replace(RetChar, "/", "_")
            RetChar = Replace(RetChar, ":", "_")
            RetChar = Replace(RetChar, "?", "_")
            RetChar = Replace(RetChar, "<", "_")
            RetChar = Replace(RetChar, ">", "_")
            RetChar = Replace(RetChar, "|", "_")
            RetChar = Replace(RetChar, """", "_")
            For i = 1 To Len(RetChar)
                MyChar = Mid(RetChar, i, 1)
                If Asc(MyChar) < 32 Then
                    OutChar = OutChar & " "
                Else
                    OutChar = OutChar & MyChar
                End If
            Next
            Return OutChar
        Catch ex As Exception
            Return InputText
        End Try

    End Function
    ''' <summary>
    ''' Maps an abbreviation to its full command name, then rewrites it as the typed letters in
    ''' upper case followed by the rest in lower case. Unknown text leaves G_activeCommand as it
    ''' was. Any error, such as typed text longer than the mapped name, ends the sub silently.
    ''' </summary>
    Private Sub OACompleteCommand(ByVal incmd As String)
        ' see if the command is one of these
        On Error GoTo ExitSub

        Select Case Microsoft.VisualBasic.LCase(incmd)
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
        End Select

        If G_activeCommand <> "" Then
            G_activeCommand = Microsoft.VisualBasic.UCase(G_ActiveString) & Microsoft.VisualBasic.LCase(Microsoft.VisualBasic.Right(G_activeCommand, Microsoft.VisualBasic.Len(G_activeCommand) - Microsoft.VisualBasic.Len(G_ActiveString)))
        End If

ExitSub:
    End Sub
    ''' <summary>
    ''' Normalizes OCR text: blank lines collapse, tabs become spaces, runs of spaces shrink to one,
    ''' spaces after a line break go, and the ends are trimmed. Nothing or an exception gives an
    ''' empty string.
    ''' </summary>
    Public Function PrepareOCRString(ByVal instring) As String

        Try
            ' get rid of unnecessary line breaks
            If IsNothing(instring) Then
                Return ""
            End If
            ' Each rule repeats until no match is left, because one Replace pass works on
            ' non-overlapping pairs. Three line breaks become two after the first pass and one
            ' after the second.
            While instring.Contains(vbCrLf & vbCrLf)
                instring = Replace(instring, vbCrLf & vbCrLf, vbCrLf)
            End While

            'get rid of tabs
            While instring.Contains(vbTab)
                instring = Replace(instring, vbTab, " ")
            End While
            While instring.Contains("  ")
                instring = Replace(instring, "  ", " ") ' two spaces to one
            End While
            While instring.Contains(vbCrLf & " ")
                instring = Replace(instring, vbCrLf & " ", vbCrLf) ' remove cr space
            End While
            instring = Trim(instring)
            Return instring
        Catch ex As Exception
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Expands a file or folder template with date, time, user, regex and barcode tokens, all
    ''' case-insensitive. Regex values come from the first five pipe-separated parts of INRegex.
    ''' Barcodes are split on inDelimiter after it is turned into a pipe. Returns an empty string on
    ''' error, or when the template was only an unresolved %bar token.
    ''' </summary>
    Public Function GetFileName(ByVal inRenameString As String, ByVal inBarcode As String, ByVal inDelimiter As String, ByVal originalFileName As String, ByVal INRegex As String, Optional ByVal pageNum As Integer = 1) As String

        Dim strFileName As String
        Dim MyParts(15) As String
        Dim i As Integer
        Dim TimeString As String
        Dim dateString As String
        Dim curDate As DateTime

        strFileName = inRenameString

        On Error GoTo ErrHandler
        curDate = Now
        Dim strmm As String
        Dim strdd As String
        Dim strYear As String
        If Month(curDate) < 10 Then
            strmm = "0" & Month(curDate)
        Else
            strmm = Month(curDate)
        End If
        strYear = Year(curDate)
        If Day(curDate) < 10 Then
            strdd = "0" & Day(curDate)
        Else
            strdd = Day(curDate)
        End If
        ' The compact date is overwritten at once: mm-dd-yyyy when DateFormat is empty, otherwise
        ' Format with that pattern.
        dateString = strmm & strdd & Year(curDate)
        If IRSession.DateFormat = "" Then
            dateString = strmm & "-" & strdd & "-" & Year(curDate)
        Else
            dateString = Format(curDate, IRSession.DateFormat)
        End If

        TimeString = Format(Now, "HHmmssfff")
        Dim strHour As String = Format(Now, "HH")
        Dim strMinute As String = Format(Now, "mm")


        ' %Filename, %BaseName and [BaseName] all take originalFileName, which split output passes
        ' as an empty string.
        strFileName = Replace(strFileName, "[BaseName]", originalFileName, 1, -1, vbTextCompare)
        strFileName = Replace(strFileName, "%Filename", originalFileName, 1, -1, vbTextCompare)
        strFileName = Replace(strFileName, "[Date]", dateString, 1, -1, vbTextCompare)
        strFileName = Replace(strFileName, "[Time]", TimeString, 1, -1, vbTextCompare)
        strFileName = Replace(strFileName, "%BaseName", originalFileName, 1, -1, vbTextCompare)
        strFileName = Replace(strFileName, "%Date", dateString, 1, -1, vbTextCompare)
        strFileName = Replace(strFileName, "%Year", strYear, 1, -1, vbTextCompare)
        strFileName = Replace(strFileName, "%Month", strmm, 1, -1, vbTextCompare)
        strFileName = Replace(strFileName, "%Time", TimeString, 1, -1, vbTextCompare)
        strFileName = Replace(strFileName, "%Hour", strHour, 1, -1, vbTextCompare)
        strFileName = Replace(strFileName, "%Minute", strMinute, 1, -1, vbTextCompare)
        strFileName = Replace(strFileName, "%LName", CurrentUser.LastName, 1, -1, vbTextCompare)
        strFileName = Replace(strFileName, "%FName", CurrentUser.FirstName, 1, -1, vbTextCompare)
        strFileName = Replace(strFileName, "%UID", CurrentUser.UserID, 1, -1, vbTextCompare)

        ' %regexN, %fieldN and %zoneN share part N counted from 1. Tokens for parts beyond those
        ' present stay in the name unreplaced.
        If INRegex <> "" Then
            Dim strReplace As String()
            strReplace = INRegex.Split("|")
            If UBound(strReplace) >= 0 Then
                strFileName = Replace(strFileName, "%regex1", strReplace(0), 1, -1, vbTextCompare)
                strFileName = Replace(strFileName, "%field1", strReplace(0), 1, -1, vbTextCompare)
                strFileName = Replace(strFileName, "%zone1", strReplace(0), 1, -1, vbTextCompare)
                If UBound(strReplace) >= 1 Then
                    strFileName = Replace(strFileName, "%regex2", strReplace(1), 1, -1, vbTextCompare)
                    strFileName = Replace(strFileName, "%field2", strReplace(1), 1, -1, vbTextCompare)
                    strFileName = Replace(strFileName, "%zone2", strReplace(1), 1, -1, vbTextCompare)
                    If UBound(strReplace) >= 2 Then
                        strFileName = Replace(strFileName, "%regex3", strReplace(2), 1, -1, vbTextCompare)
                        strFileName = Replace(strFileName, "%field3", strReplace(2), 1, -1, vbTextCompare)
                        strFileName = Replace(strFileName, "%zone3", strReplace(2), 1, -1, vbTextCompare)
                        If UBound(strReplace) >= 3 Then
                            strFileName = Replace(strFileName, "%regex4", strReplace(3), 1, -1, vbTextCompare)
                            strFileName = Replace(strFileName, "%field4", strReplace(3), 1, -1, vbTextCompare)
                            strFileName = Replace(strFileName, "%zone4", strReplace(3), 1, -1, vbTextCompare)
                            If UBound(strReplace) >= 4 Then
                                strFileName = Replace(strFileName, "%regex5", strReplace(4), 1, -1, vbTextCompare)
                                strFileName = Replace(strFileName, "%field5", strReplace(4), 1, -1, vbTextCompare)
                                strFileName = Replace(strFileName, "%zone5", strReplace(4), 1, -1, vbTextCompare)
                            End If
                        End If
                    End If
                End If
            End If
        End If


        If inBarcode <> "" Then

            For i = 0 To UBound(MyParts)
                MyParts(i) = ""
            Next

            If Trim(inBarcode) <> "" Then
                If inDelimiter <> "" Then
                    ' The trimmed delimiter is replaced case-insensitively, so a profile delimiter
                    ' such as a comma is treated like a pipe.
                    inBarcode = Replace(inBarcode, Trim(inDelimiter), "|", , , CompareMethod.Text)
                End If

                ' A leading pipe is added so the first barcode lands in slot 1, matching
                ' %barcode1. For example, A|B becomes |A|B with slots 1 and 2.
                If Strings.Left(inBarcode, 1) <> "|" Then
                    inBarcode = "|" & inBarcode
                End If

                Dim mybar1 As String() = Split(inBarcode, "|")

                For i = 0 To UBound(mybar1)
                    MyParts(i) = mybar1(i)
                    If i >= 15 Then
                        Exit For
                    End If
                Next

                strFileName = Replace(strFileName, "%numbarcodes", i.ToString, , , CompareMethod.Text)

            End If

            ' %barcode10 and %bar10 are replaced before their one-digit forms; otherwise %bar1
            ' would eat the front of %bar10.
            strFileName = Replace(strFileName, "%barcode10", MyParts(10), , , CompareMethod.Text)
            strFileName = Replace(strFileName, "%barcode1", MyParts(1), , , CompareMethod.Text)
            strFileName = Replace(strFileName, "%Barcode2", MyParts(2), , , CompareMethod.Text)
            strFileName = Replace(strFileName, "%Barcode3", MyParts(3), , , CompareMethod.Text)
            strFileName = Replace(strFileName, "%Barcode4", MyParts(4), , , CompareMethod.Text)
            strFileName = Replace(strFileName, "%Barcode5", MyParts(5), , , CompareMethod.Text)
            strFileName = Replace(strFileName, "%Barcode6", MyParts(6), , , CompareMethod.Text)
            strFileName = Replace(strFileName, "%Barcode7", MyParts(7), , , CompareMethod.Text)
            strFileName = Replace(strFileName, "%Barcode8", MyParts(8), , , CompareMethod.Text)
            strFileName = Replace(strFileName, "%Barcode9", MyParts(9), , , CompareMethod.Text)
            strFileName = Replace(strFileName, "%bar10", MyParts(10), , , CompareMethod.Text)
            strFileName = Replace(strFileName, "%Bar1", MyParts(1), , , CompareMethod.Text)
            strFileName = Replace(strFileName, "%Bar2", MyParts(2), , , CompareMethod.Text)
            strFileName = Replace(strFileName, "%Bar3", MyParts(3), , , CompareMethod.Text)
            strFileName = Replace(strFileName, "%Bar4", MyParts(4), , , CompareMethod.Text)
            strFileName = Replace(strFileName, "%Bar5", MyParts(5), , , CompareMethod.Text)
            strFileName = Replace(strFileName, "%Bar6", MyParts(6), , , CompareMethod.Text)
            strFileName = Replace(strFileName, "%Bar7", MyParts(7), , , CompareMethod.Text)
            strFileName = Replace(strFileName, "%Bar9", MyParts(9), , , CompareMethod.Text)
            strFileName = Replace(strFileName, "%Bar8", MyParts(8), , , CompareMethod.Text)

            strFileName = Replace(strFileName, "[barcode1]", MyParts(1), , , CompareMethod.Text)
            strFileName = Replace(strFileName, "[Barcode2]", MyParts(2), , , CompareMethod.Text)
            strFileName = Replace(strFileName, "[Barcode3]", MyParts(3), , , CompareMethod.Text)
            strFileName = Replace(strFileName, "[Barcode4]", MyParts(4), , , CompareMethod.Text)
            strFileName = Replace(strFileName, "[Barcode5]", MyParts(5), , , CompareMethod.Text)
            strFileName = Replace(strFileName, "[Barcode6]", MyParts(6), , , CompareMethod.Text)
            strFileName = Replace(strFileName, "[Barcode7]", MyParts(7), , , CompareMethod.Text)
            strFileName = Replace(strFileName, "[Barcode8]", MyParts(8), , , CompareMethod.Text)
            strFileName = Replace(strFileName, "[Barcode9]", MyParts(9), , , CompareMethod.Text)
            strFileName = Replace(strFileName, "[barcode10]", MyParts(10), , , CompareMethod.Text)

        End If


        If IsNothing(strFileName) Then
            strFileName = ""
        End If
        ' A template left unchanged that starts with %bar means no barcode was available, so an
        ' empty name is returned for the caller to handle. StartsWith here is case-sensitive.
        If strFileName = inRenameString And strFileName.StartsWith("%bar") Then
            strFileName = ""
        End If
        Return strFileName

ErrHandler:
        Return ""
    End Function
    ''' <summary>
    ''' Blanks out every regex hit on the selected page of inPDF by drawing a thick line in
    ''' inRedactColor over each occurrence. It returns True when nothing was found and False when at
    ''' least one hit was drawn. Pagenum and byRefSearchAllPages are not read.
    ''' </summary>
    Public Function IRSearchPDFtoRegex(ByRef Pagenum As Integer, ByVal byRefSearchAllPages As Boolean, ByRef inregexString As String, ByRef inPDF As GdPicturePDF, ByRef inRedactColor As Color) As Boolean
        Dim blnFound As Boolean
        Dim blnStop As Boolean

        Dim lngHits As Integer
        Dim myLeft As Single
        Dim myTop As Single
        Dim myWidth As Single
        Dim myHeight As Single
        Dim strFound As String()
        Dim textHits As Integer
        Dim Retval As Boolean
        Dim PageText As String
        Dim strTemp As String

        blnFound = False
        blnStop = False
        lngHits = 0
        ' Room for 51 hits; GetRegexHits grows the array for more.
        ReDim strFound(50)
        ' Hits are collected with RemoveWord xx, so every xx inside a matched value is removed
        ' before that value is searched for on the page.
        textHits = GetRegexHits(inPDF.GetPageText, inregexString, strFound, "xx")
        Dim MyPat As String
        Dim spos As Integer = 1
        Dim i As Integer
        PageText = inPDF.GetPageText
        inPDF.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitInch)
        For i = 0 To textHits - 1 ' searchstring
            MyPat = strFound(i)
            Dim PatX As String = New String("x"c, MyPat.Length)
            PageText = Replace(PageText, MyPat, PatX)
            blnStop = False
            spos = 1
            While blnStop = False
                ' spos is the 1-based occurrence to find, so each pass moves to the next copy of
                ' the same text until SearchText reports no more.
                If inPDF.SearchText(MyPat, spos, False, True, myLeft, myTop, myWidth, myHeight) Then
                    lngHits = lngHits + 1

                    inPDF.SetMeasurementUnit(PdfMeasurementUnit.PdfMeasurementUnitInch)
                    inPDF.SetLineColor(inRedactColor)
                    inPDF.SetLineWidth(myHeight)
                    ' The line is as thick as the text and drawn along its vertical middle. PDF y
                    ' grows upward, so on an 11-inch page, top 2 and height 0.2 give y = 8.9.
                    Dim mybottom As Single = inPDF.GetPageHeight - myTop - myHeight / 2
                    inPDF.DrawLine(myLeft, mybottom, myLeft + myWidth, mybottom)

                    spos = spos + 1
                    blnFound = True
                Else
                    blnStop = True

                End If
            End While

        Next
        If blnFound = False Then
            Return True

        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' Fills Patterns with every match of myRegex in inSearch, with RemoveWord applied as a regex
    ''' and removed from each value. Returns the number of matches, or 0 when there are none. A bad
    ''' pattern shows a message box and returns 0.
    ''' </summary>
    Private Function GetRegexHits(ByVal inSearch As String, ByVal myRegex As String, ByRef Patterns As String(), ByVal RemoveWord As String) As Integer

        Try
            ' Create strong constructor for Regex patterns
            Dim MyOpts As RegexOptions = SetRegexOptions()
            Dim pattern As Regex = New Regex(myRegex, MyOpts)
            Dim result As String
            Dim m As Match = Nothing
            Dim i As Integer = 0
            For Each m In pattern.Matches(inSearch)
                result = m.Value

                If RemoveWord <> "" Then
                    result = System.Text.RegularExpressions.Regex.Replace(result, RemoveWord, "")
                End If

                ' The array grows one slot at a time once the caller's preallocated room runs out,
                ' so callers may pass any size.
                If i > UBound(Patterns) Then ReDim Preserve Patterns(i)
                Patterns(i) = result
                i = i + 1
            Next
            If IsNothing(m) Then
                Return 0
            End If
            If (m.Success) Then
                Return i
            Else
                Return 0
            End If
        Catch ex As Exception
            MsgBox("GetRegexHits: " & ex.Message)
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' Options shared by the regex routines: compiled, case-insensitive and ignoring pattern
    ''' whitespace. Under the last one, literal spaces in a pattern must be escaped or written as
    ''' \s, and # starts a comment.
    ''' </summary>
    Public Function SetRegexOptions() As RegexOptions
        Dim retOptions As RegexOptions = RegexOptions.Compiled
        retOptions = retOptions Or RegexOptions.IgnoreCase
        retOptions = retOptions Or RegexOptions.IgnorePatternWhitespace
        Return retOptions
    End Function

    ''' <summary>
    ''' Sends an HTML mail with the first Sendcount split files attached, read from myDocs(1) to
    ''' myDocs(Sendcount).splitName, so gdSaveDocSPlitsToPDF must have run first. Recipients and CC
    ''' are comma-separated lists. The sender is the current user's address or a fixed fallback. Any
    ''' failure is logged and returns False.
    ''' </summary>
    Public Function SendgridMail(ByVal Sendcount As Integer, ByVal blnEnableSSL As Boolean, ByVal sendto As String, ByVal body As String, ByVal subject As String, ByVal strEmailFrom As String, ByVal strCC As String) As Boolean
        Dim Message As New MailMessage
        Dim smtp As SmtpClient = Nothing
        Try

            Dim ProgPath As String
            ProgPath = System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
            ' The strEmailFrom argument is always overwritten, so only CurrentUser.EmailAddress
            ' decides the sender.
            If CurrentUser.EmailAddress = "" Then
                strEmailFrom = "info@docmail.example"
            Else
                strEmailFrom = CurrentUser.EmailAddress
            End If
            Message.From = New System.Net.Mail.MailAddress(strEmailFrom)
            Dim Recipients As String()
            Dim Recipient As String
            ' Each comma-separated piece is added as is, so an empty or malformed entry throws and
            ' the method returns False.
            Recipients = sendto.Split(",")
            For Each Recipient In Recipients
                Message.To.Add(Recipient)

            Next
            Message.Subject = subject

            If strCC.Length > 0 Then
                Dim ccRecips As String() = strCC.Split(",")
                Dim ccRecip As String
                For Each ccRecip In ccRecips
                    Message.CC.Add(ccRecip)
                Next
            End If
            Dim EmailBody As String = ""
            EmailBody = "<BR>"
            EmailBody += body


            Message.Body = EmailBody
            Message.IsBodyHtml = True


            Dim myattach As System.Net.Mail.Attachment
            For i As Integer = 1 To Sendcount
                myattach = New System.Net.Mail.Attachment(myDocs(i).splitName)
                Message.Attachments.Add(myattach)
            Next


            smtp = New SmtpClient
            smtp.UseDefaultCredentials = False
            smtp.Credentials = New System.Net.NetworkCredential(IRSession.MailUser, IRSession.MailPWD)
            ' Port 587 and the host are fixed; SSL is turned on only when blnEnableSSL is True.
            smtp.Port = 587
            smtp.Host = "smtp.sendgrid.com"
            smtp.EnableSsl = False
            If blnEnableSSL Then
                smtp.EnableSsl = True
            End If

            smtp.Send(Message)
            Return True


        Catch ex As Exception
            WriteLog("Error Sending email through " & ModDB.IREmail.SMTPServer & " for " & vbCrLf & " (" & Err.Description & ")", 1)
            Dim strError As String = "Email Send failed: " & ex.Message
            Return False
        Finally
            ' Disposing the message also releases the attachment file handles, so the split files
            ' can be moved or deleted afterwards.
            Message.Dispose()
            If smtp IsNot Nothing Then smtp.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns whether candidatePath resolves inside baseFolder after both are made absolute,
    ''' compared without case. The base gets exactly one trailing backslash, so C:\out does not
    ''' accept C:\output\x, and a .. segment that climbs out fails the test.
    ''' </summary>
    Private Function IsPathInsideFolder(ByVal baseFolder As String, ByVal candidatePath As String) As Boolean
        Dim fullBase As String = Path.GetFullPath(baseFolder & "\").TrimEnd("\"c) & "\"
        Dim fullCandidate As String = Path.GetFullPath(candidatePath)
        Return fullCandidate.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Returns a free numbered name next to OrigFileName, such as scan_00008.pdf when the highest
    ''' existing number is 7. A five-digit numeric suffix on the input is removed first, so
    ''' numbering continues rather than nesting. On any error OrigFileName is returned unchanged.
    ''' </summary>
    Public Function GetSequFileName(ByVal OrigFileName As String) As String

        Dim strFileName As String
        Dim MyDirectory As String
        Dim BaseFileName As String = ""
        Dim FileExt As String = ""
        Dim strandom As String = ""
        Dim intnamelen As Integer = 0
        Dim i As Integer = 0
        Dim strTime As String
        Dim intFilenumber As Integer = 0
        Dim fn As DirectoryInfo
        Dim finfo As FileInfo()
        Dim mypos As Integer = 0
        Dim intnewfile As Integer = 0
        Dim pref0 As String = ""
        Dim intpos As Integer = 0
        Dim MyParts As String()
        Dim newFileNumber As Integer = 0

        Try
            ' SPLIT THE FILE IN TWO PARTS
            strTime = Format(Now, "HHmmssfff")
            MyDirectory = Path.GetDirectoryName(OrigFileName)
            BaseFileName = Path.GetFileNameWithoutExtension(OrigFileName)
            FileExt = Path.GetExtension(OrigFileName)
            strFileName = BaseFileName
            ' see if filename has been renamed as automatic...if it has take out to add number
            intpos = InStrRev(BaseFileName, "_")
            Dim mynumber As String = ""
            ' Only a numeric five-digit suffix is removed: scan_00003 becomes scan, while scan_12
            ' stays scan_12 and gets its own series.
            If intpos > 1 Then
                Dim ncount As Integer = 0
                MyParts = Split(BaseFileName, "_")
                ncount = UBound(MyParts)
                mynumber = MyParts(ncount)
                If IsNumeric(mynumber) Then
                    If Len(mynumber) = 5 Then
                        strFileName = Strings.Left(BaseFileName, intpos - 1)
                    End If
                End If
            End If
            fn = New DirectoryInfo(MyDirectory)

            intFilenumber = 0
            ' The wildcard also lists files like scanner_00009, but getFileNumber returns 0 for
            ' them because their prefix differs.
            finfo = fn.GetFiles(strFileName & "*")
            For Each NewFile As FileInfo In finfo
                intnewfile = getFileNumber(Path.GetFileNameWithoutExtension(NewFile.Name), strFileName)
                If intnewfile > mypos Then
                    mypos = intnewfile
                End If
            Next
            newFileNumber = mypos + 1
            ' Numbers are padded to five digits, so 12 becomes 00012; from 10000 upward they are
            ' used as they are.
            If newFileNumber < 10 Then
                pref0 = "0000" & newFileNumber
            ElseIf newFileNumber < 100 Then
                pref0 = "000" & newFileNumber
            ElseIf newFileNumber < 1000 Then
                pref0 = "00" & newFileNumber
            ElseIf newFileNumber < 10000 Then
                pref0 = "0" & newFileNumber
            Else
                pref0 = newFileNumber
            End If


            strFileName = MyDirectory & "\" & strFileName & "_" & pref0 & FileExt
            Return strFileName
        Catch ex As Exception
            Return OrigFileName

        End Try

    End Function


    ''' <summary>
    ''' Returns the numeric suffix after the last underscore when the part before it equals
    ''' BaseFileName, ignoring case. For example, scan_00007 with base scan gives 7. A name without
    ''' an underscore, a different prefix or a non-numeric suffix gives 0.
    ''' </summary>
    Public Function getFileNumber(ByVal strFileName As String, ByVal BaseFileName As String) As Integer

        Dim intpos As Integer = 0
        Dim intposb As Integer = 0
        Dim intposc As Integer = 0
        Dim Filenumber As String = ""
        Dim strNum As Double = 0
        Dim MyParts() As String
        Dim ncount As Integer = 0

        intpos = InStrRev(strFileName, "_")
        If intpos > 1 Then
            ' needs to be the same filename - for renamed file scenarios
            If LCase(BaseFileName) = LCase(Strings.Left(strFileName, intpos - 1)) Then
                ncount = 0
                MyParts = Split(strFileName, "_")
                ncount = UBound(MyParts)
                Filenumber = MyParts(ncount)
                If IsNumeric(Filenumber) Then
                    Return CInt(Filenumber)
                End If
            End If
        End If
        Return CInt("0")


    End Function
    ''' <summary>
    ''' Returns True when Inpattern compiles with default options. This does not use
    ''' SetRegexOptions, so it checks syntax only.
    ''' </summary>
    Function ValidateRegex(ByVal Inpattern As String)
        Try
            Dim TestRegex As Regex = New Regex(Inpattern)
            Return True
        Catch ex As Exception

            Return False
        End Try

    End Function
    ''' <summary>
    ''' Takes the text before the first colon and drops its first five characters, so abcdeTotal:1:2
    ''' gives Total. A first part of five characters or fewer, or an exception, gives an empty
    ''' string.
    ''' </summary>
    Public Function GetAnchorString(ByVal inZoneLoc As String) As String

        Try

            Dim strParts As String() = inZoneLoc.Split(":")
            Dim zoneName As String = ""
            If strParts(0).Length > 5 Then
                zoneName = Strings.Right(strParts(0), strParts(0).Length - 5)
            End If
            Return zoneName

        Catch ex As Exception
            Return ""
        End Try

    End Function

End Module
