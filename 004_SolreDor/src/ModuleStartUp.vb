' Holds the application's shared settings state and the routines that fill it from INI files, an
' Access database and XML text. Startup runs the main form. Loaders such as LoadAppSettings,
' LoadProcessingSettings and OALoadSettings read keys through GetINISetting, fall back to defaults
' for missing or unusable values, and write into module-level state such as IRSession,
' DocTypeProps, MiningProps, ScannerProps and OCRSettings. SaveBarcodeSettings writes the same INI
' keys that LoadProcessingSettings reads back. CreateBarcodPropsXML and ReadBarcodPropsXML turn a
' structBarcode into a flat XML element list and back. loadLanguages must run before
' GetLanguageText can return translations; until then callers get their own default text.
Imports GdPicture14
Imports System.Text
Imports System.Xml
Imports System.Collections.Specialized
Imports QlmLicenseLib
Imports System.IO
Imports System.Data.OleDb
Module ModuleStartUp
    ''' <summary>
    ''' Bit-flag values that are powers of two, so several can be combined in one integer with Or
    ''' and tested with And. For example, FeatureDBIndex Or FeatureBookmarks gives 10, and 10 And
    ''' FeatureDBSearch is 0. The block starting at FeatureFormManager restarts at 1, so the same
    ''' bits in one integer cannot tell the two groups apart.
    ''' </summary>
    Public Const FeaturePrivacy = 1
    Public Const FeatureDBIndex = 2
    Public Const FeatureDBSearch = 4
    Public Const FeatureBookmarks = 8
    ''' <summary>
    ''' The second flag group uses 1, 2, 4, 8 and 16 for five features, so a combined value lies
    ''' between 0 and 31. For example, FeatureZoneOCR Or FeatureQCIndexing is 20.
    ''' </summary>
    Public Const FeatureFormManager = 1
    Public Const FeatureCloudServices = 2
    Public Const FeatureZoneOCR = 4
    Public Const FeatureCloudStorage = 8
    Public Const FeatureQCIndexing = 16
    ''' <summary>
    ''' Created when the module is first used, so the form instance already exists when main hands
    ''' it to Application.Run, and other code reaches the running form through this shared field.
    ''' </summary>
    Public MainForm As New frmMain
    Dim license As New QlmLicense
    ''' <summary>
    ''' Both default INI paths are fixed from the executable's folder when the module initializes.
    ''' The barcode file is the same settings\1dbarcodes.ini that LoadProcessingSettings falls back
    ''' to when a document-type file is missing.
    ''' </summary>
    Public DefaultiniFile As String = Application.StartupPath & "\settings\composer.ini"
    Public DefaultbarcodeiniFile As String = Application.StartupPath & "\settings\1dbarcodes.ini"

    ''' <summary>
    ''' Upload and download parameters for all communications with servers
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure CommsDef
        Public UploadToHttp As Boolean
        Public HttpSiteName As String 'WebZyp site for uploading files
        Public HttpURL As String 'WebZyp URL to load Commund.aspx page to upload and receive status
        Public HttpServer As String 'server to to upload files to
        Public HttpServerUserName As String
        Public HttpServerPassword As String
        Public HttpSubFolder As String 'optional SubFolder name to upload files to
        Public FTPisSecure As Boolean 'indicates the use of a secure FTP session - deprecated
        Public FTPPort As Integer 'FTP Port address
        Public HttpPrivateKey As String 'key to use to validate FTP user
        Public HttpPassPhrase As String 'passphrase to be used when concerting document into XML format
    End Structure
    ''' <summary>
    ''' Module-wide copy of the upload settings. Because CommsDef is a structure, assigning it to a
    ''' local makes a copy, and changing that local leaves this field untouched.
    ''' </summary>
    Public CommProps As commsDef
    Public RunningAsService As Boolean = False
    ''' <summary>
    ''' The path is built by plain concatenation with App_Path(), here and in every settings\ path
    ''' below, so it only names a file inside that folder when App_Path() ends in a backslash. The
    ''' same database backs indexConnString and the language table read by loadLanguages.
    ''' </summary>
    Public SettingDatabaseFile As String = App_Path() & "EldaDorComposer.mdb"
    Public strOutboundRegex As String
    Public strOutboundOCRChars As String
    Public strOutboundFieldName As String
    ''' <summary>
    ''' Jet 4.0 OLE DB connection string with an empty user and password. Module fields initialize
    ''' in declaration order, so this captures SettingDatabaseFile's value at that moment, and a
    ''' later change to SettingDatabaseFile does not reach this string.
    ''' </summary>
    Public indexConnString As String = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & SettingDatabaseFile & "; User Id=; Password="
    ''' <summary>
    ''' Working folders under the current user's Documents folder. QCFolder can later be replaced
    ''' from the Output section by LoadProcessingSettings, and SaveBarcodeSettings writes it back.
    ''' </summary>
    Public ProjectFolder As String = FileIO.SpecialDirectories.MyDocuments & "\ComposerPDF"
    Public QCFolder As String = FileIO.SpecialDirectories.MyDocuments & "\EldaDorQC"
    Public BackupFolder As String = FileIO.SpecialDirectories.MyDocuments & "\ComposerBackup"

    ''' <summary>
    ''' An upper bound of 1000 gives 1001 slots, indexes 0 to 1000. Each slot is a SplitResults
    ''' structure, so until it is filled its string fields are Nothing and its numbers are zero.
    ''' </summary>
    Public myDocs(1000) As SplitResults
    Public tempIndexMode As String = ""
    Public tempIndexName As String = ""
    Public tempIndexNameReturn As String = ""
    Public tempFieldMode As String = ""
    Public tempFieldName As String = ""
    Public tempFieldMaxOrder As Integer = 0
    Public tempFieldNameReturn As String = ""
    Public objIndexAdminDS As DataSet
    Public langMainDic As Hashtable
    Public mvarExceptionCount As Integer = 0
    Public mvarProcessedCount As Integer = 0
    Public CommandLineFile As String
    Public IndexProps As IndexingDef
    ''' <summary>
    ''' A bound of 25 gives 26 entries, indexes 0 to 25, matching the 26 sessions and workflows
    ''' described on MiningDef and structBarcode. MiningPropsArray and DocTypePropsArray share that
    ''' bound, so one index fits all three arrays.
    ''' </summary>
    Public MyWatch(25) As WatchFolderSvcOBJ

    ''' <summary>
    ''' Single current copies that the loaders fill. LoadProcessingSettings also writes the anchor
    ''' fields of MiningProps as a side effect, and OALoadSettings replaces DocTypeProps as a whole
    ''' at its end.
    ''' </summary>
    Public MiningProps As MiningDef
    Public DocTypeProps As structBarcode
    Public MiningPropsArray(25) As MiningDef
    Public DocTypePropsArray(25) As structBarcode
    Public ScannerProps As ScannerDef
    ''' <summary>
    ''' ANSI entry point of the Win32 profile API. It fills the byte array with NUL-separated
    ''' section names and returns the number of characters copied, excluding the final terminating
    ''' NUL; GetINISectionNames relies on that count.
    ''' </summary>
    Private Declare Function GetPrivateProfileSectionNames Lib "KERNEL32.DLL" Alias "GetPrivateProfileSectionNamesA" (ByVal lpReturnedString() As Byte, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Returns the number of characters copied, not counting the terminating NUL, and yields the
    ''' supplied default when the key is missing. GetPPString passes a preallocated String as the
    ''' buffer and trims it to this count.
    ''' </summary>
    Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" _
    (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, _
    ByVal lpReturnedString As String, ByVal lSize As Integer, ByVal lpfilename As String) As Integer
    ''' <summary>
    ''' Returns nonzero on success and zero on failure. The API creates the file and the section
    ''' when they do not exist yet, which lets SaveBarcodeSettings write a brand-new profile file.
    ''' </summary>
    Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" _
        (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpstring As String, _
        ByVal lplFileName As String) As Integer
    Public globalEnhanceProps As EnhancementDef
    Public myPDFHeader As PDFHeaderStruct
    Structure PDFHeaderStruct
        Public Author As String
        Public Keywords As String
        Public Title As String
        Public Subject As String
        Public Description As String
    End Structure

    Public Language As DBLanguages
    Public Structure DBLanguages
        Public ENG As Boolean
        Public BEL As Boolean
        Public DUT As Boolean
        Public GER As Boolean
        Public FRE As Boolean
        Public ESP As Boolean
        Public RUS As Boolean
        Public NOR As Boolean
        Public GRE As Boolean
    End Structure
    ''' <summary>
    ''' Data structure for all business logic in the EUI
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure FileStructure
        Public OriginalFile As String 'original image file with full path
        Public ActiveImage As String 'working image file with full path
        Public SourcePDF As String 'source PDF where page came from
        Public ISPDF As Boolean 'is the original PDF?
        Public DocType As String 'templateID this file is assigned to
        Public ISSearchablePDF As Boolean 'is the document encoded with OCR file?
        Public SplitCount As Integer 'document was split into this many pieces
        Public SplitNumber As Integer 'based templateid, split number into this...
        Public UniqueID As String 'unique identifier for the file
        Public IsBarcodeExtracted As Boolean 'file that used to make the barcode images
    End Structure

    ''' <summary>
    ''' Individual results from each page
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure PageResults
        Public Barcodes As String
        Public BarcodePositions As String
        Public BarcodeType As String
        Public Confidence As String
        Public AllBarcodes As String
        Public AllBarcodePositions As String
        Public AllBarcodeType As String
        Public AllConfidence As String
        Public RotationAngle As Integer
        Public WhitePixels As Long
        Public BlackPixels As Long
        Public BlankRatio As Single
        Public PageHeader As String
        Public OCRText As String
        Public RegexResults As String
        Public RegexFields As String
        Public TesseractOCR As String
        Public TesseractConfidence As String
        Public DocuFiConfidence As String
        Public DocuFiOCR As String
    End Structure


    ''' <summary>
    ''' Structure to hold the properties for each of the 26 possible mining sessions
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure MiningDef
        Public SourceFolder As String
        Public DestinationFolder As String
        Public FileRenameString As String
        Public BackupFolder As String
        Public FolderString As String
        Public SaveToDITClouds As Boolean
        Public TextMining As Boolean 'do text mining as well
        Public BarcodeMining As Boolean 'do barcode capture here
        Public SplitFiles As Boolean 'is the file to be split?
        Public SampleFile As String
        Public SearchablePDF As Boolean
        Public DocumentType As String
        Public SaveXML As Boolean
        Public SaveCSV As Boolean
        Public QAConfidence As Integer 'move to QA if confidence better
        Public SplitCount As Integer
        Public WorkflowName As String
        Public MoveToBackup As Boolean
        Public RejectOnQAIssues As Boolean
        ''' <summary>
        ''' CreateTextMiningPropsXML reads entries 1 to 3 of this array, so it must exist with an
        ''' upper bound of at least 3 before that call. OALoadSettings allocates 11 entries, indexes
        ''' 0 to 10.
        ''' </summary>
        Public Fields As structTextMining()
        Public WatchDITC As Boolean
        Public emailFile As Boolean
        Public HasAnchorString As Boolean
        Public AnchorString As String
        Public AnchorLeft As Integer
        Public AnchorTop As Integer
        ''' <summary>
        ''' Saved together with AnchorString as one colon-separated INI value (text, then X, Y,
        ''' Width and Height) by SaveBarcodeSettings, and parsed back by LoadProcessingSettings.
        ''' </summary>
        Public AnchorROI As Drawing.Rectangle
    End Structure
    ''' <summary>
    ''' Structure to hold the properties for each of the 26 possible workflows
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure structBarcode
        ''' <summary>
        ''' Stored as a Long here and in the INI file. ReadBarcodPropsXML converts the XML text with
        ''' CType to Integer before it widens into this field.
        ''' </summary>
        Public Type As Long '1D barcode value
        Public TwoDType As Integer
        Public RejectonMultiples As Boolean 'rejects page if multiples are found (except for company codes.)
        Public RejectonNone As Boolean 'rejects page if NO barcodes are found
        Public RejectOnNoFirstPageBardcode As Boolean 'If a barcode is expected, but not found on page 1
        Public ReadAllPages As Boolean 'looks for barcodes on EVERY page, not just the first
        Public SavetoCSV As Boolean
        Public LineJump As Integer
        Public MedianFilter As Boolean
        Public UseOverSampling As Boolean
        Public NoiseReduction As Integer
        Public SkewTolerance As Integer
        Public BarDelimiter As String 'file delimiter
        Public RejectFolder As String
        Public UseChecksum As Boolean 'checks for 6 digit checksum on Code39;
        Public FindMultiple As Boolean 'look for more than 1 barcode per page
        Public SearchOrder As Integer
        Public Code39ExpectStartStop As Boolean
        Public ExtendedCode39 As Boolean
        Public IgnoreCODE39FTPUploads As Boolean
        Public ISNumeric As Boolean
        Public MinLength As Integer
        Public MaxLength As Integer
        Public CoverPage As Boolean
        Public CoverPageBarcodeCount As Integer
        Public TwoPagesExpected As Boolean
        Public everyPage As Boolean
        Public SaveSepPagesSeparately As Boolean
        Public SplitOnCommon As Boolean
        Public RemoveSepPage As Boolean
        Public RemoveSecondSepPage As Boolean
        Public SplitIfContains As Boolean
        Public SplitEveryN As Boolean
        Public SplitCount As Integer
        Public SplitOnCOntainingString As String
        ''' <summary>
        ''' The default depends on the loader: LoadProcessingSettings starts at 4, OALoadSettings at
        ''' 75, and ReadBarcodPropsXML leaves 0 when the element is absent.
        ''' </summary>
        Public Confidencethreshold As Integer
        ''' <summary>
        ''' LoadProcessingSettings sets this to %bar1 when the BookmarkLayout key is missing or
        ''' empty.
        ''' </summary>
        Public bookmarkLayout As String
        Public SeparatorSCript As String
        Public ExportCSVofBarcodes As Boolean
        Public ExpectedBarcodeCount As Integer
        Public BookmarkSplits As Boolean
        Public StampBarcodes As Boolean
        Public StampVertical As Boolean
        Public StampShowText As Boolean
        Public StampEncoding As String
        Public StampXpos As Integer
        Public StampYpos As Integer
        Public StampTextFont As String
        Public StampTextSize As Integer
        Public Stamp1DWidth As Integer
        Public Stamp1DHeight As Integer
        ''' <summary>
        ''' Nested EnhancementDef loaded from, and saved to, the Enhance section of the
        ''' document-type INI file. As a structure field it is copied along with the enclosing
        ''' structBarcode.
        ''' </summary>
        Public enhanceProps As EnhancementDef
        Public RemoveCSVHeader As Boolean
        Public SaveCSVFrequency As Integer
        ''' <summary>
        ''' Pipe-separated text. LoadProcessingSettings defaults it to 1|0|0|0|0 when the ZoneOCR
        ''' section has no value.
        ''' </summary>
        Public MandatoryZones As String
        Public DefaultCloudService As String
    End Structure

    Structure structTextMining
        ''' <summary>
        ''' CreateTextMiningPropsXML serializes only Name, zoneLocation and RegexRule from each
        ''' entry.
        ''' </summary>
        Public RegexRule As String
        Public zoneLocation As String
        Public Name As String
        Public Page As Integer
        Public OCRRegion As String
        Public ocrChars As String
    End Structure

    Structure SplitResults
        Public Barcodes As String
        Public BarcodePositions As String
        Public BarcodeType As String
        Public allBarcodes As String
        Public allConfidence As String
        Public allPositions As String
        Public Confidence As String
        Public SourcePath As String
        Public DestinationPath As String
        Public DocType As String
        Public DocTypeProximity As Double
        Public DocTypeScore As Double
        Public DocTypeTemplateID As Integer
        Public RegexFields As String
        Public IndexFields As String
        Public PageHeader As String ' XMLHeader
        Public OCRText As String
        Public AllRegexData As String
        Public PageCount As Integer
        Public splitName As String
        Public StartPage As Integer
    End Structure

    ''' <summary>
    ''' Document scanning properties
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure ScannerDef
        Public Duplex As Boolean
        Public Format As String
        Public RemoveBlankPages As Boolean
        Public Mode As String
        Public TwainLogging As Boolean
        Public ScanResolution As Integer 'DPI to be scanned
        Public BlankPageSize As Single 'Option used in page scan remove blanks
        Public TwainSource As Integer
        Public TwainSourceName As String
    End Structure

    ''' <summary>
    ''' Document enhancemnet properties to be applied to each document
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure EnhancementDef
        Public RemoveSpeckles As Boolean 'option used in Advanced Enhance
        Public RemoveBlankPages As Boolean
        Public AutoRotate As Boolean
        Public BlankPageSize As Single 'Option used in page scan remove blanks
        ''' <summary>
        ''' Persisted under the INI key RemoveBlankRatio, not BlankRatio, by both
        ''' SaveBarcodeSettings and LoadProcessingSettings.
        ''' </summary>
        Public BlankRatio As Integer
        Public Rotation As Integer 'property used in composer commands
        Public AdvThreshold As Integer 'option used in Advanced Enhance
        Public AdvSensitivity As Integer 'option used in Advanced Enhance
        Public AdvSmoothKernel As Integer 'option used in Advanced Enhance
        Public PerformAdaptiveBinarization As Boolean 'option used in Advanced Enhance
        Public Thresholdmode As Integer 'option used in Advanced Enhance
        Public ditheroutput As Boolean 'option used in Advanced Enhance
        Public AutoInvert As Boolean 'option used in Advanced Enhance
        Public RemovePunchholes As Boolean 'option used in Advanced Enhance
        Public StraightenPage As Boolean 'option used in Advanced Enhance
        Public DespeckleStrength As Integer 'option used in Advanced Enhance
        Public SimpleThresholding As Boolean
        Public AutoCrop As Boolean
        Public ZoneThickenCharacters As Boolean
        Public ZoneSmoothEdges As Boolean
        Public ZoneRemoveLines As Boolean
        Public ZoneRemoveSpeckles As Boolean
        Public zoneRemoveSpaces As Boolean
    End Structure

    ''' <summary>
    ''' Index properties
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure IndexingDef
        ''' <summary>
        ''' LoadAppSettings fills only the profile name, the database type and name, and the SQL
        ''' Server connection parts from the Indexing section. The other fields keep whatever they
        ''' held.
        ''' </summary>
        Public IndexProfileName As String 'the name of the index profile to be used
        Public IndexUsingInternalProfiles As Boolean 'index using internal index profiles
        Public IndexDBType As String 'Access or SQL Server
        Public indexSQLServer As String
        Public indexSQLDBName As String
        Public indexSQLLoginName As String
        Public indexSQLPassword As String
        Public indexDSNName As String
        Public indexTableName As String
        Public indexLibrary As String 'IBMi Library
        Public IndexDBName As String 'name of database to send index values
        Public IndexDateSource As String 'field names of calculated date used to create directories
        Public IndexDateDest As String 'field names of calculated date used to create directories
        Public IndexAllowUpdates As Boolean 'allow updates of matching filenames
        Public IndexRepeatedTitles As Boolean 'add repeated titles
        Public IndexRepeatedName As String
        Public IndexTitlePattern As String
        Public SourcePath As String
        Public DestPath As String
        Public BackupPath As String
        Public DocBasePath As String
        Public UploadDocPath As String
        Public IndexField As String
        Public AutoIndex As Boolean
        Public PreserveIndexValues As Boolean
        Public IndexCreateTimeStamp As Boolean
        Public fileRenameString As String
        Public XMLPath As String
        Public SavetoDB As Boolean
        Public SaveTOXML As Boolean
        Public SaveToCSV As Boolean
        Public savetoPDFHeader As Boolean
        Public DisablePrompts As Boolean
    End Structure

    ''' <summary>
    ''' Split file values - from options in the batch  template
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure SplittingDef
        Public FileRenameString As String 'string to name the file with
        Public FolderString As String 'the string to fold the file in
        Public PDFAppend As Boolean
        Public Sequence As Boolean
    End Structure
    Public Structure WatchFolderSvcOBJ
        Public Folder As String
        Public Profile As String
        Public Output As String
        Public Backup As String
        Public CanWatchFolder As Boolean
    End Structure
#Region "Startup"
    ''' <summary>
    ''' Load main application
    ''' </summary>
    ''' <param name="sArgs"></param>
    ''' <remarks></remarks>
    Public Sub main(sArgs() As String)
        ' Starts the Windows Forms message loop with the module-level MainForm and returns only
        ' after that form closes.
        Application.Run(MainForm)
    End Sub


    ''' <summary>
    ''' Registers the key with GdPicture's license manager. Call it before any GdPicture imaging
    ''' work so the library runs registered. The log call comes first, so the attempt is recorded
    ''' before registration runs.
    ''' </summary>
    Public Sub LoadGDLicense()
        Dim mylicensemanager As New GdPicture14.LicenseManager
        Call WriteLOG("LoadGDLicense", 4)
        mylicensemanager.RegisterKEY("YOUR-GDPICTURE-LICENSE-KEY")
    End Sub
    ''' <summary>
    ''' Reads application-wide options from the INI file named by inProfile into IRSession,
    ''' OCRSettings, IndexProps, ScannerProps and the audit connection string, with a default
    ''' wherever a value is missing or unusable. GetINISetting never returns Nothing, because a
    ''' missing key comes back as an empty string, so the Length and IsNumeric tests are what select
    ''' defaults. One Try covers everything: the first conversion that throws, such as CType("yes",
    ''' Boolean), stops the load and leaves every later setting at its previous value.
    ''' </summary>
    Public Sub LoadAppSettings(ByVal inProfile As String)
        Try
            Dim strval As String

            Call WriteLOG("LoadAppSettings", 4)
            PDFSettings.PDFEncryptType = 4
            Dim strBool As Boolean
            strval = GetINISetting(inProfile, "General", "BackupFolder")
            ' Paths of five characters or fewer count as unset. For example, C:\bk (5 characters)
            ' falls back to the system temp folder, while C:\bak (6) is kept.
            If strval.Length > 5 Then
                IRSession.BackupFolder = strval

            Else
                IRSession.BackupFolder = System.IO.Path.GetTempPath
            End If
            strval = GetINISetting(inProfile, "General", "TimerWatchDelay")
            ' IsNumeric rejects empty and non-numeric text, so a missing key gives a delay of 2. A
            ' value such as 2.7 passes IsNumeric, and CType rounds it to 3.
            If IsNumeric(strval) Then
                IRSession.TimerWatchDelay = CType(strval, Integer)
            Else
                IRSession.TimerWatchDelay = 2
            End If

            strval = GetINISetting(inProfile, "General", "RejectToQA")
            ' CType to Boolean accepts True or False in any case, and numeric text where 0 is
            ' False and any other number is True. Other words throw and end the whole load through
            ' the Catch.
            If Not IsNothing(strval) And strval.Length > 0 Then
                IRSession.RejectToQA = CType(strval, Boolean)
            Else
                IRSession.RejectToQA = False
            End If

            strval = GetINISetting(inProfile, "General", "SleepWait")
            If Not IsNothing(strval) And strval.Length > 0 Then
                IRSession.SleepWait = CType(strval, Integer)
            Else
                IRSession.SleepWait = 200
            End If

            strval = GetINISetting(inProfile, "General", "RejectToDest")
            If Not IsNothing(strval) And strval.Length > 0 Then
                IRSession.RejectToDest = CType(strval, Boolean)
            Else
                IRSession.RejectToDest = False
            End If
            strval = GetINISetting(inProfile, "General", "RejectToSource")
            If Not IsNothing(strval) And strval.Length > 0 Then
                IRSession.RejectToSource = CType(strval, Boolean)
            Else
                IRSession.RejectToSource = False
            End If
            strval = GetINISetting(inProfile, "General", "SizeLimit")
            If IsNumeric(strval) Then
                IRSession.DocSizeLimit = CType(strval, Integer)
            Else
                IRSession.DocSizeLimit = 2
            End If


            strval = GetINISetting(inProfile, "General", "SizeManager")
            If Not IsNothing(strval) And strval.Length > 0 Then
                IRSession.DocSizeManager = CType(strval, Boolean)
            Else
                IRSession.DocSizeManager = False
            End If
            ' LoggingLevel and MouseWheelMode have no Else branch, so a missing or non-numeric
            ' value keeps whatever IRSession already held.
            strval = GetINISetting(inProfile, "General", "LoggingLevel")
            If IsNumeric(strval) Then
                IRSession.loggingLevel = CType(strval, Integer)
            End If
            strval = GetINISetting(inProfile, "General", "MouseWheelMode")
            If IsNumeric(strval) Then
                IRSession.MouseWheelMode = (CType(strval, Long))
            End If
            strval = GetINISetting(inProfile, "General", "PDFResolution")
            If IsNumeric(strval) Then
                IRSession.RenderDPI = (CType(strval, Long))
            Else
                IRSession.RenderDPI = 200
            End If
            ' The only test is for Nothing, which GetINISetting never returns, so the value is
            ' always assigned. A missing key therefore sets the inbox folder to an empty string.
            strval = GetINISetting(inProfile, "General", "InboxFolder")
            If Not IsNothing(strval) Then IRSession.inBoxFOlder = strval

            strval = GetINISetting(inProfile, "General", "PDFSaveIsMono")
            If Not IsNothing(strval) AndAlso strval.Length > 0 Then
                IRSession.PDFSaveIsMono = CType(strval, Boolean)
            End If
            strval = GetINISetting(inProfile, "General", "PDFcolor")
            If Not IsNothing(strval) AndAlso strval.Length > 0 Then
                IRSession.PDFColor = CType(strval, Boolean)
            End If
            strval = GetINISetting(inProfile, "General", "pdfGreyscale")
            If Not IsNothing(strval) AndAlso strval.Length > 0 Then
                IRSession.PDFGreyscale = CType(strval, Boolean)
            End If
            strval = GetINISetting(inProfile, "General", "AppendToExisting")
            If Not IsNothing(strval) AndAlso strval.Length > 0 Then
                IRSession.AppendToExisting = CType(strval, Boolean)
            End If
            strval = GetINISetting(inProfile, "General", "SequenceFileName")
            If Not IsNothing(strval) AndAlso strval.Length > 0 Then
                IRSession.SequenceFileName = CType(strval, Boolean)
            End If
            ' Mail options are overwritten only when a non-empty value exists, so unset keys keep
            ' the current IRSession values instead of clearing them.
            strval = GetINISetting(inProfile, "Mail", "Server")
            If Not IsNothing(strval) AndAlso strval.Length > 0 Then
                IRSession.mailServer = strval
            End If
            strval = GetINISetting(inProfile, "Mail", "UserName")
            If Not IsNothing(strval) AndAlso strval.Length > 0 Then
                IRSession.MailUser = strval
            End If
            strval = GetINISetting(inProfile, "Mail", "UserPWD")
            If Not IsNothing(strval) AndAlso strval.Length > 0 Then
                IRSession.MailPWD = strval
            End If
            strval = GetINISetting(inProfile, "Mail", "Port")
            If Not IsNothing(strval) AndAlso strval.Length > 0 Then
                IRSession.mailPort = CType(strval, Integer)
            End If
            strval = GetINISetting(inProfile, "Mail", "EnableSSL")
            If Not IsNothing(strval) AndAlso strval.Length > 0 Then
                IRSession.MailEnableSSL = CType(strval, Boolean)
            End If
            strval = GetINISetting(inProfile, "Mail", "Outlook")
            If Not IsNothing(strval) AndAlso strval.Length > 0 Then
                IRSession.mailOutlook = CType(strval, Boolean)
            End If


            ' Copied as read, so a missing key leaves OCRSpecialChars as an empty string.
            strval = GetINISetting(inProfile, "OCR", "SpecialCharacters")
            OCRSettings.OCRSpecialChars = strval

            strval = GetINISetting(inProfile, "OCR", "IsNumeric")
            ' Boolean.TryParse accepts only True or False, in any case and with surrounding spaces
            ' allowed. Anything else, including 1, 0 or an empty value, sets the option to False
            ' rather than throwing, unlike the CType checks earlier in this method.
            If Boolean.TryParse(strval, strBool) Then OCRSettings.OCRisNumeric = CType(strval, Boolean) Else OCRSettings.OCRisNumeric = False
            strval = GetINISetting(inProfile, "OCR", "IsLower")
            If Boolean.TryParse(strval, strBool) Then OCRSettings.OCRisLower = CType(strval, Boolean) Else OCRSettings.OCRisLower = False
            strval = GetINISetting(inProfile, "OCR", "IsUpper")
            If Boolean.TryParse(strval, strBool) Then OCRSettings.OCRisUpper = CType(strval, Boolean) Else OCRSettings.OCRisUpper = False
            strval = GetINISetting(inProfile, "OCR", "IsOthers")
            If Boolean.TryParse(strval, strBool) Then OCRSettings.OCRisOthers = CType(strval, Boolean) Else OCRSettings.OCRisOthers = False
            strval = GetINISetting(inProfile, "OCR", "RemoveGridLines")
            If Boolean.TryParse(strval, strBool) Then OCRSettings.OCRRemoveGridLines = CType(strval, Boolean) Else OCRSettings.OCRRemoveGridLines = False
            strval = GetINISetting(inProfile, "OCR", "RemoveGarbage")
            If Boolean.TryParse(strval, strBool) Then OCRSettings.OCRRemGarbage = CType(strval, Boolean) Else OCRSettings.OCRRemGarbage = False
            strval = GetINISetting(inProfile, "OCR", "RemoveUnderlines")
            If Boolean.TryParse(strval, strBool) Then OCRSettings.OCRRemUnderlines = CType(strval, Boolean) Else OCRSettings.OCRRemUnderlines = False
            strval = GetINISetting(inProfile, "OCR", "RemoveSpeckles")
            If Boolean.TryParse(strval, strBool) Then OCRSettings.OCRDespeckle = CType(strval, Boolean) Else OCRSettings.OCRDespeckle = False
            strval = GetINISetting(inProfile, "OCR", "Thicken")
            If Boolean.TryParse(strval, strBool) Then OCRSettings.OCRThickenCharacters = CType(strval, Boolean) Else OCRSettings.OCRThickenCharacters = False
            strval = GetINISetting(inProfile, "OCR", "Smooth")
            If Boolean.TryParse(strval, strBool) Then OCRSettings.OCRSmooth = CType(strval, Boolean) Else OCRSettings.OCRSmooth = False
            'Thresholding
            strval = GetINISetting(inProfile, "OCR", "Threshold")
            ' The INI key named Threshold drives OCRAdaptiveThreshold.
            If Boolean.TryParse(strval, strBool) Then OCRSettings.OCRAdaptiveThreshold = CType(strval, Boolean) Else OCRSettings.OCRAdaptiveThreshold = False
            strval = GetINISetting(inProfile, "OCR", "InvertText")
            If Boolean.TryParse(strval, strBool) Then OCRSettings.OCrInvertText = CType(strval, Boolean) Else OCRSettings.OCrInvertText = False
            strval = GetINISetting(inProfile, "OCR", "AutoRotate")
            If Boolean.TryParse(strval, strBool) Then OCRSettings.OCRAutoRotate = CType(strval, Boolean) Else OCRSettings.OCRAutoRotate = False
            strval = GetINISetting(inProfile, "OCR", "OCRMode")
            OCRSettings.OCRMode = strval
            If OCRSettings.OCRMode.ToLower = "dual" Then OCRSettings.OCRMode = "tesseract"
            ' This If chain decides the final mode from the lowercased raw text using Contains,
            ' overriding the assignments just above. A value holding dual, such as Dual-Engine,
            ' becomes dual. A value holding the first keyword becomes that engine's name. Anything
            ' else, including an empty value, becomes Tesseract.
            If strval.ToLower.Contains("docufi") Then
                OCRSettings.OCRMode = "DocuFi"
            ElseIf strval.ToLower.Contains("dual") Then
                OCRSettings.OCRMode = "dual"
            Else
                OCRSettings.OCRMode = "Tesseract"
            End If

            'Redaction properties
            strval = GetINISetting(inProfile, "Redaction", "AuditInspections")
            ' The AuditInspections key feeds AuditInfractions. Both audit flags become False for
            ' any text other than True or False.
            If Boolean.TryParse(strval, strBool) Then IRSession.AuditInfractions = CType(strval, Boolean) Else IRSession.AuditInfractions = False
            strval = GetINISetting(inProfile, "Redaction", "AuditDetails")
            If Boolean.TryParse(strval, strBool) Then IRSession.AuditDetails = CType(strval, Boolean) Else IRSession.AuditDetails = False

            ' Indexing values are copied with no defaults, so a missing key leaves the matching
            ' field as an empty string.
            IndexProps.IndexProfileName = GetINISetting(inProfile, "Indexing", "IndexProfileName")
            IndexProps.IndexDBType = GetINISetting(inProfile, "Indexing", "IndexDBType")
            IndexProps.IndexDBName = GetINISetting(inProfile, "Indexing", "IndexDBName")
            IndexProps.indexSQLServer = GetINISetting(inProfile, "Indexing", "SQLServer")
            IndexProps.indexSQLDBName = GetINISetting(inProfile, "Indexing", "SQLDBName")
            IndexProps.indexSQLLoginName = GetINISetting(inProfile, "Indexing", "UserID")
            IndexProps.indexSQLPassword = GetINISetting(inProfile, "Indexing", "Password")

            IRSession.AuditDBType = GetINISetting(inProfile, "Audits", "DBType")
            IRSession.AuditSQLServer = GetINISetting(inProfile, "Audits", "SQLServer")
            IRSession.AuditSQLDBName = GetINISetting(inProfile, "Audits", "SQLDBName")
            IRSession.AuditUserName = GetINISetting(inProfile, "Audits", "UserID")
            IRSession.AuditUserPWD = GetINISetting(inProfile, "Audits", "Password")
            ' An empty type is treated as access, and the type is matched without regard to case.
            ' access takes the connection string held in strAuditAccessConn. sql builds a Server,
            ' Database, User ID and Password string from the four Audits values. Any other type
            ' leaves strPrivacyAuditConn as it was.
            If IRSession.AuditDBType = "" Then IRSession.AuditDBType = "access"
            If IRSession.AuditDBType.ToLower = "access" Then
                strPrivacyAuditConn = strAuditAccessConn
            ElseIf IRSession.AuditDBType.ToLower = "sql" Then
                strPrivacyAuditConn = "Server=" & IRSession.AuditSQLServer & ";Database=" & IRSession.AuditSQLDBName & ";User ID=" & IRSession.AuditUserName & ";Password=" & IRSession.AuditUserPWD & ";"
            ElseIf IRSession.AuditDBType.ToLower = "docsitc" Then

            End If

            'scanning properties
            strval = GetINISetting(inProfile, "Scanning", "Resolution")
            ' Resolution defaults to 200 when missing or non-numeric, and TwainSource defaults to
            ' index 0 the same way.
            If IsNumeric(strval) Then
                ScannerProps.ScanResolution = CType(strval, Integer)
            Else
                ScannerProps.ScanResolution = 200
            End If
            ScannerProps.Mode = GetINISetting(inProfile, "Scanning", "Mode")

            strval = GetINISetting(inProfile, "Scanning", "TwainSourceIndex")
            If IsNumeric(strval) Then
                ScannerProps.TwainSource = CType(strval, Integer)
            Else
                ScannerProps.TwainSource = 0
            End If
            ScannerProps.TwainSourceName = GetINISetting(inProfile, "Scanning", "TwainSourceName")
            strval = GetINISetting(inProfile, "Scanning", "Resolution")
            ScannerProps.Format = GetINISetting(inProfile, "Scanning", "Format")

            strval = GetINISetting(inProfile, "Scanning", "Duplex")
            ' Duplex is on for true or yes in any case. Every other value, including 1 or an empty
            ' string, turns it off.
            If strval.ToLower = "true" Or strval.ToLower = "yes" Then
                ScannerProps.Duplex = True
            Else
                ScannerProps.Duplex = False
            End If
        Catch ex As Exception
            ' The exception details are neither shown nor rethrown, and settings read before the
            ' failure stay applied.
            MsgBox("LoadINISettings: Error saving setting value")
        End Try
    End Sub


    ''' <summary>
    ''' Writes the current DocTypeProps, the MiningProps anchor and QCFolder into
    ''' settings\&lt;Inprofile&gt;.ini under the application path, using the key names
    ''' LoadProcessingSettings reads back, so a key renamed here must be renamed there too.
    ''' WritePrivateProfileString creates the file and sections as needed. Per-key results are not
    ''' checked: the function returns True unless an exception is thrown, in which case it shows a
    ''' message and returns False.
    ''' </summary>
    Public Function SaveBarcodeSettings(Inprofile As String) As Boolean

        Try
            Dim strfile As String = App_Path() & "settings\" & Inprofile & ".ini"
            Dim strval As String
            If File.Exists(Inprofile) Then
            End If
            strval = ""
            ' The anchor is flattened as text:X:Y:Width:Height: with a trailing colon. For
            ' example, AnchorString Total with a rectangle at 10,20 sized 300 by 40 gives
            ' Total:10:20:300:40:. IsNothing on the integer X is always False, so the rectangle
            ' part is always added once a string exists. With no anchor string an empty value is
            ' written, which LoadProcessingSettings skips.
            If Not IsNothing(MiningProps.AnchorString) Then
                strval = MiningProps.AnchorString & ":"
                If Not IsNothing(MiningProps.AnchorROI.X) Then
                    strval = strval & MiningProps.AnchorROI.X.ToString & ":" & MiningProps.AnchorROI.Y.ToString & ":"
                    strval = strval & MiningProps.AnchorROI.Width.ToString & ":" & MiningProps.AnchorROI.Height.ToString & ":"

                End If
            End If
            ' Every write goes to strfile, the path built from Inprofile, not to the raw Inprofile
            ' argument.
            Call SaveINISetting(strfile, "CloudServices", "Default", DocTypeProps.DefaultCloudService)
            Call SaveINISetting(strfile, "Output", "RemoveCSVHeader", DocTypeProps.RemoveCSVHeader.ToString)
            Call SaveINISetting(strfile, "Output", "SaveCSVFrequency", DocTypeProps.SaveCSVFrequency.ToString)
            Call SaveINISetting(strfile, "Output", "QCFolder", QCFolder)
            Call SaveINISetting(strfile, "ZoneOCR", "MandatoryZones", DocTypeProps.MandatoryZones)
            Call SaveINISetting(strfile, "ZoneOCR", "AnchorWord", strval)

            ' These Enhance keys mirror the EnhancementDef fields that LoadProcessingSettings
            ' reads back.
            Call SaveINISetting(strfile, "Enhance", "Threshold", DocTypeProps.enhanceProps.AdvThreshold.ToString)
            Call SaveINISetting(strfile, "Enhance", "Sensitivity", DocTypeProps.enhanceProps.AdvSensitivity.ToString)
            Call SaveINISetting(strfile, "Enhance", "SmoothingKernel", DocTypeProps.enhanceProps.AdvSmoothKernel.ToString)
            Call SaveINISetting(strfile, "Enhance", "StraightenPage", DocTypeProps.enhanceProps.StraightenPage.ToString)
            Call SaveINISetting(strfile, "Enhance", "AutoCrop", DocTypeProps.enhanceProps.AutoCrop.ToString)
            Call SaveINISetting(strfile, "Enhance", "AutoRotate", DocTypeProps.enhanceProps.AutoRotate.ToString)
            Call SaveINISetting(strfile, "Enhance", "RemoveSpeckles", DocTypeProps.enhanceProps.RemoveSpeckles.ToString)
            Call SaveINISetting(strfile, "Enhance", "DespeckleStrength", DocTypeProps.enhanceProps.DespeckleStrength.ToString)
            Call SaveINISetting(strfile, "Enhance", "RemoveBlankPages", DocTypeProps.enhanceProps.RemoveBlankPages.ToString)
            Call SaveINISetting(strfile, "Enhance", "RemoveBlankRatio", DocTypeProps.enhanceProps.BlankRatio.ToString)
            Call SaveINISetting(strfile, "Enhance", "AdaptiveBinarization", DocTypeProps.enhanceProps.PerformAdaptiveBinarization.ToString)
            Call SaveINISetting(strfile, "Enhance", "SimpleThresholding", DocTypeProps.enhanceProps.SimpleThresholding.ToString)

            Call SaveINISetting(strfile, "Enhance", "ZoneSmoothEdges", DocTypeProps.enhanceProps.ZoneSmoothEdges.ToString)
            Call SaveINISetting(strfile, "Enhance", "ZoneThickenCharacters", DocTypeProps.enhanceProps.ZoneThickenCharacters.ToString)
            Call SaveINISetting(strfile, "Enhance", "ZoneRemoveSpeckles", DocTypeProps.enhanceProps.ZoneRemoveSpeckles.ToString)
            Call SaveINISetting(strfile, "Enhance", "ZoneRemoveLines", DocTypeProps.enhanceProps.ZoneRemoveLines.ToString)
            Call SaveINISetting(strfile, "Enhance", "ZoneRemoveSpaces", DocTypeProps.enhanceProps.zoneRemoveSpaces.ToString)

            'barcodes
            Call SaveINISetting(strfile, "Barcodes", "BarcodeType", DocTypeProps.Type)
            ' Booleans and numbers passed without ToString are converted by VB's implicit string
            ' conversion into True/False and plain digits. These are the same forms the loaders
            ' parse back.
            Call SaveINISetting(strfile, "Barcodes", "Code39ExpectStartStop", DocTypeProps.Code39ExpectStartStop)
            Call SaveINISetting(strfile, "Barcodes", "BarcodeIsNumeric", DocTypeProps.ISNumeric)
            Call SaveINISetting(strfile, "Barcodes", "ExtendedCode39", DocTypeProps.ExtendedCode39)
            Call SaveINISetting(strfile, "Barcodes", "BookmarkSplits", DocTypeProps.BookmarkSplits)
            Call SaveINISetting(strfile, "Barcodes", "BarcodeConfidence", DocTypeProps.Confidencethreshold)
            Call SaveINISetting(strfile, "Barcodes", "RejectOnFirstPageNoBarcode", DocTypeProps.RejectOnNoFirstPageBardcode.ToString)
            Call SaveINISetting(strfile, "Barcodes", "BookmarkLayout", DocTypeProps.bookmarkLayout)
            Call SaveINISetting(strfile, "Barcodes", "RemoveSepPage", DocTypeProps.RemoveSepPage)
            Call SaveINISetting(strfile, "Barcodes", "Expect2Pages", DocTypeProps.TwoPagesExpected)
            Call SaveINISetting(strfile, "Barcodes", "CoverPage", DocTypeProps.CoverPage)
            Call SaveINISetting(strfile, "Barcodes", "MinLength", DocTypeProps.MinLength)
            Call SaveINISetting(strfile, "Barcodes", "MaxLength", DocTypeProps.MaxLength)
            Call SaveINISetting(strfile, "Barcodes", "BarDelimiter", DocTypeProps.BarDelimiter)
            Call SaveINISetting(strfile, "Barcodes", "BarcodesExpected", DocTypeProps.ExpectedBarcodeCount.ToString)
            Call SaveINISetting(strfile, "Barcodes", "SeparatorScript", DocTypeProps.SeparatorSCript)
            Call SaveINISetting(strfile, "Barcodes", "StampBarcodes", DocTypeProps.StampBarcodes.ToString)
            Call SaveINISetting(strfile, "Barcodes", "StampVertical", DocTypeProps.StampVertical.ToString)
            Call SaveINISetting(strfile, "Barcodes", "StampEncoding", DocTypeProps.StampEncoding) 'Code128
            Call SaveINISetting(strfile, "Barcodes", "StampShowText", DocTypeProps.StampShowText.ToString)
            Call SaveINISetting(strfile, "Barcodes", "StampXpos", DocTypeProps.StampXpos.ToString)
            Call SaveINISetting(strfile, "Barcodes", "StampYpos", DocTypeProps.StampYpos.ToString)
            Call SaveINISetting(strfile, "Barcodes", "Stamp1DWidth", DocTypeProps.Stamp1DWidth.ToString)
            Call SaveINISetting(strfile, "Barcodes", "Stamp1DHeight", DocTypeProps.Stamp1DHeight.ToString)
            Call SaveINISetting(strfile, "Barcodes", "SplitCount", DocTypeProps.SplitCount.ToString)
            Call SaveINISetting(strfile, "Barcodes", "SplitEveryN", DocTypeProps.SplitEveryN)
            Call SaveINISetting(strfile, "Barcodes", "SplitOnCommon", DocTypeProps.SplitOnCommon)
            Call SaveINISetting(strfile, "Barcodes", "SplitIfContains", DocTypeProps.SplitIfContains)
            Call SaveINISetting(strfile, "Barcodes", "SplitContainsString", DocTypeProps.SplitOnCOntainingString)
            ' LineJump, SkewTolerance and NoiseReduction are saved as raw integers. A saved 0 for
            ' LineJump or SkewTolerance comes back as 1, because LoadProcessingSettings raises
            ' zero to one, while a zero SplitCount stays zero.
            Call SaveINISetting(strfile, "Barcodes", "LineJump", DocTypeProps.LineJump)
            Call SaveINISetting(strfile, "Barcodes", "SkewTolerance", DocTypeProps.SkewTolerance)
            Call SaveINISetting(strfile, "Barcodes", "NoiseReduction", DocTypeProps.NoiseReduction)
            Call SaveINISetting(strfile, "Barcodes", "UseOversampling", DocTypeProps.UseOverSampling)
            Call SaveINISetting(strfile, "Barcodes", "MedianFilter", DocTypeProps.MedianFilter)
            ' Reached when no write threw. A write whose API call merely returned zero still ends
            ' in True.
            SaveBarcodeSettings = True
        Catch ex As Exception
            MsgBox("LoadINISettings: Error saving setting value")
            SaveBarcodeSettings = False
        End Try


    End Function
    ''' <summary>
    ''' Builds a structBarcode for a document type from settings\&lt;Indoctype&gt;.ini, or from
    ''' settings\1dbarcodes.ini when that file does not exist. Defaults are set first, and each key
    ''' present in the file overrides one field. Besides the returned structure, it updates two
    ''' shared values: QCFolder from Output and the MiningProps anchor from ZoneOCR. On any
    ''' exception it shows a message and returns the partly filled structure, so fields after the
    ''' failing key keep their defaults or zero.
    ''' </summary>
    Public Function LoadProcessingSettings(Indoctype As String) As structBarcode
        Dim tempbar As structBarcode
        ' Nothing resets every field to its default: False, 0, or a Nothing string.
        tempbar = Nothing
        Try
            Dim strPath As String
            Dim sval As String
            Call WriteLOG("LoadProcessingSettings", 4)

            strPath = App_Path() & "settings\" & Indoctype & ".ini"
            ' A missing document-type file falls back to the shared barcode file without any
            ' message, so an unknown Indoctype still loads settings.
            If Not File.Exists(strPath) Then strPath = App_Path() & "settings\1dbarcodes.ini"

            ' GetINISetting returns an empty string rather than Nothing, so an absent key leaves
            ' DefaultCloudService at its initial Nothing value.
            sval = GetINISetting(strPath, "CloudServices", "Default")
            If Not IsNothing(sval) Then
                If sval.Length > 0 Then
                    tempbar.DefaultCloudService = sval
                End If
            Else
                tempbar.DefaultCloudService = ""
            End If
            tempbar.ISNumeric = False
            tempbar.Code39ExpectStartStop = False
            tempbar.ISNumeric = False

            ' Fallbacks applied before any key is read. ExpectedBarcodeCount, the Stamp fields and
            ' the Enhance numbers get their defaults in Else branches further down instead.
            tempbar.Confidencethreshold = 4
            tempbar.TwoPagesExpected = False
            tempbar.RemoveSepPage = False
            tempbar.RemoveSecondSepPage = False
            tempbar.SplitIfContains = False
            tempbar.SplitOnCommon = False
            tempbar.BookmarkSplits = False
            tempbar.SplitOnCOntainingString = ""
            tempbar.SplitEveryN = False
            tempbar.SplitCount = 0
            tempbar.CoverPage = False
            tempbar.RemoveCSVHeader = False
            tempbar.SaveCSVFrequency = 0
            tempbar.MandatoryZones = "1|0|0|0|0"
            tempbar.RejectOnNoFirstPageBardcode = False
            sval = GetINISetting(strPath, "Output", "RemoveCSVHeader")
            If Not IsNothing(sval) Then
                If sval.Length > 0 Then
                    ' The string is assigned to a Boolean field through implicit conversion, so it
                    ' follows the same True/False/number rules as CType and throws on other words.
                    tempbar.RemoveCSVHeader = sval
                End If
            Else
                tempbar.RemoveCSVHeader = False
            End If
            sval = GetINISetting(strPath, "Output", "SaveCSVFrequency")
            ' The And evaluates both sides, so this pattern relies on GetINISetting always
            ' returning a string; the Length test alone decides.
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.SaveCSVFrequency = CType(sval, Integer)
            End If
            ' QCFolder is module-level, so loading a document type also changes the QC folder used
            ' everywhere else, but only when the key has a value.
            sval = GetINISetting(strPath, "Output", "QCFolder")
            If Not IsNothing(sval) And sval.Length > 0 Then
                QCFolder = sval
            End If
            sval = GetINISetting(strPath, "ZoneOCR", "MandatoryZones")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.MandatoryZones = sval
            End If
            sval = GetINISetting(strPath, "ZoneOCR", "AnchorWord")
            ' Expects the form SaveBarcodeSettings writes. For example, Total:10:20:300:40: splits
            ' into Total, 10, 20, 300, 40 and a trailing empty entry. Fewer than five parts, or a
            ' non-numeric coordinate, throws into the Catch and leaves every later key unread. The
            ' anchor text itself must not contain a colon.
            If Not IsNothing(sval) And sval <> "" Then
                Dim myStr = sval.Split(CType(":", Char()))
                MiningProps.AnchorString = myStr(0)
                MiningProps.AnchorROI.X = CType(myStr(1), Integer)
                MiningProps.AnchorROI.Y = CType(myStr(2), Integer)
                MiningProps.AnchorROI.Width = CType(myStr(3), Integer)
                MiningProps.AnchorROI.Height = CType(myStr(4), Integer)

            End If
            sval = GetINISetting(strPath, "Barcodes", "BarcodeType")
            ' BarcodeType is taken only when numeric; otherwise Type stays 0.
            If IsNumeric(sval) Then
                tempbar.Type = CType(sval, Long)
            End If
            sval = GetINISetting(strPath, "Barcodes", "Code39ExpectStartStop")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.Code39ExpectStartStop = CType(sval, Boolean)
            End If
            sval = GetINISetting(strPath, "Barcodes", "BarcodeIsNumeric")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.ISNumeric = CType(sval, Boolean)
            End If
            sval = GetINISetting(strPath, "Barcodes", "ExtendedCode39")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.ExtendedCode39 = CType(sval, Boolean)
            End If
            sval = GetINISetting(strPath, "Barcodes", "SplitOnCommon")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.SplitOnCommon = CType(sval, Boolean)
            End If
            sval = GetINISetting(strPath, "Barcodes", "BookmarkSplits")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.BookmarkSplits = CType(sval, Boolean)
            End If
            sval = GetINISetting(strPath, "Barcodes", "SplitEveryN")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.SplitEveryN = CType(sval, Boolean)
            End If
            sval = GetINISetting(strPath, "Barcodes", "SplitCount")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.SplitCount = CType(sval, Integer)
            End If
            sval = GetINISetting(strPath, "Barcodes", "CoverPage")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.CoverPage = CType(sval, Boolean)
            End If

            ' The confidence value replaces the default of 4 only when it is numeric.
            sval = GetINISetting(strPath, "Barcodes", "BarcodeConfidence")
            If IsNumeric(sval) Then
                tempbar.Confidencethreshold = CType(sval, Integer)
            End If
            sval = GetINISetting(strPath, "Barcodes", "RejectOnFirstPageNoBarcode")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.RejectOnNoFirstPageBardcode = CType(sval, Boolean)
            End If
            sval = GetINISetting(strPath, "Barcodes", "LineJump")
            ' A non-numeric or missing LineJump stays 0 here and is raised to 1 just below.
            If IsNumeric(sval) And sval.Length > 0 Then
                tempbar.LineJump = CType(sval, Integer)
            End If
            sval = GetINISetting(strPath, "Barcodes", "SkewTolerance")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.SkewTolerance = CType(sval, Integer)
            End If
            sval = GetINISetting(strPath, "Barcodes", "NoiseReduction")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.NoiseReduction = CType(sval, Integer)
            End If
            sval = GetINISetting(strPath, "Barcodes", "UseOversampling")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.UseOverSampling = CType(sval, Boolean)
            End If
            sval = GetINISetting(strPath, "Barcodes", "MedianFilter")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.MedianFilter = CType(sval, Boolean)
            End If
            ' Zero becomes 1 for both values, whether it came from the file or from a missing key.
            ' LineJump=0 loads as 1, LineJump=3 stays 3, and negative values pass through
            ' unchanged.
            If tempbar.SkewTolerance = 0 Then tempbar.SkewTolerance = 1
            If tempbar.LineJump = 0 Then tempbar.LineJump = 1
            sval = GetINISetting(strPath, "Barcodes", "SplitIfContains")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.SplitIfContains = CType(sval, Boolean)
            Else
                tempbar.SplitIfContains = False
            End If
            sval = GetINISetting(strPath, "Barcodes", "SplitContainsString")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.SplitOnCOntainingString = sval
            End If
            sval = GetINISetting(strPath, "Barcodes", "SeparatorScript")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.SeparatorSCript = sval
            End If


            ' Stamp options fall back to: StampEncoding Code128, position 50,5, barcode size 150
            ' by 40, and caption text size 12 in Arial.
            sval = GetINISetting(strPath, "Barcodes", "StampBarcodes")
            If Not IsNothing(sval) Then
                If sval.Length > 0 Then
                    tempbar.StampBarcodes = CType(sval, Boolean)
                End If
            Else
                tempbar.StampBarcodes = False
            End If
            sval = GetINISetting(strPath, "Barcodes", "StampVertical")
            If Not IsNothing(sval) Then
                If sval.Length > 0 Then
                    tempbar.StampVertical = CType(sval, Boolean)
                End If
            Else
                tempbar.StampVertical = False
            End If
            sval = GetINISetting(strPath, "Barcodes", "StampShowText")
            If Not IsNothing(sval) Then
                If sval.Length > 0 Then
                    tempbar.StampShowText = CType(sval, Boolean)
                End If
            Else
                tempbar.StampShowText = False
            End If
            sval = GetINISetting(strPath, "Barcodes", "StampEncoding")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.StampEncoding = sval
            Else
                tempbar.StampEncoding = "Code128"
            End If


            sval = GetINISetting(strPath, "Barcodes", "StampXpos")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.StampXpos = CType(sval, Integer)
            Else
                tempbar.StampXpos = 50
            End If
            ' The key is spelled Stampypos here, while SaveBarcodeSettings writes StampYpos. The
            ' Win32 profile functions match key names without regard to case, so both refer to the
            ' same entry.
            sval = GetINISetting(strPath, "Barcodes", "Stampypos")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.StampYpos = CType(sval, Integer)
            Else
                tempbar.StampYpos = 5
            End If

            sval = GetINISetting(strPath, "Barcodes", "Stamp1DWidth")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.Stamp1DWidth = CType(sval, Integer)
            Else
                tempbar.Stamp1DWidth = 150
            End If
            sval = GetINISetting(strPath, "Barcodes", "Stamp1DHeight")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.Stamp1DHeight = CType(sval, Integer)
            Else
                tempbar.Stamp1DHeight = 40
            End If


            sval = GetINISetting(strPath, "Barcodes", "StampTextSize")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.StampTextSize = CType(sval, Integer)
            Else
                tempbar.StampTextSize = 12
            End If
            sval = GetINISetting(strPath, "Barcodes", "StampTextFont")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.StampTextFont = sval
            Else
                tempbar.StampTextFont = "Arial"
            End If
            sval = GetINISetting(strPath, "Barcodes", "BookmarkLayout")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.bookmarkLayout = sval
            Else
                tempbar.bookmarkLayout = "%bar1"
            End If

            sval = GetINISetting(strPath, "Barcodes", "BarDelimiter")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.BarDelimiter = sval
            End If
            ' A missing value gives 1, and the next line also raises an explicit 0 to 1. Negative
            ' counts are kept as read.
            sval = GetINISetting(strPath, "Barcodes", "BarcodesExpected")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.ExpectedBarcodeCount = CType(sval, Integer)
            Else
                tempbar.ExpectedBarcodeCount = 1
            End If
            If tempbar.ExpectedBarcodeCount = 0 Then tempbar.ExpectedBarcodeCount = 1
            ' SplitOnCommon and BookmarkSplits are read a second time with the same rule, so they
            ' end with the same values as the first read.
            sval = GetINISetting(strPath, "Barcodes", "SplitOnCommon")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.SplitOnCommon = CType(sval, Boolean)
            End If
            sval = GetINISetting(strPath, "Barcodes", "BookmarkSplits")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.BookmarkSplits = CType(sval, Boolean)
            End If

            sval = GetINISetting(strPath, "Barcodes", "RemoveSepPage")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.RemoveSepPage = CType(sval, Boolean)
            End If
            sval = GetINISetting(strPath, "Barcodes", "RemoveSecondSepPage")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.RemoveSecondSepPage = CType(sval, Boolean)
            End If
            ' TwoPagesExpected is reset to False before the read, so only the Expect2Pages key can
            ' turn it on.
            tempbar.TwoPagesExpected = False
            sval = GetINISetting(strPath, "Barcodes", "Expect2Pages")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.TwoPagesExpected = CType(sval, Boolean)
            End If
            sval = GetINISetting(strPath, "Barcodes", "MinLength")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.MinLength = CType(sval, Integer)
            End If
            sval = GetINISetting(strPath, "Barcodes", "MaxLength")
            If Not IsNothing(sval) And sval.Length > 0 Then
                tempbar.MaxLength = CType(sval, Integer)
            End If

            'Enhance properties
            sval = GetINISetting(strPath, "Enhance", "AutoRotate")
            ' In the Enhance section, reads nested inside a Length test keep the structure's
            ' current value when the key is empty.
            If Not IsNothing(sval) Then
                If sval.Length > 0 Then tempbar.enhanceProps.AutoRotate = CType(sval, Boolean)
            End If
            sval = GetINISetting(strPath, "Enhance", "RemoveSpeckles")
            If Not IsNothing(sval) Then
                If sval.Length > 0 Then
                    tempbar.enhanceProps.RemoveSpeckles = CType(sval, Boolean)
                End If
            Else
                tempbar.enhanceProps.RemoveSpeckles = False
            End If
            sval = GetINISetting(strPath, "Enhance", "DespeckleStrength")
            If Not IsNothing(sval) Then
                If sval.Length > 0 Then
                    tempbar.enhanceProps.DespeckleStrength = CType(sval, Integer)
                End If
            Else
                tempbar.enhanceProps.DespeckleStrength = 20
            End If
            sval = GetINISetting(strPath, "Enhance", "RemoveBlankPages")
            If Not IsNothing(sval) Then
                If sval.Length > 0 Then tempbar.enhanceProps.RemoveBlankPages = CType(sval, Boolean)
            End If
            sval = GetINISetting(strPath, "Enhance", "RemoveBlankRatio")
            If Not IsNothing(sval) Then
                If sval.Length > 0 Then tempbar.enhanceProps.BlankRatio = CType(sval, Integer)
            End If
            ' The advanced-enhance numbers default to threshold 100, sensitivity 50 and smoothing
            ' kernel 3 when the key is missing or non-numeric.
            sval = GetINISetting(strPath, "Enhance", "Threshold")
            If IsNumeric(sval) Then
                tempbar.enhanceProps.AdvThreshold = CType(sval, Integer)
            Else
                tempbar.enhanceProps.AdvThreshold = 100
            End If
            sval = GetINISetting(strPath, "Enhance", "Sensitivity")
            If IsNumeric(sval) Then
                tempbar.enhanceProps.AdvSensitivity = CType(sval, Integer)
            Else
                tempbar.enhanceProps.AdvSensitivity = 50
            End If
            sval = GetINISetting(strPath, "Enhance", "SmoothingKernel")
            If IsNumeric(sval) Then
                tempbar.enhanceProps.AdvSmoothKernel = CType(sval, Integer)
            Else
                tempbar.enhanceProps.AdvSmoothKernel = 3
            End If


            ' Only Length is tested here, which is enough because GetINISetting returns an empty
            ' string for a missing key. A non-Boolean word still throws into the Catch.
            sval = GetINISetting(strPath, "Enhance", "StraightenPage")
            If sval.Length > 0 Then
                tempbar.enhanceProps.StraightenPage = CType(sval, Boolean)
            Else
                tempbar.enhanceProps.StraightenPage = False
            End If
            sval = GetINISetting(strPath, "Enhance", "AutoCrop")
            If sval.Length > 0 Then
                tempbar.enhanceProps.AutoCrop = CType(sval, Boolean)
            Else
                tempbar.enhanceProps.AutoCrop = False
            End If


            ' RemoveSpeckles is read again with an explicit False default, so its final value
            ' comes from this block.
            sval = GetINISetting(strPath, "Enhance", "RemoveSpeckles")
            If sval.Length > 0 Then
                tempbar.enhanceProps.RemoveSpeckles = CType(sval, Boolean)
            Else
                tempbar.enhanceProps.RemoveSpeckles = False
            End If


            sval = GetINISetting(strPath, "Enhance", "ZoneRemoveLines")
            If sval.Length > 0 Then
                tempbar.enhanceProps.ZoneRemoveLines = CType(sval, Boolean)
            Else
                tempbar.enhanceProps.ZoneRemoveLines = False
            End If
            sval = GetINISetting(strPath, "Enhance", "ZoneRemoveSpeckles")
            If sval.Length > 0 Then
                tempbar.enhanceProps.ZoneRemoveSpeckles = CType(sval, Boolean)
            Else
                tempbar.enhanceProps.ZoneRemoveSpeckles = False
            End If
            sval = GetINISetting(strPath, "Enhance", "ZoneRemoveSpaces")
            If sval.Length > 0 Then
                tempbar.enhanceProps.zoneRemoveSpaces = CType(sval, Boolean)
            Else
                tempbar.enhanceProps.zoneRemoveSpaces = False
            End If
            sval = GetINISetting(strPath, "Enhance", "ZoneThickenCharacters")
            If sval.Length > 0 Then
                tempbar.enhanceProps.ZoneThickenCharacters = CType(sval, Boolean)
            Else
                tempbar.enhanceProps.ZoneThickenCharacters = False
            End If
            sval = GetINISetting(strPath, "Enhance", "ZoneSmoothEdges")
            If sval.Length > 0 Then
                tempbar.enhanceProps.ZoneSmoothEdges = CType(sval, Boolean)
            Else
                tempbar.enhanceProps.ZoneSmoothEdges = False
            End If

            ' These TryParse reads at the end decide AutoRotate, AdaptiveBinarization and
            ' SimpleThresholding. Only True or False text counts, so a value of 1 that CType
            ' accepted earlier ends up False here.
            sval = GetINISetting(strPath, "Enhance", "AutoRotate")
            Dim B As Boolean = False
            If Boolean.TryParse(sval, B) Then tempbar.enhanceProps.AutoRotate = CType(sval, Boolean) Else tempbar.enhanceProps.AutoRotate = False
            sval = GetINISetting(strPath, "Enhance", "AdaptiveBinarization")
            If Boolean.TryParse(sval, B) Then tempbar.enhanceProps.PerformAdaptiveBinarization = CType(sval, Boolean) Else tempbar.enhanceProps.PerformAdaptiveBinarization = False
            sval = GetINISetting(strPath, "Enhance", "AdaptiveBinarization")
            If Boolean.TryParse(sval, B) Then tempbar.enhanceProps.PerformAdaptiveBinarization = CType(sval, Boolean) Else tempbar.enhanceProps.PerformAdaptiveBinarization = False
            sval = GetINISetting(strPath, "Enhance", "SimpleThresholding")
            If Boolean.TryParse(sval, B) Then tempbar.enhanceProps.SimpleThresholding = CType(sval, Boolean) Else tempbar.enhanceProps.SimpleThresholding = False
            sval = GetINISetting(strPath, "Enhance", "SimpleThresholding")
            If Boolean.TryParse(sval, B) Then tempbar.enhanceProps.SimpleThresholding = CType(sval, Boolean) Else tempbar.enhanceProps.SimpleThresholding = False

            ' The structure is returned by value, so the caller gets its own copy, separate from
            ' any shared DocTypeProps.
            LoadProcessingSettings = tempbar
        Catch ex As Exception
            ' Returns whatever tempbar held when the failure happened. Changes already made to
            ' MiningProps and QCFolder are not undone.
            MsgBox("LoadINISettings: Error saving setting value")
            LoadProcessingSettings = tempbar
        End Try
    End Function

    Private Function checkExistProcess() As Boolean

        ' Counts running processes with this executable's process name, the current one included,
        ' so a count above 1 means another instance is running. Matching is by name only, so any
        ' other program with the same process name also counts.
        If Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName).Length > 1 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Takes the file first and reorders the arguments into the API's section, key, value, file
    ''' order. PutPPString's Boolean becomes an Integer here, so success returns -1 and failure
    ''' returns 0.
    ''' </summary>
    Public Function SaveINISetting(ByRef sIniFile As String, ByRef sSection As String, ByRef sKey As String, ByRef sValue As String) As Integer
        SaveINISetting = PutPPString(sSection, sKey, sValue, sIniFile)
    End Function

    Private Function PutPPString(ByRef AppName As String, ByRef KeyName As String, ByRef KeyVal As String,
        ByRef PPFILE As String) As Boolean
        ' A nonzero API result means the write succeeded.
        PutPPString = WritePrivateProfileString(AppName, KeyName, KeyVal, PPFILE) <> 0
    End Function
    ''' <summary>
    ''' Returns an empty string for a missing file, section or key, never Nothing, which is why
    ''' callers can test Length directly.
    ''' </summary>
    Public Function GetINISetting(ByRef sIniFile As String, ByRef sSection As String, ByRef sKey As String) As String
        GetINISetting = GetPPString(sSection, sKey, sIniFile)
    End Function

    Private Function GetPPString(ByRef AppName As String, ByRef KeyName As String, ByRef PPFILE As String) As String
        Dim strBuff As String
        Dim lngLen As Integer

        ' Buffer of 255 NUL characters. The API copies at most 254 characters plus a terminating
        ' NUL, so a longer value comes back cut to its first 254 characters. Left then keeps
        ' exactly the returned count and drops the padding.
        strBuff = New String(Chr(0), 255) 'Allocate room for the returned string.
        lngLen = GetPrivateProfileString(AppName, KeyName, "", strBuff, 255, PPFILE)
        GetPPString = Left(strBuff, lngLen)
    End Function
 
    ''' <summary>
    ''' Passes the profile to DBUpdateDocTypeProps. The value returned is False on every path, so it
    ''' carries no success information.
    ''' </summary>
    Public Function SaveXMLSettings(ProfileName As String, intextprops As MiningDef, inbarProps As structBarcode) As Boolean
        DBUpdateDocTypeProps(ProfileName, intextprops, inbarProps)
        Dim mytest As New structBarcode

        mytest = ReadBarcodPropsXML("<BarcodeSettings><BarcodeIsNumeric>False</BarcodeIsNumeric><BookmarkLayout>%bar1</BookmarkLayout><SplitOnCommon>False</SplitOnCommon><Confidence>0</Confidence><OnlySplitBCContains>False</OnlySplitBCContains><BarcodeSearchOrder>0</BarcodeSearchOrder><BarcodeType>661</BarcodeType><RemoveSeparationSheets>True</RemoveSeparationSheets><Code39ExpectStartStop>True</Code39ExpectStartStop><ExtendedCode39>True</ExtendedCode39><UseChecksum>False</UseChecksum><MinLength>3</MinLength><MaxLength>250</MaxLength><LineJump>2</LineJump><SkewTolerance>2</SkewTolerance><NoiseReduction>0</NoiseReduction><UseOverSampling>True</UseOverSampling><MedianFilter>False</MedianFilter></BarcodeSettings>")
        Return False
    End Function
    ''' <summary>
    ''' Serializes a subset of structBarcode fields as child elements of one BarcodeSettings root,
    ''' with VB converting each Boolean or number to text, such as True or 661. The element names
    ''' are those ReadBarcodPropsXML matches, so a field added here needs a matching Case there. No
    ''' XML declaration is created, so in the output the root is the first child, which is what the
    ''' reader expects.
    ''' </summary>
    Public Function CreateBarcodPropsXML(inbarProps As structBarcode) As String
        Dim myXML As New XmlDocument()
        Dim barNode As XmlElement = myXML.CreateElement("BarcodeSettings")
        myXML.AppendChild(barNode)

        Dim bcIsNumeric As XmlElement = myXML.CreateElement("BarcodeIsNumeric")
        bcIsNumeric.InnerText = inbarProps.ISNumeric
        barNode.AppendChild(bcIsNumeric)

        Dim bookmarkly As XmlElement = myXML.CreateElement("BookmarkLayout")
        bookmarkly.InnerText = inbarProps.bookmarkLayout
        barNode.AppendChild(bookmarkly)

        Dim splitificommon As XmlElement = myXML.CreateElement("SplitOnCommon")
        splitificommon.InnerText = inbarProps.SplitOnCommon
        barNode.AppendChild(splitificommon)

        ' The threshold is written as ConfidenceThreshold, the element name the reader's Case
        ' expects.
        Dim confidncety As XmlElement = myXML.CreateElement("ConfidenceThreshold")
        confidncety.InnerText = inbarProps.Confidencethreshold
        barNode.AppendChild(confidncety)

        Dim OnlysplitifContains As XmlElement = myXML.CreateElement("OnlySplitBCContains")
        OnlysplitifContains.InnerText = inbarProps.SplitIfContains
        barNode.AppendChild(OnlysplitifContains)

        Dim BCsearchOrder As XmlElement = myXML.CreateElement("BarcodeSearchOrder")
        BCsearchOrder.InnerText = inbarProps.SearchOrder
        barNode.AppendChild(BCsearchOrder)

        Dim bcType As XmlElement = myXML.CreateElement("BarcodeType")
        bcType.InnerText = inbarProps.Type
        barNode.AppendChild(bcType)

        Dim removeseppage As XmlElement = myXML.CreateElement("RemoveSeparationSheets")
        removeseppage.InnerText = inbarProps.RemoveSepPage
        barNode.AppendChild(removeseppage)

        Dim codeExpectStartStop As XmlElement = myXML.CreateElement("Code39ExpectStartStop")
        codeExpectStartStop.InnerText = inbarProps.Code39ExpectStartStop
        barNode.AppendChild(codeExpectStartStop)

        Dim extendedCode39 As XmlElement = myXML.CreateElement("ExtendedCode39")
        extendedCode39.InnerText = inbarProps.ExtendedCode39
        barNode.AppendChild(extendedCode39)

        Dim usechecksum As XmlElement = myXML.CreateElement("UseChecksum")
        usechecksum.InnerText = inbarProps.UseChecksum
        barNode.AppendChild(usechecksum)

        Dim minlength As XmlElement = myXML.CreateElement("MinLength")
        minlength.InnerText = inbarProps.MinLength
        barNode.AppendChild(minlength)

        Dim maxlength As XmlElement = myXML.CreateElement("MaxLength")
        maxlength.InnerText = inbarProps.MaxLength
        barNode.AppendChild(maxlength)

        Dim linejump As XmlElement = myXML.CreateElement("LineJump")
        linejump.InnerText = inbarProps.LineJump
        barNode.AppendChild(linejump)

        Dim linejump2 As XmlElement = myXML.CreateElement("LineJump")
        linejump2.InnerText = inbarProps.LineJump
        barNode.AppendChild(linejump2)

        Dim skewtol As XmlElement = myXML.CreateElement("SkewTolerance")
        skewtol.InnerText = inbarProps.SkewTolerance
        barNode.AppendChild(skewtol)

        Dim noiseReducteion As XmlElement = myXML.CreateElement("NoiseReduction")
        noiseReducteion.InnerText = inbarProps.NoiseReduction
        barNode.AppendChild(noiseReducteion)

        Dim useoversampling As XmlElement = myXML.CreateElement("UseOverSampling")
        useoversampling.InnerText = inbarProps.UseOverSampling
        barNode.AppendChild(useoversampling)

        Dim medianFilter As XmlElement = myXML.CreateElement("MedianFilter")
        medianFilter.InnerText = inbarProps.MedianFilter
        barNode.AppendChild(medianFilter)

        Dim coverPage As XmlElement = myXML.CreateElement("CoverPage")
        coverPage.InnerText = inbarProps.CoverPage
        barNode.AppendChild(coverPage)
        Dim twoPages As XmlElement = myXML.CreateElement("TwoPagesExpected")
        twoPages.InnerText = inbarProps.TwoPagesExpected
        barNode.AppendChild(twoPages)

        Dim BookmarkSplits As XmlElement = myXML.CreateElement("BookmarkSplits")
        BookmarkSplits.InnerText = inbarProps.BookmarkSplits
        barNode.AppendChild(BookmarkSplits)

        Return myXML.OuterXml
    End Function
    ''' <summary>
    ''' Writes entries 1 to 3 of inProps.Fields as Name1/Location1/Regex1 through
    ''' Name3/Location3/Regex3, then the confidence and folder settings, under a TextMiningSettings
    ''' root. Nothing here catches errors, so a missing Fields array, or one with an upper bound
    ''' below 3, throws to the caller.
    ''' </summary>
    Public Function CreateTextMiningPropsXML(inProps As MiningDef) As String
        Dim myXML As New XmlDocument()
        Dim miningNode As XmlElement = myXML.CreateElement("TextMiningSettings")
        myXML.AppendChild(miningNode)

        Dim myFieldName As XmlElement
        Dim myFieldLocation As XmlElement
        Dim myFieldRegex As XmlElement
        ' The loop starts at 1, so Fields(0) is never written out.
        For x As Integer = 1 To 3
            myFieldName = myXML.CreateElement("Name" & x.ToString)
            myFieldName.InnerText = inProps.Fields(x).Name
            miningNode.AppendChild(myFieldName)
            myFieldLocation = myXML.CreateElement("Location" & x.ToString)
            myFieldLocation.InnerText = inProps.Fields(x).zoneLocation
            miningNode.AppendChild(myFieldLocation)
            myFieldRegex = myXML.CreateElement("Regex" & x.ToString)
            myFieldRegex.InnerText = inProps.Fields(x).RegexRule
            miningNode.AppendChild(myFieldRegex)
        Next
        Dim myConfidence As XmlElement = myXML.CreateElement("Confidence")
        myConfidence.InnerText = inProps.QAConfidence
        miningNode.AppendChild(myConfidence)
        Dim myDestFolder As XmlElement = myXML.CreateElement("DestFolder")
        myDestFolder.InnerText = inProps.DestinationFolder
        miningNode.AppendChild(myDestFolder)
        Dim mySourceFolder As XmlElement = myXML.CreateElement("SourceFolder")
        mySourceFolder.InnerText = inProps.SourceFolder
        miningNode.AppendChild(mySourceFolder)
        Dim mySample As XmlElement = myXML.CreateElement("SampleFile")
        mySample.InnerText = inProps.SampleFile
        miningNode.AppendChild(mySample)
        Dim mysplitFile As XmlElement = myXML.CreateElement("FileRenameString")
        mysplitFile.InnerText = inProps.FileRenameString
        miningNode.AppendChild(mysplitFile)
        Dim myFolderString As XmlElement = myXML.CreateElement("FolderString")
        myFolderString.InnerText = inProps.FolderString
        miningNode.AppendChild(myFolderString)
        Return myXML.OuterXml

    End Function
    ''' <summary>
    ''' Parses text in the form CreateBarcodPropsXML produces. Each child of the root sets the field
    ''' named by its tag; matches are exact and case-sensitive, and unknown tags are ignored.
    ''' Missing elements leave their field at its default. Any failure returns Nothing, which is an
    ''' all-default structure that cannot be told apart from reading an empty element list. Failures
    ''' include malformed XML, a non-element child such as a comment, or text CType cannot convert.
    ''' </summary>
    Public Function ReadBarcodPropsXML(inString As String) As structBarcode
        Dim myStruct As structBarcode
        Dim myString As String
        Dim thisvalue As String
        Try
            myStruct = Nothing
            Dim myXML As New XmlDocument()
            myXML.LoadXml(inString)
            ' If the input starts with an XML declaration, FirstChild is that declaration, the
            ' cast to XmlElement fails, and the method returns Nothing.
            Dim barcodeNODE As XmlElement = myXML.FirstChild
            For Each barnode As XmlElement In barcodeNODE
                myString = barnode.InnerText
                thisvalue = barnode.Name
                Select Case thisvalue
                    Case "BarcodeIsNumeric"
                        ' CType accepts the True and False text that CreateBarcodPropsXML writes,
                        ' as well as numeric text. Any other word throws, and the whole read
                        ' returns Nothing.
                        myStruct.ISNumeric = CType(myString, Boolean)
                    Case "SplitOnCommon"
                        myStruct.SplitOnCommon = CType(myString, Boolean)
                    Case "BookmarkSplits"
                        myStruct.BookmarkSplits = CType(myString, Boolean)
                    Case "RemoveSeparationSheets"
                        myStruct.RemoveSepPage = CType(myString, Boolean)
                    Case "Code39ExpectStartStop"
                        myStruct.Code39ExpectStartStop = CType(myString, Boolean)
                    Case "OnlySplitBCContains"
                        myStruct.SplitIfContains = CType(myString, Boolean)
                    Case "ExtendedCode39"
                        myStruct.ExtendedCode39 = CType(myString, Boolean)
                    Case "MedianFilter"
                        myStruct.MedianFilter = CType(myString, Boolean)
                    Case "BookmarkLayout"
                        myStruct.bookmarkLayout = myString
                    Case "ConfidenceThreshold"
                        myStruct.Confidencethreshold = CType(myString, Integer)
                    Case "BarcodeSearchOrder"
                        myStruct.SearchOrder = CType(myString, Integer)
                    Case "BarcodeType"
                        ' The text is converted to Integer first, so a BarcodeType outside the
                        ' Integer range throws even though Type is a Long.
                        myStruct.Type = CType(myString, Integer)
                    Case "MinLength"
                        myStruct.MinLength = CType(myString, Integer)
                    Case "MaxLength"
                        myStruct.MaxLength = CType(myString, Integer)
                    Case "LineJump"
                        myStruct.LineJump = CType(myString, Integer)
                    Case "SkewTolerance"
                        myStruct.SkewTolerance = CType(myString, Integer)
                    Case "NoiseReduction"
                        myStruct.NoiseReduction = CType(myString, Integer)
                    Case "UseOverSampling"
                        myStruct.UseOverSampling = CType(myString, Boolean)
                    Case "UseChecksum"
                        myStruct.UseChecksum = CType(myString, Boolean)
                    Case "CoverPage"
                        myStruct.CoverPage = CType(myString, Boolean)
                    Case "TwoPagesExpected"
                        myStruct.TwoPagesExpected = CType(myString, Boolean)
                    Case Else
                End Select
            Next
            Return myStruct
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
#End Region
    ''' <summary>
    ''' Load the appropriate language
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub loadLanguages(ByVal strIniFile As String)
        ' Reads the Language name from the General section of strIniFile into IRSession.Language,
        ' treating blank as English. For any other language it loads dbLanguage from
        ' SettingDatabaseFile and maps each ID to its text, using the English column when the
        ' translated cell is blank. For English, langMainDic is left as it was. Any failure
        ' empties the dictionary and shows the error, such as a missing column for the named
        ' language or a duplicate ID.
        Dim strLanguage As String
        IRSession.Language = GetINISetting(strIniFile, "General", "Language")
        If Trim(IRSession.Language) = "" Then IRSession.Language = "English"
        If LCase(IRSession.Language) <> "english" Then
            langMainDic = New Hashtable
            Try
                strLanguage = IRSession.Language
                Dim strSQL As String
                Dim odbList As OleDbDataAdapter
                Dim mydb As String = SettingDatabaseFile
                Dim strConn As String = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & mydb & "; User Id=; Password="
                Dim rowID As String
                Dim rowValue As String
                Dim objDS As New DataSet
                Dim myRow As DataRow
                If strLanguage = "" Then
                    strSQL = "SELECT ID, FormObj, English  FROM dbLanguage "
                Else
                    ' The language name becomes a bracketed column name. Brackets are stripped
                    ' from it first so the name cannot end the identifier early; for example,
                    ' Fr]ench becomes [French].
                    strSQL = "SELECT ID, FormObj, English, [" & strLanguage.Replace("[", "").Replace("]", "") & "] FROM dbLanguage "
                End If
                ' The data adapter opens its own connection from the string for Fill and closes it
                ' again afterwards.
                odbList = New OleDb.OleDbDataAdapter(strSQL, strConn)
                odbList.Fill(objDS)

                For r As Integer = 0 To objDS.Tables(0).Rows.Count - 1
                    myRow = objDS.Tables(0).Rows(r)
                    rowID = myRow("ID").ToString
                    If strLanguage = "" Then strLanguage = "English"
                    ' Indexing the row by language name needs the SELECT to have returned that
                    ' column. DataRow column lookup ignores case, so french also finds a French
                    ' column.
                    rowValue = myRow(strLanguage).ToString
                    ' Blank translations fall back row by row, so a partly translated table still
                    ' gives English text for the missing entries instead of empty labels.
                    If Trim(rowValue) = "" Then
                        rowValue = myRow("English").ToString
                    End If
                    ' Hashtable.Add throws on a repeated ID, which sends the whole load to the
                    ' Catch and leaves an empty dictionary.
                    langMainDic.Add(rowID, rowValue)
                Next
                objDS = Nothing
            Catch ex As Exception
                langMainDic = New Hashtable
                MsgBox("Failed to load language text." & vbNewLine & Err.Description, vbCritical)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Send in the ID to get he appropriate language translation of control.
    ''' </summary>
    ''' <param name="inItem">ID of item from the database on the language table</param>
    ''' <param name="indefault">Default value iif not found, and incase of error</param>
    ''' <returns>selection from language dictionary</returns>
    ''' <remarks></remarks>
    Public Function GetLanguageText(inItem As String, indefault As String) As String
        ' If the dictionary was never created, for example when only English was configured,
        ' ContainsKey throws a NullReferenceException. The Catch turns that into indefault too, so
        ' a missing dictionary and a missing key give the same result.
        Try
            If langMainDic.ContainsKey(inItem) Then
                GetLanguageText = langMainDic(inItem).ToString
            Else
                Return indefault
            End If
        Catch ex As Exception
            GetLanguageText = indefault
        End Try
    End Function


    ''' <summary>
    ''' Loads one processing profile, the section named inProfile in iniFile, or in DocuBatch.ini
    ''' beside the executable when iniFile is empty. It fills IRSession, IREmail and PDFSettings,
    ''' builds a fresh structBarcode that replaces DocTypeProps, and edits a working copy that is
    ''' assigned back to OCRSettings at the end. On Error Resume Next covers the whole method. A
    ''' conversion that throws, such as CType of an empty string to Boolean or Integer, skips only
    ''' that statement, and its target keeps its previous value.
    ''' </summary>
    Public Sub OALoadSettings(ByVal inProfile As String, iniFile As String)
        Dim MyOCR As OCRStructure = OCRSettings
        Dim sval As String
        Dim stempProps As New MiningDef
        On Error Resume Next
        If iniFile.Length = 0 Then
            iniFile = Application.StartupPath & "\DocuBatch.ini"
        End If
        ' The SQL server name and password are overwritten only when the General section has a
        ' value.
        sval = GetINISetting(iniFile, "General", "SQLServer")
        If sval <> "" Then IRSession.SQLServer = sval
        sval = GetINISetting(iniFile, "General", "SQLPassword")
        If sval <> "" Then IRSession.SQLPassword = sval
        ' A new structBarcode starts all-default. The assignments below are fallbacks that remain
        ' whenever the later profile read fails; for example, a missing BarcodeConfidence leaves
        ' 75.
        Dim tempbar As New structBarcode
        tempbar.ISNumeric = False
        tempbar.Code39ExpectStartStop = False
        tempbar.ISNumeric = False

        tempbar.Confidencethreshold = 75
        tempbar.TwoPagesExpected = False
        tempbar.RemoveSepPage = False
        tempbar.SplitIfContains = False
        tempbar.SplitOnCommon = False
        tempbar.SplitOnCOntainingString = ""
        tempbar.SplitEveryN = False
        tempbar.SplitCount = 0
        tempbar.CoverPage = False
        tempbar.UseOverSampling = False
        tempbar.MedianFilter = False
        tempbar.LineJump = 1
        tempbar.SkewTolerance = 0
        tempbar.NoiseReduction = 0

        ' Eleven entries, indexes 0 to 10, which covers CreateTextMiningPropsXML's use of entries
        ' 1 to 3.
        stempProps.Fields = New structTextMining(10) {}
        stempProps.BarcodeMining = False
        If stempProps.FileRenameString.ToLower.Contains("%bar") Or stempProps.FolderString.ToLower.Contains("%bar") Then
            stempProps.BarcodeMining = True
        End If
        stempProps.QAConfidence = 60 'move to QA if confidence better
        If stempProps.BackupFolder.Length > 0 Then stempProps.MoveToBackup = True
        stempProps.SampleFile = ""
        stempProps.SearchablePDF = CType(GetINISetting(iniFile, inProfile, "OCRtoPDF"), Boolean)
        ' SplitMode 3 turns on file splitting. SplitMode 2 switches to fixed-size splitting with
        ' PagesPerDoc pages per document. Any other value keeps SplitEveryN False and SplitCount
        ' 1, and a missing key fails to convert, leaving tempSplitmode at 0.
        Dim tempSplitmode As Integer = CType(GetINISetting(iniFile, inProfile, "SplitMode"), Integer)
        If tempSplitmode = 3 Then stempProps.SplitFiles = True Else stempProps.SplitFiles = False

        tempbar.SplitEveryN = False
        tempbar.SplitCount = 1
        If tempSplitmode = 2 Then
            tempbar.SplitEveryN = True
            ' If PagesPerDoc is missing the conversion fails, so SplitCount keeps the 1 set above
            ' while SplitEveryN is already True.
            tempbar.SplitCount = CType(GetINISetting(iniFile, inProfile, "PagesPerDoc"), Integer)

        End If

        IRSession.DateFormat = GetINISetting(iniFile, inProfile, "DateFormat")

        IRSession.SleepWait = CType(GetINISetting(iniFile, inProfile, "SleepWait"), Integer)

        IRSession.RenderDPI = CType(GetINISetting(iniFile, inProfile, "PDFResolution"), Integer)
        IRSession.PDFGreyscale = CType(GetINISetting(iniFile, inProfile, "PDFGreyscale"), Boolean)
        IRSession.PDFSaveIsMono = CType(GetINISetting(iniFile, inProfile, "PDFSaveIsMono"), Boolean)
        IRSession.PDFColor = CType(GetINISetting(iniFile, inProfile, "PDFColor"), Boolean)
        IRSession.AppendToExisting = CType(GetINISetting(iniFile, inProfile, "AppendToExisting"), Boolean)
        IRSession.SequenceFileName = CType(GetINISetting(iniFile, inProfile, "SequenceFileName"), Boolean)
        IRSession.ProcessSubFolders = CType(GetINISetting(iniFile, inProfile, "ProcessSubFolders"), Boolean)
        'Moved to general settings:
        IREmail.SMTPServer = GetINISetting(iniFile, "General", "SMTPMailServer")
        ' Mail settings come from the General section, which every profile shares, not from
        ' inProfile.
        IREmail.From = GetINISetting(iniFile, "General", "MailFrom")
        IREmail.Login = GetINISetting(iniFile, "General", "MailLogon")
        IREmail.Password = GetINISetting(iniFile, "General", "MailPassword")
        IREmail.SupportEmail = GetINISetting(iniFile, "General", "SupportEmail")
        ' MinLength and MaxLength are read twice. The later IsNumeric pass decides the final
        ' values, defaulting to 1 and 255.
        sval = GetINISetting(iniFile, inProfile, "MinLength")
        If sval <> "" Then
            tempbar.MinLength = CType(sval, Integer)
        Else
            tempbar.MinLength = 1
        End If
        sval = GetINISetting(iniFile, inProfile, "MaxLength")
        If sval <> "" Then
            tempbar.MaxLength = CType(sval, Integer)
        Else
            tempbar.MaxLength = 255
        End If


        ' PDF security and bookmark options come straight from the profile. A missing Boolean or
        ' Integer key keeps the value PDFSettings already had, while missing text keys such as
        ' PDFPassword become empty strings.
        PDFSettings.PDFDisallowPrint = CType(GetINISetting(iniFile, inProfile, "PDFDisallowPrint"), Boolean)
        PDFSettings.PDFDisallowCutCopy = CType(GetINISetting(iniFile, inProfile, "PDFDisallowCutCopy"), Boolean)
        PDFSettings.PDFDisallowModify = CType(GetINISetting(iniFile, inProfile, "PDFDisallowModify"), Boolean)
        PDFSettings.PDFEncrypt = CType(GetINISetting(iniFile, inProfile, "PDFEncrypt"), Boolean)
        PDFSettings.PDFEncryptType = CType(GetINISetting(iniFile, inProfile, "PDFEncryptType"), Integer)
        PDFSettings.PDFLinearize = CType(GetINISetting(iniFile, inProfile, "PDFLinearize"), Boolean)
        PDFSettings.PDFPassword = GetINISetting(iniFile, inProfile, "PDFPassword")
        PDFSettings.PDFUserPassword = GetINISetting(iniFile, inProfile, "UserPassword")
        PDFSettings.PDFBookMarkPages = CType(GetINISetting(iniFile, inProfile, "PDFBookMarkPages"), Boolean)
        PDFSettings.PDFBookMarkSplits = CType(GetINISetting(iniFile, inProfile, "PDFBookMarkSplits"), Boolean)
        PDFSettings.PDFBookMarkPattern = GetINISetting(iniFile, inProfile, "PDFBookMarkPattern")
        PDFSettings.SavetoPDFHeader = CType(GetINISetting(iniFile, inProfile, "SavetoPDFHeader"), Boolean)
        'maintain mutual exclusivity
        If IRSession.AppendToExisting And IRSession.SequenceFileName Then
            ' This branch runs only when both options are True. Appending wins and sequencing is
            ' switched off, so this loader never leaves both on.
            IRSession.AppendToExisting = True
            IRSession.SequenceFileName = False
        End If


        ' An empty OCRMode becomes lowercase tesseract here, while LoadAppSettings produces
        ' Tesseract with a capital T for the same case.
        MyOCR.OCRMode = GetINISetting(iniFile, inProfile, "OCRMode")
        If MyOCR.OCRMode = "" Then MyOCR.OCRMode = "tesseract"
        MyOCR.OCRFast = CType(GetINISetting(iniFile, inProfile, "OCRFast"), Boolean)
        MyOCR.OCRThickenCharacters = CType(GetINISetting(iniFile, inProfile, "OCRThicken"), Boolean)
        MyOCR.OCRSmooth = CType(GetINISetting(iniFile, inProfile, "OCRSmooth"), Boolean)
        MyOCR.OCRAdaptiveThreshold = CType(GetINISetting(iniFile, inProfile, "Threshold"), Boolean)
        MyOCR.OCRRemoveGridLines = CType(GetINISetting(iniFile, inProfile, "OCRGridLines"), Boolean)
        MyOCR.OCRRemGarbage = CType(GetINISetting(iniFile, inProfile, "OCRRemoveGarbage"), Boolean)
        MyOCR.OCRRemUnderlines = CType(GetINISetting(iniFile, inProfile, "OCRRemoveUnderlines"), Boolean)
        MyOCR.OCRDespeckle = CType(GetINISetting(iniFile, inProfile, "OCRRemoveSpeckles"), Boolean)
        MyOCR.OCRisUpper = CType(GetINISetting(iniFile, inProfile, "OCRisUpper"), Boolean)
        MyOCR.OCRisLower = CType(GetINISetting(iniFile, inProfile, "OCRislower"), Boolean)
        MyOCR.OCRisNumeric = CType(GetINISetting(iniFile, inProfile, "OCRisnumeric"), Boolean)
        MyOCR.OCRisOthers = CType(GetINISetting(iniFile, inProfile, "OCRisOthers"), Boolean)
        MyOCR.OCRSpecialChars = GetINISetting(iniFile, inProfile, "OCRSpecialChars")
        MyOCR.OCRSpecialNumericChars = GetINISetting(iniFile, inProfile, "OCRSpecialNumericChars")


        ' Missing numeric or Boolean OCR keys keep their earlier values, because MyOCR started
        ' from OCRSettings, while text keys such as OCRLocation become empty.
        MyOCR.OCRMinWidth = CType(GetINISetting(iniFile, inProfile, "OCRMinWidth"), Integer)
        MyOCR.OCRMinHeight = CType(GetINISetting(iniFile, inProfile, "OCRMinHeight"), Integer)
        MyOCR.OCRMaxWidth = CType(GetINISetting(iniFile, inProfile, "OCRMaxWidth"), Integer)
        MyOCR.OCRMaxHeight = CType(GetINISetting(iniFile, inProfile, "OCRMaxHeight"), Integer)
        MyOCR.OCRLocation = GetINISetting(iniFile, inProfile, "OCRLocation")
        MyOCR.OCRThreaded = CType(GetINISetting(iniFile, inProfile, "OCRThreaded"), Boolean)
        tempbar.TwoPagesExpected = False
        tempbar.Type = CType(GetINISetting(iniFile, inProfile, "BarcodeType"), Long)
        tempbar.Code39ExpectStartStop = CType(GetINISetting(iniFile, inProfile, "Code39ExpectStartStop"), Boolean)
        sval = GetINISetting(iniFile, inProfile, "BarcodeIsNumeric")
        ' Only the exact strings 1 and True enable numeric-only barcodes; lowercase true or yes
        ' leaves it False.
        If sval = "1" Or sval = "True" Then
            tempbar.ISNumeric = True
        Else
            tempbar.ISNumeric = False
        End If
        tempbar.ExtendedCode39 = CType(GetINISetting(iniFile, inProfile, "ExtendedCode39"), Boolean)
        ' The profile key begins with a digit, 2DBarcodeType, and the Long result is narrowed into
        ' the Integer TwoDType field.
        tempbar.TwoDType = CType(GetINISetting(iniFile, inProfile, "2DBarcodeType"), Long)
        tempbar.IgnoreCODE39FTPUploads = CType(GetINISetting(iniFile, inProfile, "IgnoreCODE39FTP"), Boolean)
        ' If BarcodeConfidence is missing the conversion fails, and the fallback of 75 set above
        ' remains.
        tempbar.Confidencethreshold = CType(GetINISetting(iniFile, inProfile, "BarcodeConfidence"), Integer)
        tempbar.ReadAllPages = CType(GetINISetting(iniFile, inProfile, "ReadAllPages"), Boolean)
        tempbar.LineJump = CType(GetINISetting(iniFile, inProfile, "LineJump"), Integer)
        tempbar.SkewTolerance = CType(GetINISetting(iniFile, inProfile, "SkewTolerance"), Integer)
        tempbar.NoiseReduction = CType(GetINISetting(iniFile, inProfile, "NoiseReduction"), Integer)
        tempbar.UseOverSampling = CType(GetINISetting(iniFile, inProfile, "UseOversampling"), Boolean)
        tempbar.MedianFilter = CType(GetINISetting(iniFile, inProfile, "MedianFilter"), Boolean)
        tempbar.SavetoCSV = CType(GetINISetting(iniFile, inProfile, "SavetoCSV"), Boolean)
        tempbar.BarDelimiter = GetINISetting(iniFile, inProfile, "CSVDelimiter")
        tempbar.UseChecksum = CType(GetINISetting(iniFile, inProfile, "UseChecksum"), Boolean)
        tempbar.FindMultiple = CType(GetINISetting(iniFile, inProfile, "MultipleBarcodes"), Boolean)
        tempbar.CoverPage = CType(GetINISetting(iniFile, inProfile, "DuplicateCoverPage"), Boolean)
        tempbar.CoverPageBarcodeCount = CType(GetINISetting(iniFile, inProfile, "ExpectedBarcodes"), Integer)
        tempbar.TwoPagesExpected = CType(GetINISetting(iniFile, inProfile, "TwoPagesExpected"), Boolean)
        tempbar.SearchOrder = CType(GetINISetting(iniFile, inProfile, "BarcodeSearchOrder"), Integer)
        tempbar.SaveSepPagesSeparately = CType(GetINISetting(iniFile, inProfile, "SaveSepPages"), Boolean)
        tempbar.RemoveSepPage = CType(GetINISetting(iniFile, inProfile, "RemoveSeparationSheets"), Boolean)
        sval = GetINISetting(iniFile, inProfile, "MinLength")
        If IsNumeric(sval) Then
            tempbar.MinLength = CType(sval, Integer)
        Else
            tempbar.MinLength = 1    'default
        End If
        sval = GetINISetting(iniFile, inProfile, "MaxLength")
        If IsNumeric(sval) Then
            tempbar.MaxLength = CType(sval, Integer)
        Else
            tempbar.MaxLength = 255 'default
        End If

        tempbar.SplitIfContains = CType(GetINISetting(iniFile, inProfile, "OnlySplitBCContains"), Boolean)
        tempbar.SplitOnCOntainingString = GetINISetting(iniFile, inProfile, "BCContainsText")
        ' Only text equal to true after lowercasing enables SplitOnCommon and BookmarkSplits; 1 or
        ' yes does not.
        If LCase(GetINISetting(iniFile, inProfile, "SplitOnCommon")) = "true" Then
            tempbar.SplitOnCommon = True
        Else
            tempbar.SplitOnCommon = False
        End If

        If LCase(GetINISetting(iniFile, inProfile, "BookmarkSplits")) = "true" Then
            tempbar.BookmarkSplits = True
        Else
            tempbar.BookmarkSplits = False
        End If

        ' LoggingLevel falls back to 0 when missing or non-numeric, replacing whatever level
        ' IRSession held.
        sval = GetINISetting(iniFile, inProfile, "LoggingLevel")
        If IsNumeric(sval) Then
            IRSession.loggingLevel = CType(sval, Integer)
        Else
            IRSession.loggingLevel = 0
        End If

        ' The built structures are published only here, at the end. Because errors are skipped
        ' rather than raised, execution always reaches these assignments.
        DocTypeProps = tempbar
        OCRSettings = MyOCR
        Call WriteLOG(vbNewLine & "   LoadSettings Completed " & inProfile, 1)
        Exit Sub
        Err.Clear()
        Resume Next

    End Sub

    ''' <summary>
    ''' Reads in the Section headers in the INI file and puts them in a collection oject
    ''' </summary>
    ''' <param name="filename"></param>
    ''' <returns>Collection of Section header names</returns>
    ''' <remarks></remarks>
    Public Function GetINISectionNames(ByVal filename As String) As StringCollection
        ' The API fills byteBuffer with names separated by single NULs and ends it with a double
        ' NUL. The loop copies bytes into a builder and emits a name at each NUL, ignoring empty
        ' runs. For the bytes A NUL B C NUL NUL and a returned count of 5, the result is A and BC.
        ' ChrW turns each byte into the character with the same code. A file with no sections, or
        ' one that cannot be read, gives an empty collection.
        Dim tempStringCollection As New StringCollection
        ' An upper bound of 32768 gives 32769 bytes, and GetUpperBound passes 32768 as the size.
        ' If the names do not fit, the API truncates the list.
        Dim byteBuffer(32768) As Byte
        Dim ByteReturned As Integer = 0
        ByteReturned = GetPrivateProfileSectionNames(byteBuffer, byteBuffer.GetUpperBound(0), filename)
        If ByteReturned > 0 Then
            Dim sb As New StringBuilder
            For i As Integer = 0 To ByteReturned - 1
                If byteBuffer(i) <> 0 Then
                    ' Build up both null characters in output
                    sb.Append(ChrW(byteBuffer(i)))
                ElseIf sb.Length > 0 Then
                    ' Only add finished subkey.  Ignore 2nd null
                    tempStringCollection.Add(sb.ToString())
                    ' A fresh builder starts each name, so a NUL right after another NUL finds the
                    ' builder empty and adds nothing.
                    sb = New StringBuilder()
                End If
            Next
        End If
        Return tempStringCollection
    End Function

End Module
