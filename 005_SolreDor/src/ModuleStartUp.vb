' Starts the application and holds its shared state. main refuses to start when another process
' with the same name is running. It then registers the imaging license, reads command-line
' switches, loads the UI translations and runs the main form. The other routines read and write
' processing settings through thin wrappers over the Win32 private-profile API, filling
' module-level values such as DocTypeProps, MiningProps, OCRSettings, ScannerProps and IRSession
' fields. SaveBarcodeSettings writes the same keys that LoadProcessingSettings reads,
' CreateBarcodPropsXML and ReadBarcodPropsXML carry barcode settings as XML, and GetIndexDefault
' expands file-name tokens. The structures at the end are value types, so each assignment to a
' global copies every field.
Imports System.Data.OleDb
Imports System.Math
Imports System.IO
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Formatting
Imports System.Drawing
Imports GdPicture14
Imports System.Xml
''' <summary>
''' Being a Module, every member is shared and visible without qualification, and the field
''' initializers below run once, before main's body executes.
''' </summary>
Module ModuleStartUp
    ''' <summary>
    ''' Bit flags for one feature word: each constant is a distinct power of two, so they are
    ''' combined with Or and tested with And. For example FeatRedaction Or FeatBookmarks = &amp;H21,
    ''' and (&amp;H21 And FeatInspect) = 0.
    ''' </summary>
    Public Const FeatRedaction As Integer = &H1
    Public Const FeatExtraction As Integer = &H2
    Public Const FeatInspect As Integer = &H4
    Public Const FeatAuditor As Integer = &H8
    Public Const FeatAdvFeatures As Integer = &H10
    Public Const FeatBookmarks As Integer = &H20
    Public Const FeatDocAssembly As Integer = &H40
    Public Const FeatFileSplitting As Integer = &H80

    ''' <summary>
    ''' A second flag set that reuses the same bit values, &amp;H1 to &amp;H80, as the group above.
    ''' A Feat1 value must only be tested against its own word, since Feat1BatchWatch and
    ''' FeatRedaction are both &amp;H1.
    ''' </summary>
    Public Const Feat1BatchWatch As Integer = &H1
    Public Const Feat1NLP As Integer = &H2
    Public Const Feat1CloudServices As Integer = &H4
    Public Const Feat1FormManager As Integer = &H8
    Public Const Feat1DBSearching As Integer = &H10
    Public Const Feat1DBIndexing As Integer = &H20
    Public Const Feat1DualThread As Integer = &H40
    Public Const Feat1QuadThread As Integer = &H80

    ''' <summary>
    ''' A third flag set, &amp;H1 to &amp;H20, that again overlaps the other groups and so belongs
    ''' in a separate word.
    ''' </summary>
    Public Const FeatureProEdition As Integer = &H1
    Public Const FeatureEnterpriseEdition As Integer = &H2
    Public Const FeatureIndexing As Integer = &H4
    Public Const FeatureFormManager As Integer = &H8
    Public Const FeatureCloudServices As Integer = &H10
    Public Const FeatureViewOnly As Integer = &H20

    Private license As QlmLicenseLib.QlmLicense = New QlmLicenseLib.QlmLicense
    ''' <summary>
    ''' Constructed during module initialization, before main runs its single-instance check; main
    ''' later passes this same instance to Application.Run.
    ''' </summary>
    Public MainForm As New frmMain
    ''' <summary>
    ''' Both paths point into the settings subfolder of the startup directory. DefaultiniFile
    ''' supplies the application-wide keys (General timing and logging, Audits) that the loaders
    ''' read whatever profile is passed in.
    ''' </summary>
    Public DefaultiniFile As String = System.Windows.Forms.Application.StartupPath & "\settings\default.ini"
    Public DefaultbarcodeiniFile As String = System.Windows.Forms.Application.StartupPath & "\settings\1dbarcodes.ini"
    ''' <summary>
    ''' Filled by the loaders. OALoadSettings replaces MiningProps and DocTypeProps as a whole,
    ''' LoadProcessingSettings sets only MiningProps' anchor fields, and LoadAppSettings sets
    ''' selected DocTypeProps fields.
    ''' </summary>
    Public MiningProps As MiningDef
    Public DocTypeProps As structBarcode
    ''' <summary>
    ''' VB array bounds are inclusive upper bounds, so these hold 26, 26 and 6 elements (indices 0
    ''' to 25 and 0 to 5).
    ''' </summary>
    Public MiningPropsArray(25) As MiningDef
    Public ProcessPropsArray(25) As structBarcode
    Public DocTypePropsArray(5) As structBarcode
    Public CommProps As CommsDef
    ''' <summary>
    ''' Set by main when an argument contains '.ini'; if several do, the last one wins.
    ''' </summary>
    Public CommandLineFile As String
    Public strOutboundRegex As String
    Public strOutboundOCRChars As String
    Public strOutboundFieldName As String
    ''' <summary>
    ''' Set True by main for either service switch and otherwise stays False.
    ''' </summary>
    Public RunningAsService As Boolean = False
    'Database Variables
    Public SettingDatabaseFile As String = App_Path() & "EldaDor.mdb"
    ''' <summary>
    ''' Built once from the initial SettingDatabaseFile when the module initializes. Later changes
    ''' to SettingDatabaseFile, including the '.mdb' argument handled in main, do not rebuild this
    ''' string.
    ''' </summary>
    Public indexConnString As String = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & SettingDatabaseFile & "; User Id=; Password="
    ''' <summary>
    ''' Folders under the user's My Documents. LoadProcessingSettings replaces QCFolder with a
    ''' profile's Output/QCFolder value when that value is non-empty, and SaveBarcodeSettings writes
    ''' the current value back.
    ''' </summary>
    Public ProjectFolder As String = FileIO.SpecialDirectories.MyDocuments & "\ComposerPDF"
    Public QCFolder As String = FileIO.SpecialDirectories.MyDocuments & "\EldaDorQC"
    Public BackupFolder As String = FileIO.SpecialDirectories.MyDocuments & "\ComposerBackup"
    ''' <summary>
    ''' 1001 result slots, indices 0 to 1000.
    ''' </summary>
    Public myDocs(1000) As SplitResults
    Public ActiveFile As FileStructure
    Public ScannerProps As ScannerDef
    Public globalEnhanceProps As EnhancementDef
    Public ProfileDataSet As DataSet
    Public objIndexAdminDS As DataSet
    Public IndexProps As IndexingDef
    ''' <summary>
    ''' 26 watch-folder entries, indices 0 to 25.
    ''' </summary>
    Public MyWatch(25) As WatchFolderSvcOBJ
    Public myPDFHeader As PDFHeaderStruct
    Public Language As DBLanguages
    ''' <summary>
    ''' Translated UI strings keyed by dbLanguage ID. Only loadLanguages creates this table, and
    ''' only for a non-English language; GetLanguageText reads it.
    ''' </summary>
    Public langMainDic As Hashtable
    Public strMsgboxTemp As String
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
    ''' Ansi ('A') entry points of the profile API, so strings are marshalled through the system
    ''' code page. GetPrivateProfileString copies lpDefault when the key is missing and returns the
    ''' number of characters copied, not counting the terminator.
    ''' </summary>
    Public Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal lSize As Integer, ByVal lpfilename As String) As Integer
    ''' <summary>
    ''' Returns nonzero on success and creates the file and the section when they do not yet exist.
    ''' </summary>
    Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lplFileName As String) As Integer
    ''' <summary>
    ''' Takes a Byte buffer because the result is a run of names, each ended by a zero byte, with an
    ''' extra zero at the end; GetINISectionNames splits it.
    ''' </summary>
    Private Declare Function GetPrivateProfileSectionNames Lib "KERNEL32.DLL" Alias "GetPrivateProfileSectionNamesA" (ByVal lpReturnedString As Byte(), ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Windows Forms needs the UI thread in a single-threaded apartment, which this attribute gives
    ''' the entry point.
    ''' </summary>
    <STAThread()> _
    Public Sub main(ByVal sArgs As String())
        Dim inarg As String = ""

        ' GetProcessesByName also returns this process, so the check is true only when another
        ' process with the same name exists. It runs first, so a duplicate start logs nothing and
        ' registers no license.
        If checkExistProcess() Then
            MsgBox("An existing process is running, please close it first")
            Exit Sub
        End If
        WriteLog("Main start at " & Now().ToShortTimeString, 1)
        ' Registered before Application.Run, so imaging calls made by the form run with the
        ' license already loaded.
        LoadGDLicense()

        ' Cleared first so that only a D0CSITC argument enables it.
        IRSession.watchDITC = False
        ' Each argument is tested against every switch, so one argument can set several values.
        ' RUN$ERVICE, '.ini' and '.mdb' are matched case-sensitively, while D0CSITC is matched
        ' after upper-casing the argument.
        If sArgs.Length <> 0 Then
            For Each inarg In sArgs
                If inarg.Contains("RUN$ERVICE") Then
                    RunningAsService = True
                End If
                If inarg.ToUpper.Contains("D0CSITC") Then
                    RunningAsService = True
                    IRSession.watchDITC = True
                End If
                If inarg.Contains(".ini") Then
                    CommandLineFile = inarg
                End If
                If inarg.Contains(".mdb") Then
                    ' The argument is appended to App_Path, not used as a full path, so 'alt.mdb'
                    ' resolves inside the application folder.
                    SettingDatabaseFile = App_Path() & inarg
                End If
            Next
        End If

        ' loadLanguages runs after argument parsing, so a '.mdb' argument decides which database
        ' supplies the translations. Application.Run blocks until MainForm closes. An exception
        ' thrown by the language load, or one that propagates out of Run, is shown in a message
        ' box and main returns.
        Try
            loadLanguages(DefaultiniFile)
            Application.Run(MainForm)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a GdPicture LicenseManager and registers the application's key with it; main calls
    ''' this once before starting the form.
    ''' </summary>
    Public Sub LoadGDLicense()
        Dim registerGD As LicenseManager = New LicenseManager()
        WriteLog("LoadPDFImagingLicense", 1)
        registerGD.RegisterKEY("GDPICTURE_LICENSE_KEY_PLACEHOLDER")
    End Sub
    ''' <summary>
    ''' Fills IRSession, DocTypeProps, OCRSettings and ScannerProps from two INI files. Timing,
    ''' logging, SleepWait and audit keys come from DefaultiniFile; everything else comes from the
    ''' profile path InProfile. Non-numeric values fall back to fixed defaults. The CBool keys
    ''' accept 'True', 'False' or numbers and throw on other text. One Try covers the whole method,
    ''' so the first bad value shows the message box and leaves every later setting at its previous
    ''' value.
    ''' </summary>
    Public Sub LoadAppSettings(ByVal InProfile As String)
        Dim settingval As String
        Dim isnoval As Boolean
        Try
            WriteLog("LoadAppSettings", 4)
            ' Assigned on every call, before any INI value is read.
            PDFSettings.PDFEncryptType = 4
            ' GetINISetting returns an empty string for a missing key, so IsNumeric fails and the
            ' default applies. Example: TimerWatchDelay missing gives 2, while '5' gives 5.
            settingval = GetINISetting(DefaultiniFile, "General", "TimerWatchDelay")
            If IsNumeric(settingval) Then
                IRSession.TimerWatchDelay = CInt(settingval)
            Else
                IRSession.TimerWatchDelay = 2
            End If
            settingval = GetINISetting(DefaultiniFile, "General", "LoggingLevel")
            If IsNumeric(settingval) Then
                IRSession.loggingLevel = CInt(settingval)
            Else
                IRSession.loggingLevel = 1
            End If
            ' GetINISetting never returns Nothing, because GetPPString always returns a Left$
            ' substring, so the empty-string test is the one that matters. A missing RejectToQA
            ' therefore gives False.
            settingval = GetINISetting(InProfile, "General", "RejectToQA")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                IRSession.RejectToQA = CBool(settingval)
            Else
                IRSession.RejectToQA = False
            End If

            settingval = GetINISetting(DefaultiniFile, "General", "SleepWait")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                IRSession.SleepWait = CInt(settingval)
            Else
                IRSession.SleepWait = 200
            End If

            settingval = GetINISetting(InProfile, "General", "RejectToDest")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                IRSession.RejectToDest = CBool(settingval)
            Else
                IRSession.RejectToDest = False
            End If

            settingval = GetINISetting(InProfile, "General", "RejectToSource")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                IRSession.RejectToSource = CBool(settingval)
            Else
                IRSession.RejectToSource = False
            End If

            ' Example: SizeLimit=10 gives 10, while a missing or 'ten' value gives 2.
            settingval = GetINISetting(InProfile, "General", "SizeLimit")
            If IsNumeric(settingval) Then
                IRSession.DocSizeLimit = CInt(settingval)
            Else
                IRSession.DocSizeLimit = 2
            End If

            settingval = GetINISetting(InProfile, "General", "SizeManager")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                IRSession.DocSizeManager = CBool(settingval)
            Else
                IRSession.DocSizeManager = False
            End If
            ' No else branch: a missing or non-numeric value leaves MouseWheelMode as it was.
            settingval = GetINISetting(InProfile, "General", "MouseWheelMode")
            If IsNumeric(settingval) Then
                IRSession.MouseWheelMode = CLng(settingval)
            End If
            settingval = GetINISetting(InProfile, "General", "PDFResolution")
            If IsNumeric(settingval) Then
                IRSession.RenderDPI = CLng(settingval)
            Else
                IRSession.RenderDPI = 200
            End If
            ' The value is never Nothing, so this always assigns, and a missing key sets
            ' inBoxFOlder to an empty string.
            settingval = GetINISetting(InProfile, "General", "InboxFolder")
            If Not IsNothing(settingval) Then
                IRSession.inBoxFOlder = settingval
            End If
            ' These DocTypeProps keys apply only when non-empty, so a missing key keeps the value
            ' already held instead of resetting it.
            settingval = GetINISetting(InProfile, "General", "PDFSaveIsMono")
            If Not IsNothing(settingval) Then
                If settingval.Length > 0 Then
                    DocTypeProps.PDFSaveIsMono = CBool(settingval)
                End If
            End If
            settingval = GetINISetting(InProfile, "General", "PDFcolor")
            If Not IsNothing(settingval) Then
                If settingval.Length > 0 Then
                    DocTypeProps.PDFColor = CBool(settingval)
                End If
            End If
            settingval = GetINISetting(InProfile, "General", "pdfGreyscale")
            If Not IsNothing(settingval) Then
                If settingval.Length > 0 Then
                    DocTypeProps.PDFGreyscale = CBool(settingval)
                End If
            End If
            settingval = GetINISetting(InProfile, "General", "AppendToExisting")
            If Not IsNothing(settingval) Then
                If settingval.Length > 0 Then
                    DocTypeProps.AppendToExisting = CBool(settingval)
                End If
            End If
            settingval = GetINISetting(InProfile, "General", "SequenceFileName")
            If Not IsNothing(settingval) Then
                If settingval.Length > 0 Then
                    DocTypeProps.SequenceFileName = CBool(settingval)
                End If
            End If

            ' Mail keys follow the same non-empty rule. Port goes through CInt, so a non-numeric
            ' port throws and ends the load in the Catch.
            settingval = GetINISetting(InProfile, "Mail", "Server")
            If Not IsNothing(settingval) Then
                If settingval.Length > 0 Then
                    IRSession.mailServer = settingval
                End If
            End If

            settingval = GetINISetting(InProfile, "Mail", "UserName")
            If Not IsNothing(settingval) Then
                If settingval.Length > 0 Then
                    IRSession.MailUser = settingval
                End If
            End If

            settingval = GetINISetting(InProfile, "Mail", "UserPWD")
            If Not IsNothing(settingval) Then
                If settingval.Length > 0 Then
                    IRSession.MailPWD = settingval
                End If
            End If

            settingval = GetINISetting(InProfile, "Mail", "Port")
            If Not IsNothing(settingval) Then
                If settingval.Length > 0 Then
                    IRSession.mailPort = CInt(settingval)
                End If
            End If


            settingval = GetINISetting(InProfile, "Mail", "EnableSSL")
            If Not IsNothing(settingval) Then
                If settingval.Length > 0 Then
                    IRSession.MailEnableSSL = CBool(settingval)
                End If
            End If

            settingval = GetINISetting(InProfile, "Mail", "Outlook")
            If Not IsNothing(settingval) Then
                If settingval.Length > 0 Then
                    IRSession.mailOutlook = CBool(settingval)
                End If
            End If

            ' Copied verbatim, so a missing key clears OCRSpecialChars to an empty string.
            settingval = GetINISetting(InProfile, "OCR", "SpecialCharacters")
            OCRSettings.OCRSpecialChars = settingval
            ' Boolean.TryParse accepts only 'True' or 'False', in any case and with surrounding
            ' whitespace. Here '1' or 'yes' falls to False, unlike the CBool keys above, where '1'
            ' gives True.
            settingval = GetINISetting(InProfile, "OCR", "IsNumeric")
            If Boolean.TryParse(settingval, isnoval) Then
                OCRSettings.OCRisNumeric = CBool(settingval)
            Else
                OCRSettings.OCRisNumeric = False
            End If
            settingval = GetINISetting(InProfile, "OCR", "IsLower")
            If Boolean.TryParse(settingval, isnoval) Then
                OCRSettings.OCRisLower = CBool(settingval)
            Else
                OCRSettings.OCRisLower = False
            End If
            settingval = GetINISetting(InProfile, "OCR", "IsUpper")
            If Boolean.TryParse(settingval, isnoval) Then
                OCRSettings.OCRisUpper = CBool(settingval)
            Else
                OCRSettings.OCRisUpper = False
            End If
            settingval = GetINISetting(InProfile, "OCR", "IsOthers")
            If Boolean.TryParse(settingval, isnoval) Then
                OCRSettings.OCRisOthers = CBool(settingval)
            Else
                OCRSettings.OCRisOthers = False
            End If
            settingval = GetINISetting(InProfile, "OCR", "RemoveGridLines")
            If Boolean.TryParse(settingval, isnoval) Then
                OCRSettings.OCRRemoveGridLines = CBool(settingval)

            Else
                OCRSettings.OCRRemoveGridLines = False
            End If
            settingval = GetINISetting(InProfile, "OCR", "RemoveGarbage")
            If Boolean.TryParse(settingval, isnoval) Then
                OCRSettings.OCRRemGarbage = CBool(settingval)
            Else
                OCRSettings.OCRRemGarbage = False
            End If
            settingval = GetINISetting(InProfile, "OCR", "RemoveUnderlines")
            If Boolean.TryParse(settingval, isnoval) Then
                OCRSettings.OCRRemUnderlines = CBool(settingval)
            Else
                OCRSettings.OCRRemUnderlines = False
            End If
            settingval = GetINISetting(InProfile, "OCR", "RemoveSpeckles")
            If Boolean.TryParse(settingval, isnoval) Then
                OCRSettings.OCRDespeckle = CBool(settingval)
            Else
                OCRSettings.OCRDespeckle = False
            End If
            settingval = GetINISetting(InProfile, "OCR", "Thicken")
            If Boolean.TryParse(settingval, isnoval) Then
                OCRSettings.OCRThickenCharacters = CBool(settingval)
            Else
                OCRSettings.OCRThickenCharacters = False
            End If
            settingval = GetINISetting(InProfile, "OCR", "Smooth")
            If Boolean.TryParse(settingval, isnoval) Then
                OCRSettings.OCRSmooth = CBool(settingval)
            Else
                OCRSettings.OCRSmooth = False
            End If
            settingval = GetINISetting(InProfile, "OCR", "Threshold")
            If Boolean.TryParse(settingval, isnoval) Then
                OCRSettings.OCRAdaptiveThreshold = CBool(settingval)
            Else
                OCRSettings.OCRAdaptiveThreshold = False
            End If
            settingval = GetINISetting(InProfile, "OCR", "InvertText")
            If Boolean.TryParse(settingval, isnoval) Then
                OCRSettings.OCrInvertText = CBool(settingval)
            Else
                OCRSettings.OCrInvertText = False
            End If
            settingval = GetINISetting(InProfile, "OCR", "AutoRotate")
            If Boolean.TryParse(settingval, isnoval) Then
                OCRSettings.OCRAutoRotate = CBool(settingval)
            Else
                OCRSettings.OCRAutoRotate = False
            End If

            ' The per-language OCR flags use the same TryParse rule, and several may be True at
            ' once.
            settingval = GetINISetting(InProfile, "OCR", "isPortuguese")
            If Boolean.TryParse(settingval, isnoval) Then
                OCRSettings.isPortuguese = CBool(settingval)
            Else
                OCRSettings.isPortuguese = False
            End If

            settingval = GetINISetting(InProfile, "OCR", "isDutch")
            If Boolean.TryParse(settingval, isnoval) Then
                OCRSettings.isDutch = CBool(settingval)
            Else
                OCRSettings.isDutch = False
            End If

            settingval = GetINISetting(InProfile, "OCR", "isFrench")
            If Boolean.TryParse(settingval, isnoval) Then
                OCRSettings.isFrench = CBool(settingval)
            Else
                OCRSettings.isFrench = False
            End If

            settingval = GetINISetting(InProfile, "OCR", "isGerman")
            If Boolean.TryParse(settingval, isnoval) Then
                OCRSettings.isGerman = CBool(settingval)
            Else
                OCRSettings.isGerman = False
            End If

            settingval = GetINISetting(InProfile, "OCR", "isSpanish")
            If Boolean.TryParse(settingval, isnoval) Then
                OCRSettings.isSpanish = CBool(settingval)
            Else
                OCRSettings.isSpanish = False
            End If

            ' Assigned straight from the profile, then normalized below by substring match.
            settingval = GetINISetting(InProfile, "OCR", "OCRMode")
            OCRSettings.OCRMode = settingval
            If OCRSettings.OCRMode.ToLower = "dual" AndAlso IRSession.EntEdition = False Then
                OCRSettings.OCRMode = "tesseract"
            End If
            ' The stored mode comes from the raw key by case-insensitive substring. Example:
            ' 'DocuFi Pro' gives DocuFi, 'Dual' gives dual, and an empty or any other value gives
            ' Tesseract.
            If settingval.ToLower.Contains("docufi") Then
                OCRSettings.OCRMode = "DocuFi"
            ElseIf settingval.ToLower.Contains("dual") Then
                OCRSettings.OCRMode = "dual"
            Else
                OCRSettings.OCRMode = "Tesseract"
            End If
            ' Clears the index profile name each time application settings are loaded.
            IndexProps.IndexProfileName = ""


            'audit credentials common
            IRSession.AuditDBType = GetINISetting(DefaultiniFile, "Audits", "DBType")
            IRSession.AuditSQLServer = GetINISetting(DefaultiniFile, "Audits", "SQLServer")
            IRSession.AuditSQLDBName = GetINISetting(DefaultiniFile, "Audits", "SQLDBName")
            IRSession.AuditUserName = GetINISetting(DefaultiniFile, "Audits", "UserID")
            IRSession.AuditUserPWD = GetINISetting(DefaultiniFile, "Audits", "Password")
            ' An empty DBType defaults to access. The type is lowercased before comparison, so
            ' 'SQL' and 'sql' take the same branch. 'docsitc' and any other type leave
            ' strPrivacyAuditConn unchanged.
            If IRSession.AuditDBType = "" Then
                IRSession.AuditDBType = "access"
            End If
            If IRSession.AuditDBType.ToLower = "access" Then
                strPrivacyAuditConn = strAuditAccessConn
            ElseIf IRSession.AuditDBType.ToLower = "sql" Then
                ' Example: server srv, database Audit, user u, password p give
                ' 'Server=srv;Database=Audit;User ID=u;Password=p;'.
                strPrivacyAuditConn = "Server=" & IRSession.AuditSQLServer & ";Database=" & IRSession.AuditSQLDBName & ";User ID=" & IRSession.AuditUserName & ";Password=" & IRSession.AuditUserPWD & ";"
            ElseIf IRSession.AuditDBType.ToLower = "docsitc" Then
            End If
            'scanning properties
            settingval = GetINISetting(InProfile, "Scanning", "Resolution")
            ' Resolution defaults to 200 and the TWAIN source index to 0 when not numeric. Mode,
            ' TwainSourceName and Format are copied as-is and are empty when missing.
            If IsNumeric(settingval) Then
                ScannerProps.ScanResolution = CInt(settingval)
            Else
                ScannerProps.ScanResolution = 200
            End If
            ScannerProps.Mode = GetINISetting(InProfile, "Scanning", "Mode")

            settingval = GetINISetting(InProfile, "Scanning", "TwainSourceIndex")
            If IsNumeric(settingval) Then
                ScannerProps.TwainSource = CInt(settingval)
            Else
                ScannerProps.TwainSource = 0
            End If
            ScannerProps.TwainSourceName = GetINISetting(InProfile, "Scanning", "TwainSourceName")

            settingval = GetINISetting(InProfile, "Scanning", "Resolution")
            ScannerProps.Format = GetINISetting(InProfile, "Scanning", "Format")
            settingval = GetINISetting(InProfile, "Scanning", "Duplex")
            ' Duplex is True only for 'true' or 'yes' in any case; '1' or an empty value gives
            ' False.
            If settingval.ToLower = "true" Or settingval.ToLower = "yes" Then
                ScannerProps.Duplex = True
            Else
                ScannerProps.Duplex = False
            End If
        Catch ex As Exception
            MsgBox("LoadINISettings: Error saving setting value")
        End Try
    End Sub
    ''' <summary>
    ''' Writes DocTypeProps, the anchor fields of MiningProps and QCFolder to
    ''' settings\&lt;Inprofile&gt;.ini under App_Path, so Inprofile is a bare profile name. It uses
    ''' the section and key names that LoadProcessingSettings reads, so a load after a save restores
    ''' these values. Booleans and numbers become text through implicit conversion, for example
    ''' 'True' or '3'. The result reports only whether an exception occurred; the result of each
    ''' individual write does not affect it.
    ''' </summary>
    Public Function SaveBarcodeSettings(ByVal Inprofile As String) As Boolean

        Try
            Dim fProfile As String = App_Path() & "settings\" & Inprofile & ".ini"
            Dim exists As Boolean = File.Exists(Inprofile)
            Dim settingval As String
            ' The anchor is packed as 'word:X:Y:Width:Height:' with a trailing colon, for example
            ' 'Total:10:20:300:40:'. LoadProcessingSettings splits on ':' and reads parts 0 to 4,
            ' so the word itself must not contain a colon. When AnchorString is Nothing, an empty
            ' value is written, and a load then skips the anchor.
            Dim AnchorString As String = ""
            If Not IsNothing(MiningProps.AnchorString) Then
                AnchorString = MiningProps.AnchorString & ":"
                If Not IsNothing(MiningProps.AnchorROI.X) Then
                    AnchorString = AnchorString & MiningProps.AnchorROI.X.ToString & ":" & MiningProps.AnchorROI.Y.ToString & ":"
                    AnchorString = AnchorString & MiningProps.AnchorROI.Width.ToString & ":" & MiningProps.AnchorROI.Height.ToString & ":"
                End If
            End If

            ' Each call rewrites one key in place; keys already in the file that are not written
            ' here stay as they are.
            SaveINISetting(fProfile, "Output", "RemoveCSVHeader", DocTypeProps.RemoveCSVHeader.ToString)
            SaveINISetting(fProfile, "Output", "SaveCSVFrequency", DocTypeProps.SaveCSVFrequency.ToString)
            SaveINISetting(fProfile, "Output", "QCFolder", QCFolder)
            SaveINISetting(fProfile, "Output", "SavetoJPG", DocTypeProps.SavetoJPG.ToString)
            SaveINISetting(fProfile, "Output", "PDFSaveIsMono", DocTypeProps.PDFSaveIsMono.ToString)
            SaveINISetting(fProfile, "ZoneOCR", "MandatoryZones", DocTypeProps.MandatoryZones)
            SaveINISetting(fProfile, "ZoneOCR", "AnchorWord", AnchorString)

            SaveINISetting(fProfile, "Enhance", "Threshold", DocTypeProps.enhanceProps.AdvThreshold.ToString)
            SaveINISetting(fProfile, "Enhance", "Sensitivity", DocTypeProps.enhanceProps.AdvSensitivity.ToString)
            SaveINISetting(fProfile, "Enhance", "SmoothingKernel", DocTypeProps.enhanceProps.AdvSmoothKernel.ToString)
            SaveINISetting(fProfile, "Enhance", "StraightenPage", DocTypeProps.enhanceProps.StraightenPage.ToString)
            SaveINISetting(fProfile, "Enhance", "AutoCrop", DocTypeProps.enhanceProps.AutoCrop.ToString)
            SaveINISetting(fProfile, "Enhance", "AutoRotate", DocTypeProps.enhanceProps.AutoRotate.ToString)
            SaveINISetting(fProfile, "Enhance", "RemoveSpeckles", DocTypeProps.enhanceProps.RemoveSpeckles.ToString)
            SaveINISetting(fProfile, "Enhance", "DespeckleStrength", DocTypeProps.enhanceProps.DespeckleStrength.ToString)
            SaveINISetting(fProfile, "Enhance", "RemoveBlankPages", DocTypeProps.enhanceProps.RemoveBlankPages.ToString)
            SaveINISetting(fProfile, "Enhance", "RemoveBlankRatio", DocTypeProps.enhanceProps.BlankRatio.ToString)
            SaveINISetting(fProfile, "Enhance", "AdaptiveBinarization", DocTypeProps.enhanceProps.PerformAdaptiveBinarization.ToString)
            SaveINISetting(fProfile, "Enhance", "SimpleThresholding", DocTypeProps.enhanceProps.SimpleThresholding.ToString)
            SaveINISetting(fProfile, "Enhance", "ZoneSmoothEdges", DocTypeProps.enhanceProps.ZoneSmoothEdges.ToString)
            SaveINISetting(fProfile, "Enhance", "ZoneThickenCharacters", DocTypeProps.enhanceProps.ZoneThickenCharacters.ToString)
            SaveINISetting(fProfile, "Enhance", "ZoneRemoveSpeckles", DocTypeProps.enhanceProps.ZoneRemoveSpeckles.ToString)
            SaveINISetting(fProfile, "Enhance", "ZoneRemoveLines", DocTypeProps.enhanceProps.ZoneRemoveLines.ToString)
            SaveINISetting(fProfile, "Enhance", "ZoneRemoveSpaces", DocTypeProps.enhanceProps.zoneRemoveSpaces.ToString)

            SaveINISetting(fProfile, "Barcodes", "BarcodeType", DocTypeProps.Type)

            SaveINISetting(fProfile, "Barcodes", "Code39ExpectStartStop", DocTypeProps.Code39ExpectStartStop)

            SaveINISetting(fProfile, "Barcodes", "BarcodeIsNumeric", DocTypeProps.ISNumeric)
            SaveINISetting(fProfile, "Barcodes", "ExtendedCode39", DocTypeProps.ExtendedCode39)
            SaveINISetting(fProfile, "Barcodes", "BookmarkSplits", DocTypeProps.BookmarkSplits)
            SaveINISetting(fProfile, "Barcodes", "BarcodeConfidence", DocTypeProps.Confidencethreshold)
            SaveINISetting(fProfile, "Barcodes", "RejectOnFirstPageNoBarcode", DocTypeProps.RejectOnNoFirstPageBardcode.ToString)
            SaveINISetting(fProfile, "Barcodes", "BookmarkLayout", DocTypeProps.bookmarkLayout)
            SaveINISetting(fProfile, "Barcodes", "RemoveSepPage", DocTypeProps.RemoveSepPage)
            SaveINISetting(fProfile, "Barcodes", "Expect2Pages", DocTypeProps.TwoPagesExpected)
            SaveINISetting(fProfile, "Barcodes", "CoverPage", DocTypeProps.CoverPage)
            SaveINISetting(fProfile, "Barcodes", "MinLength", DocTypeProps.MinLength)
            SaveINISetting(fProfile, "Barcodes", "MaxLength", DocTypeProps.MaxLength)
            SaveINISetting(fProfile, "Barcodes", "BarDelimiter", DocTypeProps.BarDelimiter)
            SaveINISetting(fProfile, "Barcodes", "BarcodesExpected", DocTypeProps.ExpectedBarcodeCount.ToString)
            SaveINISetting(fProfile, "Barcodes", "SeparatorScript", DocTypeProps.SeparatorSCript)

            SaveINISetting(fProfile, "Barcodes", "StampBarcodes", DocTypeProps.StampBarcodes.ToString)
            SaveINISetting(fProfile, "Barcodes", "StampVertical", DocTypeProps.StampVertical.ToString)
            SaveINISetting(fProfile, "Barcodes", "StampEncoding", DocTypeProps.StampEncoding)
            SaveINISetting(fProfile, "Barcodes", "StampShowText", DocTypeProps.StampShowText.ToString)
            SaveINISetting(fProfile, "Barcodes", "StampXpos", DocTypeProps.StampXpos.ToString)
            SaveINISetting(fProfile, "Barcodes", "StampYpos", DocTypeProps.StampYpos.ToString)
            SaveINISetting(fProfile, "Barcodes", "Stamp1DWidth", DocTypeProps.Stamp1DWidth.ToString)
            SaveINISetting(fProfile, "Barcodes", "Stamp1DHeight", DocTypeProps.Stamp1DHeight.ToString)
            SaveINISetting(fProfile, "Barcodes", "SplitCount", DocTypeProps.SplitCount.ToString)
            SaveINISetting(fProfile, "Barcodes", "SplitEveryN", DocTypeProps.SplitEveryN)
            SaveINISetting(fProfile, "Barcodes", "SplitOnCommon", DocTypeProps.SplitOnCommon)
            SaveINISetting(fProfile, "Barcodes", "SplitIfContains", DocTypeProps.SplitIfContains)
            SaveINISetting(fProfile, "Barcodes", "SplitContainsString", DocTypeProps.SplitOnCOntainingString)
            SaveINISetting(fProfile, "Barcodes", "BarcodeRegex", DocTypeProps.RegexPattern)
            SaveINISetting(fProfile, "Barcodes", "LineJump", DocTypeProps.LineJump)
            SaveINISetting(fProfile, "Barcodes", "SkewTolerance", DocTypeProps.SkewTolerance)
            SaveINISetting(fProfile, "Barcodes", "NoiseReduction", DocTypeProps.NoiseReduction)
            SaveINISetting(fProfile, "Barcodes", "UseOversampling", DocTypeProps.UseOverSampling)
            SaveINISetting(fProfile, "Barcodes", "MedianFilter", DocTypeProps.MedianFilter)

            SaveINISetting(fProfile, "Redactions", "AUditInfractions", DocTypeProps.AuditInfractions.ToString)
            SaveINISetting(fProfile, "Redactions", "AUditDetails", DocTypeProps.AuditDetails.ToString)
            SaveINISetting(fProfile, "Redactions", "AuditReleasetoQC", DocTypeProps.AuditReleasetoQC.ToString)

            ' Written to the same Barcodes section as the other barcode keys; a key's position in
            ' the file does not matter to the profile API.
            SaveINISetting(fProfile, "Barcodes", "SearchOrder", DocTypeProps.SearchOrder)

            Return True
        Catch ex As Exception
            MsgBox("LoadINISettings: Error saving setting value")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds a structBarcode for one document-type profile from settings\&lt;Indoctype&gt;.ini, or
    ''' from settings\1dbarcodes.ini when that file is missing. It starts from hard-coded defaults,
    ''' overrides them from the INI where values are present, and returns the struct. It also sets
    ''' IRSession.SelectedProfileName, the audit connection string, QCFolder and the anchor fields
    ''' of MiningProps. If a conversion throws, the message box appears and the partly filled struct
    ''' is still returned.
    ''' </summary>
    Public Function LoadProcessingSettings(ByVal Indoctype As String) As structBarcode
        Dim settingval As String
        Dim isnoval As Boolean
        Dim retbarcodeprops As structBarcode = New structBarcode
        Dim dtret As Boolean
        Dim exists As Boolean
        Try
            IRSession.SelectedProfileName = Indoctype
            WriteLog("LoadProcessingSettings", 4)
            Dim fProfile As String = App_Path() & "settings\" & Indoctype & ".ini"
            exists = File.Exists(fProfile)
            ' With this fallback, an unknown or new profile name still loads values from the
            ' shared barcode file.
            If exists = False Then
                fProfile = App_Path() & "settings\" & "1dbarcodes.ini"
            End If
            retbarcodeprops.ISNumeric = False
            retbarcodeprops.Code39ExpectStartStop = False
            retbarcodeprops.ISNumeric = False
            retbarcodeprops.Confidencethreshold = 4
            retbarcodeprops.TwoPagesExpected = False
            retbarcodeprops.RemoveSepPage = False
            retbarcodeprops.RemoveSecondSepPage = False
            retbarcodeprops.SplitIfContains = False
            retbarcodeprops.SplitOnCommon = False
            retbarcodeprops.BookmarkSplits = False
            retbarcodeprops.SplitOnCOntainingString = ""
            retbarcodeprops.RegexPattern = ""
            retbarcodeprops.SplitEveryN = False
            retbarcodeprops.SplitCount = 0
            retbarcodeprops.AppendToExisting = False
            retbarcodeprops.SequenceFileName = False
            retbarcodeprops.PDFSaveIsMono = False
            retbarcodeprops.PDFColor = False
            retbarcodeprops.PDFGreyscale = False

            retbarcodeprops.CoverPage = False
            retbarcodeprops.RemoveCSVHeader = False
            retbarcodeprops.SaveCSVFrequency = 0
            ' Five pipe-separated flags with only the first set. ZoneOCR/MandatoryZones replaces
            ' the whole string when present.
            retbarcodeprops.MandatoryZones = "1|0|0|0|0"
            retbarcodeprops.RejectOnNoFirstPageBardcode = False

            'Audit Info
            retbarcodeprops.AuditDetails = False
            retbarcodeprops.AuditInfractions = False
            retbarcodeprops.AuditReleasetoQC = False


            'audit credentials common
            IRSession.AuditDBType = GetINISetting(DefaultiniFile, "Audits", "DBType")
            IRSession.AuditSQLServer = GetINISetting(DefaultiniFile, "Audits", "SQLServer")
            IRSession.AuditSQLDBName = GetINISetting(DefaultiniFile, "Audits", "SQLDBName")
            IRSession.AuditUserName = GetINISetting(DefaultiniFile, "Audits", "UserID")
            IRSession.AuditUserPWD = GetINISetting(DefaultiniFile, "Audits", "Password")
            ' Same audit connection selection as in LoadAppSettings, so loading a profile on its
            ' own also sets strPrivacyAuditConn.
            If IRSession.AuditDBType = "" Then
                IRSession.AuditDBType = "access"
            End If
            If IRSession.AuditDBType.ToLower = "access" Then
                strPrivacyAuditConn = strAuditAccessConn
            ElseIf IRSession.AuditDBType.ToLower = "sql" Then
                strPrivacyAuditConn = "Server=" & IRSession.AuditSQLServer & ";Database=" & IRSession.AuditSQLDBName & ";User ID=" & IRSession.AuditUserName & ";Password=" & IRSession.AuditUserPWD & ";"
            ElseIf IRSession.AuditDBType.ToLower = "docsitc" Then
            End If
            ' Most Output, ZoneOCR and Barcodes keys apply only when non-empty, so the defaults
            ' set above stay for missing keys.
            settingval = GetINISetting(fProfile, "Output", "RemoveCSVHeader")
            If Not IsNothing(settingval) Then
                If settingval.Length > 0 Then
                    retbarcodeprops.RemoveCSVHeader = CBool(settingval)
                End If
            Else
                retbarcodeprops.RemoveCSVHeader = False
            End If

            settingval = GetINISetting(fProfile, "Output", "SaveCSVFrequency")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.SaveCSVFrequency = CInt(settingval)
            End If

            ' A non-empty value replaces the module-wide QCFolder, not a field of the returned
            ' struct, so it stays in effect for later profiles that do not set it.
            settingval = GetINISetting(fProfile, "Output", "QCFolder")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                QCFolder = settingval
            End If

            settingval = GetINISetting(fProfile, "Output", "SaveToJPG")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.SavetoJPG = CBool(settingval)
            End If
            'Zone OCR
            settingval = GetINISetting(fProfile, "ZoneOCR", "MandatoryZones")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.MandatoryZones = settingval
            End If
            ' Parses the 'word:X:Y:Width:Height:' layout written by SaveBarcodeSettings. Fewer
            ' than five parts throw IndexOutOfRangeException, and a non-numeric part throws in
            ' CInt; both end in the Catch. Example: 'Total:10:20:300:40:' gives anchor 'Total' at
            ' (10,20) with size 300 by 40.
            settingval = GetINISetting(fProfile, "ZoneOCR", "AnchorWord")
            If Not IsNothing(settingval) And settingval <> "" Then
                Dim AnchorWordData() As String = settingval.Split(":")
                MiningProps.AnchorString = AnchorWordData(0)
                MiningProps.AnchorROI.X = CInt(AnchorWordData(1))
                MiningProps.AnchorROI.Y = CInt(AnchorWordData(2))
                MiningProps.AnchorROI.Width = CInt(AnchorWordData(3))
                MiningProps.AnchorROI.Height = CInt(AnchorWordData(4))
            End If

            ' Applied only when numeric; otherwise Type keeps the struct's default of 0.
            settingval = GetINISetting(fProfile, "Barcodes", "BarcodeType")
            If IsNumeric(settingval) Then
                retbarcodeprops.Type = CLng(settingval)
            End If
            settingval = GetINISetting(fProfile, "Barcodes", "Code39ExpectStartStop")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.Code39ExpectStartStop = CBool(settingval)
            End If
            settingval = GetINISetting(fProfile, "Barcodes", "BarcodeIsNumeric")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.ISNumeric = CBool(settingval)
            End If
            settingval = GetINISetting(fProfile, "Barcodes", "ExtendedCode39")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.ExtendedCode39 = CBool(settingval)
            End If

            settingval = GetINISetting(fProfile, "Barcodes", "SplitOnCommon")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.SplitOnCommon = CBool(settingval)
            End If
            settingval = GetINISetting(fProfile, "Barcodes", "BookmarkSplits")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.BookmarkSplits = CBool(settingval)
            End If
            settingval = GetINISetting(fProfile, "Barcodes", "SplitEveryN")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.SplitEveryN = CBool(settingval)
            End If
            settingval = GetINISetting(fProfile, "Barcodes", "SplitCount")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.SplitCount = CInt(settingval)
            End If
            settingval = GetINISetting(fProfile, "Barcodes", "CoverPage")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.CoverPage = CBool(settingval)
            End If
            ' The threshold stays 4 unless the key is numeric.
            settingval = GetINISetting(fProfile, "Barcodes", "BarcodeConfidence")
            If IsNumeric(settingval) Then
                retbarcodeprops.Confidencethreshold = CInt(settingval)
            End If
            settingval = GetINISetting(fProfile, "Barcodes", "RejectOnFirstPageNoBarcode")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.RejectOnNoFirstPageBardcode = CBool(settingval)
            Else
                retbarcodeprops.RejectOnNoFirstPageBardcode = False
            End If
            ' IsNumeric fails on an empty string, so a missing LineJump leaves the value at 0
            ' until the check below.
            settingval = GetINISetting(fProfile, "Barcodes", "LineJump")
            If IsNumeric(settingval) And settingval.Length > 0 Then
                retbarcodeprops.LineJump = CInt(settingval)
            End If
            settingval = GetINISetting(fProfile, "Barcodes", "SkewTolerance")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.SkewTolerance = CInt(settingval)
            End If
            settingval = GetINISetting(fProfile, "Barcodes", "NoiseReduction")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.NoiseReduction = CInt(settingval)
            End If
            settingval = GetINISetting(fProfile, "Barcodes", "UseOversampling")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.UseOverSampling = CBool(settingval)
            End If

            settingval = GetINISetting(fProfile, "Barcodes", "MedianFilter")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.MedianFilter = CBool(settingval)
            End If
            ' For these two, and for ExpectedBarcodeCount below, zero counts as unset, so an
            ' explicit 0 in the INI becomes 1.
            If retbarcodeprops.SkewTolerance = 0 Then
                retbarcodeprops.SkewTolerance = 1
            End If
            If retbarcodeprops.LineJump = 0 Then
                retbarcodeprops.LineJump = 1
            End If
            settingval = GetINISetting(fProfile, "Barcodes", "SplitIfContains")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.SplitIfContains = CBool(settingval)
            Else
                retbarcodeprops.SplitIfContains = False
            End If
            settingval = GetINISetting(fProfile, "Barcodes", "SplitContainsString")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.SplitOnCOntainingString = settingval
            End If
            settingval = GetINISetting(fProfile, "Barcodes", "BarcodeRegex")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.RegexPattern = settingval
            End If
            settingval = GetINISetting(fProfile, "Barcodes", "SeparatorScript")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.SeparatorSCript = settingval
            End If

            settingval = GetINISetting(fProfile, "Barcodes", "StampBarcodes")
            If Not IsNothing(settingval) Then
                If settingval.Length > 0 Then
                    retbarcodeprops.StampBarcodes = CBool(settingval)
                End If
            Else
                retbarcodeprops.StampBarcodes = False
            End If
            settingval = GetINISetting(fProfile, "Barcodes", "StampVertical")
            If Not IsNothing(settingval) Then
                If settingval.Length > 0 Then
                    retbarcodeprops.StampVertical = CBool(settingval)
                End If
            Else
                retbarcodeprops.StampVertical = False
            End If


            settingval = GetINISetting(fProfile, "Barcodes", "StampShowText")
            If Not IsNothing(settingval) Then
                If settingval.Length > 0 Then
                    retbarcodeprops.StampShowText = CBool(settingval)
                End If
            Else
                retbarcodeprops.StampShowText = False
            End If
            ' Stamp settings fall back to fixed values when empty: Code128 encoding, position
            ' (50,5), size 150 by 40, and Arial 12 text.
            settingval = GetINISetting(fProfile, "Barcodes", "StampEncoding")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.StampEncoding = settingval
            Else
                retbarcodeprops.StampEncoding = "Code128"
            End If
            settingval = GetINISetting(fProfile, "Barcodes", "StampXpos")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.StampXpos = CInt(settingval)
            Else
                retbarcodeprops.StampXpos = 50
            End If
            ' The profile API matches keys case-insensitively, so 'Stampypos' finds the StampYpos
            ' key written by SaveBarcodeSettings.
            settingval = GetINISetting(fProfile, "Barcodes", "Stampypos")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.StampYpos = CInt(settingval)
            Else
                retbarcodeprops.StampYpos = 5
            End If
            settingval = GetINISetting(fProfile, "Barcodes", "Stamp1DWidth")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.Stamp1DWidth = CInt(settingval)
            Else
                retbarcodeprops.Stamp1DWidth = 150
            End If
            settingval = GetINISetting(fProfile, "Barcodes", "Stamp1DHeight")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.Stamp1DHeight = CInt(settingval)
            Else
                retbarcodeprops.Stamp1DHeight = 40
            End If
            settingval = GetINISetting(fProfile, "Barcodes", "StampTextSize")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.StampTextSize = CInt(settingval)
            Else
                retbarcodeprops.StampTextSize = 12
            End If
            settingval = GetINISetting(fProfile, "Barcodes", "StampTextFont")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.StampTextFont = settingval
            Else
                retbarcodeprops.StampTextFont = "Arial"
            End If
            settingval = GetINISetting(fProfile, "Barcodes", "BookmarkLayout")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.bookmarkLayout = settingval
            Else
                retbarcodeprops.bookmarkLayout = "%bar1"
            End If
            settingval = GetINISetting(fProfile, "Barcodes", "BarDelimiter")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.BarDelimiter = settingval
            End If

            ' Example: BarcodesExpected missing gives 1; '0' gives 0 and is then raised to 1
            ' below; '3' gives 3.
            settingval = GetINISetting(fProfile, "Barcodes", "BarcodesExpected")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.ExpectedBarcodeCount = CInt(settingval)
            Else
                retbarcodeprops.ExpectedBarcodeCount = 1
            End If
            If retbarcodeprops.ExpectedBarcodeCount = 0 Then
                retbarcodeprops.ExpectedBarcodeCount = 1
            End If

            settingval = GetINISetting(fProfile, "Barcodes", "SplitOnCommon")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.SplitOnCommon = CBool(settingval)
            End If
            settingval = GetINISetting(fProfile, "Barcodes", "BookmarkSplits")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.BookmarkSplits = CBool(settingval)
            End If

            settingval = GetINISetting(fProfile, "Barcodes", "RemoveSepPage")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.RemoveSepPage = CBool(settingval)
            End If
            settingval = GetINISetting(fProfile, "Barcodes", "RemoveSecondSepPage")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.RemoveSecondSepPage = CBool(settingval)
            End If
            settingval = GetINISetting(fProfile, "Barcodes", "Expect2Pages")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.TwoPagesExpected = CBool(settingval)
            End If

            settingval = GetINISetting(fProfile, "Barcodes", "MinLength")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.MinLength = CInt(settingval)
            End If
            settingval = GetINISetting(fProfile, "Barcodes", "MaxLength")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.MaxLength = CInt(settingval)
            End If
            settingval = GetINISetting(fProfile, "Barcodes", "SearchOrder")
            If Not IsNothing(settingval) And settingval.Length > 0 Then
                retbarcodeprops.SearchOrder = CInt(settingval)
            End If
            ' Enhance keys: some are kept only when non-empty, others are reset to False when
            ' empty. AutoRotate and RemoveSpeckles are read again further down, and that later
            ' read sets the returned value.
            settingval = GetINISetting(fProfile, "Enhance", "AutoRotate")
            If Not IsNothing(settingval) AndAlso settingval.Length > 0 Then
                retbarcodeprops.enhanceProps.AutoRotate = CBool(settingval)
            End If
            settingval = GetINISetting(fProfile, "Enhance", "RemoveSpeckles")
            If Not IsNothing(settingval) Then
                If settingval.Length > 0 Then
                    retbarcodeprops.enhanceProps.RemoveSpeckles = CBool(settingval)
                End If
            Else
                retbarcodeprops.enhanceProps.RemoveSpeckles = False
            End If

            settingval = GetINISetting(fProfile, "Enhance", "DespeckleStrength")
            If Not IsNothing(settingval) Then
                If settingval.Length > 0 Then
                    retbarcodeprops.enhanceProps.DespeckleStrength = CInt(settingval)
                End If
            Else
                retbarcodeprops.enhanceProps.DespeckleStrength = 20
            End If

            settingval = GetINISetting(fProfile, "Enhance", "RemoveBlankPages")
            If Not IsNothing(settingval) AndAlso settingval.Length > 0 Then
                retbarcodeprops.enhanceProps.RemoveBlankPages = CBool(settingval)
            End If
            settingval = GetINISetting(fProfile, "Enhance", "RemoveBlankRatio")
            If Not IsNothing(settingval) AndAlso settingval.Length > 0 Then
                retbarcodeprops.enhanceProps.BlankRatio = CInt(settingval)
            End If
            ' Numeric enhancement parameters default to threshold 100, sensitivity 50 and
            ' smoothing kernel 3 when the key is not numeric.
            settingval = GetINISetting(fProfile, "Enhance", "Threshold")
            If IsNumeric(settingval) Then
                retbarcodeprops.enhanceProps.AdvThreshold = CInt(settingval)
            Else
                retbarcodeprops.enhanceProps.AdvThreshold = 100
            End If

            settingval = GetINISetting(fProfile, "Enhance", "Sensitivity")
            If IsNumeric(settingval) Then
                retbarcodeprops.enhanceProps.AdvSensitivity = CInt(settingval)
            Else
                retbarcodeprops.enhanceProps.AdvSensitivity = 50
            End If

            settingval = GetINISetting(fProfile, "Enhance", "SmoothingKernel")
            If IsNumeric(settingval) Then
                retbarcodeprops.enhanceProps.AdvSmoothKernel = CInt(settingval)
            Else
                retbarcodeprops.enhanceProps.AdvSmoothKernel = 3
            End If

            ' Checks Length and then calls CBool: an empty value gives False, 'True' or '1' gives
            ' True, and any other text throws and ends the load.
            settingval = GetINISetting(fProfile, "Enhance", "StraightenPage")
            If settingval.Length > 0 Then
                retbarcodeprops.enhanceProps.StraightenPage = CBool(settingval)
            Else
                retbarcodeprops.enhanceProps.StraightenPage = False
            End If

            settingval = GetINISetting(fProfile, "Enhance", "AutoCrop")
            If settingval.Length > 0 Then
                retbarcodeprops.enhanceProps.AutoCrop = CBool(settingval)
            Else
                retbarcodeprops.enhanceProps.AutoCrop = False
            End If

            settingval = GetINISetting(fProfile, "Enhance", "RemoveSpeckles")
            If settingval.Length > 0 Then
                retbarcodeprops.enhanceProps.RemoveSpeckles = CBool(settingval)
            Else
                retbarcodeprops.enhanceProps.RemoveSpeckles = False
            End If
            settingval = GetINISetting(fProfile, "Enhance", "ZoneRemoveLines")
            If settingval.Length > 0 Then
                retbarcodeprops.enhanceProps.ZoneRemoveLines = CBool(settingval)
            Else
                retbarcodeprops.enhanceProps.ZoneRemoveLines = False
            End If
            settingval = GetINISetting(fProfile, "Enhance", "ZoneRemoveSpeckles")
            If settingval.Length > 0 Then
                retbarcodeprops.enhanceProps.ZoneRemoveSpeckles = CBool(settingval)
            Else
                retbarcodeprops.enhanceProps.ZoneRemoveSpeckles = False
            End If
            settingval = GetINISetting(fProfile, "Enhance", "ZoneRemoveSpaces")
            If settingval.Length > 0 Then
                retbarcodeprops.enhanceProps.zoneRemoveSpaces = CBool(settingval)
            Else
                retbarcodeprops.enhanceProps.zoneRemoveSpaces = False
            End If
            settingval = GetINISetting(fProfile, "Enhance", "ZoneThickenCharacters")
            If settingval.Length > 0 Then
                retbarcodeprops.enhanceProps.ZoneThickenCharacters = CBool(settingval)
            Else
                retbarcodeprops.enhanceProps.ZoneThickenCharacters = False
            End If
            settingval = GetINISetting(fProfile, "Enhance", "ZoneSmoothEdges")
            If settingval.Length > 0 Then
                retbarcodeprops.enhanceProps.ZoneSmoothEdges = CBool(settingval)
            Else
                retbarcodeprops.enhanceProps.ZoneSmoothEdges = False
            End If
            ' TryParse accepts only True/False text, so '1' gives False here even though CBool
            ' would accept it.
            settingval = GetINISetting(fProfile, "Enhance", "AutoRotate")
            isnoval = False
            If Boolean.TryParse(settingval, isnoval) Then
                retbarcodeprops.enhanceProps.AutoRotate = CBool(settingval)
            Else
                retbarcodeprops.enhanceProps.AutoRotate = False
            End If
            settingval = GetINISetting(fProfile, "Enhance", "AdaptiveBinarization")
            If Boolean.TryParse(settingval, isnoval) Then
                retbarcodeprops.enhanceProps.PerformAdaptiveBinarization = CBool(settingval)
            Else
                retbarcodeprops.enhanceProps.PerformAdaptiveBinarization = False
            End If
            settingval = GetINISetting(fProfile, "Enhance", "AdaptiveBinarization")
            If Boolean.TryParse(settingval, isnoval) Then
                retbarcodeprops.enhanceProps.PerformAdaptiveBinarization = CBool(settingval)
            Else
                retbarcodeprops.enhanceProps.PerformAdaptiveBinarization = False
            End If
            settingval = GetINISetting(fProfile, "Enhance", "SimpleThresholding")
            If Boolean.TryParse(settingval, isnoval) Then
                retbarcodeprops.enhanceProps.SimpleThresholding = CBool(settingval)
            Else
                retbarcodeprops.enhanceProps.SimpleThresholding = False
            End If
            ' The cloud flags come from a separate Cloud section of the same profile file.
            settingval = GetINISetting(fProfile, "Cloud", "SourceSelected")
            If Boolean.TryParse(settingval, isnoval) Then
                retbarcodeprops.CloudSourceSelected = CBool(settingval)
            Else
                retbarcodeprops.CloudSourceSelected = False
            End If
            settingval = GetINISetting(fProfile, "Cloud", "DestSelected")
            If Boolean.TryParse(settingval, isnoval) Then
                retbarcodeprops.CloudDestSelected = CBool(settingval)
            Else
                retbarcodeprops.CloudDestSelected = False
            End If
            ' Keys from the General section; 'Appendtoexisting' matches an AppendToExisting key
            ' because profile lookups ignore case.
            settingval = GetINISetting(fProfile, "General", "SequenceFileName")
            If Boolean.TryParse(settingval, isnoval) Then
                retbarcodeprops.SequenceFileName = CBool(settingval)
            Else
                retbarcodeprops.SequenceFileName = False
            End If
            settingval = GetINISetting(fProfile, "General", "Appendtoexisting")
            If Boolean.TryParse(settingval, isnoval) Then
                retbarcodeprops.AppendToExisting = CBool(settingval)
            Else
                retbarcodeprops.AppendToExisting = False
            End If

            settingval = GetINISetting(fProfile, "Output", "PDFSaveIsMono")
            If Not IsNothing(settingval) Then
                If settingval.Length > 0 Then
                    retbarcodeprops.PDFSaveIsMono = CBool(settingval)
                End If
            End If

            settingval = GetINISetting(fProfile, "General", "PDFcolor")
            If Not IsNothing(settingval) Then
                If settingval.Length > 0 Then
                    retbarcodeprops.PDFColor = CBool(settingval)
                End If
            End If

            settingval = GetINISetting(fProfile, "General", "pdfGreyscale")
            If Not IsNothing(settingval) Then
                If settingval.Length > 0 Then
                    retbarcodeprops.PDFGreyscale = CBool(settingval)
                End If
            End If

            'Audits
            settingval = GetINISetting(fProfile, "Redactions", "AuditInfractions")
            ' Redaction audit flags; a missing key keeps the False default set at the top.
            If Not IsNothing(settingval) Then
                If settingval.Length > 0 Then
                    retbarcodeprops.AuditInfractions = CBool(settingval)
                End If
            End If
            settingval = GetINISetting(fProfile, "Redactions", "Auditdetails")
            If Not IsNothing(settingval) Then
                If settingval.Length > 0 Then
                    retbarcodeprops.AuditDetails = CBool(settingval)
                End If
            End If
            settingval = GetINISetting(fProfile, "Redactions", "AuditReleasetoQC")
            If Not IsNothing(settingval) Then
                If settingval.Length > 0 Then
                    retbarcodeprops.AuditReleasetoQC = CBool(settingval)
                End If
            End If

            ' The structure is returned by value, so each caller gets its own copy.
            Return retbarcodeprops
        Catch ex As Exception
            MsgBox("LoadINISettings: Error saving setting value")
            Return retbarcodeprops
        End Try
    End Function

    ''' <summary>
    ''' Counts running processes that share this process's name. The current process is always among
    ''' them, so a length above 1 means another copy is running. Matching is by name only, so any
    ''' other program whose process has the same name also counts.
    ''' </summary>
    Private Function checkExistProcess() As Boolean
        Dim px As Process()
        Dim name As String
        Dim result As Boolean
        name = Process.GetCurrentProcess.ProcessName
        px = Process.GetProcessesByName(name)
        If px.Length > 1 Then
            result = True
        Else
            result = False
        End If
        Return result
    End Function

    ''' <summary>
    ''' Reorders the arguments from file-first to the Win32 order: section, key, value, file. The
    ''' Boolean from PutPPString converts to Integer, so success returns -1 and failure returns 0.
    ''' </summary>
    Public Function SaveINISetting(ByRef sIniFile As String, ByRef sSection As String, ByRef sKey As String, ByRef sValue As String) As Integer
        Return (PutPPString(sSection, sKey, sValue, sIniFile))
    End Function

    ''' <summary>
    ''' A nonzero ret from the Win32 call means the value was written.
    ''' </summary>
    Private Function PutPPString(ByRef AppName As String, ByRef KeyName As String, ByRef KeyVal As String, ByRef PPFILE As String) As Boolean
        Dim ret As Integer
        ret = WritePrivateProfileString(AppName, KeyName, KeyVal, PPFILE)
        Return CBool(ret)
    End Function

    ''' <summary>
    ''' Returns the value text, or an empty string when the file, section or key is missing; the
    ''' result is never Nothing.
    ''' </summary>
    Public Function GetINISetting(ByRef sIniFile As String, ByRef sSection As String, ByRef sKey As String) As String
        GetINISetting = GetPPString(sSection, sKey, sIniFile)
    End Function

    Private Function GetPPString(ByRef AppName As String,
    ByRef KeyName As String, ByRef PPFILE As String) As String
        Dim RetStr As String
        Dim Ret As Integer
        ' A 255-character buffer is passed, so at most 254 characters come back and longer values
        ' are cut.
        RetStr = New String(Chr(0), 255)
        Ret = GetPrivateProfileString(AppName, KeyName, "",
        RetStr, 255, PPFILE)
        ' Left$ keeps exactly the Ret characters that were copied and drops the unused nulls.
        ' Example: value 'abc' gives Ret 3 and the result 'abc'.
        GetPPString = Left$(RetStr, Ret)
    End Function

    ''' <summary>
    ''' Stores the profile through DBUpdateDocTypeProps with both property sets, then parses a fixed
    ''' sample XML string into a local structBarcode.
    ''' </summary>
    Public Function SaveXMLSettings(ByVal ProfileName As String, ByVal intextprops As MiningDef, ByVal inbarProps As structBarcode) As Boolean
        DBUpdateDocTypeProps(ProfileName, intextprops, inbarProps)
        Dim xmlstring As String = "<BarcodeSettings><BarcodeIsNumeric>False</BarcodeIsNumeric><BookmarkLayout>%bar1</BookmarkLayout><SplitOnCommon>False</SplitOnCommon><Confidence>0</Confidence><OnlySplitBCContains>False</OnlySplitBCContains><BarcodeSearchOrder>0</BarcodeSearchOrder><BarcodeType>661</BarcodeType><RemoveSeparationSheets>True</RemoveSeparationSheets><Code39ExpectStartStop>True</Code39ExpectStartStop><ExtendedCode39>True</ExtendedCode39><UseChecksum>False</UseChecksum><MinLength>3</MinLength><MaxLength>250</MaxLength><LineJump>2</LineJump><SkewTolerance>2</SkewTolerance><NoiseReduction>0</NoiseReduction><UseOverSampling>True</UseOverSampling><MedianFilter>False</MedianFilter></BarcodeSettings>"

        Dim ttt As structBarcode = ReadBarcodPropsXML(xmlstring)
        Return False
    End Function
    ''' <summary>
    ''' Serializes selected structBarcode fields into one BarcodeSettings element with a child
    ''' element per property. Each InnerText comes from implicit conversion, for example 'True' or
    ''' '250'. The element names match the Case labels in ReadBarcodPropsXML, so the output reads
    ''' back into the same fields. No XML declaration is added, so the output starts with
    ''' '&lt;BarcodeSettings&gt;&lt;BarcodeIsNumeric&gt;'.
    ''' </summary>
    Public Function CreateBarcodPropsXML(ByVal inbarProps As structBarcode) As String
        Dim intext As MiningDef
        Dim xmlo As XmlDocument = New XmlDocument
        Dim rootelement As XmlElement = xmlo.CreateElement("BarcodeSettings")
        ' The root is attached first, and each property element is appended to it in the order
        ' below, which is the order in the output.
        xmlo.AppendChild(rootelement)

        'general properties
        Dim xmln As XmlElement = xmlo.CreateElement("BarcodeIsNumeric")
        xmln.InnerText = inbarProps.ISNumeric
        rootelement.AppendChild(xmln)

        Dim xmlq As XmlElement = xmlo.CreateElement("BookmarkLayout")
        xmlq.InnerText = inbarProps.bookmarkLayout
        rootelement.AppendChild(xmlq)

        Dim xmlr As XmlElement = xmlo.CreateElement("SplitOnCommon")
        xmlr.InnerText = inbarProps.SplitOnCommon
        rootelement.AppendChild(xmlr)


        ' The element is named ConfidenceThreshold so that ReadBarcodPropsXML maps it back to
        ' Confidencethreshold.
        Dim xmle As XmlElement = xmlo.CreateElement("ConfidenceThreshold")
        xmle.InnerText = inbarProps.Confidencethreshold
        rootelement.AppendChild(xmle)

        ' OnlySplitBCContains carries SplitIfContains; the XML name differs from the field name.
        Dim xmlf As XmlElement = xmlo.CreateElement("OnlySplitBCContains")
        xmlf.InnerText = inbarProps.SplitIfContains
        rootelement.AppendChild(xmlf)

        Dim xmlg As XmlElement = xmlo.CreateElement("BarcodeSearchOrder")
        xmlg.InnerText = inbarProps.SearchOrder
        rootelement.AppendChild(xmlg)

        Dim xmlh As XmlElement = xmlo.CreateElement("BarcodeType")
        xmlh.InnerText = inbarProps.Type
        rootelement.AppendChild(xmlh)

        ' RemoveSeparationSheets carries RemoveSepPage.
        Dim xmli As XmlElement = xmlo.CreateElement("RemoveSeparationSheets")
        xmli.InnerText = inbarProps.RemoveSepPage
        rootelement.AppendChild(xmli)

        Dim xmlj As XmlElement = xmlo.CreateElement("Code39ExpectStartStop")
        xmlj.InnerText = inbarProps.Code39ExpectStartStop
        rootelement.AppendChild(xmlj)


        Dim xmlk As XmlElement = xmlo.CreateElement("ExtendedCode39")
        xmlk.InnerText = inbarProps.ExtendedCode39
        rootelement.AppendChild(xmlk)

        Dim xmll As XmlElement = xmlo.CreateElement("UseChecksum")
        xmll.InnerText = inbarProps.UseChecksum
        rootelement.AppendChild(xmll)

        Dim xmlm As XmlElement = xmlo.CreateElement("MinLength")
        xmlm.InnerText = inbarProps.MinLength
        rootelement.AppendChild(xmlm)

        Dim xmln1 As XmlElement = xmlo.CreateElement("MaxLength")
        xmln1.InnerText = inbarProps.MaxLength
        rootelement.AppendChild(xmln1)


        Dim xmlo2 As XmlElement = xmlo.CreateElement("LineJump")
        xmlo2.InnerText = inbarProps.LineJump
        rootelement.AppendChild(xmlo2)

        Dim xmlo1 As XmlElement = xmlo.CreateElement("LineJump")
        xmlo1.InnerText = inbarProps.LineJump
        rootelement.AppendChild(xmlo1)

        Dim xmlp As XmlElement = xmlo.CreateElement("SkewTolerance")
        xmlp.InnerText = inbarProps.SkewTolerance
        rootelement.AppendChild(xmlp)

        Dim xmlq1 As XmlElement = xmlo.CreateElement("NoiseReduction")
        xmlq1.InnerText = inbarProps.NoiseReduction
        rootelement.AppendChild(xmlq1)

        Dim xmlr1 As XmlElement = xmlo.CreateElement("UseOverSampling")
        xmlr1.InnerText = inbarProps.UseOverSampling
        rootelement.AppendChild(xmlr1)

        Dim xmls As XmlElement = xmlo.CreateElement("MedianFilter")
        xmls.InnerText = inbarProps.MedianFilter
        rootelement.AppendChild(xmls)

        Dim xmlt As XmlElement = xmlo.CreateElement("CoverPage")
        xmlt.InnerText = inbarProps.CoverPage
        rootelement.AppendChild(xmlt)

        Dim xmlu As XmlElement = xmlo.CreateElement("TwoPagesExpected")
        xmlu.InnerText = inbarProps.TwoPagesExpected
        rootelement.AppendChild(xmlu)

        Dim xmlv As XmlElement = xmlo.CreateElement("BookmarkSplits")
        xmlv.InnerText = inbarProps.BookmarkSplits
        rootelement.AppendChild(xmlv)
        Return xmlo.OuterXml

    End Function
    ''' <summary>
    ''' Writes text-mining fields 1 to 3 plus the folder and naming settings as flat children of one
    ''' TextMiningSettings element. Fields must already be allocated up to index 3 or the loop
    ''' throws; slot 0 is not written.
    ''' </summary>
    Public Function CreateTextMiningPropsXML(ByVal inProps As MiningDef) As String
        Dim xmlo As XmlDocument = New XmlDocument
        Dim rootelement As XmlElement = xmlo.CreateElement("TextMiningSettings")
        xmlo.AppendChild(rootelement)

        Dim xmlField As XmlElement
        ' Element names carry the field number, for example Name1, Location1 and Regex1, then
        ' Name2 and so on.
        For i As Integer = 1 To 3
            xmlField = xmlo.CreateElement("Name" & i.ToString)
            xmlField.InnerText = inProps.Fields(i).Name
            rootelement.AppendChild(xmlField)
            xmlField = xmlo.CreateElement("Location" & i.ToString)
            xmlField.InnerText = inProps.Fields(i).zoneLocation
            rootelement.AppendChild(xmlField)
            xmlField = xmlo.CreateElement("Regex" & i.ToString)
            xmlField.InnerText = inProps.Fields(i).RegexRule
            rootelement.AppendChild(xmlField)
        Next


        xmlField = xmlo.CreateElement("Confidence")
        xmlField.InnerText = inProps.QAConfidence
        rootelement.AppendChild(xmlField)

        xmlField = xmlo.CreateElement("DestFolder")
        xmlField.InnerText = inProps.DestinationFolder
        rootelement.AppendChild(xmlField)

        xmlField = xmlo.CreateElement("SourceFolder")
        xmlField.InnerText = inProps.SourceFolder
        rootelement.AppendChild(xmlField)
        xmlField = xmlo.CreateElement("SampleFile")
        xmlField.InnerText = inProps.SampleFile
        rootelement.AppendChild(xmlField)

        xmlField = xmlo.CreateElement("FileRenameString")
        xmlField.InnerText = inProps.FileRenameString
        rootelement.AppendChild(xmlField)

        xmlField = xmlo.CreateElement("FolderString")
        xmlField.InnerText = inProps.FolderString
        rootelement.AppendChild(xmlField)

        Return xmlo.OuterXml

    End Function
    ''' <summary>
    ''' Parses XML in the shape CreateBarcodPropsXML produces into a new structBarcode. Each child
    ''' element is matched by exact, case-sensitive name; unknown names are ignored, and fields with
    ''' no element keep their defaults (False, 0 or Nothing). Any parse or conversion failure
    ''' returns Nothing, which for a structure is a default-initialized structBarcode. A failure
    ''' therefore looks the same as an empty document.
    ''' </summary>
    Public Function ReadBarcodPropsXML(ByVal inString As String) As structBarcode
        Try
            Dim bp As structBarcode = New structBarcode

            Dim inValue As String
            Dim fieldname As String
            Dim match As Boolean
            Dim xmlDoc As XmlDocument = New XmlDocument
            xmlDoc.LoadXml(inString)
            ' FirstChild must be the root element; input that begins with an XML declaration or a
            ' comment fails this assignment and returns the default struct.
            Dim xRoot As XmlElement = xmlDoc.FirstChild
            Dim anitem As XmlElement
            ' Each child node is treated as an XmlElement, so a text or comment node inside the
            ' root also ends in the Catch.
            For Each anitem In xRoot
                inValue = anitem.InnerText
                fieldname = anitem.Name
                Select Case fieldname
                    Case "BarcodeIsNumeric"
                        bp.ISNumeric = CBool(inValue)
                    Case "SplitOnCommon"
                        bp.SplitOnCommon = CBool(inValue)
                    Case "BookmarkSplits"
                        bp.BookmarkSplits = CBool(inValue)
                    Case "RemoveSeparationSheets"
                        bp.RemoveSepPage = CBool(inValue)
                    Case "Code39ExpectStartStop"
                        bp.Code39ExpectStartStop = CBool(inValue)
                    Case "OnlySplitBCContains"
                        bp.SplitIfContains = CBool(inValue)
                    Case "ExtendedCode39"
                        bp.ExtendedCode39 = CBool(inValue)
                    Case "MedianFilter"
                        bp.MedianFilter = CBool(inValue)
                    Case "BookmarkLayout"
                        bp.bookmarkLayout = inValue
                    ' CInt rounds fractional text to the nearest even integer, so '2.5' gives 2,
                    ' and it throws on non-numeric text.
                    Case "ConfidenceThreshold"
                        bp.Confidencethreshold = CInt(inValue)
                    Case "BarcodeSearchOrder"
                        bp.SearchOrder = CInt(inValue)
                    Case "BarcodeType"
                        bp.Type = CInt(inValue)
                    Case "MinLength"
                        bp.MinLength = CInt(inValue)
                    Case "MaxLength"
                        bp.MaxLength = CInt(inValue)
                    Case "LineJump"
                        bp.LineJump = CInt(inValue)
                    Case "SkewTolerance"
                        bp.SkewTolerance = CInt(inValue)
                    Case "NoiseReduction"
                        bp.NoiseReduction = CInt(inValue)
                    Case "UseOverSampling"
                        bp.UseOverSampling = CBool(inValue)
                    Case "UseChecksum"
                        bp.UseChecksum = CBool(inValue)
                    Case "CoverPage"
                        bp.CoverPage = CBool(inValue)
                    Case "TwoPagesExpected"
                        bp.TwoPagesExpected = CBool(inValue)
                End Select
            Next

            Return bp
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Resets the DBLanguages flags to English only and reads General/Language from strIniFile. For
    ''' any other language it fills langMainDic from the dbLanguage table in SettingDatabaseFile.
    ''' For English, or a blank key, no table is read and langMainDic is left as it was.
    ''' </summary>
    Public Sub loadLanguages(ByVal strIniFile As String)
        Language.ENG = True
        Language.BEL = False
        Language.DUT = False
        Language.FRE = False
        Language.GER = False
        Language.ESP = False
        Language.RUS = False
        Language.NOR = False
        Language.GRE = False
        IRSession.Language = GetINISetting(strIniFile, "General", "Language")

        ' A blank or whitespace-only value becomes English, and the English test below ignores
        ' case.
        If Trim(IRSession.Language) = "" Then
            IRSession.Language = "English"
        End If
        If LCase(IRSession.Language) <> "english" Then
            ' A new Hashtable on each load, so entries from an earlier language do not survive.
            langMainDic = New Hashtable
            Try
                Dim strRequest As String = IRSession.Language
                Dim str As String
                Dim dsDocs As New DataSet
                Dim strAccessDB, strConn As String

                strAccessDB = SettingDatabaseFile

                Dim daDocs As OleDbDataAdapter
                strConn = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & strAccessDB & "; User Id=; Password="
                If strRequest = "" Then
                    str = "SELECT ID, FormObj, English  FROM dbLanguage "
                Else
                    ' The language name becomes a bracketed column name with any ']' doubled, so
                    ' it stays a single identifier. Example: 'Français' gives [Français], and
                    ' 'a]b' gives [a]]b].
                    str = "SELECT ID, FormObj, English, [" & strRequest.Replace("]", "]]") & "] FROM dbLanguage "
                End If
                ' If the table has no column for the requested language, Fill throws and the Catch
                ' below runs.
                daDocs = New OleDbDataAdapter(str, strConn)
                daDocs.Fill(dsDocs)
                Dim i As Integer
                Dim strID, strLang As String
                Dim dr As DataRow
                For i = 0 To dsDocs.Tables(0).Rows.Count - 1
                    dr = dsDocs.Tables(0).Rows(i)
                    strID = dr("ID").ToString
                    If strRequest = "" Then
                        strRequest = "English"
                    End If
                    strLang = dr(strRequest).ToString()
                    ' A blank translation falls back to the English column row by row, so a partly
                    ' translated column still yields text for every ID.
                    If Trim(strLang) = "" Then
                        strLang = dr("English").ToString()
                    End If
                    ' Hashtable.Add throws on a duplicate ID, and the Catch then discards the
                    ' whole dictionary.
                    langMainDic.Add(strID, strLang)
                Next
                dsDocs = Nothing
            Catch ex As Exception
                ' On any failure the dictionary is emptied and the user is told, so
                ' GetLanguageText returns defaults for every ID instead of reading a partial
                ' table.
                langMainDic = New Hashtable
                MsgBox("Failed to load language text." & vbCrLf & Err.Description, MsgBoxStyle.Critical)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Looks up a translated string by ID and returns indefault when the ID is absent. If
    ''' langMainDic was never created, which is the case for English, ContainsKey on Nothing throws
    ''' and the Catch also returns indefault.
    ''' </summary>
    Public Function GetLanguageText(inItem As String, ByVal indefault As String) As String
        Try
            If langMainDic.ContainsKey(inItem) Then
                Return langMainDic.Item(inItem).ToString
            Else
                Return indefault
            End If
        Catch ex As Exception
            Return indefault
        End Try

    End Function
    ''' <summary>
    ''' Loads one profile section of a batch INI file into a new MiningDef, a new structBarcode and
    ''' OCR settings that start from OCRSettings; DocuBatch.ini in the startup folder is used when
    ''' iniFile is empty. IRSession, IREmail and PDFSettings fields are written directly. Under On
    ''' Error Resume Next, a line that throws is skipped. For example, CBool of a missing key (an
    ''' empty string) throws, the assignment is skipped, and the field keeps its earlier value.
    ''' </summary>
    Public Sub OALoadSettings(ByVal inProfile As String, ByVal iniFile As String)
        Dim sqlstring As String
        Dim settingval As String
        Dim MultiActions As Boolean
        Dim multiarary(25, 3) As String
        Dim finalstring As String
        Dim newprop As MiningDef
        Dim orcprops As OCRStructure
        Dim intint As Integer
        newprop = New MiningDef
        orcprops = OCRSettings
        On Error Resume Next
        If iniFile.Length = 0 Then
            iniFile = Application.StartupPath & "\DocuBatch.ini"
        End If
        WriteLog("Sending Message via Simple MAPI", 4)
        ' SQL credentials come from the General section and overwrite IRSession only when
        ' non-empty.
        settingval = GetINISetting(iniFile, "General", "SQLServer")
        If settingval <> "" Then
            IRSession.SQLServer = settingval
        End If
        settingval = GetINISetting(iniFile, "General", "SQLPassword")
        If settingval <> "" Then
            IRSession.SQLPassword = settingval
        End If
        Dim myBarcodeProps As New structBarcode

        ' These defaults stay in place whenever a later key is missing or malformed, because a
        ' failed assignment is skipped.
        myBarcodeProps.ISNumeric = False
        myBarcodeProps.Code39ExpectStartStop = False
        myBarcodeProps.ISNumeric = False
        myBarcodeProps.Confidencethreshold = 75
        myBarcodeProps.TwoPagesExpected = False
        myBarcodeProps.RemoveSepPage = False
        myBarcodeProps.SplitIfContains = False
        myBarcodeProps.SplitOnCommon = False
        myBarcodeProps.SplitOnCOntainingString = ""
        myBarcodeProps.RegexPattern = ""
        myBarcodeProps.SplitEveryN = False
        myBarcodeProps.SplitCount = 0
        myBarcodeProps.CoverPage = False
        myBarcodeProps.SearchOrder = 0
        myBarcodeProps.UseOverSampling = False
        myBarcodeProps.MedianFilter = False
        myBarcodeProps.LineJump = 1
        myBarcodeProps.SkewTolerance = 0
        myBarcodeProps.NoiseReduction = 0
        'end of defaults
        settingval = GetINISetting(iniFile, inProfile, "SourceFolder")
        ' Folder and naming strings are copied as-is, so a missing key becomes an empty string.
        newprop.SourceFolder = settingval
        settingval = GetINISetting(iniFile, inProfile, "DestFolder")
        newprop.DestinationFolder = settingval
        settingval = GetINISetting(iniFile, inProfile, "BackupFolder")
        newprop.BackupFolder = settingval
        settingval = GetINISetting(iniFile, inProfile, "FileRenameString")
        newprop.FileRenameString = settingval
        settingval = GetINISetting(iniFile, inProfile, "FolderString")
        newprop.FolderString = settingval
        newprop.BarcodeMining = False
        ' Barcode mining is turned on when either naming pattern contains a %bar token, compared
        ' case-insensitively. Example: FileRenameString '%Bar1' gives True.
        If newprop.FileRenameString.ToLower.Contains("%bar") Or newprop.FolderString.ToLower.Contains("%bar") Then
            newprop.BarcodeMining = True
        End If
        newprop.QAConfidence = 60
        ' A non-empty backup folder on its own turns on moving to backup.
        If newprop.BackupFolder.Length > 0 Then
            newprop.MoveToBackup = True
        End If
        newprop.SampleFile = ""
        settingval = GetINISetting(iniFile, inProfile, "OCRtoPDF")
        newprop.SearchablePDF = CBool(settingval)
        ' SplitMode 3 turns on SplitFiles. SplitMode 2 splits every N pages, with N taken from
        ' PagesPerDoc: SplitMode=2 and PagesPerDoc=5 give SplitEveryN True and SplitCount 5. With
        ' any other value SplitEveryN stays False and SplitCount is 1. When SplitMode is missing,
        ' CInt throws, intint stays 0, and neither branch applies.
        settingval = GetINISetting(iniFile, inProfile, "SplitMode")
        intint = CInt(settingval)
        If intint = 3 Then
            newprop.SplitFiles = True
        Else
            newprop.SplitFiles = False
        End If
        myBarcodeProps.SplitEveryN = False
        myBarcodeProps.SplitCount = 1
        If intint = 2 Then
            myBarcodeProps.SplitEveryN = True
            settingval = GetINISetting(iniFile, inProfile, "PagesPerDoc")
            myBarcodeProps.SplitCount = CInt(settingval)
        End If
        ' These write straight into IRSession; a missing SleepWait or PDFResolution leaves the
        ' previous IRSession value in place.
        IRSession.DateFormat = GetINISetting(iniFile, inProfile, "DateFormat")
        IRSession.SleepWait = CInt(GetINISetting(iniFile, inProfile, "SleepWait"))
        IRSession.RenderDPI = CInt(GetINISetting(iniFile, inProfile, "PDFResolution"))
        'Don't think the rest are used for the watch agent'
        myBarcodeProps.PDFGreyscale = CBool(GetINISetting(iniFile, inProfile, "PDFGreyscale"))
        myBarcodeProps.PDFSaveIsMono = CBool(GetINISetting(iniFile, inProfile, "PDFSaveIsMono"))
        myBarcodeProps.PDFColor = CBool(GetINISetting(iniFile, inProfile, "PDFColor"))
        myBarcodeProps.AuditInfractions = CBool(GetINISetting(iniFile, inProfile, "AuditInfractions"))
        myBarcodeProps.AuditDetails = CBool(GetINISetting(iniFile, inProfile, "AuditDetails"))
        myBarcodeProps.AuditReleasetoQC = CBool(GetINISetting(iniFile, inProfile, "AuditReleasetoQC"))
        myBarcodeProps.AppendToExisting = CBool(GetINISetting(iniFile, inProfile, "AppendToExisting"))
        myBarcodeProps.SequenceFileName = CBool(GetINISetting(iniFile, inProfile, "SequenceFileName"))

        ' Mail settings come from the General section and are shared by every profile in the file.
        IRSession.ProcessSubFolders = CBool(GetINISetting(iniFile, inProfile, "ProcessSubFolders"))
        IREmail.SMTPServer = GetINISetting(iniFile, "General", "SMTPMailServer")
        IREmail.From = GetINISetting(iniFile, "General", "MailFrom")
        IREmail.Login = GetINISetting(iniFile, "General", "MailLogon")
        IREmail.Password = GetINISetting(iniFile, "General", "MailPassword")

        IREmail.SupportEmail = GetINISetting(iniFile, "General", "SupportEmail")
        settingval = GetINISetting(iniFile, inProfile, "MinLength")
        If settingval <> "" Then
            myBarcodeProps.MinLength = CInt(settingval)
        Else
            myBarcodeProps.MinLength = 1
        End If
        settingval = GetINISetting(iniFile, inProfile, "MaxLength")
        If settingval <> "" Then
            myBarcodeProps.MaxLength = CInt(settingval)
        Else
            myBarcodeProps.MaxLength = 255
        End If

        ' PDF output options go straight into the global PDFSettings, before the other results are
        ' assigned to their globals at the end.
        PDFSettings.PDFDisallowPrint = CBool(GetINISetting(iniFile, inProfile, "PDFDisallowPrint"))
        PDFSettings.PDFDisallowCutCopy = CBool(GetINISetting(iniFile, inProfile, "PDFDisallowCutCopy"))
        PDFSettings.PDFDisallowModify = CBool(GetINISetting(iniFile, inProfile, "PDFDisallowModify"))
        PDFSettings.PDFEncrypt = CBool(GetINISetting(iniFile, inProfile, "PDFEncrypt"))
        PDFSettings.PDFEncryptType = CInt(GetINISetting(iniFile, inProfile, "PDFEncryptType"))
        PDFSettings.PDFLinearize = CBool(GetINISetting(iniFile, inProfile, "PDFLinearize"))
        PDFSettings.PDFPassword = GetINISetting(iniFile, inProfile, "PDFPassword")
        PDFSettings.PDFUserPassword = GetINISetting(iniFile, inProfile, "UserPassword")
        PDFSettings.PDFBookMarkPages = CBool(GetINISetting(iniFile, inProfile, "PDFBookMarkPages"))
        PDFSettings.PDFBookMarkSplits = CBool(GetINISetting(iniFile, inProfile, "PDFBookMarkSplits"))
        PDFSettings.PDFBookMarkPattern = GetINISetting(iniFile, inProfile, "PDFBookMarkPattern")

        PDFSettings.SaveToPDFA = CBool(GetINISetting(iniFile, inProfile, "SavetoPDFA"))
        PDFSettings.SavetoPDFHeader = CBool(GetINISetting(iniFile, inProfile, "SavetoPDFHeader"))

        ' When both are requested, appending wins and sequencing is turned off, so after this load
        ' the two are never both True.
        If myBarcodeProps.AppendToExisting = True And myBarcodeProps.SequenceFileName = True Then
            myBarcodeProps.AppendToExisting = True
            myBarcodeProps.SequenceFileName = False
        End If

        ' OCR keys are applied to orcprops, and a blank OCRMode becomes 'tesseract'.
        orcprops.OCRMode = GetINISetting(iniFile, inProfile, "OCRMode")
        If orcprops.OCRMode = "" Then
            orcprops.OCRMode = "tesseract"
        End If
        orcprops.OCRFast = CBool(GetINISetting(iniFile, inProfile, "OCRFast"))
        orcprops.OCRThickenCharacters = CBool(GetINISetting(iniFile, inProfile, "OCRThicken"))
        orcprops.OCRSmooth = CBool(GetINISetting(iniFile, inProfile, "OCRSmooth"))
        orcprops.OCRAdaptiveThreshold = CBool(GetINISetting(iniFile, inProfile, "Threshold"))
        orcprops.OCRRemoveGridLines = CBool(GetINISetting(iniFile, inProfile, "OCRGridLines"))
        orcprops.OCRRemGarbage = CBool(GetINISetting(iniFile, inProfile, "OCRRemoveGarbage"))
        orcprops.OCRRemUnderlines = CBool(GetINISetting(iniFile, inProfile, "OCRRemoveUnderlines"))
        orcprops.OCRDespeckle = CBool(GetINISetting(iniFile, inProfile, "OCRRemoveSpeckles"))
        orcprops.OCRisUpper = CBool(GetINISetting(iniFile, inProfile, "OCRisUpper"))
        orcprops.OCRisLower = CBool(GetINISetting(iniFile, inProfile, "OCRislower"))
        orcprops.OCRisNumeric = CBool(GetINISetting(iniFile, inProfile, "OCRisnumeric"))
        orcprops.OCRisOthers = CBool(GetINISetting(iniFile, inProfile, "OCRisOthers"))
        orcprops.OCRSpecialChars = GetINISetting(iniFile, inProfile, "OCRSpecialChars")
        orcprops.OCRSpecialNumericChars = GetINISetting(iniFile, inProfile, "OCRSpecialNumericChars")
        orcprops.OCRMinWidth = CInt(GetINISetting(iniFile, inProfile, "OCRMinWidth"))
        orcprops.OCRMinHeight = CInt(GetINISetting(iniFile, inProfile, "OCRMinHeight"))
        orcprops.OCRMaxWidth = CInt(GetINISetting(iniFile, inProfile, "OCRMaxWidth"))
        orcprops.OCRMaxHeight = CInt(GetINISetting(iniFile, inProfile, "OCRMaxHeight"))
        orcprops.OCRLocation = GetINISetting(iniFile, inProfile, "OCRLocation")
        orcprops.OCRThreaded = CBool(GetINISetting(iniFile, inProfile, "OCRThreaded"))

        myBarcodeProps.TwoPagesExpected = False
        myBarcodeProps.Type = CLng(GetINISetting(iniFile, inProfile, "BarcodeType"))
        myBarcodeProps.Code39ExpectStartStop = CBool(GetINISetting(iniFile, inProfile, "Code39ExpectStartStop"))
        settingval = (GetINISetting(iniFile, inProfile, "BarcodeIsNumeric"))
        ' Only '1' or 'True' with exactly that casing count; 'true' or 'yes' leaves ISNumeric
        ' False.
        If settingval = "1" Or settingval = "True" Then
            myBarcodeProps.ISNumeric = True
        Else
            myBarcodeProps.ISNumeric = False
        End If
        myBarcodeProps.ExtendedCode39 = CBool(GetINISetting(iniFile, inProfile, "ExtendedCode39"))
        myBarcodeProps.TwoDType = CLng(GetINISetting(iniFile, inProfile, "2DBarcodeType"))
        myBarcodeProps.IgnoreCODE39FTPUploads = CBool(GetINISetting(iniFile, inProfile, "IgnoreCODE39FTP"))
        myBarcodeProps.Confidencethreshold = CInt(GetINISetting(iniFile, inProfile, "BarcodeConfidence"))
        myBarcodeProps.ReadAllPages = CBool(GetINISetting(iniFile, inProfile, "ReadAllPages"))
        myBarcodeProps.LineJump = CInt(GetINISetting(iniFile, inProfile, "LineJump"))
        myBarcodeProps.SkewTolerance = CInt(GetINISetting(iniFile, inProfile, "SkewTolerance"))
        myBarcodeProps.NoiseReduction = CInt(GetINISetting(iniFile, inProfile, "NoiseReduction"))
        myBarcodeProps.UseOverSampling = CBool(GetINISetting(iniFile, inProfile, "UseOversampling"))
        myBarcodeProps.MedianFilter = CBool(GetINISetting(iniFile, inProfile, "MedianFilter"))
        myBarcodeProps.SavetoCSV = CBool(GetINISetting(iniFile, inProfile, "SavetoCSV"))
        myBarcodeProps.SavetoJPG = CBool(GetINISetting(iniFile, inProfile, "SavetoJPG"))
        myBarcodeProps.BarDelimiter = (GetINISetting(iniFile, inProfile, "CSVDelimiter"))

        myBarcodeProps.UseChecksum = CBool(GetINISetting(iniFile, inProfile, "UseChecksum"))
        myBarcodeProps.FindMultiple = CBool(GetINISetting(iniFile, inProfile, "MultipleBarcodes"))
        myBarcodeProps.CoverPage = CBool(GetINISetting(iniFile, inProfile, "DuplicateCoverPage"))
        myBarcodeProps.CoverPageBarcodeCount = CInt(GetINISetting(iniFile, inProfile, "ExpectedBarcodes"))
        myBarcodeProps.TwoPagesExpected = CBool(GetINISetting(iniFile, inProfile, "TwoPagesExpected"))
        myBarcodeProps.SearchOrder = CInt(GetINISetting(iniFile, inProfile, "BarcodeSearchOrder"))
        myBarcodeProps.SaveSepPagesSeparately = CBool(GetINISetting(iniFile, inProfile, "SaveSepPages"))
        myBarcodeProps.RemoveSepPage = CBool(GetINISetting(iniFile, inProfile, "RemoveSeparationSheets"))
        ' IsNumeric guards CInt here. Example: MinLength '4' gives 4, while a blank or 'abc' value
        ' gives 1; MaxLength falls back to 255 in the same way.
        settingval = GetINISetting(iniFile, inProfile, "MinLength")
        If IsNumeric(settingval) Then
            myBarcodeProps.MinLength = CInt(settingval)
        Else
            myBarcodeProps.MinLength = 1
        End If
        settingval = GetINISetting(iniFile, inProfile, "MaxLength")
        If IsNumeric(settingval) Then
            myBarcodeProps.MaxLength = CInt(settingval)
        Else
            myBarcodeProps.MaxLength = 255
        End If
        myBarcodeProps.SplitIfContains = CBool(GetINISetting(iniFile, inProfile, "OnlySplitBCContains"))
        myBarcodeProps.SplitOnCOntainingString = (GetINISetting(iniFile, inProfile, "BCContainsText"))
        myBarcodeProps.RegexPattern = (GetINISetting(iniFile, inProfile, "Barcoderegex"))
        settingval = GetINISetting(iniFile, inProfile, "SplitOnCommon")
        ' LCase lets 'TRUE' match, but '1' gives False, unlike the CBool-based keys above.
        If LCase(settingval) = "true" Then
            myBarcodeProps.SplitOnCommon = True
        Else
            myBarcodeProps.SplitOnCommon = False
        End If
        settingval = GetINISetting(iniFile, inProfile, "BookmarkSplits")
        If LCase(settingval) = "true" Then
            myBarcodeProps.BookmarkSplits = True
        Else
            myBarcodeProps.BookmarkSplits = False
        End If
        Dim loggingLevel As String
        ' LoggingLevel falls back to 0 here, not to 1 as in LoadAppSettings.
        loggingLevel = GetINISetting(iniFile, inProfile, "LoggingLevel")
        If IsNumeric(loggingLevel) Then
            IRSession.loggingLevel = CInt(loggingLevel)
        Else
            IRSession.loggingLevel = 0
        End If


        myBarcodeProps.RegexPattern = (GetINISetting(iniFile, inProfile, "BarcodeRegex"))

        ' The globals are replaced together only here, after every key has been read. MiningDef
        ' and structBarcode are structures, so the globals receive copies, and later changes to
        ' newprop or myBarcodeProps do not reach them.
        MiningProps = newprop
        DocTypeProps = myBarcodeProps
        OCRSettings = orcprops
        WriteLog(vbCrLf & "   LoadSettings Completed " & inProfile, 1)
        Exit Sub
        Err.Clear()
        'Resume Next
    End Sub

    ''' <summary>
    ''' Lists every section name in an INI file by splitting the API's name buffer at its zero
    ''' bytes. When the call returns 0 characters, for example for a file with no sections, the
    ''' collection comes back empty.
    ''' </summary>
    Public Function GetINISectionNames(ByVal filename As String) As Specialized.StringCollection
        Dim arr() As Byte
        Dim ret As Integer
        Dim i As Integer
        Dim szReturnString As String
        Dim sb As System.Text.StringBuilder
        Dim sectionNames As Specialized.StringCollection

        sectionNames = New Specialized.StringCollection

        'Create a 32K byte buffer
        ReDim arr(32768)
        'Read in the section names
        ret = GetPrivateProfileSectionNames(arr, arr.GetUpperBound(0),
        filename)
        'If anything is returned, loop thru the buffer and
        'build the section names
        If (ret > 0) Then
            ' Splits at zero bytes and skips empty runs. Example: ret 5 over the bytes
            ' 'A',0,'B','C',0 gives 'A' and 'BC'. Each byte becomes ChrW of its value, so bytes
            ' above 127 map to Latin-1 code points, not to the system code page.
            sb = New System.Text.StringBuilder
            For i = 0 To ret - 1
                If (arr(i) = 0) Then
                    If sb.Length > 0 Then
                        sectionNames.Add(sb.ToString)
                        sb = New System.Text.StringBuilder
                    End If
                Else
                    sb.Append(ChrW(arr(i)))
                End If
            Next i
        End If
        Return sectionNames
    End Function


    ''' <summary>
    ''' Expands placeholders in the template sDefault for one file: %filename, %filepath,
    ''' %pagecount, %filetype, [FileName], [FilePath] and [FileType]. The result then goes to
    ''' GetOutputString with the barcode and field values, and %filesize is expanded last. Example:
    ''' template '%filename_%pagecount.%filetype', file 'C:\in\inv.tif' and page count '3' give
    ''' 'inv_3.PDF' before GetOutputString. On an error the message is logged and the text expanded
    ''' so far is returned.
    ''' </summary>
    Public Function GetIndexDefault(ByVal sDefault As String, ByRef strFileFullPath As String, ByVal sBarcode As String, sFields As String, ByVal sPageCount As String) As String
        Dim tmp As String = strFileFullPath
        Dim strFileDir As String
        Dim strFileNameNoExt As String
        Dim strFileNameNoExtNoNum As String
        Dim strFileNameNoNum As String
        Dim strFileName As String
        Dim lngPageCount As Long
        Dim strFileExt As String
        Dim lngFileSize As Long = 0
        Dim ctr As Integer
        Dim intExtCtr As Integer
        Dim strResult As String = ""

        Try
            ' %filepath is the destination folder joined with the source file's name, not the
            ' source directory. Example: DestinationFolder 'D:\Out' and file 'C:\in\inv.tif' give
            ' 'D:\Out\inv.tif'.
            strFileDir = MiningProps.DestinationFolder & "\" & Path.GetFileName(tmp)
            strResult = sDefault
            ' CompareMethod.Text makes each Replace case-insensitive, so '%FILENAME' is also
            ' replaced with the name without its extension.
            strResult = Replace(strResult, "%filename", Path.GetFileNameWithoutExtension(strFileFullPath), 1, -1, CompareMethod.Text)
            strResult = Replace(strResult, "%Filename", Path.GetFileNameWithoutExtension(strFileFullPath), 1, -1, CompareMethod.Text)
            strResult = Replace(strResult, "%FileName", Path.GetFileNameWithoutExtension(strFileFullPath), 1, -1, CompareMethod.Text)
            strResult = Replace(strResult, "%filepath", strFileDir, 1, -1, CompareMethod.Text)
            strFileName = Path.GetFileName(tmp)
            strFileExt = Path.GetExtension(tmp)

            strResult = Replace(strResult, "%pagecount", sPageCount, 1, -1, CompareMethod.Text)


            ' The real extension is dropped: %filetype and [FileType] always become 'PDF', and
            ' [FilePath] is the source path with a .pdf extension, for example 'C:\in\inv.pdf'.
            ' [FileName] keeps the original extension, for example 'inv.tif'.
            strFileExt = Replace(strFileExt, ".", "", 1, -1, CompareMethod.Binary)
            tmp = Path.GetDirectoryName(strFileFullPath) & "\" & Path.GetFileNameWithoutExtension(strFileFullPath) & ".pdf"
            strFileExt = "PDF"
            If tmp = "" Then Return strResult
            strResult = Replace(strResult, "%filetype", strFileExt, 1, -1, CompareMethod.Text)
            strResult = Replace(strResult, "[FileName]", strFileName, 1, -1, CompareMethod.Text)
            strResult = Replace(strResult, "[FilePath]", tmp, 1, -1, CompareMethod.Text)
            strResult = Replace(strResult, "[FileType]", strFileExt, 1, -1, CompareMethod.Text)
            ' GetOutputString is given '|' as the separator and the page count, and a Nothing
            ' result becomes an empty string.
            strResult = GetOutputString(strResult, sBarcode, sFields, "|", True, sPageCount)
            If IsNothing(strResult) Then
                Return ""
            End If
            ' The size is in kilobytes. The Double quotient is stored in a Long, which VB rounds
            ' to the nearest integer and to the even one on a tie: 1536 bytes gives 1.5 and then
            ' 2, while 2560 bytes gives 2.5 and then 2.
            If strResult.ToLower.Contains("%filesize") Then
                If File.Exists(strFileFullPath) Then
                    Dim fi As FileInfo
                    fi = New FileInfo(strFileFullPath)
                    lngFileSize = fi.Length / 1024
                    strResult = Replace(strResult, "%filesize", lngFileSize, 1, -1, CompareMethod.Text)
                    strResult = Replace(strResult, "[FileSize]", lngFileSize, 1, -1, CompareMethod.Text)
                Else
                    ' When the file does not exist, a template that is exactly %filesize, in any
                    ' case, gives '0'; any other text keeps the token unreplaced.
                    If strResult.ToLower = "%filesize" Then
                        strResult = "0"
                    End If
                    Return strResult
                End If
            End If
            Return strResult
        Catch ex As Exception
            WriteLog("GetIndexDefault " & Err.Description, 1)
            Return strResult
        End Try
    End Function
    ''' <summary>
    ''' Upload target settings for HTTP and FTP, held in the CommProps global.
    ''' </summary>
    Structure CommsDef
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
    ''' One flag per UI language; loadLanguages resets the flags so only ENG is True.
    ''' </summary>
    Structure DBLanguages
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
    ''' Image clean-up options nested in structBarcode.enhanceProps. LoadProcessingSettings fills
    ''' them from a profile's Enhance section and SaveBarcodeSettings writes them back.
    ''' </summary>
    Structure EnhancementDef
        Dim RemoveSpeckles As Boolean
        Dim RemoveBlankPages As Boolean
        Dim AutoRotate As Boolean
        Dim BlankPageSize As Single
        Dim BlankRatio As Integer
        Dim Rotation As Integer
        Dim AdvThreshold As Integer
        Dim AdvSensitivity As Integer
        Dim AdvSmoothKernel As Integer
        Dim PerformAdaptiveBinarization As Boolean
        Dim Thresholdmode As Integer
        Dim ditheroutput As Boolean
        Dim AutoInvert As Boolean
        Dim RemovePunchholes As Boolean
        Dim StraightenPage As Boolean
        Dim DespeckleStrength As Integer
        Dim SimpleThresholding As Boolean
        Dim AutoCrop As Boolean
        Dim ZoneThickenCharacters As Boolean
        Dim ZoneSmoothEdges As Boolean
        Dim ZoneRemoveLines As Boolean
        Dim ZoneRemoveSpeckles As Boolean
        Dim zoneRemoveSpaces As Boolean

    End Structure
    ''' <summary>
    ''' Details of the file being worked on, held in the ActiveFile global.
    ''' </summary>
    Structure FileStructure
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
    ''' <summary>
    ''' Indexing profile and database settings held in IndexProps; LoadAppSettings clears
    ''' IndexProfileName.
    ''' </summary>
    Structure IndexingDef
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
    ''' Folder, naming and extraction settings held in MiningProps and MiningPropsArray. Fields is
    ''' declared without a size, so it is Nothing until code allocates it, and
    ''' CreateTextMiningPropsXML needs indices 1 to 3. AnchorString and AnchorROI are saved together
    ''' as one colon-separated AnchorWord key.
    ''' </summary>
    Structure MiningDef
        Dim SourceFolder As String
        Dim DestinationFolder As String
        Dim FileRenameString As String
        Dim BackupFolder As String
        Dim FolderString As String
        Dim SaveToDITClouds As Boolean
        Dim TextMining As Boolean
        Dim BarcodeMining As Boolean
        Dim SplitFiles As Boolean
        Dim SampleFile As String
        Dim SearchablePDF As Boolean
        Dim DocumentType As String
        Dim SaveXML As Boolean
        Dim SaveCSV As Boolean
        Dim QAConfidence As Integer
        Dim SplitCount As Integer
        Dim WorkflowName As String
        Dim MoveToBackup As Boolean
        Dim RejectOnQAIssues As Boolean
        Dim Fields() As structTextMining
        Dim WatchDITC As Boolean
        Dim emailFile As Boolean
        Dim HasAnchorString As Boolean
        Dim AnchorString As String
        Dim AnchorLeft As Integer
        Dim AnchorTop As Integer
        Dim AnchorROI As Rectangle

    End Structure
    ''' <summary>
    ''' Document information fields for the PDF header, held in myPDFHeader.
    ''' </summary>
    Structure PDFHeaderStruct
        Dim Author As String
        Dim Keywords As String
        Dim Title As String
        Dim Subject As String
        Dim Description As String

    End Structure
    ''' <summary>
    ''' Per-page recognition results: barcode values, positions and confidences, blank-page pixel
    ''' counts and ratio, and OCR text and confidence from two engines.
    ''' </summary>
    Structure PageResults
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
        Dim DocuFiConfidence As String
        Dim DocuFiOCR As String
    End Structure
    ''' <summary>
    ''' Scanner settings that LoadAppSettings fills from the Scanning section, held in ScannerProps.
    ''' </summary>
    Structure ScannerDef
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
    ''' <summary>
    ''' Results for one split document, including its barcodes, document-type match, regex and index
    ''' fields, page count and start page; myDocs holds up to 1001 of them.
    ''' </summary>
    Structure SplitResults 'myDocs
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
    ''' Naming and append or sequence choices for split output files.
    ''' </summary>
    Structure SplittingDef
        Dim FileRenameString As String
        Dim FolderString As String
        Dim PDFAppend As Boolean
        Dim Sequence As Boolean
    End Structure
    ''' <summary>
    ''' One watched folder with its profile, output and backup locations; MyWatch holds 26 of them.
    ''' </summary>
    Structure WatchFolderSvcOBJ
        Dim Folder As String
        Dim Profile As String
        Dim Output As String
        Dim Backup As String
        Dim CanWatchFolder As Boolean
    End Structure
    ''' <summary>
    ''' The central barcode, splitting, stamping and output settings for a document type, kept in
    ''' DocTypeProps, ProcessPropsArray and DocTypePropsArray. LoadProcessingSettings,
    ''' OALoadSettings and ReadBarcodPropsXML fill it; SaveBarcodeSettings and CreateBarcodPropsXML
    ''' write it out. As a Structure it is copied on every assignment and return.
    ''' </summary>
    Structure structBarcode
        Dim Type As Long
        Dim TwoDType As Integer
        Dim RejectonMultiples As Boolean
        Dim RejectonNone As Boolean
        Dim RejectOnNoFirstPageBardcode As Boolean
        Dim ReadAllPages As Boolean
        Dim SavetoCSV As Boolean
        Dim SavetoJPG As Boolean
        Dim LineJump As Integer
        Dim MedianFilter As Boolean
        Dim UseOverSampling As Boolean
        Dim NoiseReduction As Integer
        Dim SkewTolerance As Integer
        Dim BarDelimiter As String
        Dim RejectFolder As String
        Dim UseChecksum As Boolean
        Dim FindMultiple As Boolean
        Dim SearchOrder As Integer
        Dim Code39ExpectStartStop As Boolean
        Dim ExtendedCode39 As Boolean
        Dim IgnoreCODE39FTPUploads As Boolean
        Dim ISNumeric As Boolean
        Dim MinLength As Integer
        Dim MaxLength As Integer
        Dim CoverPage As Boolean
        Dim CoverPageBarcodeCount As Integer
        Dim TwoPagesExpected As Boolean
        Dim everyPage As Boolean
        Dim SaveSepPagesSeparately As Boolean
        Dim SplitOnCommon As Boolean
        Dim RemoveSepPage As Boolean
        Dim RemoveSecondSepPage As Boolean
        Dim SplitIfContains As Boolean
        Dim SplitEveryN As Boolean
        Dim SplitCount As Integer
        Dim SplitOnCOntainingString As String
        Dim Confidencethreshold As Integer
        Dim bookmarkLayout As String
        Dim SeparatorSCript As String
        Dim ExportCSVofBarcodes As Boolean
        Dim ExpectedBarcodeCount As Integer
        Dim BookmarkSplits As Boolean
        Dim StampBarcodes As Boolean
        Dim StampVertical As Boolean
        Dim StampShowText As Boolean
        Dim StampEncoding As String
        Dim StampXpos As Integer
        Dim StampYpos As Integer
        Dim StampTextFont As String
        Dim StampTextSize As Integer
        Dim Stamp1DWidth As Integer
        Dim Stamp1DHeight As Integer
        ''' <summary>
        ''' A nested structure, so copying a structBarcode also copies all of its enhancement
        ''' settings.
        ''' </summary>
        Dim enhanceProps As EnhancementDef
        Dim RemoveCSVHeader As Boolean
        Dim SaveCSVFrequency As Integer
        ''' <summary>
        ''' A pipe-separated list; LoadProcessingSettings defaults it to '1|0|0|0|0'.
        ''' </summary>
        Dim MandatoryZones As String
        Dim CloudSourceSelected As Boolean
        Dim CloudDestSelected As Boolean
        Dim RegexPattern As String
        Dim AppendToExisting As Boolean
        Dim SequenceFileName As Boolean
        Dim PDFSaveIsMono As Boolean
        Dim PDFColor As Boolean
        Dim PDFGreyscale As Boolean
        'Docsitc Audits
        Dim AuditInfractions As Boolean
        Dim AuditDetails As Boolean
        Dim AuditReleasetoQC As Boolean
    End Structure
    ''' <summary>
    ''' One text-mining field; Name, zoneLocation and RegexRule are the parts
    ''' CreateTextMiningPropsXML writes.
    ''' </summary>
    Structure structTextMining
        Dim RegexRule As String
        Dim zoneLocation As String
        Dim Name As String
        Dim Page As Integer
        Dim OCRRegion As String
        Dim ocrChars As String
    End Structure

End Module
