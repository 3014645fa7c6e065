' Holds the program's process-wide state and its startup path: flag constants, settings
' structures, public fields shared with the forms, the entry point main, and the INI, XML and
' language helpers that fill that state. main stops when another copy is already running,
' registers the imaging license, reads command-line switches into module and session fields, loads
' the UI language table from the settings database, and then runs MainForm until it closes.
' Settings travel from INI files through GetINISetting, a thin wrapper over the Win32 profile API,
' into structures such as DocTypeProps, MiningProps and OCRSettings; the loaders set defaults
' first and then overwrite them with whatever keys the file holds. SaveBarcodeSettings writes
' DocTypeProps back under the key names LoadProcessingSettings reads, and the XML helpers turn
' barcode and text-mining settings into flat element-per-field strings and back. GetIndexDefault
' expands file, page-count and size tokens in an output template for one file.
Imports System.IO
Imports System.Data.OleDb

''' <summary>
''' Because this is a Module, its fields and methods are shared across the whole process and need no
''' qualification; each Public field below is a single instance that forms and processing code read
''' and change directly, so a value set while loading one profile stays in place until some later
''' code replaces it.
''' </summary>
Module ModuleStartUp
    ''' <summary>
    ''' First flag group: each value is a distinct power of two from 1 to 128, so any set of them
    ''' fits in one Integer without collision, combined with Or and tested with And; for example
    ''' FeatRedaction Or FeatBookmarks gives 33, and 33 And FeatBookmarks is nonzero.
    ''' </summary>
    Public Const FeatRedaction As Integer = 1
    Public Const FeatExtraction As Integer = 2
    Public Const FeatInspect As Integer = 4
    Public Const FeatAuditor As Integer = 8
    Public Const FeatAdvFeatures As Integer = 16
    Public Const FeatBookmarks As Integer = 32
    Public Const FeatDocAssembly As Integer = 64
    Public Const FeatFileSplitting As Integer = 128

    ''' <summary>
    ''' Second flag group reuses the values 1 to 128, so a Feat1 value only means something when
    ''' tested against a mask of its own group; Feat1BatchWatch and FeatRedaction are both 1 and
    ''' cannot be told apart inside one shared Integer.
    ''' </summary>
    Public Const Feat1BatchWatch As Integer = 1
    Public Const Feat1NLP As Integer = 2
    Public Const Feat1CloudServices As Integer = 4
    Public Const Feat1FormManager As Integer = 8
    Public Const Feat1DBSearching As Integer = 16
    Public Const Feat1DBIndexing As Integer = 32
    Public Const Feat1DualThread As Integer = 64
    Public Const Feat1QuadThread As Integer = 128

    ''' <summary>
    ''' Third flag group spans 1 to 32; as with the others, the values are distinct powers of two,
    ''' so FeatureProEdition Or FeatureCloudServices gives 17, and 17 And FeatureIndexing gives 0.
    ''' </summary>
    Public Const FeatureProEdition As Integer = 1
    Public Const FeatureEnterpriseEdition As Integer = 2
    Public Const FeatureIndexing As Integer = 4
    Public Const FeatureFormManager As Integer = 8
    Public Const FeatureCloudServices As Integer = 16
    Public Const FeatureViewOnly As Integer = 32

    Public strOutboundRegex As String
    Public strOutboundOCRChars As String
    Public strOutboundFieldName As String
    Public RunningAsService As Boolean = False
    ''' <summary>
    ''' Set by main to the last command-line argument that contains .ini; it stays Nothing when no
    ''' such argument is given.
    ''' </summary>
    Public CommandLineFile As String
    Public strMsgboxTemp As String
    ''' <summary>
    ''' Path of the settings database, built from ModCCP.App_Path; main replaces it with App_Path
    ''' plus any argument containing .mdb, so such an argument is taken relative to that folder, and
    ''' loadLanguages reads the current value each time it runs.
    ''' </summary>
    Public SettingDatabaseFile As String = ModCCP.App_Path & "EldaDor.mdb"
    ''' <summary>
    ''' Built once from the value SettingDatabaseFile holds when the module initializes, so a later
    ''' change made by main does not flow into this string; loadLanguages builds its own local
    ''' string from the current path instead of using this one.
    ''' </summary>
    Public indexConnString As String = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & SettingDatabaseFile & "; User Id=; Password="
    ''' <summary>
    ''' These three paths sit under the user's My Documents folder; only QCFolder is rewritten at
    ''' run time by the code here, by LoadProcessingSettings when a profile sets Output/QCFolder,
    ''' and SaveBarcodeSettings writes its current value back into the profile.
    ''' </summary>
    Public ProjectFolder As String = FileIO.SpecialDirectories.MyDocuments + "\ComposerPDF"
    Public QCFolder As String = FileIO.SpecialDirectories.MyDocuments + "\EldaDorQC"
    Public BackupFolder As String = FileIO.SpecialDirectories.MyDocuments + "\ComposerBackup"
    ''' <summary>
    ''' VB array bounds are inclusive, so this holds 1001 SplitResults with indexes 0 to 1000.
    ''' </summary>
    Public myDocs(1000) As SplitResults
    Public ActiveFile As FileStructure
    ''' <summary>
    ''' Current text-mining settings: OALoadSettings replaces the whole structure, while
    ''' LoadProcessingSettings writes only the anchor text and rectangle into it, so the other
    ''' fields keep whatever the last full load set.
    ''' </summary>
    Public MiningProps As MiningDef
    ''' <summary>
    ''' Current barcode settings for the active profile: OALoadSettings replaces it whole,
    ''' LoadAppSettings overrides a few PDF and file-naming flags in place, and SaveBarcodeSettings
    ''' writes it out to the profile INI.
    ''' </summary>
    Public DocTypeProps As structBarcode
    ''' <summary>
    ''' Declared with upper bounds 25, 25 and 5, so these arrays hold 26, 26 and 6 entries, indexes
    ''' starting at 0.
    ''' </summary>
    Public MiningPropsArray(25) As MiningDef
    Public ProcessPropsArray(25) As structBarcode
    Public DocTypePropsArray(5) As structBarcode
    Public ScannerProps As ScannerDef
    Public CommProps As CommsDef
    Public ProfileDataSet As DataSet
    Public globalEnhanceProps As EnhancementDef
    Public IndexProps As IndexingDef
    ''' <summary>
    ''' The single main window, handed to Application.Run by main; the message loop, and with it
    ''' main, ends when this form closes.
    ''' </summary>
    Public MainForm As frmMain = New frmMain()
    ''' <summary>
    ''' Holds 26 watch-folder entries, indexes 0 to 25.
    ''' </summary>
    Public MyWatch(25) As WatchFolderSvcOBJ
    Public objIndexAdminDS As DataSet
    Public myPDFHeader As PDFHeaderStruct
    Public Language As DBLanguages
    Public tempIndexMode As String = ""
    Public tempIndexName As String = ""
    Public tempIndexNameReturn As String = ""
    Public tempFieldMode As String = ""
    Public tempFieldName As String = ""
    Public tempFieldMaxOrder As Integer = 0
    Public tempFieldNameReturn As String = ""
    Public mvarExceptionCount As Integer = 0
    Public mvarProcessedCount As Integer = 0
    ''' <summary>
    ''' Filled by loadLanguages with translation text keyed by row ID; it stays Nothing when the
    ''' configured language is English, and GetLanguageText copes with that through its Catch.
    ''' </summary>
    Public langMainDic As System.Collections.Hashtable

    Private license As New QlmLicenseLib.QlmLicense


    ''' <summary>
    ''' Built from the executable's folder; main reads the UI language from it, and the loaders read
    ''' audit, timer, logging and sleep settings from it.
    ''' </summary>
    Public DefaultiniFile As String = Application.StartupPath & "\settings\default.ini"
    Public DefaultbarcodeiniFile As String = Application.StartupPath & "\settings\1dbarcodes.ini"

    ''' <summary>
    ''' ANSI entry point: strings are marshalled as ANSI, and the return value is the number of
    ''' characters copied into lpReturnedString without the terminating null, which GetPPString uses
    ''' to cut its buffer down to the real value.
    ''' </summary>
    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal lSize As Integer, ByVal lpfilename As String) As Integer
    ''' <summary>
    ''' Fills the byte buffer with the file's section names, each ended by a zero byte;
    ''' GetINISectionNames walks the bytes up to the returned count and splits on those zeros.
    ''' </summary>
    Private Declare Function GetPrivateProfileSectionNames Lib "KERNEL32.DLL" Alias "GetPrivateProfileSectionNamesA" (ByVal lpReturnedString() As Byte, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    '       instance  File        section            key            value            file name
    Public Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lplFileName As String) As Integer

    ''' <summary>
    ''' Barcode, splitting, stamping, output and audit options for one profile. As a Structure it is
    ''' a value type, so assigning it to DocTypeProps or passing it ByVal copies every field,
    ''' including the nested enhanceProps, and changes to the copy do not reach the source.
    ''' </summary>
    Public Structure structBarcode
        ''' <summary>
        ''' The brackets let the reserved word Type serve as a field name; ReadBarcodPropsXML fills
        ''' it through CInt and LoadProcessingSettings through CLng, and both fit in a Long.
        ''' </summary>
        Public [Type] As Long
        Public TwoDType As Integer
        Public RejectonMultiples As Boolean
        Public RejectonNone As Boolean
        Public RejectOnNoFirstPageBardcode As Boolean
        Public ReadAllPages As Boolean
        Public SavetoCSV As Boolean
        Public SavetoJPG As Boolean
        Public LineJump As Integer
        Public MedianFilter As Boolean
        Public UseOverSampling As Boolean
        Public NoiseReduction As Integer
        Public SkewTolerance As Integer
        Public BarDelimiter As String
        Public RejectFolder As String
        Public UseChecksum As Boolean
        Public FindMultiple As Boolean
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
        Public SplitOnContainingString As String
        Public Confidencethreshold As Integer
        ''' <summary>
        ''' LoadProcessingSettings defaults this to %bar1 when the profile leaves BookmarkLayout
        ''' empty.
        ''' </summary>
        Public bookmarkLayout As String
        Public SeparatorScript As String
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
        ''' Nested value structure; LoadProcessingSettings fills it from the profile's Enhance
        ''' section and SaveBarcodeSettings writes it back there under mostly matching key names.
        ''' </summary>
        Public enhanceProps As EnhancementDef
        Public RemoveCSVHeader As Boolean
        Public SaveCSVFrequency As Integer
        ''' <summary>
        ''' Kept as one pipe-separated string; LoadProcessingSettings starts it at 1|0|0|0|0 and
        ''' only replaces it when the profile's ZoneOCR section holds a non-empty value.
        ''' </summary>
        Public MandatoryZones As String
        Public CloudSourceSelected As Boolean
        Public CloudDestSelected As Boolean
        Public RegexPattern As String
        Public AppendToExisting As Boolean
        Public SequenceFileName As Boolean
        Public PDFSaveIsMono As Boolean
        Public PDFColor As Boolean
        Public PDFGreyscale As Boolean
        Public AuditInfractions As Boolean
        Public AuditDetails As Boolean
        Public AuditReleasetoQC As Boolean
    End Structure

    ''' <summary>
    ''' One text-mining field definition; CreateTextMiningPropsXML writes its Name, zoneLocation and
    ''' RegexRule for entries 1 to 3 of MiningDef.Fields.
    ''' </summary>
    Public Structure structTextMining
        Public RegexRule As String
        Public zoneLocation As String
        Public Name As String
        Public Page As Integer
        Public OCRRegion As String
        Public ocrChars As String
    End Structure

    ''' <summary>
    ''' One watched-folder entry; MyWatch holds 26 of them.
    ''' </summary>
    Public Structure WatchFolderSvcOBJ
        Public Folder As String
        Public Profile As String
        Public Output As String
        Public Backup As String
        Public CanWatchFolder As Boolean
    End Structure

    ''' <summary>
    ''' Text-mining and output settings for a profile; OALoadSettings fills the folder, naming,
    ''' split and PDF flags from the INI, and LoadProcessingSettings adds the anchor values.
    ''' </summary>
    Public Structure MiningDef
        Public SourceFolder As String
        Public DestinationFolder As String
        Public FileRenameString As String
        Public BackupFolder As String
        Public FolderString As String
        Public SaveToDITClouds As Boolean
        Public TextMining As Boolean
        Public BarcodeMining As Boolean
        Public SplitFiles As Boolean
        Public SampleFile As String
        Public SearchablePDF As Boolean
        Public DocumentType As String
        Public SaveXML As Boolean
        Public SaveCSV As Boolean
        Public QAConfidence As Integer
        Public SplitCount As Integer
        Public WorkflowName As String
        Public MoveToBackup As Boolean
        Public RejectOnQAIssues As Boolean
        ''' <summary>
        ''' The structure does not allocate this array; CreateTextMiningPropsXML reads indexes 1 to
        ''' 3, so it must hold at least four entries before that call, or the call throws to its
        ''' caller.
        ''' </summary>
        Public Fields() As structTextMining
        Public WatchDITC As Boolean
        Public emailFile As Boolean
        Public HasAnchorString As Boolean
        Public AnchorString As String
        Public AnchorLeft As Integer
        Public AnchorTop As Integer
        ''' <summary>
        ''' Filled by LoadProcessingSettings from the colon-separated AnchorWord value and written
        ''' back in the same order by SaveBarcodeSettings: X, Y, Width, Height.
        ''' </summary>
        Public AnchorROI As Rectangle
    End Structure

    ''' <summary>
    ''' Image clean-up options carried inside structBarcode.enhanceProps; LoadProcessingSettings
    ''' gives numeric fallbacks of 100, 50 and 3 to the threshold, sensitivity and smoothing kernel
    ''' when those keys are not numeric.
    ''' </summary>
    Public Structure EnhancementDef
        Public RemoveSpeckles As Boolean
        Public RemoveBlankPages As Boolean
        Public AutoRotate As Boolean
        Public BlankPageSize As Single
        Public BlankRatio As Integer
        Public Rotation As Integer
        Public AdvThreshold As Integer
        Public AdvSensitivity As Integer
        Public AdvSmoothKernel As Integer
        Public PerformAdaptiveBinarization As Boolean
        Public Thresholdmode As Integer
        Public ditheroutput As Boolean
        Public AutoInvert As Boolean
        Public RemovePunchholes As Boolean
        Public StraightenPage As Boolean
        Public DespeckleStrength As Integer
        Public SimpleThresholding As Boolean
        Public AutoCrop As Boolean
        Public ZoneThickenCharacters As Boolean
        Public ZoneSmoothEdges As Boolean
        Public ZoneRemoveLines As Boolean
        Public ZoneRemoveSpeckles As Boolean
        Public zoneRemoveSpaces As Boolean
    End Structure

    ''' <summary>
    ''' Looks up processes by this process's own name; the current process is always in that list,
    ''' so a count above 1 means another copy is running. A lone copy gives Length 1 and False, a
    ''' second copy sees 2 and returns True.
    ''' </summary>
    Private Function checkExistProcess() As Boolean
        Dim myProcess As Process = Process.GetCurrentProcess
        Dim processDIT As String = myProcess.ProcessName

        If Process.GetProcessesByName(processDIT).Length > 1 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Entry point. The order matters: the duplicate-process check runs before anything is loaded,
    ''' the imaging license is registered before the form can use the library, and the arguments are
    ''' read before the language table and form so that a .mdb argument decides which database
    ''' loadLanguages opens.
    ''' </summary>
    Public Sub main(ByVal sArgs() As String)
        RunningAsService = True
        ' MsgBox blocks until dismissed, then main returns without running the form, which ends
        ' the process.
        If checkExistProcess() Then MsgBox("An existing process is running, please close it first") : Return
        WriteLog("Main start at " + Now.ToShortTimeString, 1)
        LoadGDLicense()
        ' Cleared before the argument scan so that only a D0CSITC argument in this run can turn it
        ' on.
        IRSession.watchDITC = False

        Dim firstArg As String = ""
        If sArgs.Length = 0 Then
        Else
            Dim i As Integer = 0
            ' Each argument is checked against every switch, so one argument can set several
            ' fields, and when two arguments contain .ini the later one wins. For the arguments
            ' RUN$ERVICE and jobs.ini, RunningAsService is True and CommandLineFile becomes
            ' jobs.ini.
            Do While (i < sArgs.Length)
                firstArg = sArgs(i)
                i = (i + 1)
                ' RUN$ERVICE is matched case-sensitively, while D0CSITC is matched after
                ' upper-casing, so d0csitc also counts; .ini and .mdb are matched case-sensitively
                ' too, so JOBS.INI is not taken as the command-line file.
                If firstArg.Contains("RUN$ERVICE") Then RunningAsService = True
                If (firstArg.ToUpper.Contains("D0CSITC")) Then RunningAsService = True : IRSession.watchDITC = True
                If firstArg.Contains(".ini") Then CommandLineFile = firstArg
                ' The argument is appended to App_Path as given, so it names a file relative to
                ' that folder; passing data.mdb makes loadLanguages open App_Path followed by
                ' data.mdb.
                If firstArg.Contains(".mdb") Then SettingDatabaseFile = ModCCP.App_Path & firstArg
            Loop

        End If
        ' Any exception escaping loadLanguages or the form's message loop is shown in a message
        ' box, after which main returns and the process ends.
        Try
            loadLanguages(DefaultiniFile)
            Application.Run(MainForm)
        Catch ex As System.Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Registers the GdPicture key once at startup; main calls this before Application.Run so
    ''' imaging calls made by the form find the library already licensed.
    ''' </summary>
    Public Sub LoadGDLicense()
        Dim gdPictureLicenseManager As New GdPicture14.LicenseManager
        WriteLog("LoadPDFImagingLicense", 1)
        gdPictureLicenseManager.RegisterKEY("YOUR-GDPICTURE-LICENSE-KEY")

    End Sub

    ''' <summary>
    ''' Serializes part of structBarcode into one BarcodeSettings root with one child element per
    ''' setting. Values become text through implicit conversion, Booleans as True or False and
    ''' numbers as decimal digits, so ISNumeric False and MinLength 3 give
    ''' &lt;BarcodeIsNumeric&gt;False&lt;/BarcodeIsNumeric&gt; and
    ''' &lt;MinLength&gt;3&lt;/MinLength&gt;. Fields not written here, such as the stamp, audit and
    ''' PDF options, come back as defaults when ReadBarcodPropsXML parses the result.
    ''' </summary>
    Public Function CreateBarcodPropsXML(ByVal inbarProps As structBarcode) As String
        Dim xmlDoc As New Xml.XmlDocument
        Dim xmlBarcodeProps As Xml.XmlElement = xmlDoc.CreateElement("BarcodeSettings")
        Dim xmlBarcodeIsNumeric As Xml.XmlElement
        Dim xmlBookmarkLayout As Xml.XmlElement
        Dim xmlSplitOnCommon As Xml.XmlElement
        Dim xmlConfidenceThreshold As Xml.XmlElement
        Dim xmlOnlySplitBCContains As Xml.XmlElement
        Dim xmlBarcodeSearchOrder As Xml.XmlElement
        Dim xmlBarcodeType As Xml.XmlElement
        Dim xmlRemoveSeparationSheets As Xml.XmlElement
        Dim xmlCode39ExpectStartStop As Xml.XmlElement
        Dim xmlExtendedCode39 As Xml.XmlElement
        Dim xmlUseChecksum As Xml.XmlElement
        Dim xmlMinLength As Xml.XmlElement
        Dim xmlMaxLength As Xml.XmlElement
        Dim xmlLineJump As Xml.XmlElement
        Dim xmlSkewTolerance As Xml.XmlElement
        Dim xmlNoiseReduction As Xml.XmlElement
        Dim xmlUseOverSampling As Xml.XmlElement
        Dim xmlMedianFilter As Xml.XmlElement
        Dim xmlCoverPage As Xml.XmlElement
        Dim xmlTwoPagesExpected As Xml.XmlElement
        Dim xmlBookmarkSplits As Xml.XmlElement

        ' The root goes into the document first; each child is then appended to that root element,
        ' so the order of the calls below is the element order in the output.
        xmlDoc.AppendChild(xmlBarcodeProps)

        xmlBarcodeIsNumeric = xmlDoc.CreateElement("BarcodeIsNumeric")
        xmlBarcodeIsNumeric.InnerText = inbarProps.ISNumeric
        xmlBarcodeProps.AppendChild(xmlBarcodeIsNumeric)

        xmlBookmarkLayout = xmlDoc.CreateElement("BookmarkLayout")
        xmlBookmarkLayout.InnerText = inbarProps.bookmarkLayout
        xmlBarcodeProps.AppendChild(xmlBookmarkLayout)

        xmlSplitOnCommon = xmlDoc.CreateElement("SplitOnCommon")
        xmlSplitOnCommon.InnerText = inbarProps.SplitOnCommon
        xmlBarcodeProps.AppendChild(xmlSplitOnCommon)

        xmlConfidenceThreshold = xmlDoc.CreateElement("ConfidenceThreshold")
        xmlConfidenceThreshold.InnerText = inbarProps.Confidencethreshold
        xmlBarcodeProps.AppendChild(xmlConfidenceThreshold)

        xmlOnlySplitBCContains = xmlDoc.CreateElement("OnlySplitBCContains")
        xmlOnlySplitBCContains.InnerText = inbarProps.SplitIfContains
        xmlBarcodeProps.AppendChild(xmlOnlySplitBCContains)

        xmlBarcodeSearchOrder = xmlDoc.CreateElement("BarcodeSearchOrder")
        xmlBarcodeSearchOrder.InnerText = inbarProps.SearchOrder
        xmlBarcodeProps.AppendChild(xmlBarcodeSearchOrder)

        xmlBarcodeType = xmlDoc.CreateElement("BarcodeType")
        xmlBarcodeType.InnerText = inbarProps.Type
        xmlBarcodeProps.AppendChild(xmlBarcodeType)

        xmlRemoveSeparationSheets = xmlDoc.CreateElement("RemoveSeparationSheets")
        xmlRemoveSeparationSheets.InnerText = inbarProps.RemoveSepPage
        xmlBarcodeProps.AppendChild(xmlRemoveSeparationSheets)

        xmlCode39ExpectStartStop = xmlDoc.CreateElement("Code39ExpectStartStop")
        xmlCode39ExpectStartStop.InnerText = inbarProps.Code39ExpectStartStop
        xmlBarcodeProps.AppendChild(xmlCode39ExpectStartStop)

        xmlExtendedCode39 = xmlDoc.CreateElement("ExtendedCode39")
        xmlExtendedCode39.InnerText = inbarProps.ExtendedCode39
        xmlBarcodeProps.AppendChild(xmlExtendedCode39)

        xmlUseChecksum = xmlDoc.CreateElement("UseChecksum")
        xmlUseChecksum.InnerText = inbarProps.UseChecksum
        xmlBarcodeProps.AppendChild(xmlUseChecksum)

        xmlMinLength = xmlDoc.CreateElement("MinLength")
        xmlMinLength.InnerText = inbarProps.MinLength
        xmlBarcodeProps.AppendChild(xmlMinLength)

        xmlMaxLength = xmlDoc.CreateElement("MaxLength")
        xmlMaxLength.InnerText = inbarProps.MaxLength
        xmlBarcodeProps.AppendChild(xmlMaxLength)

        xmlLineJump = xmlDoc.CreateElement("LineJump")
        xmlLineJump.InnerText = inbarProps.LineJump
        xmlBarcodeProps.AppendChild(xmlLineJump)

        xmlLineJump = xmlDoc.CreateElement("LineJump")
        xmlLineJump.InnerText = inbarProps.LineJump
        xmlBarcodeProps.AppendChild(xmlLineJump)

        xmlSkewTolerance = xmlDoc.CreateElement("SkewTolerance")
        xmlSkewTolerance.InnerText = inbarProps.SkewTolerance
        xmlBarcodeProps.AppendChild(xmlSkewTolerance)

        xmlNoiseReduction = xmlDoc.CreateElement("NoiseReduction")
        xmlNoiseReduction.InnerText = inbarProps.NoiseReduction
        xmlBarcodeProps.AppendChild(xmlNoiseReduction)

        xmlUseOverSampling = xmlDoc.CreateElement("UseOverSampling")
        xmlUseOverSampling.InnerText = inbarProps.UseOverSampling
        xmlBarcodeProps.AppendChild(xmlUseOverSampling)

        xmlMedianFilter = xmlDoc.CreateElement("MedianFilter")
        xmlMedianFilter.InnerText = inbarProps.MedianFilter
        xmlBarcodeProps.AppendChild(xmlMedianFilter)

        xmlCoverPage = xmlDoc.CreateElement("CoverPage")
        xmlCoverPage.InnerText = inbarProps.CoverPage
        xmlBarcodeProps.AppendChild(xmlCoverPage)

        xmlTwoPagesExpected = xmlDoc.CreateElement("TwoPagesExpected")
        xmlTwoPagesExpected.InnerText = inbarProps.TwoPagesExpected
        xmlBarcodeProps.AppendChild(xmlTwoPagesExpected)

        xmlBookmarkSplits = xmlDoc.CreateElement("BookmarkSplits")
        xmlBookmarkSplits.InnerText = inbarProps.BookmarkSplits
        xmlBarcodeProps.AppendChild(xmlBookmarkSplits)


        ' OuterXml returns the markup as one string with no XML declaration, since none was added,
        ' which keeps the root as the document's first child for ReadBarcodPropsXML.
        Return xmlDoc.OuterXml
    End Function

    ''' <summary>
    ''' Writes Fields 1 to 3 as interleaved numbered elements, Name1, Location1, Regex1, Name2 and
    ''' so on, followed by the confidence, folders, sample file and naming strings. Index 0 of
    ''' Fields is never written, and there is no Catch, so a missing or short Fields array throws to
    ''' the caller.
    ''' </summary>
    Public Function CreateTextMiningPropsXML(ByVal inProps As MiningDef) As String
        Dim xmlDoc As New Xml.XmlDocument
        Dim xmlTextMiningProps As Xml.XmlElement = xmlDoc.CreateElement("TextMiningSettings")

        xmlDoc.AppendChild(xmlTextMiningProps)

        For i = 1 To 3
            Dim xmlName As Xml.XmlElement = xmlDoc.CreateElement("Name" & i.ToString)
            ' Element names are built from the loop counter, so entry 2 produces Name2, Location2
            ' and Regex2.
            xmlName.InnerText = inProps.Fields(i).Name
            xmlTextMiningProps.AppendChild(xmlName)

            Dim xmlLocation As Xml.XmlElement = xmlDoc.CreateElement("Location" & i.ToString)
            xmlLocation.InnerText = inProps.Fields(i).zoneLocation
            xmlTextMiningProps.AppendChild(xmlLocation)

            Dim xmlRegex As Xml.XmlElement = xmlDoc.CreateElement("Regex" & i.ToString)
            xmlRegex.InnerText = inProps.Fields(i).RegexRule
            xmlTextMiningProps.AppendChild(xmlRegex)
        Next

        ' QAConfidence is an Integer converted implicitly to its decimal text, for example 60.
        Dim XmlConfidence As Xml.XmlElement = xmlDoc.CreateElement("Confidence")
        XmlConfidence.InnerText = inProps.QAConfidence
        xmlTextMiningProps.AppendChild(XmlConfidence)

        Dim xmlDestFold As Xml.XmlElement = xmlDoc.CreateElement("DestFolder")
        xmlDestFold.InnerText = inProps.DestinationFolder
        xmlTextMiningProps.AppendChild(xmlDestFold)

        Dim xmlSourceFold As Xml.XmlElement = xmlDoc.CreateElement("SourceFolder")
        xmlSourceFold.InnerText = inProps.SourceFolder
        xmlTextMiningProps.AppendChild(xmlSourceFold)

        Dim xmlSampleFile As Xml.XmlElement = xmlDoc.CreateElement("SampleFile")
        xmlSampleFile.InnerText = inProps.SampleFile
        xmlTextMiningProps.AppendChild(xmlSampleFile)

        Dim xmlFileRenameString As Xml.XmlElement = xmlDoc.CreateElement("FileRenameString")
        xmlFileRenameString.InnerText = inProps.FileRenameString
        xmlTextMiningProps.AppendChild(xmlFileRenameString)

        Dim xmlFolderString As Xml.XmlElement = xmlDoc.CreateElement("FolderString")
        xmlFolderString.InnerText = inProps.FolderString
        xmlTextMiningProps.AppendChild(xmlFolderString)


        Return xmlDoc.OuterXml
    End Function

    ''' <summary>
    ''' Parses a BarcodeSettings string back into a fresh structBarcode. It walks the root's child
    ''' elements and matches each name in a Select Case; unknown names are skipped, and fields with
    ''' no matching element keep their defaults of False, 0 or Nothing. Values convert implicitly,
    ''' True or False text to Boolean and digit text to Integer.
    ''' </summary>
    Public Function ReadBarcodPropsXML(ByVal inString As String) As structBarcode
        Try
            Dim tempStruc As New structBarcode
            Dim xmlDoc As New Xml.XmlDocument
            xmlDoc.LoadXml(inString)
            Dim xmlAll As Xml.XmlNodeList
            Dim xmlFirstChild As Xml.XmlElement
            Dim strValue As String
            Dim xmlproperty As Xml.XmlElement
            Dim item As Xml.XmlElement
            Dim Key As String
            Dim strBoolProp As String

            ' The root is taken as the document's first child; a declaration or comment ahead of
            ' it would not convert to XmlElement and would send the parse to the Catch.
            xmlproperty = xmlDoc.FirstChild

            ' For Each over an XmlElement enumerates its child nodes, each converted to
            ' XmlElement; a text or comment child fails that conversion and the whole parse
            ' returns the default structure.
            For Each item In xmlproperty
                strValue = item.InnerText
                Key = item.Name
                Select Case Key
                    Case "BarcodeIsNumeric"
                        tempStruc.ISNumeric = (strValue)
                    Case "SplitOnCommon"
                        tempStruc.SplitOnCommon = (strValue)
                    Case "BookmarkSplits"
                        tempStruc.BookmarkSplits = (strValue)
                    Case "RemoveSeparationSheets"
                        tempStruc.RemoveSepPage = (strValue)
                    Case "Code39ExpectStartStop"
                        tempStruc.Code39ExpectStartStop = (strValue)
                    Case "OnlySplitBCContains"
                        tempStruc.SplitIfContains = (strValue)
                    Case "ExtendedCode39"
                        tempStruc.ExtendedCode39 = (strValue)
                    Case "MedianFilter"
                        tempStruc.MedianFilter = (strValue)
                    Case "BookmarkLayout"
                        tempStruc.bookmarkLayout = (strValue)
                    Case "ConfidenceThreshold"
                        tempStruc.Confidencethreshold = (strValue)
                    Case "BarcodeSearchOrder"
                        tempStruc.SearchOrder = (strValue)
                    Case "BarcodeType"
                        ' BarcodeType text is converted with CInt, so a value with a fraction is
                        ' rounded and one outside the Integer range throws into the Catch.
                        tempStruc.Type = CInt(strValue)
                    Case "MinLength"
                        tempStruc.MinLength = (strValue)
                    Case "MaxLength"
                        tempStruc.MaxLength = (strValue)
                    Case "LineJump"
                        tempStruc.LineJump = (strValue)
                    Case "SkewTolerance"
                        tempStruc.SkewTolerance = (strValue)
                    Case "NoiseReduction"
                        tempStruc.NoiseReduction = (strValue)
                    Case "UseOverSampling"
                        tempStruc.UseOverSampling = (strValue)
                    Case "UseChecksum"
                        tempStruc.UseChecksum = (strValue)
                    Case "CoverPage"
                        tempStruc.CoverPage = (strValue)
                    Case "TwoPagesExpected"
                        tempStruc.TwoPagesExpected = (strValue)
                End Select
            Next
            ' Only reached when every element converted; a single bad value such as MinLength=abc
            ' makes the Catch discard everything parsed so far.
            Return tempStruc
        Catch ex As Exception
            ' Returning Nothing from a function typed as a Structure gives a default-valued
            ' structBarcode, with all fields False, 0 or Nothing, rather than a null reference.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The save itself is delegated to DBUpdateDocTypeProps with the profile name and both settings
    ''' structures; the Boolean this function returns is False on every path, whatever that call
    ''' does.
    ''' </summary>
    Public Function SaveXMLSettings(ByVal ProfileName As String, ByVal intextprops As MiningDef, ByVal inbarProps As structBarcode) As Boolean
        DBUpdateDocTypeProps(ProfileName, intextprops, inbarProps)
        Dim instring As String = "<BarcodeSettings><BarcodeIsNumeric>False</BarcodeIsNumeric><BookmarkLayout>%bar1</BookmarkLayout><SplitOnCommon>False</SplitOnCommon><Confidence>0</Confidence><OnlySplitBCContains>False</OnlySplitBCContains><BarcodeSearchOrder>0</BarcodeSearchOrder><BarcodeType>661</BarcodeType><RemoveSeparationSheets>True</RemoveSeparationSheets><Code39ExpectStartStop>True</Code39ExpectStartStop><ExtendedCode39>True</ExtendedCode39><UseChecksum>False</UseChecksum><MinLength>3</MinLength><MaxLength>250</MaxLength><LineJump>2</LineJump><SkewTolerance>2</SkewTolerance><NoiseReduction>0</NoiseReduction><UseOverSampling>True</UseOverSampling><MedianFilter>False</MedianFilter></BarcodeSettings>"
        Dim newbarcodeStruc As structBarcode = ReadBarcodPropsXML(instring)
        Return False
    End Function

    ''' <summary>
    ''' Reads the UI language name from the General section of strIniFile and, unless it is English,
    ''' loads every row of the dbLanguage table into langMainDic keyed by ID with that language's
    ''' column as the value. A row whose cell for that language is blank falls back to its English
    ''' cell, so a partly translated language still gives text for every ID.
    ''' </summary>
    Public Sub loadLanguages(ByVal strIniFile As String)

        IRSession.Language = GetINISetting(strIniFile, "General", "Language")
        ' A blank or whitespace-only language name is treated as English.
        If Trim(IRSession.Language) = "" Then IRSession.Language = "English"
        ' LCase makes the test case-insensitive, so ENGLISH or English also return here, before
        ' langMainDic is created.
        If LCase(IRSession.Language) = "english" Then Exit Sub

        ' Created outside the Try so the table exists even if the query below fails; the Catch
        ' replaces it again with an empty one.
        langMainDic = New System.Collections.Hashtable
        Dim ID As String
        Dim strTexts As String

        Try
            Dim temp As String = IRSession.Language
            Dim strQuery As String
            Dim tDS As New DataSet
            Dim tDB As OleDbDataAdapter
            ' This local string hides the module's indexConnString and is built from the current
            ' SettingDatabaseFile, so a .mdb argument passed to main takes effect here.
            Dim indexConnString As String = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & SettingDatabaseFile & "; User Id=; Password="

            If temp = "" Then
                strQuery = "SELECT ID, FormObj, English  FROM dbLanguage "
            Else
                ' The language name is used as a column identifier: it is wrapped in brackets and
                ' any ] inside it is doubled, so a name such as Brazilian Portuguese selects the
                ' column [Brazilian Portuguese].
                strQuery = "SELECT ID, FormObj, English, [" & Replace(temp, "]", "]]") & "] FROM dbLanguage "
            End If
            tDB = New OleDbDataAdapter(strQuery, indexConnString)
            ' The adapter opens and closes the connection itself around Fill; a missing database
            ' or a language column that does not exist in dbLanguage throws here into the Catch.
            tDB.Fill(tDS)

            For i As Integer = 0 To tDS.Tables(0).Rows.Count - 1
                Dim tRow As DataRow = tDS.Tables(0).Rows(i)
                ID = tRow("ID").ToString
                If temp = "" Then temp = "English"
                strTexts = tRow(temp).ToString
                ' Trim means a cell holding only spaces also falls back to the English text.
                If Trim(strTexts) = "" Then strTexts = tRow("English").ToString()

                ' Hashtable.Add throws on a duplicate ID; the Catch then swaps in an empty table,
                ' so one duplicated ID drops every translation and each lookup returns its
                ' default.
                langMainDic.Add(ID, strTexts)
            Next
            tDS = Nothing
        Catch ex As Exception
            ' Throws away any rows added before the failure, so lookups never see a half-filled
            ' table.
            langMainDic = New System.Collections.Hashtable
            MsgBox("Failed to load language text." & vbCrLf & Err.Description, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the translation for inItem, or indefault when there is none. Keys compare with the
    ''' Hashtable's default case-sensitive equality, so inItem must match the ID text exactly. When
    ''' loadLanguages left langMainDic as Nothing for English, ContainsKey throws and the Catch
    ''' returns indefault, so on that path each call returns the caller's own default text.
    ''' </summary>
    Public Function GetLanguageText(ByVal inItem As String, ByVal indefault As String) As String
        Try
            If langMainDic.ContainsKey(inItem) Then
                GetLanguageText = langMainDic.Item(inItem).ToString
            Else
                GetLanguageText = indefault
            End If
        Catch ex As Exception
            GetLanguageText = indefault
        End Try
    End Function

    ''' <summary>
    ''' Reads one profile section of an INI file into module and session state. Results reach other
    ''' code only through MiningProps, DocTypeProps, OCRSettings, IRSession, IREmail and PDFSettings. The local ProfileDataSet
    ''' hides the module-level field of the same name.
    ''' </summary>
    Public Sub OALoadSettings(ByVal inProfile As String, _
                              ByVal iniFile As String)
        Dim inIniFile As String
        Dim tempStr As String

        Dim ProfileDataSet As DataSet
        Dim intempProps As MiningDef
        Dim inBarProps As structBarcode
        Dim inOcrProps As OCRStructure
        Dim tempSplit As Integer
        intempProps = New MiningDef
        ' Starts from the current OCRSettings, so OCR fields not read below keep their existing
        ' values in the result assigned back at the end.
        inOcrProps = OCRSettings

        ' From here a failing statement is skipped and execution moves to the next one. A
        ' conversion that fails, such as an empty INI value assigned to a Boolean or Integer
        ' field, leaves the field as it was, which is why defaults are set before each group of
        ' reads.
        On Error Resume Next
        ' An empty iniFile argument means DocuBatch.ini in the executable's folder.
        If (iniFile.Length = 0) Then
            iniFile = Application.StartupPath + "\" + "DocuBatch.ini"
        End If

        ' The SQL server and password only replace the session values when the General section
        ' holds non-empty text, so a blank key keeps what was there.
        tempStr = GetINISetting(iniFile, "General", "SQLServer")
        If tempStr <> "" Then IRSession.SQLServer = tempStr

        tempStr = GetINISetting(iniFile, "General", "SQLPassword")
        If tempStr <> "" Then IRSession.SQLPassword = tempStr


        ' Defaults for the barcode options. Under Resume Next a missing key that fails to convert
        ' keeps these values: LineJump missing leaves 1, BarcodeConfidence missing leaves 75.
        inBarProps = New structBarcode
        inBarProps.ISNumeric = False
        inBarProps.Code39ExpectStartStop = False
        inBarProps.ISNumeric = False
        inBarProps.Confidencethreshold = 75
        inBarProps.TwoPagesExpected = False
        inBarProps.RemoveSepPage = False
        inBarProps.SplitIfContains = False
        inBarProps.SplitOnCommon = False
        inBarProps.SplitOnContainingString = ""
        inBarProps.RegexPattern = ""
        inBarProps.SplitEveryN = False
        inBarProps.SplitCount = 0
        inBarProps.CoverPage = False

        inBarProps.SearchOrder = 0
        inBarProps.UseOverSampling = False
        inBarProps.MedianFilter = False
        inBarProps.LineJump = 1
        inBarProps.SkewTolerance = 0
        inBarProps.NoiseReduction = 0

        intempProps.SourceFolder = GetINISetting(iniFile, inProfile, "SourceFolder")
        intempProps.DestinationFolder = GetINISetting(iniFile, inProfile, "DestFolder")
        intempProps.BackupFolder = GetINISetting(iniFile, inProfile, "BackupFolder")
        intempProps.FileRenameString = GetINISetting(iniFile, inProfile, "FileRenameString")
        intempProps.FolderString = GetINISetting(iniFile, inProfile, "FolderString")

        intempProps.BarcodeMining = False
        ' Barcode mining is switched on when either template contains %bar in any case; a rename
        ' string of Inv_%BAR1 gives True.
        If (intempProps.FileRenameString.ToLower.Contains("%bar") Or intempProps.FolderString.ToLower.Contains("%bar")) Then intempProps.BarcodeMining = True

        intempProps.QAConfidence = 60
        ' MoveToBackup is only ever set True here; a blank BackupFolder leaves the False it
        ' started with in the new structure.
        If intempProps.BackupFolder.Length > 0 Then intempProps.MoveToBackup = True
        intempProps.SampleFile = ""
        ' Assigning INI text to a Boolean uses VB conversion, so OCRtoPDF=True or 1 gives True, 0
        ' gives False, and a blank value fails and leaves False.
        intempProps.SearchablePDF = GetINISetting(iniFile, inProfile, "OCRtoPDF")
        tempSplit = GetINISetting(iniFile, inProfile, "SplitMode")

        ' SplitMode 3 alone enables file splitting. A blank or non-numeric SplitMode fails to
        ' convert, tempSplit stays 0, and Case Else sets SplitFiles False.
        Select Case tempSplit
            Case 3
                intempProps.SplitFiles = True
            Case Else
                intempProps.SplitFiles = False
        End Select
        inBarProps.SplitEveryN = False
        ' SplitCount is set to 1 here, replacing the 0 set among the defaults above.
        inBarProps.SplitCount = 1
        ' Mode 2 splits every N pages: with SplitMode=2 and PagesPerDoc=4, SplitEveryN is True,
        ' SplitCount 4 and SplitFiles False; a blank PagesPerDoc fails and leaves the count at 1.
        If tempSplit = 2 Then
            inBarProps.SplitEveryN = True
            inBarProps.SplitCount = GetINISetting(iniFile, inProfile, "PagesPerDoc")
        End If
        IRSession.DateFormat = GetINISetting(iniFile, inProfile, "DateFormat")
        IRSession.SleepWait = GetINISetting(iniFile, inProfile, "SleepWait")
        IRSession.RenderDPI = GetINISetting(iniFile, inProfile, "PDFResolution")
        inBarProps.PDFGreyscale = GetINISetting(iniFile, inProfile, "PDFGreyscale")
        inBarProps.PDFSaveIsMono = GetINISetting(iniFile, inProfile, "PDFSaveIsMono")
        inBarProps.PDFColor = GetINISetting(iniFile, inProfile, "PDFColor")
        inBarProps.AuditInfractions = GetINISetting(iniFile, inProfile, "AuditInfractions")
        inBarProps.AuditDetails = GetINISetting(iniFile, inProfile, "AuditDetails")
        inBarProps.AuditReleasetoQC = GetINISetting(iniFile, inProfile, "AuditReleasetoQC")
        inBarProps.AppendToExisting = GetINISetting(iniFile, inProfile, "AppendToExisting")
        inBarProps.SequenceFileName = GetINISetting(iniFile, inProfile, "SequenceFileName")
        IRSession.ProcessSubFolders = GetINISetting(iniFile, inProfile, "ProcessSubFolders")
        ' Mail settings come from the General section, not from the profile section, so every
        ' profile shares them.
        IREmail.SMTPServer = GetINISetting(iniFile, "General", "SMTPMailServer")
        IREmail.From = GetINISetting(iniFile, "General", "MailFrom")
        IREmail.Login = GetINISetting(iniFile, "General", "MailLogon")
        IREmail.Password = GetINISetting(iniFile, "General", "MailPassword")
        IREmail.SupportEmail = GetINISetting(iniFile, "General", "SupportEmail")
        tempStr = GetINISetting(iniFile, inProfile, "MinLength")
        If tempStr <> "" Then
            inBarProps.MinLength = tempStr
        Else
            inBarProps.MinLength = 1
        End If
        tempStr = GetINISetting(iniFile, inProfile, "MaxLength")
        If tempStr <> "" Then
            inBarProps.MaxLength = tempStr
        Else
            inBarProps.MaxLength = 255
        End If

        ' PDF options are written straight into PDFSettings as each line runs, whereas the
        ' barcode, mining and OCR values are held locally and published together at the end.
        PDFSettings.PDFDisallowPrint = GetINISetting(iniFile, inProfile, "PDFDisallowPrint")
        PDFSettings.PDFDisallowCutCopy = GetINISetting(iniFile, inProfile, "PDFDisallowCutCopy")
        PDFSettings.PDFDisallowModify = GetINISetting(iniFile, inProfile, "PDFDisallowModify")
        PDFSettings.PDFEncrypt = GetINISetting(iniFile, inProfile, "PDFEncrypt")
        PDFSettings.PDFEncryptType = GetINISetting(iniFile, inProfile, "PDFEncryptType")
        PDFSettings.PDFLinearize = GetINISetting(iniFile, inProfile, "PDFLinearize")
        PDFSettings.PDFPassword = GetINISetting(iniFile, inProfile, "PDFPassword")
        PDFSettings.PDFUserPassword = GetINISetting(iniFile, inProfile, "UserPassword")
        PDFSettings.PDFBookMarkPages = GetINISetting(iniFile, inProfile, "PDFBookMarkPages")
        PDFSettings.PDFBookMarkSplits = GetINISetting(iniFile, inProfile, "PDFBookMarkSplits")
        PDFSettings.PDFBookMarkPattern = GetINISetting(iniFile, inProfile, "PDFBookMarkPattern")
        PDFSettings.SaveToPDFA = GetINISetting(iniFile, inProfile, "SavetoPDFA")
        PDFSettings.SavetoPDFHeader = GetINISetting(iniFile, inProfile, "SavetoPDFHeader")
        ' Appending and sequence numbering exclude each other: when both are True, append is kept
        ' and sequence naming is turned off.
        If (inBarProps.AppendToExisting And inBarProps.SequenceFileName) Then
            inBarProps.AppendToExisting = True
            inBarProps.SequenceFileName = False
        End If

        ' A blank OCRMode falls back to tesseract.
        inOcrProps.OCRMode = GetINISetting(iniFile, inProfile, "OCRMode")
        If inOcrProps.OCRMode = "" Then inOcrProps.OCRMode = "tesseract"

        inOcrProps.OCRFast = GetINISetting(iniFile, inProfile, "OCRFast")
        inOcrProps.OCRThickenCharacters = GetINISetting(iniFile, inProfile, "OCRThicken")
        inOcrProps.OCRSmooth = GetINISetting(iniFile, inProfile, "OCRSmooth")
        inOcrProps.OCRAdaptiveThreshold = GetINISetting(iniFile, inProfile, "Threshold")
        inOcrProps.OCRRemoveGridLines = GetINISetting(iniFile, inProfile, "OCRGridLines")
        inOcrProps.OCRRemGarbage = GetINISetting(iniFile, inProfile, "OCRRemoveGarbage")
        inOcrProps.OCRRemUnderlines = GetINISetting(iniFile, inProfile, "OCRRemoveUnderlines")
        inOcrProps.OCRDespeckle = GetINISetting(iniFile, inProfile, "OCRRemoveSpeckles")
        inOcrProps.OCRisUpper = GetINISetting(iniFile, inProfile, "OCRisUpper")
        inOcrProps.OCRisLower = GetINISetting(iniFile, inProfile, "OCRislower")
        inOcrProps.OCRisNumeric = GetINISetting(iniFile, inProfile, "OCRisnumeric")
        inOcrProps.OCRisOthers = GetINISetting(iniFile, inProfile, "OCRisOthers")
        inOcrProps.OCRSpecialChars = GetINISetting(iniFile, inProfile, "OCRSpecialChars")
        inOcrProps.OCRSpecialNumericChars = GetINISetting(iniFile, inProfile, "OCRSpecialNumericChars")
        inOcrProps.OCRMinWidth = GetINISetting(iniFile, inProfile, "OCRMinWidth")
        inOcrProps.OCRMinHeight = GetINISetting(iniFile, inProfile, "OCRMinHeight")
        inOcrProps.OCRMaxWidth = GetINISetting(iniFile, inProfile, "OCRMaxWidth")
        inOcrProps.OCRMaxHeight = GetINISetting(iniFile, inProfile, "OCRMaxHeight")
        inOcrProps.OCRLocation = GetINISetting(iniFile, inProfile, "OCRLocation")
        inOcrProps.OCRThreaded = GetINISetting(iniFile, inProfile, "OCRThreaded")


        inBarProps.TwoPagesExpected = False
        inBarProps.Type = GetINISetting(iniFile, inProfile, "BarcodeType")
        inBarProps.Code39ExpectStartStop = GetINISetting(iniFile, inProfile, "Code39ExpectStartStop")
        ' Only the exact texts 1 and True count as numeric-only here; true in lower case or Yes
        ' give False.
        tempStr = GetINISetting(iniFile, inProfile, "BarcodeIsNumeric")
        If tempStr = "1" Or tempStr = "True" Then
            inBarProps.ISNumeric = True
        Else
            inBarProps.ISNumeric = False
        End If
        inBarProps.ExtendedCode39 = GetINISetting(iniFile, inProfile, "ExtendedCode39")
        ' CLng of a blank 2DBarcodeType throws, the assignment is skipped, and TwoDType keeps 0.
        inBarProps.TwoDType = CLng(GetINISetting(iniFile, inProfile, "2DBarcodeType"))
        inBarProps.IgnoreCODE39FTPUploads = GetINISetting(iniFile, inProfile, "IgnoreCODE39FTP")

        inBarProps.Confidencethreshold = GetINISetting(iniFile, inProfile, "BarcodeConfidence")
        inBarProps.ReadAllPages = GetINISetting(iniFile, inProfile, "ReadAllPages")
        inBarProps.LineJump = GetINISetting(iniFile, inProfile, "LineJump")
        inBarProps.SkewTolerance = GetINISetting(iniFile, inProfile, "SkewTolerance")
        inBarProps.NoiseReduction = GetINISetting(iniFile, inProfile, "NoiseReduction")
        inBarProps.UseOverSampling = GetINISetting(iniFile, inProfile, "UseOversampling")
        inBarProps.MedianFilter = GetINISetting(iniFile, inProfile, "MedianFilter")
        inBarProps.SavetoCSV = GetINISetting(iniFile, inProfile, "SavetoCSV")
        inBarProps.SavetoJPG = GetINISetting(iniFile, inProfile, "SavetoJPG")
        inBarProps.BarDelimiter = GetINISetting(iniFile, inProfile, "CSVDelimiter")
        inBarProps.UseChecksum = GetINISetting(iniFile, inProfile, "UseChecksum")
        inBarProps.FindMultiple = GetINISetting(iniFile, inProfile, "MultipleBarcodes")
        inBarProps.CoverPage = GetINISetting(iniFile, inProfile, "DuplicateCoverPage")
        inBarProps.CoverPageBarcodeCount = GetINISetting(iniFile, inProfile, "ExpectedBarcodes")
        inBarProps.TwoPagesExpected = GetINISetting(iniFile, inProfile, "TwoPagesExpected")
        inBarProps.SearchOrder = GetINISetting(iniFile, inProfile, "BarcodeSearchOrder")
        inBarProps.SaveSepPagesSeparately = GetINISetting(iniFile, inProfile, "SaveSepPages")
        inBarProps.RemoveSepPage = GetINISetting(iniFile, inProfile, "RemoveSeparationSheets")

        ' This second read decides the final lengths: non-numeric or missing text gives MinLength
        ' 1 and MaxLength 255, so MinLength=abc ends as 1.
        tempStr = GetINISetting(iniFile, inProfile, "MinLength")
        If (IsNumeric(tempStr)) Then
            inBarProps.MinLength = tempStr
        Else
            inBarProps.MinLength = 1
        End If

        tempStr = GetINISetting(iniFile, inProfile, "MaxLength")
        If (IsNumeric(tempStr)) Then
            inBarProps.MaxLength = tempStr
        Else
            inBarProps.MaxLength = 255
        End If

        inBarProps.SplitIfContains = GetINISetting(iniFile, inProfile, "OnlySplitBCContains")
        inBarProps.SplitOnContainingString = GetINISetting(iniFile, inProfile, "BCContainsText")
        inBarProps.RegexPattern = GetINISetting(iniFile, inProfile, "Barcoderegex")
        ' Compared as text after LCase, so only true in any case turns SplitOnCommon on; 1 gives
        ' False here, unlike the implicit conversions above.
        If LCase(GetINISetting(iniFile, inProfile, "SplitOnCommon")) = "true" Then
            inBarProps.SplitOnCommon = True
        Else
            inBarProps.SplitOnCommon = False
        End If
        If LCase(GetINISetting(iniFile, inProfile, "BookmarkSplits")) = "true" Then
            inBarProps.BookmarkSplits = True
        Else
            inBarProps.BookmarkSplits = False
        End If
        ' A non-numeric LoggingLevel gives 0.
        tempStr = GetINISetting(iniFile, inProfile, "LoggingLevel")
        If IsNumeric(tempStr) Then
            IRSession.loggingLevel = tempStr
        Else
            IRSession.loggingLevel = 0
        End If

        ' GetPrivateProfileString matches key names case-insensitively, so this reads the same
        ' entry as the Barcoderegex read above and the value does not change.
        inBarProps.RegexPattern = GetINISetting(iniFile, inProfile, "BarcodeRegex")

        ' The locally built settings are published only here; until then MiningProps, DocTypeProps
        ' and OCRSettings still hold the previous profile's values.
        MiningProps = intempProps

        DocTypeProps = inBarProps
        OCRSettings = inOcrProps



        ' Concatenating vbNullString values adds nothing, so the logged text is a line break
        ' followed by LoadSettings Completed and the profile name, at level 1.
        WriteLog(vbNullString & vbNullString + vbNullString & vbNullString & vbNullString & vbNullString & vbNullString & vbNullString + vbNullString & vbNullString + vbNullString + vbNullString + vbNullString + vbNullString & vbNullString & vbNullString & vbNullString & vbNullString & vbNullString & vbNullString & vbNullString + vbNullString & vbNullString & vbNullString & vbNullString & vbNullString & vbNullString & Constants.vbCrLf & "   LoadSettings Completed " & inProfile, 1)
        Exit Sub
        Err.Clear()
        Resume Next

    End Sub
#Region "ini files functions"

    ''' <summary>
    ''' Writes DocTypeProps, the QC folder and the MiningProps anchor into
    ''' settings\&lt;profile&gt;.ini under App_Path, in the Output, ZoneOCR, Enhance, Barcodes and
    ''' Redactions sections. WritePrivateProfileString creates the file when it is absent, though
    ''' not its folder. True means no exception was thrown; the Integer result of each
    ''' SaveINISetting call is discarded.
    ''' </summary>
    Public Function SaveBarcodeSettings(ByVal Inprofile As String) As Boolean
        Dim inIniFile As String
        Dim strvalue As String
        Try
            inIniFile = ModCCP.App_Path & "settings\" & Inprofile & ".ini"
            If (System.IO.File.Exists(Inprofile)) = False Then
            End If

            ' The anchor is saved as text, X, Y, width and height joined by colons with a trailing
            ' colon, the layout LoadProcessingSettings splits apart. An anchor Invoice at 120, 40
            ' sized 300 by 60 is saved as Invoice:120:40:300:60: and with no anchor text the key
            ' is written empty.
            strvalue = ""
            If (Not IsNothing(MiningProps.AnchorString)) Then
                strvalue = MiningProps.AnchorString & ":"
                If Not IsNothing(MiningProps.AnchorROI.X) Then
                    strvalue = strvalue & MiningProps.AnchorROI.X.ToString & ":"
                    strvalue = strvalue & MiningProps.AnchorROI.Y.ToString & ":"
                End If
                If Not IsNothing(MiningProps.AnchorROI.Height) Then
                    strvalue = strvalue & MiningProps.AnchorROI.Width.ToString & ":"
                    strvalue = strvalue & MiningProps.AnchorROI.Height.ToString & ":"
                End If
            End If

            SaveINISetting(inIniFile, "Output", "RemoveCSVHeader", DocTypeProps.RemoveCSVHeader.ToString)
            SaveINISetting(inIniFile, "Output", "SaveCSVFrequency", DocTypeProps.SaveCSVFrequency.ToString)
            SaveINISetting(inIniFile, "Output", "QCFolder", QCFolder)
            SaveINISetting(inIniFile, "Output", "SavetoJPG", DocTypeProps.SavetoJPG.ToString)
            SaveINISetting(inIniFile, "Output", "PDFSaveIsMono", DocTypeProps.PDFSaveIsMono.ToString)
            SaveINISetting(inIniFile, "ZoneOCR", "MandatoryZones", DocTypeProps.MandatoryZones)
            SaveINISetting(inIniFile, "ZoneOCR", "AnchorWord", strvalue)

            SaveINISetting(inIniFile, "Enhance", "Threshold", DocTypeProps.enhanceProps.AdvThreshold.ToString)
            SaveINISetting(inIniFile, "Enhance", "Sensitivity", DocTypeProps.enhanceProps.AdvSensitivity.ToString)
            SaveINISetting(inIniFile, "Enhance", "SmoothingKernel", DocTypeProps.enhanceProps.AdvSmoothKernel.ToString)
            SaveINISetting(inIniFile, "Enhance", "StraightenPage", DocTypeProps.enhanceProps.StraightenPage.ToString)
            SaveINISetting(inIniFile, "Enhance", "AutoCrop", DocTypeProps.enhanceProps.AutoCrop.ToString)
            SaveINISetting(inIniFile, "Enhance", "AutoRotate", DocTypeProps.enhanceProps.AutoRotate.ToString)
            SaveINISetting(inIniFile, "Enhance", "RemoveSpeckles", DocTypeProps.enhanceProps.RemoveSpeckles.ToString)
            SaveINISetting(inIniFile, "Enhance", "DespeckleStrength", DocTypeProps.enhanceProps.DespeckleStrength.ToString)
            SaveINISetting(inIniFile, "Enhance", "RemoveBlankPages", DocTypeProps.enhanceProps.RemoveBlankPages.ToString)
            SaveINISetting(inIniFile, "Enhance", "RemoveBlankRatio", DocTypeProps.enhanceProps.BlankRatio.ToString)
            SaveINISetting(inIniFile, "Enhance", "AdaptiveBinarization", DocTypeProps.enhanceProps.PerformAdaptiveBinarization.ToString)
            SaveINISetting(inIniFile, "Enhance", "SimpleThresholding", DocTypeProps.enhanceProps.SimpleThresholding.ToString)
            SaveINISetting(inIniFile, "Enhance", "ZoneSmoothEdges", DocTypeProps.enhanceProps.ZoneSmoothEdges.ToString)
            SaveINISetting(inIniFile, "Enhance", "ZoneThickenCharacters", DocTypeProps.enhanceProps.ZoneThickenCharacters.ToString)
            SaveINISetting(inIniFile, "Enhance", "ZoneRemoveSpeckles", DocTypeProps.enhanceProps.ZoneRemoveSpeckles.ToString)
            SaveINISetting(inIniFile, "Enhance", "ZoneRemoveLines", DocTypeProps.enhanceProps.ZoneRemoveLines.ToString)
            SaveINISetting(inIniFile, "Enhance", "ZoneRemoveSpaces", DocTypeProps.enhanceProps.zoneRemoveSpaces.ToString)

            ' Non-string values convert implicitly to text, Booleans as True or False and numbers
            ' as decimal digits, the forms LoadProcessingSettings turns back with CBool and CInt.
            SaveINISetting(inIniFile, "Barcodes", "BarcodeType", DocTypeProps.Type)
            SaveINISetting(inIniFile, "Barcodes", "Code39ExpectStartStop", DocTypeProps.Code39ExpectStartStop)
            SaveINISetting(inIniFile, "Barcodes", "BarcodeIsNumeric", DocTypeProps.ISNumeric)
            SaveINISetting(inIniFile, "Barcodes", "ExtendedCode39", DocTypeProps.ExtendedCode39)
            SaveINISetting(inIniFile, "Barcodes", "BookmarkSplits", DocTypeProps.BookmarkSplits)
            SaveINISetting(inIniFile, "Barcodes", "BarcodeConfidence", DocTypeProps.Confidencethreshold)
            ' Several keys differ from their field names, RejectOnFirstPageNoBarcode,
            ' Expect2Pages, BarcodesExpected, SplitContainsString and SearchOrder, and each must
            ' stay equal to the key LoadProcessingSettings reads or the value will not load back.
            SaveINISetting(inIniFile, "Barcodes", "RejectOnFirstPageNoBarcode", DocTypeProps.RejectOnNoFirstPageBardcode.ToString)
            SaveINISetting(inIniFile, "Barcodes", "BookmarkLayout", DocTypeProps.bookmarkLayout)
            SaveINISetting(inIniFile, "Barcodes", "RemoveSepPage", DocTypeProps.RemoveSepPage)
            SaveINISetting(inIniFile, "Barcodes", "Expect2Pages", DocTypeProps.TwoPagesExpected)
            SaveINISetting(inIniFile, "Barcodes", "CoverPage", DocTypeProps.CoverPage)
            SaveINISetting(inIniFile, "Barcodes", "MinLength", DocTypeProps.MinLength)
            SaveINISetting(inIniFile, "Barcodes", "MaxLength", DocTypeProps.MaxLength)
            SaveINISetting(inIniFile, "Barcodes", "BarDelimiter", DocTypeProps.BarDelimiter)
            SaveINISetting(inIniFile, "Barcodes", "BarcodesExpected", DocTypeProps.ExpectedBarcodeCount.ToString)
            SaveINISetting(inIniFile, "Barcodes", "SeparatorScript", DocTypeProps.SeparatorScript)

            SaveINISetting(inIniFile, "Barcodes", "StampBarcodes", DocTypeProps.StampBarcodes.ToString)
            SaveINISetting(inIniFile, "Barcodes", "StampVertical", DocTypeProps.StampVertical.ToString)
            SaveINISetting(inIniFile, "Barcodes", "StampEncoding", DocTypeProps.StampEncoding)
            SaveINISetting(inIniFile, "Barcodes", "StampShowText", DocTypeProps.StampShowText.ToString)
            SaveINISetting(inIniFile, "Barcodes", "StampXpos", DocTypeProps.StampXpos.ToString)
            SaveINISetting(inIniFile, "Barcodes", "StampYpos", DocTypeProps.StampYpos.ToString)
            SaveINISetting(inIniFile, "Barcodes", "Stamp1DWidth", DocTypeProps.Stamp1DWidth.ToString)
            SaveINISetting(inIniFile, "Barcodes", "Stamp1DHeight", DocTypeProps.Stamp1DHeight.ToString)

            SaveINISetting(inIniFile, "Barcodes", "SplitCount", DocTypeProps.SplitCount.ToString)
            SaveINISetting(inIniFile, "Barcodes", "SplitEveryN", DocTypeProps.SplitEveryN)
            SaveINISetting(inIniFile, "Barcodes", "SplitOnCommon", DocTypeProps.SplitOnCommon)
            SaveINISetting(inIniFile, "Barcodes", "SplitIfContains", DocTypeProps.SplitIfContains)
            SaveINISetting(inIniFile, "Barcodes", "SplitContainsString", DocTypeProps.SplitOnContainingString)

            SaveINISetting(inIniFile, "Barcodes", "BarcodeRegex", DocTypeProps.RegexPattern)

            SaveINISetting(inIniFile, "Barcodes", "LineJump", DocTypeProps.LineJump)
            SaveINISetting(inIniFile, "Barcodes", "SkewTolerance", DocTypeProps.SkewTolerance)
            SaveINISetting(inIniFile, "Barcodes", "NoiseReduction", DocTypeProps.NoiseReduction)
            SaveINISetting(inIniFile, "Barcodes", "UseOversampling", DocTypeProps.UseOverSampling)
            SaveINISetting(inIniFile, "Barcodes", "MedianFilter", DocTypeProps.MedianFilter)

            SaveINISetting(inIniFile, "Redactions", "AUditInfractions", DocTypeProps.AuditInfractions.ToString)
            SaveINISetting(inIniFile, "Redactions", "AUditDetails", DocTypeProps.AuditDetails.ToString)
            SaveINISetting(inIniFile, "Redactions", "AuditReleasetoQC", DocTypeProps.AuditReleasetoQC.ToString)

            SaveINISetting(inIniFile, "Barcodes", "SearchOrder", DocTypeProps.SearchOrder)

            Return True

        Catch
            MsgBox("LoadINISettings: Error saving setting value")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds a structBarcode for the named document type from settings\&lt;type&gt;.ini under
    ''' App_Path. Every field first gets a default, and an INI entry overwrites it only when present
    ''' and, for most keys, non-empty, so a profile only needs the keys it changes. Along the way it
    ''' records the profile name, sets the audit connection string, may replace QCFolder and fills
    ''' the MiningProps anchor.
    ''' </summary>
    Public Function LoadProcessingSettings(ByVal Indoctype As String) As structBarcode
        Dim inbarProps As New structBarcode
        Dim inIniFile As String
        Dim strvalue As String
        Try
            ' The profile name is recorded before any read that could fail, so it is set even when
            ' the Catch is reached.
            IRSession.SelectedProfileName = Indoctype
            WriteLog("LoadProcessingSettings", 4)
            inIniFile = ModCCP.App_Path + "settings\" + Indoctype + ".ini"
            ' A missing profile file falls back to settings\1dbarcodes.ini under App_Path;
            ' File.Exists is False for an empty or invalid name as well, so those fall back too.
            If Not System.IO.File.Exists(inIniFile) Then inIniFile = ModCCP.App_Path + "settings\1dbarcodes.ini"

            inbarProps.ISNumeric = False
            inbarProps.Code39ExpectStartStop = False
            inbarProps.ISNumeric = False
            inbarProps.Confidencethreshold = 4
            inbarProps.TwoPagesExpected = False
            inbarProps.RemoveSepPage = False
            inbarProps.RemoveSecondSepPage = False
            inbarProps.SplitIfContains = False
            inbarProps.SplitOnCommon = False
            inbarProps.BookmarkSplits = False
            inbarProps.SplitOnContainingString = ""
            inbarProps.RegexPattern = ""
            inbarProps.SplitEveryN = False
            inbarProps.SplitCount = 0
            inbarProps.AppendToExisting = False
            inbarProps.SequenceFileName = False
            inbarProps.PDFSaveIsMono = False
            inbarProps.PDFColor = False
            inbarProps.PDFGreyscale = False
            inbarProps.CoverPage = False
            inbarProps.RemoveCSVHeader = False
            inbarProps.SaveCSVFrequency = 0
            inbarProps.MandatoryZones = "1|0|0|0|0"
            inbarProps.RejectOnNoFirstPageBardcode = False
            inbarProps.AuditDetails = False
            inbarProps.AuditInfractions = False
            inbarProps.AuditReleasetoQC = False

            ' Audit storage is read from default.ini, not from the profile: a blank DBType means
            ' access, which uses strAuditAccessConn, and sql builds a string such as
            ' Server=S;Database=D;User ID=U;Password=P; from the four values. Type names compare
            ' in lower case, and other types leave strPrivacyAuditConn as it was.
            IRSession.AuditDBType = GetINISetting(DefaultiniFile, "Audits", "DBType")
            IRSession.AuditSQLServer = GetINISetting(DefaultiniFile, "Audits", "SQLServer")
            IRSession.AuditSQLDBName = GetINISetting(DefaultiniFile, "Audits", "SQLDBName")
            IRSession.AuditUserName = GetINISetting(DefaultiniFile, "Audits", "UserID")
            IRSession.AuditUserPWD = GetINISetting(DefaultiniFile, "Audits", "Password")
            If IRSession.AuditDBType = "" Then IRSession.AuditDBType = "access"
            If IRSession.AuditDBType.ToLower = "access" Then
                strPrivacyAuditConn = strAuditAccessConn
            ElseIf IRSession.AuditDBType.ToLower = "sql" Then
                strPrivacyAuditConn = "Server=" + IRSession.AuditSQLServer + ";Database=" + IRSession.AuditSQLDBName + ";User ID=" + IRSession.AuditUserName + ";Password=" + IRSession.AuditUserPWD + ";"
            ElseIf IRSession.AuditDBType.ToLower = "rallatro" Then
            End If

            ' GetINISetting returns an empty string rather than Nothing for a missing key, so the
            ' Length test is what decides; CBool accepts True or False in any case and numeric
            ' text, so 1 gives True, while other text throws into the Catch.
            strvalue = GetINISetting(inIniFile, "Output", "RemoveCSVHeader")
            If (Not IsNothing(strvalue)) Then
                If strvalue.Length > 0 Then inbarProps.RemoveCSVHeader = CBool(strvalue)
            Else
                inbarProps.RemoveCSVHeader = False
            End If

            strvalue = GetINISetting(inIniFile, "Output", "SaveCSVFrequency")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then inbarProps.SaveCSVFrequency = CInt(strvalue)

            strvalue = GetINISetting(inIniFile, "Output", "QCFolder")
            ' QCFolder is module-wide, so a folder set by one profile stays in effect for later
            ' profiles that lack the key.
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then QCFolder = strvalue

            strvalue = GetINISetting(inIniFile, "Output", "SaveToJPG")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then inbarProps.SavetoJPG = CBool(strvalue)

            strvalue = GetINISetting(inIniFile, "ZoneOCR", "MandatoryZones")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then inbarProps.MandatoryZones = strvalue

            ' The anchor text cannot contain a colon, since the value is split on colons and part
            ' 0 is taken as the text.
            strvalue = GetINISetting(inIniFile, "ZoneOCR", "AnchorWord")
            If Not IsNothing(strvalue) And strvalue <> "" Then
                ' At least five parts are needed; for Invoice:120:40:300:60: the text is Invoice
                ' and the rectangle is X 120, Y 40, width 300, height 60. Fewer parts or
                ' non-numeric coordinates throw into the Catch, which returns the structure
                ' without any of the later keys.
                Dim anchorParts() As String = strvalue.Split(":"c)
                MiningProps.AnchorString = anchorParts(0)
                MiningProps.AnchorROI.X = CInt(anchorParts(1))
                MiningProps.AnchorROI.Y = CInt(anchorParts(2))
                MiningProps.AnchorROI.Width = CInt(anchorParts(3))
                MiningProps.AnchorROI.Height = CInt(anchorParts(4))
            End If

            strvalue = GetINISetting(inIniFile, "Barcodes", "BarcodeType")
            ' The IsNumeric guard means a non-numeric BarcodeType is ignored and the type stays 0.
            If (IsNumeric(strvalue)) Then inbarProps.Type = CLng(strvalue)

            strvalue = GetINISetting(inIniFile, "Barcodes", "Code39ExpectStartStop")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then inbarProps.Code39ExpectStartStop = CBool(strvalue)

            strvalue = GetINISetting(inIniFile, "Barcodes", "BarcodeIsNumeric")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then inbarProps.ISNumeric = CBool(strvalue)

            strvalue = GetINISetting(inIniFile, "Barcodes", "ExtendedCode39")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then inbarProps.ExtendedCode39 = CBool(strvalue)

            strvalue = GetINISetting(inIniFile, "Barcodes", "SplitOnCommon")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then inbarProps.SplitOnCommon = CBool(strvalue)

            strvalue = GetINISetting(inIniFile, "Barcodes", "BookmarkSplits")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then inbarProps.BookmarkSplits = CBool(strvalue)

            strvalue = GetINISetting(inIniFile, "Barcodes", "SplitEveryN")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then inbarProps.SplitEveryN = CBool(strvalue)

            strvalue = GetINISetting(inIniFile, "Barcodes", "SplitCount")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then inbarProps.SplitCount = CInt(strvalue)

            strvalue = GetINISetting(inIniFile, "Barcodes", "CoverPage")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then inbarProps.CoverPage = CBool(strvalue)

            strvalue = GetINISetting(inIniFile, "Barcodes", "BarcodeConfidence")
            ' Non-numeric confidence text leaves the default of 4.
            If (IsNumeric(strvalue)) Then inbarProps.Confidencethreshold = CInt(strvalue)

            strvalue = GetINISetting(inIniFile, "Barcodes", "RejectOnFirstPageNoBarcode")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then
                inbarProps.RejectOnNoFirstPageBardcode = CBool(strvalue)
            Else
                inbarProps.RejectOnNoFirstPageBardcode = False
            End If

            strvalue = GetINISetting(inIniFile, "Barcodes", "LineJump")
            If IsNumeric(strvalue) And strvalue.Length > 0 Then inbarProps.LineJump = CInt(strvalue)

            strvalue = GetINISetting(inIniFile, "Barcodes", "SkewTolerance")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then inbarProps.SkewTolerance = CInt(strvalue)

            strvalue = GetINISetting(inIniFile, "Barcodes", "NoiseReduction")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then inbarProps.NoiseReduction = CInt(strvalue)

            strvalue = GetINISetting(inIniFile, "Barcodes", "UseOversampling")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then inbarProps.UseOverSampling = CBool(strvalue)

            strvalue = GetINISetting(inIniFile, "Barcodes", "MedianFilter")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then inbarProps.MedianFilter = CBool(strvalue)

            ' Both values are raised to at least 1 after reading, so a stored 0 or a missing key
            ' ends as 1; negative values pass through unchanged.
            If inbarProps.SkewTolerance = 0 Then inbarProps.SkewTolerance = 1
            If inbarProps.LineJump = 0 Then inbarProps.LineJump = 1

            strvalue = GetINISetting(inIniFile, "Barcodes", "SplitIfContains")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then
                inbarProps.SplitIfContains = CBool(strvalue)
            Else
                inbarProps.SplitIfContains = False
            End If

            strvalue = GetINISetting(inIniFile, "Barcodes", "SplitContainsString")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then inbarProps.SplitOnContainingString = strvalue

            strvalue = GetINISetting(inIniFile, "Barcodes", "BarcodeRegex")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then inbarProps.RegexPattern = strvalue

            strvalue = GetINISetting(inIniFile, "Barcodes", "SeparatorScript")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then inbarProps.SeparatorScript = strvalue

            strvalue = GetINISetting(inIniFile, "Barcodes", "StampBarcodes")
            If (Not IsNothing(strvalue)) Then
                If strvalue.Length > 0 Then inbarProps.StampBarcodes = CBool(strvalue)
            Else
                inbarProps.StampBarcodes = False
            End If

            strvalue = GetINISetting(inIniFile, "Barcodes", "StampVertical")
            If (Not IsNothing(strvalue)) Then
                If strvalue.Length > 0 Then inbarProps.StampVertical = CBool(strvalue)
            Else
                inbarProps.StampVertical = False
            End If

            strvalue = GetINISetting(inIniFile, "Barcodes", "StampShowText")
            If (Not IsNothing(strvalue)) Then
                If strvalue.Length > 0 Then inbarProps.StampShowText = CBool(strvalue)
            Else
                inbarProps.StampShowText = False
            End If

            strvalue = GetINISetting(inIniFile, "Barcodes", "StampEncoding")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then
                inbarProps.StampEncoding = strvalue
            Else
                inbarProps.StampEncoding = "Code128"
            End If

            strvalue = GetINISetting(inIniFile, "Barcodes", "StampXpos")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then
                inbarProps.StampXpos = CInt(strvalue)
            Else
                inbarProps.StampXpos = 50
            End If

            strvalue = GetINISetting(inIniFile, "Barcodes", "Stampypos")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then
                inbarProps.StampYpos = CInt(strvalue)
            Else
                inbarProps.StampYpos = 5
            End If

            strvalue = GetINISetting(inIniFile, "Barcodes", "Stamp1DWidth")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then
                inbarProps.Stamp1DWidth = CInt(strvalue)
            Else
                inbarProps.Stamp1DWidth = 150
            End If

            strvalue = GetINISetting(inIniFile, "Barcodes", "Stamp1DHeight")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then
                inbarProps.Stamp1DHeight = CInt(strvalue)
            Else
                inbarProps.Stamp1DHeight = 40
            End If

            strvalue = GetINISetting(inIniFile, "Barcodes", "StampTextSize")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then
                inbarProps.StampTextSize = CInt(strvalue)
            Else
                inbarProps.StampTextSize = 12
            End If

            strvalue = GetINISetting(inIniFile, "Barcodes", "StampTextFont")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then
                inbarProps.StampTextFont = strvalue
            Else
                inbarProps.StampTextFont = "Arial"
            End If

            strvalue = GetINISetting(inIniFile, "Barcodes", "BookmarkLayout")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then
                inbarProps.bookmarkLayout = strvalue
            Else
                inbarProps.bookmarkLayout = "%bar1"
            End If

            strvalue = GetINISetting(inIniFile, "Barcodes", "BarDelimiter")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then inbarProps.BarDelimiter = strvalue

            strvalue = GetINISetting(inIniFile, "Barcodes", "BarcodesExpected")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then
                inbarProps.ExpectedBarcodeCount = CInt(strvalue)
            Else
                inbarProps.ExpectedBarcodeCount = 1
            End If
            ' A stored 0 is treated as one expected barcode, the same as a missing key.
            If inbarProps.ExpectedBarcodeCount = 0 Then inbarProps.ExpectedBarcodeCount = 1

            strvalue = GetINISetting(inIniFile, "Barcodes", "SplitOnCommon")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then inbarProps.SplitOnCommon = CBool(strvalue)

            strvalue = GetINISetting(inIniFile, "Barcodes", "BookmarkSplits")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then inbarProps.BookmarkSplits = CBool(strvalue)

            strvalue = GetINISetting(inIniFile, "Barcodes", "RemoveSepPage")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then inbarProps.RemoveSepPage = CBool(strvalue)

            strvalue = GetINISetting(inIniFile, "Barcodes", "RemoveSecondSepPage")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then inbarProps.RemoveSecondSepPage = CBool(strvalue)

            strvalue = GetINISetting(inIniFile, "Barcodes", "Expect2Pages")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then inbarProps.TwoPagesExpected = CBool(strvalue)

            strvalue = GetINISetting(inIniFile, "Barcodes", "MinLength")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then inbarProps.MinLength = CInt(strvalue)

            strvalue = GetINISetting(inIniFile, "Barcodes", "MaxLength")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then inbarProps.MaxLength = CInt(strvalue)

            strvalue = GetINISetting(inIniFile, "Barcodes", "SearchOrder")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then inbarProps.SearchOrder = CInt(strvalue)

            strvalue = GetINISetting(inIniFile, "Enhance", "AutoRotate")
            If (Not IsNothing(strvalue)) Then
                If strvalue.Length > 0 Then inbarProps.enhanceProps.AutoRotate = CBool(strvalue)
            End If

            strvalue = GetINISetting(inIniFile, "Enhance", "RemoveSpeckles")
            If (Not IsNothing(strvalue)) Then
                If strvalue.Length > 0 Then inbarProps.enhanceProps.RemoveSpeckles = CBool(strvalue)
            Else
                inbarProps.enhanceProps.RemoveSpeckles = False
            End If

            strvalue = GetINISetting(inIniFile, "Enhance", "DespeckleStrength")
            If (Not IsNothing(strvalue)) Then
                If strvalue.Length > 0 Then inbarProps.enhanceProps.DespeckleStrength = CInt(strvalue)
            Else
                inbarProps.enhanceProps.DespeckleStrength = 20
            End If

            strvalue = GetINISetting(inIniFile, "Enhance", "RemoveBlankPages")
            If (Not IsNothing(strvalue)) Then
                If strvalue.Length > 0 Then inbarProps.enhanceProps.RemoveBlankPages = CBool(strvalue)
            End If

            strvalue = GetINISetting(inIniFile, "Enhance", "RemoveBlankRatio")
            If (Not IsNothing(strvalue)) Then
                If strvalue.Length > 0 Then inbarProps.enhanceProps.BlankRatio = CInt(strvalue)
            End If

            ' The three numeric enhancement values fall back to 100, 50 and 3 when their keys are
            ' missing or not numeric.
            strvalue = GetINISetting(inIniFile, "Enhance", "Threshold")
            If (IsNumeric(strvalue)) Then
                inbarProps.enhanceProps.AdvThreshold = CInt(strvalue)
            Else
                inbarProps.enhanceProps.AdvThreshold = 100
            End If

            strvalue = GetINISetting(inIniFile, "Enhance", "Sensitivity")
            If (IsNumeric(strvalue)) Then
                inbarProps.enhanceProps.AdvSensitivity = CInt(strvalue)
            Else
                inbarProps.enhanceProps.AdvSensitivity = 50
            End If

            strvalue = GetINISetting(inIniFile, "Enhance", "SmoothingKernel")
            If (IsNumeric(strvalue)) Then
                inbarProps.enhanceProps.AdvSmoothKernel = CInt(strvalue)
            Else
                inbarProps.enhanceProps.AdvSmoothKernel = 3
            End If

            strvalue = GetINISetting(inIniFile, "Enhance", "StraightenPage")
            If strvalue.Length > 0 Then
                inbarProps.enhanceProps.StraightenPage = CBool(strvalue)
            Else
                inbarProps.enhanceProps.StraightenPage = False
            End If

            strvalue = GetINISetting(inIniFile, "Enhance", "AutoCrop")
            If strvalue.Length > 0 Then
                inbarProps.enhanceProps.AutoCrop = CBool(strvalue)
            Else
                inbarProps.enhanceProps.AutoCrop = False
            End If

            strvalue = GetINISetting(inIniFile, "Enhance", "RemoveSpeckles")
            If strvalue.Length > 0 Then
                inbarProps.enhanceProps.RemoveSpeckles = CBool(strvalue)
            Else
                inbarProps.enhanceProps.RemoveSpeckles = False
            End If

            strvalue = GetINISetting(inIniFile, "Enhance", "ZoneRemoveLines")
            If strvalue.Length > 0 Then
                inbarProps.enhanceProps.ZoneRemoveLines = CBool(strvalue)
            Else
                inbarProps.enhanceProps.ZoneRemoveLines = False
            End If

            strvalue = GetINISetting(inIniFile, "Enhance", "ZoneRemoveSpeckles")
            If strvalue.Length > 0 Then
                inbarProps.enhanceProps.ZoneRemoveSpeckles = CBool(strvalue)
            Else
                inbarProps.enhanceProps.ZoneRemoveSpeckles = False
            End If

            strvalue = GetINISetting(inIniFile, "Enhance", "ZoneRemoveSpaces")
            If strvalue.Length > 0 Then
                inbarProps.enhanceProps.zoneRemoveSpaces = CBool(strvalue)
            Else
                inbarProps.enhanceProps.zoneRemoveSpaces = False
            End If

            strvalue = GetINISetting(inIniFile, "Enhance", "ZoneThickenCharacters")
            If strvalue.Length > 0 Then
                inbarProps.enhanceProps.ZoneThickenCharacters = CBool(strvalue)
            Else
                inbarProps.enhanceProps.ZoneThickenCharacters = False
            End If

            strvalue = GetINISetting(inIniFile, "Enhance", "ZoneSmoothEdges")
            If strvalue.Length > 0 Then
                inbarProps.enhanceProps.ZoneSmoothEdges = CBool(strvalue)
            Else
                inbarProps.enhanceProps.ZoneSmoothEdges = False
            End If

            ' Boolean.TryParse accepts only True or False in any case, with surrounding spaces
            ' allowed, so 1 gives False here, unlike the CBool reads above that treat 1 as True;
            ' this later read decides the final AutoRotate value.
            strvalue = GetINISetting(inIniFile, "Enhance", "AutoRotate")
            Dim boolv As Boolean = False
            If Boolean.TryParse(strvalue, boolv) = True Then
                inbarProps.enhanceProps.AutoRotate = CBool(strvalue)
            Else
                inbarProps.enhanceProps.AutoRotate = False
            End If

            strvalue = GetINISetting(inIniFile, "Enhance", "AdaptiveBinarization")
            If Boolean.TryParse(strvalue, boolv) = True Then
                inbarProps.enhanceProps.PerformAdaptiveBinarization = CBool(strvalue)
            Else
                inbarProps.enhanceProps.PerformAdaptiveBinarization = False
            End If

            strvalue = GetINISetting(inIniFile, "Enhance", "AdaptiveBinarization")
            If Boolean.TryParse(strvalue, boolv) = True Then
                inbarProps.enhanceProps.PerformAdaptiveBinarization = CBool(strvalue)
            Else
                inbarProps.enhanceProps.PerformAdaptiveBinarization = False
            End If

            strvalue = GetINISetting(inIniFile, "Enhance", "SimpleThresholding")
            If Boolean.TryParse(strvalue, boolv) = True Then
                inbarProps.enhanceProps.SimpleThresholding = CBool(strvalue)
            Else
                inbarProps.enhanceProps.SimpleThresholding = False
            End If

            ' The Cloud section flags use the same TryParse rule, so any text other than True or
            ' False turns them off.
            strvalue = GetINISetting(inIniFile, "Cloud", "SourceSelected")
            If Boolean.TryParse(strvalue, boolv) = True Then
                inbarProps.CloudSourceSelected = CBool(strvalue)
            Else
                inbarProps.CloudSourceSelected = False
            End If

            strvalue = GetINISetting(inIniFile, "Cloud", "DestSelected")
            If Boolean.TryParse(strvalue, boolv) = True Then
                inbarProps.CloudDestSelected = CBool(strvalue)
            Else
                inbarProps.CloudDestSelected = False
            End If

            ' The General section supplies the file-naming flags; text that is not True or False
            ' turns each off.
            strvalue = GetINISetting(inIniFile, "General", "SequenceFileName")
            If Boolean.TryParse(strvalue, boolv) = True Then
                inbarProps.SequenceFileName = CBool(strvalue)
            Else
                inbarProps.SequenceFileName = False
            End If

            strvalue = GetINISetting(inIniFile, "General", "Appendtoexisting")
            If Boolean.TryParse(strvalue, boolv) = True Then
                inbarProps.AppendToExisting = CBool(strvalue)
            Else
                inbarProps.AppendToExisting = False
            End If

            strvalue = GetINISetting(inIniFile, "Output", "PDFSaveIsMono")
            If (Not IsNothing(strvalue)) Then
                If strvalue.Length > 0 Then inbarProps.PDFSaveIsMono = CBool(strvalue)
            End If

            strvalue = GetINISetting(inIniFile, "General", "PDFcolor")
            If (Not IsNothing(strvalue)) Then
                If strvalue.Length > 0 Then inbarProps.PDFColor = CBool(strvalue)
            End If

            strvalue = GetINISetting(inIniFile, "General", "pdfGreyscale")
            If (Not IsNothing(strvalue)) Then
                If strvalue.Length > 0 Then inbarProps.PDFGreyscale = CBool(strvalue)
            End If

            strvalue = GetINISetting(inIniFile, "Redactions", "AuditInfractions")
            If (Not IsNothing(strvalue)) Then
                If strvalue.Length > 0 Then inbarProps.AuditInfractions = CBool(strvalue)
            End If

            strvalue = GetINISetting(inIniFile, "Redactions", "Auditdetails")
            If (Not IsNothing(strvalue)) Then
                If strvalue.Length > 0 Then inbarProps.AuditDetails = CBool(strvalue)
            End If

            strvalue = GetINISetting(inIniFile, "Redactions", "AuditReleasetoQC")
            If (Not IsNothing(strvalue)) Then
                If strvalue.Length > 0 Then inbarProps.AuditReleasetoQC = CBool(strvalue)
            End If

            ' Reached only when every read succeeded; the Catch instead returns the structure
            ' filled so far, so a bad value partway down leaves later fields at their defaults.
            Return inbarProps
        Catch
            MsgBox("LoadINISettings: Error saving setting value")
            Return inbarProps
        End Try

    End Function

    ''' <summary>
    ''' Loads application-wide options into IRSession, OCRSettings, ScannerProps, IndexProps and
    ''' some DocTypeProps flags. TimerWatchDelay, LoggingLevel, SleepWait and the Audits section
    ''' come from default.ini; the rest come from InProfile, which is passed to GetINISetting as a
    ''' file path, so a bare file name is looked up by Windows in its own directory. One exception
    ''' stops all remaining reads and shows a message.
    ''' </summary>
    Public Sub LoadAppSettings(ByVal InProfile As String)
        Dim strvalue As String
        Try

            WriteLog("LoadAppSettings", 4)
            ' Set before any read so it holds even when a later read throws.
            PDFSettings.PDFEncryptType = 4

            ' Numeric keys fall back when not numeric: TimerWatchDelay 2, LoggingLevel 1,
            ' SleepWait 200, SizeLimit 2, PDFResolution 200, scan resolution 200 and TWAIN source
            ' 0.
            strvalue = GetINISetting(DefaultiniFile, "General", "TimerWatchDelay")
            If (IsNumeric(strvalue)) Then
                IRSession.TimerWatchDelay = CInt(strvalue)
            Else
                IRSession.TimerWatchDelay = 2
            End If

            strvalue = GetINISetting(DefaultiniFile, "General", "LoggingLevel")
            If (IsNumeric(strvalue)) Then
                IRSession.loggingLevel = CInt(strvalue)
            Else
                IRSession.loggingLevel = 1
            End If

            ' A blank key gives False; non-Boolean text makes CBool throw, and the Catch then
            ' skips everything after it.
            strvalue = GetINISetting(InProfile, "General", "RejectToQA")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then
                IRSession.RejectToQA = CBool(strvalue)
            Else
                IRSession.RejectToQA = False
            End If

            strvalue = GetINISetting(DefaultiniFile, "General", "SleepWait")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then
                IRSession.SleepWait = CInt(strvalue)
            Else
                IRSession.SleepWait = 200
            End If

            strvalue = GetINISetting(InProfile, "General", "RejectToDest")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then
                IRSession.RejectToDest = CBool(strvalue)
            Else
                IRSession.RejectToDest = False
            End If

            strvalue = GetINISetting(InProfile, "General", "RejectToSource")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then
                IRSession.RejectToSource = CBool(strvalue)
            Else
                IRSession.RejectToSource = False
            End If

            strvalue = GetINISetting(InProfile, "General", "SizeLimit")
            If (IsNumeric(strvalue)) Then
                IRSession.DocSizeLimit = CInt(strvalue)
            Else
                IRSession.DocSizeLimit = 2
            End If

            strvalue = GetINISetting(InProfile, "General", "SizeManager")
            If Not IsNothing(strvalue) And strvalue.Length > 0 Then
                IRSession.DocSizeManager = CBool(strvalue)
            Else
                IRSession.DocSizeManager = False
            End If

            ' MouseWheelMode has no fallback, so a non-numeric value keeps whatever the session
            ' already held.
            strvalue = GetINISetting(InProfile, "General", "MouseWheelMode")
            If (IsNumeric(strvalue)) Then
                IRSession.MouseWheelMode = CLng(strvalue)
            End If
            strvalue = GetINISetting(InProfile, "General", "PDFResolution")
            If (IsNumeric(strvalue)) Then
                IRSession.RenderDPI = CLng(strvalue)
            Else
                IRSession.RenderDPI = 200
            End If

            ' GetINISetting never returns Nothing, so this assignment always runs and a blank key
            ' clears inBoxFolder to an empty string.
            strvalue = GetINISetting(InProfile, "General", "InboxFolder")
            If Not IsNothing(strvalue) Then IRSession.inBoxFolder = strvalue

            ' These DocTypeProps flags change only when the key has text, so a blank key keeps the
            ' value LoadProcessingSettings or OALoadSettings set.
            strvalue = GetINISetting(InProfile, "General", "PDFSaveIsMono")
            If (Not IsNothing(strvalue)) Then
                If strvalue.Length > 0 Then
                    DocTypeProps.PDFSaveIsMono = CBool(strvalue)
                End If
            End If

            strvalue = GetINISetting(InProfile, "General", "PDFcolor")
            If (Not IsNothing(strvalue)) Then
                If strvalue.Length > 0 Then
                    DocTypeProps.PDFColor = CBool(strvalue)
                End If
            End If

            strvalue = GetINISetting(InProfile, "General", "pdfGreyscale")
            If (Not IsNothing(strvalue)) Then
                If strvalue.Length > 0 Then
                    DocTypeProps.PDFGreyscale = CBool(strvalue)
                End If
            End If

            strvalue = GetINISetting(InProfile, "General", "AppendToExisting")
            If (Not IsNothing(strvalue)) Then
                If strvalue.Length > 0 Then
                    DocTypeProps.AppendToExisting = CBool(strvalue)
                End If
            End If

            strvalue = GetINISetting(InProfile, "General", "SequenceFileName")
            If (Not IsNothing(strvalue)) Then
                If strvalue.Length > 0 Then
                    DocTypeProps.SequenceFileName = CBool(strvalue)
                End If
            End If

            strvalue = GetINISetting(InProfile, "Mail", "Server")
            If (Not IsNothing(strvalue)) Then
                If strvalue.Length > 0 Then
                    IRSession.mailServer = strvalue
                End If
            End If

            strvalue = GetINISetting(InProfile, "Mail", "UserName")
            If (Not IsNothing(strvalue)) Then
                If strvalue.Length > 0 Then
                    IRSession.MailUser = strvalue
                End If
            End If

            strvalue = GetINISetting(InProfile, "Mail", "UserPWD")
            If (Not IsNothing(strvalue)) Then
                If strvalue.Length > 0 Then
                    IRSession.MailPWD = strvalue
                End If
            End If

            ' A non-numeric port makes CInt throw, which skips every later read in this routine.
            strvalue = GetINISetting(InProfile, "Mail", "Port")
            If (Not IsNothing(strvalue)) Then
                If strvalue.Length > 0 Then
                    IRSession.mailPort = CInt(strvalue)
                End If
            End If

            strvalue = GetINISetting(InProfile, "Mail", "EnableSSL")
            If (Not IsNothing(strvalue)) Then
                If strvalue.Length > 0 Then
                    IRSession.MailEnableSSL = CBool(strvalue)
                End If
            End If

            strvalue = GetINISetting(InProfile, "Mail", "Outlook")
            If (Not IsNothing(strvalue)) Then
                If strvalue.Length > 0 Then
                    IRSession.mailOutlook = CBool(strvalue)
                End If
            End If

            ' Assigned even when blank, so a missing key clears the special-character list.
            strvalue = GetINISetting(InProfile, "OCR", "SpecialCharacters")
            OCRSettings.OCRSpecialChars = strvalue

            ' boolv only receives TryParse's output; the value assigned afterwards comes from
            ' CBool on the same text, which TryParse has already shown is True or False.
            Dim boolv = New Boolean
            strvalue = GetINISetting(InProfile, "OCR", "IsNumeric")
            If Boolean.TryParse(strvalue, boolv) = True Then
                OCRSettings.OCRisNumeric = CBool(strvalue)
            Else
                OCRSettings.OCRisNumeric = False
            End If

            strvalue = GetINISetting(InProfile, "OCR", "IsLower")
            If Boolean.TryParse(strvalue, boolv) = True Then
                OCRSettings.OCRisLower = CBool(strvalue)
            Else
                OCRSettings.OCRisLower = False
            End If

            strvalue = GetINISetting(InProfile, "OCR", "IsUpper")
            If Boolean.TryParse(strvalue, boolv) = True Then
                OCRSettings.OCRisUpper = CBool(strvalue)
            Else
                OCRSettings.OCRisUpper = False
            End If

            strvalue = GetINISetting(InProfile, "OCR", "IsOthers")
            If Boolean.TryParse(strvalue, boolv) = True Then
                OCRSettings.OCRisOthers = CBool(strvalue)
            Else
                OCRSettings.OCRisOthers = False
            End If

            strvalue = GetINISetting(InProfile, "OCR", "RemoveGridLines")
            If Boolean.TryParse(strvalue, boolv) = True Then
                OCRSettings.OCRRemoveGridLines = CBool(strvalue)
            Else
                OCRSettings.OCRRemoveGridLines = False
            End If

            strvalue = GetINISetting(InProfile, "OCR", "RemoveGarbage")
            If Boolean.TryParse(strvalue, boolv) = True Then
                OCRSettings.OCRRemGarbage = CBool(strvalue)
            Else
                OCRSettings.OCRRemGarbage = False
            End If

            strvalue = GetINISetting(InProfile, "OCR", "RemoveUnderlines")
            If Boolean.TryParse(strvalue, boolv) = True Then
                OCRSettings.OCRRemUnderlines = CBool(strvalue)
            Else
                OCRSettings.OCRRemUnderlines = False
            End If

            strvalue = GetINISetting(InProfile, "OCR", "RemoveSpeckles")
            If Boolean.TryParse(strvalue, boolv) = True Then
                OCRSettings.OCRDespeckle = CBool(strvalue)
            Else
                OCRSettings.OCRDespeckle = False
            End If

            strvalue = GetINISetting(InProfile, "OCR", "Thicken")
            If Boolean.TryParse(strvalue, boolv) = True Then
                OCRSettings.OCRThickenCharacters = CBool(strvalue)
            Else
                OCRSettings.OCRThickenCharacters = False
            End If

            strvalue = GetINISetting(InProfile, "OCR", "Smooth")
            If Boolean.TryParse(strvalue, boolv) = True Then
                OCRSettings.OCRSmooth = CBool(strvalue)
            Else
                OCRSettings.OCRSmooth = False
            End If

            strvalue = GetINISetting(InProfile, "OCR", "Threshold")
            If Boolean.TryParse(strvalue, boolv) = True Then
                OCRSettings.OCRAdaptiveThreshold = CBool(strvalue)
            Else
                OCRSettings.OCRAdaptiveThreshold = False
            End If

            strvalue = GetINISetting(InProfile, "OCR", "InvertText")
            If Boolean.TryParse(strvalue, boolv) = True Then
                OCRSettings.OCRInvertText = CBool(strvalue)
            Else
                OCRSettings.OCRInvertText = False
            End If

            strvalue = GetINISetting(InProfile, "OCR", "AutoRotate")
            If Boolean.TryParse(strvalue, boolv) = True Then
                OCRSettings.OCRAutoRotate = CBool(strvalue)
            Else
                OCRSettings.OCRAutoRotate = False
            End If

            strvalue = GetINISetting(InProfile, "OCR", "isPortuguese")
            If Boolean.TryParse(strvalue, boolv) = True Then
                OCRSettings.isPortuguese = CBool(strvalue)
            Else
                OCRSettings.isPortuguese = False
            End If

            strvalue = GetINISetting(InProfile, "OCR", "isDutch")
            If Boolean.TryParse(strvalue, boolv) = True Then
                OCRSettings.isDutch = CBool(strvalue)
            Else
                OCRSettings.isDutch = False
            End If

            strvalue = GetINISetting(InProfile, "OCR", "isFrench")
            If Boolean.TryParse(strvalue, boolv) = True Then
                OCRSettings.isFrench = CBool(strvalue)
            Else
                OCRSettings.isFrench = False
            End If

            strvalue = GetINISetting(InProfile, "OCR", "isGerman")
            If Boolean.TryParse(strvalue, boolv) = True Then
                OCRSettings.isGerman = CBool(strvalue)
            Else
                OCRSettings.isGerman = False
            End If

            strvalue = GetINISetting(InProfile, "OCR", "isSpanish")
            If Boolean.TryParse(strvalue, boolv) = True Then
                OCRSettings.isSpanish = CBool(strvalue)
            Else
                OCRSettings.isSpanish = False
            End If

            strvalue = GetINISetting(InProfile, "OCR", "OCRMode")
            ' GetINISetting returns an empty string for a missing key, so ToLower on the next line
            ' has a string to work on.
            OCRSettings.OCRMode = strvalue

            If OCRSettings.OCRMode.ToLower = "dual" Then
                If Not IRSession.EntEdition Then OCRSettings.OCRMode = "tesseract"
            End If

            ' The final mode is chosen by case-insensitive substring. "LanmeRix-fast" becomes
            ' LanmeRix, and anything containing dual becomes dual. Everything else, blank
            ' included, becomes Tesseract.
            If strvalue.ToLower.Contains("lanmerix") Then
                OCRSettings.OCRMode = "LanmeRix"
            ElseIf strvalue.ToLower.Contains("dual") Then
                OCRSettings.OCRMode = "dual"
            Else
                OCRSettings.OCRMode = "Tesseract"
            End If

            ' The index profile name is cleared on every load, and the database type comes from
            ' the Indexing section of InProfile.
            IndexProps.IndexProfileName = ""
            IndexProps.IndexDBType = GetINISetting(InProfile, "Indexing", "IndexDBType")



            ' The same audit selection as in LoadProcessingSettings, from the same default.ini
            ' keys, so both routines produce the same strPrivacyAuditConn and whichever runs last
            ' sets it.
            IRSession.AuditDBType = GetINISetting(DefaultiniFile, "Audits", "DBType")
            IRSession.AuditSQLServer = GetINISetting(DefaultiniFile, "Audits", "SQLServer")
            IRSession.AuditSQLDBName = GetINISetting(DefaultiniFile, "Audits", "SQLDBName")
            IRSession.AuditUserName = GetINISetting(DefaultiniFile, "Audits", "UserID")
            IRSession.AuditUserPWD = GetINISetting(DefaultiniFile, "Audits", "Password")
            If IRSession.AuditDBType = "" Then IRSession.AuditDBType = "access"
            If IRSession.AuditDBType.ToLower = "access" Then
                strPrivacyAuditConn = strAuditAccessConn
            ElseIf IRSession.AuditDBType.ToLower = "sql" Then
                strPrivacyAuditConn = "Server=" & IRSession.AuditSQLServer & ";Database=" & IRSession.AuditSQLDBName & ";User ID=" & IRSession.AuditUserName & ";Password=" & IRSession.AuditUserPWD & ";"
            ElseIf IRSession.AuditDBType.ToLower = "rallatro" Then
            End If

            strvalue = GetINISetting(InProfile, "Scanning", "Resolution")
            If (IsNumeric(strvalue)) Then
                ScannerProps.ScanResolution = CInt(strvalue)
            Else
                ScannerProps.ScanResolution = 200
            End If
            ScannerProps.Mode = GetINISetting(InProfile, "Scanning", "Mode")

            strvalue = GetINISetting(InProfile, "Scanning", "TwainSourceIndex")
            If (IsNumeric(strvalue)) Then
                ScannerProps.TwainSource = CInt(strvalue)
            Else
                ScannerProps.TwainSource = 0
            End If
            ScannerProps.TwainSourceName = GetINISetting(InProfile, "Scanning", "TwainSourceName")

            strvalue = GetINISetting(InProfile, "Scanning", "Resolution")
            ScannerProps.Format = GetINISetting(InProfile, "Scanning", "Format")
            strvalue = GetINISetting(InProfile, "Scanning", "Duplex")
            ' Duplex is True for true or yes in any case; anything else, including 1, gives False.
            If strvalue.ToLower = "true" Or strvalue.ToLower = "yes" Then
                ScannerProps.Duplex = True
            Else
                ScannerProps.Duplex = False
            End If
        Catch
            MsgBox("LoadINISettings: Error saving setting value")
        End Try

    End Sub


    ''' <summary>
    ''' If(KeyVal, "") writes an empty value for Nothing so the key is not deleted. The Integer
    ''' result converts to Boolean, 0 to False and any nonzero value to True.
    ''' </summary>
    Private Function PutPPString(ByRef AppName As String, ByRef KeyName As String, ByRef KeyVal As String, ByRef PPFILE As String) As Boolean
        Dim X As Integer
        X = WritePrivateProfileString(AppName, KeyName, If(KeyVal, ""), PPFILE)
        PutPPString = (X)
    End Function

    ''' <summary>
    ''' Allocates 255 null characters as the output buffer; a VB Declare passes a ByVal String as a
    ''' writable buffer and copies it back, so sVal holds the value after the call. Left keeps only
    ''' the X characters reported: a value C:\In gives X = 5, a missing key gives 0 and "". Values
    ''' longer than 254 characters come back cut, since the API keeps one slot for the terminator.
    ''' </summary>
    Private Function GetPPString(ByRef AppName As String, ByRef KeyName As String, ByRef PPFILE As String) As String
        Dim X As Integer
        Dim sVal As String : sVal = New String(Chr(0), 255)
        X = GetPrivateProfileString(AppName, KeyName, "", sVal, 255, PPFILE)
        GetPPString = Left(sVal, X)
    End Function

    ''' <summary>
    ''' Reorders the arguments into the API's section, key, value, file order. The Boolean from
    ''' PutPPString converts back to Integer, so success comes out as -1 and failure as 0.
    ''' </summary>
    Public Function SaveINISetting(ByRef sIniFile As String, ByRef sSection As String, ByRef sKey As String, ByRef sValue As String) As Integer
        SaveINISetting = (PutPPString(sSection, sKey, sValue, sIniFile))
    End Function

    ''' <summary>
    ''' Returns an empty string, never Nothing, for a missing file, section or key, which the Length
    ''' checks in the loaders rely on.
    ''' </summary>
    Public Function GetINISetting(ByRef sIniFile As String, ByRef sSection As String, _
                                        ByRef sKey As String) As String
        GetINISetting = (GetPPString(sSection, sKey, sIniFile))
    End Function

    ''' <summary>
    ''' Returns the section names of an INI file in the order the API lists them, or an empty
    ''' collection when the file has none or does not exist.
    ''' </summary>
    Public Function GetINISectionNames(ByVal filename As String) As System.Collections.Specialized.StringCollection
        Dim sections As New System.Collections.Specialized.StringCollection()

        ' allocate buffer
        Dim buffer As Byte() = New Byte(32768) {}
        Dim bufLen As Integer = 0

        ' New Byte(32768) holds 32769 bytes, indexes 0 to 32768, and GetUpperBound(0) tells the
        ' API that 32768 of them are usable.
        bufLen = GetPrivateProfileSectionNames(buffer, buffer.GetUpperBound(0), filename)
        If bufLen > 0 Then
            Dim tmp As New System.Text.StringBuilder()
            For i As Integer = 0 To bufLen - 1
                ' Each byte becomes one character through ChrW, so only single-byte ANSI names
                ' come out unchanged; each name is added when its terminating zero is reached and
                ' empty pieces are skipped, so the bytes General, 0, Barcodes, 0 yield General and
                ' Barcodes.
                If buffer(i) <> 0 Then
                    tmp.Append(ChrW(buffer(i)))
                Else
                    ' 00 -> end of entry
                    If tmp.Length > 0 Then
                        sections.Add(tmp.ToString())
                        tmp = New System.Text.StringBuilder()
                    End If
                End If
            Next
        End If

        Return sections
    End Function
#End Region

    ''' <summary>
    ''' Inside a Structure, Dim declares Public fields, so every member here and in the structures
    ''' below is as visible as if marked Public.
    ''' </summary>
    Public Structure IndexingDef
        Dim IndexProfileName As String
        Dim IndexUsingInternalProfiles As Boolean
        Dim IndexDBType As String
        Dim indexSQLServer As String
        Dim indexSQLDBName As String
        Dim indexSQLLoginName As String
        Dim indexSQLPassword As String
        Dim indexDSNName As String
        Dim indexTableName As String
        Dim indexLibrary As String
        Dim IndexDBName As String
        Dim IndexDateSource As String
        Dim IndexDateDest As String
        Dim IndexAllowUpdates As Boolean
        Dim IndexRepeatedTitles As Boolean
        Dim IndexRepeatedName As String
        Dim IndexTitlePattern As String
        Dim SourcePath As String
        Dim DestPath As String
        Dim BackupPath As String
        Dim DocBasePath As String
        Dim UploadDocPath As String
        Dim IndexField As String
        Dim AutoIndex As Boolean
        Dim PreserveIndexValues As Boolean
        Dim IndexCreateTimeStamp As Boolean
        Dim fileRenameString As String
        Dim XMLPath As String
        Dim SavetoDB As Boolean
        Dim SaveTOXML As Boolean
        Dim SaveToCSV As Boolean
        Dim savetoPDFHeader As Boolean
        Dim DisablePrompts As Boolean
    End Structure

    ''' <summary>
    ''' LoadAppSettings fills Duplex, Format, Mode, ScanResolution, TwainSource and TwainSourceName
    ''' from the profile's Scanning section; the other fields are not set by the code here.
    ''' </summary>
    Public Structure ScannerDef
        Dim Duplex As Boolean
        Dim Format As String
        Dim RemoveBlankPages As Boolean
        Dim Mode As String
        Dim TwainLogging As Boolean
        Dim ScanResolution As Integer
        Dim BlankPageSize As Single
        Dim TwainSource As Integer
        Dim TwainSourceName As String
    End Structure

    Public Structure PageResults
        Dim Barcodes As String
        Dim BarcodePositions As String
        Dim BarcodeType As String
        Dim Confidence As String
        Dim AllBarcodes As String
        Dim AllBarcodePositions As String
        Dim AllBarcodeType As String
        Dim AllConfidence As String
        Dim RotationAngle As Integer
        Dim WhitePixels As Long
        Dim BlackPixels As Long
        Dim BlankRatio As Single
        Dim PageHeader As String
        Dim OCRText As String
        Dim RegexResults As String
        Dim RegexFields As String
        Dim TesseractOCR As String
        Dim TesseractConfidence As String
        Dim LanmeRixConfidence As String
        Dim LanmeRixOCR As String
    End Structure

    ''' <summary>
    ''' Per-split result record; myDocs holds 1001 of these.
    ''' </summary>
    Public Structure SplitResults
        Dim Barcodes As String
        Dim BarcodePositions As String
        Dim BarcodeType As String
        Dim allBarcodes As String
        Dim allConfidence As String
        Dim allPositions As String
        Dim Confidence As String
        Dim SourcePath As String
        Dim DestinationPath As String
        Dim DocType As String
        Dim DocTypeProximity As Double
        Dim DocTypeScore As Double
        Dim DocTypeTemplateID As Integer
        Dim RegexFields As String
        Dim IndexFields As String
        Dim PageHeader As String
        Dim OCRText As String
        Dim AllRegexData As String
        Dim PageCount As Integer
        Dim splitName As String
        Dim StartPage As Integer
    End Structure

    ''' <summary>
    ''' Per-file working record held in ActiveFile.
    ''' </summary>
    Public Structure FileStructure
        Dim OriginalFile As String
        Dim ActiveImage As String
        Dim SourcePDF As String
        Dim ISPDF As Boolean
        Dim DocType As String
        Dim ISSearchablePDF As Boolean
        Dim SplitCount As Integer
        Dim SplitNumber As Integer
        Dim UniqueID As String
    End Structure

    Public Structure SplittingDef
        Dim FileRenameString As String
        Dim FolderString As String
        Dim PDFAppend As Boolean
        Dim Sequence As Boolean
    End Structure

    Public Structure PDFHeaderStruct
        Dim Author As String
        Dim Keywords As String
        Dim Title As String
        Dim Subject As String
        Dim Description As String
    End Structure

    Public Structure CommsDef
        Dim UploadToHttp As Boolean
        Dim HttpSiteName As String
        Dim HttpURL As String
        Dim HttpServer As String
        Dim HttpServerUserName As String
        Dim HttpServerPassword As String
        Dim HttpSubFolder As String
        Dim FTPisSecure As Boolean
        Dim FTPPort As Integer
        Dim HttpPrivateKey As String
        Dim HttpPassPhrase As String
    End Structure

    ''' <summary>
    ''' Type of the module's Language field; nothing in the code here sets these flags.
    ''' </summary>
    Public Structure DBLanguages
        Dim ENG As Boolean
        Dim BEL As Boolean
        Dim DUT As Boolean
        Dim GER As Boolean
        Dim FRE As Boolean
        Dim ESP As Boolean
        Dim RUS As Boolean
        Dim NOR As Boolean
        Dim GRE As Boolean
    End Structure

    ''' <summary>
    ''' Expands placeholder tokens in the template sDefault for one file and returns the text. Order
    ''' matters: %filename, %filepath and %pagecount come first, then %filetype and the bracketed
    ''' [FileName], [FilePath] and [FileType], then GetOutputString for barcode and field tokens,
    ''' and %filesize last, only when still present. Each Replace uses CompareMethod.Text, so tokens
    ''' match in any case.
    ''' </summary>
    Public Function GetIndexDefault(ByVal sDefault As String, _
                                    ByRef strFileFullPath As String, _
                                    ByVal sBarcode As String, _
                                    ByVal sFields As String, _
                                    ByVal sPageCount As String) As String
        ' strFileFullPath is declared ByRef but only read here; working values go into locals.
        Dim strTempString As String = strFileFullPath
        Dim strTempCurrent As String
        Dim strTempFileName As String
        Dim strTempFileType As String
        Dim intTempSize As Long = 0

        Dim intTempCount As Integer
        Dim strTempValue As String = ""

        Try

            'Actual document path---default
            strTempCurrent = (MiningProps.DestinationFolder & "\" & Path.GetFileName(strTempString))
            strTempValue = sDefault

            'Filename without path
            strTempValue = Replace(strTempValue, "%filename", Path.GetFileNameWithoutExtension(strFileFullPath), 1, -1, CompareMethod.Text)

            strTempValue = Replace(strTempValue, "%Filename", Path.GetFileNameWithoutExtension(strFileFullPath), 1, -1, CompareMethod.Text)

            strTempValue = Replace(strTempValue, "%FileName", Path.GetFileNameWithoutExtension(strFileFullPath), 1, -1, CompareMethod.Text)

            strTempValue = Replace(strTempValue, "%filepath", strTempCurrent, 1, -1, CompareMethod.Text)
            ' [FileName] keeps the original name with its extension, a.tif in the example.
            strTempFileName = Path.GetFileName(strTempString) '"<<File Name with Extension>>"

            strTempFileType = Path.GetExtension(strTempString)
            'Page count
            strTempValue = Replace(strTempValue, "%pagecount", sPageCount, 1, -1, CompareMethod.Text)

            ' The extension is reduced without its dot and then replaced with PDF, so %filetype
            ' and [FileType] always produce PDF.
            strTempFileType = Replace(strTempFileType, ".", "")

            ' [FilePath] gets the source folder and name with a .pdf extension: C:\in\a.tif
            ' becomes C:\in\a.pdf.
            strTempString = Path.GetDirectoryName(strFileFullPath) & "\" & Path.GetFileNameWithoutExtension(strFileFullPath) & ".pdf"
            strTempFileType = "PDF"
            If strTempString = "" Then
                Return strTempValue
            End If

            'File Type
            strTempValue = Replace(strTempValue, "%filetype", strTempFileType, 1, -1, CompareMethod.Text)

            'File Name
            strTempValue = Replace(strTempValue, "[FileName]", strTempFileName, 1, -1, CompareMethod.Text)

            'File Path
            strTempValue = Replace(strTempValue, "[FilePath]", strTempString, 1, -1, CompareMethod.Text)

            'File Type
            strTempValue = Replace(strTempValue, "[FileType]", strTempFileType, 1, -1, CompareMethod.Text)

            ' Barcode and field tokens are expanded by GetOutputString with | as the delimiter and
            ' the page count; a Nothing result turns into an empty string.
            strTempValue = GetOutputString(strTempValue, sBarcode, sFields, "|", True, sPageCount)
            If IsNothing(strTempValue) Then
                Return ""
            End If
            'SIZE
            If strTempValue.ToLower.Contains("%filesize") Then
                If System.IO.File.Exists(strFileFullPath) Then
                    Dim infoReader As System.IO.FileInfo
                    infoReader = New System.IO.FileInfo(strFileFullPath)

                    ' Size in KB is the byte length divided by 1024, rounded by CLng to the
                    ' nearest even number on a half: 1536 bytes gives 1.5 and becomes 2, 2560
                    ' bytes gives 2.5 and also becomes 2.
                    intTempSize = CLng(infoReader.Length / 1024)
                    strTempValue = Replace(strTempValue, "%filesize", intTempSize, 1, -1, CompareMethod.Text)
                    strTempValue = Replace(strTempValue, "[FileSize]", intTempSize, 1, -1, CompareMethod.Text)
                Else
                    ' When the file does not exist, a template consisting only of %filesize
                    ' becomes 0; otherwise the token is left in the returned text.
                    If strTempValue.ToLower = "%filesize" Then strTempValue = "0"
                    Return strTempValue
                End If
            End If
            Return strTempValue

        Catch ex As Exception
            ' Err.Description carries the caught exception's message; the text expanded up to the
            ' failing step is returned.
            WriteLog("GetIndexDefault " & Err.Description, 1)
            Return strTempValue
        End Try

    End Function

End Module
