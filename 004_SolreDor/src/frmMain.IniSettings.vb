' Saves the application's settings to an INI file, loads them back, and sets up the main form's
' license display and button states. SaveSettings writes values from IRSession, OCRSettings,
' ScannerProps, IndexProps and two audit checkboxes into named sections. LoadINISettings reads
' back the general, PDF, reject, preserve-index and mail keys into IRSession and IndexProps, then
' copies them into the form's controls. SetupStartupParams builds the branding and license text
' from CurrentUser and IRSession, and SetupUI enables document buttons from the flags it is given.
' Loading and startup write straight into form controls, so both rely on those controls already
' being created.
Imports System.Drawing
Imports SolreDor.IRampSecurity
Imports SolreDor.ModuleStartUp
Imports System.IO
Imports GdPicture14
Imports DevComponents.DotNetBar.Controls
Imports System.Windows
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Progress Bar"
#Region "Form callback / Opening / Closing Events"

#Region "IniFIle Section"
    ''' <summary>
    ''' Each value goes out as one SaveINISetting call, keyed by section and key name. The sections
    ''' are General, Mail, OCR, Redactions, Audits, Scanning, Mining and Indexing. An exception from
    ''' any call jumps to the Catch, so the keys before it have had their write call and the ones
    ''' after it are never attempted.
    ''' </summary>
    Private Sub SaveSettings(iniFile As String)
        Try

            SaveINISetting(iniFile, "General", "AppendToExisting", IRSession.AppendToExisting)
            SaveINISetting(iniFile, "General", "SequenceFileName", IRSession.SequenceFileName)
            SaveINISetting(iniFile, "General", "MouseWheelMode", IRSession.MouseWheelMode.ToString)
            SaveINISetting(iniFile, "General", "RejectToQA", IRSession.RejectToQA.ToString)
            SaveINISetting(iniFile, "General", "RejectToDest", IRSession.RejectToDest.ToString)
            SaveINISetting(iniFile, "General", "RejectToSource", IRSession.RejectToSource.ToString)
            ' Non-string values are turned into text with ToString, so booleans are written as
            ' "True" or "False". The loader relies on that text when it reads the reject and PDF
            ' flags back.
            SaveINISetting(iniFile, "General", "TimerWatchDelay", IRSession.TimerWatchDelay.ToString)

            SaveINISetting(iniFile, "General", "LoggingLevel", IRSession.loggingLevel)

            SaveINISetting(iniFile, "General", "BackupFolder", IRSession.BackupFolder)
            SaveINISetting(iniFile, "General", "InboxFolder", IRSession.inBoxFolder)
            ' RenderDPI is stored under the key PDFResolution, and LoadINISettings reads the same
            ' key to restore it.
            SaveINISetting(iniFile, "General", "PDFResolution", IRSession.RenderDPI.ToString)
            SaveINISetting(iniFile, "General", "PDFSaveIsMono", IRSession.PDFSaveIsMono.ToString)
            SaveINISetting(iniFile, "General", "PDFColor", IRSession.PDFColor.ToString)
            SaveINISetting(iniFile, "General", "PDFGreyscale", IRSession.PDFGreyscale.ToString)

            SaveINISetting(iniFile, "General", "SizeLimit", IRSession.DocSizeLimit.ToString)
            SaveINISetting(iniFile, "General", "SizeManager", IRSession.DocSizeManager.ToString)

            SaveINISetting(iniFile, "Mail", "Server", IRSession.mailServer)
            SaveINISetting(iniFile, "Mail", "UserName", IRSession.MailUser)
            SaveINISetting(iniFile, "Mail", "UserPWD", IRSession.MailPWD)
            SaveINISetting(iniFile, "Mail", "Port", IRSession.mailPort.ToString)
            SaveINISetting(iniFile, "Mail", "EnableSSL", IRSession.MailEnableSSL.ToString)
            SaveINISetting(iniFile, "Mail", "Outlook", IRSession.mailOutlook.ToString)

            'OCR Settings
            SaveINISetting(iniFile, "OCR", "SpecialCharacters", OCRSettings.OCRSpecialChars)
            SaveINISetting(iniFile, "OCR", "IsNumeric", OCRSettings.OCRisNumeric.ToString)
            SaveINISetting(iniFile, "OCR", "IsLower", OCRSettings.OCRisLower.ToString)
            SaveINISetting(iniFile, "OCR", "IsUpper", OCRSettings.OCRisUpper.ToString)
            SaveINISetting(iniFile, "OCR", "IsOthers", OCRSettings.OCRisOthers.ToString)
            SaveINISetting(iniFile, "OCR", "RemoveGridLines", OCRSettings.OCRRemoveGridLines.ToString)
            SaveINISetting(iniFile, "OCR", "RemoveGarbage", OCRSettings.OCRRemGarbage.ToString)
            SaveINISetting(iniFile, "OCR", "RemoveUnderlines", OCRSettings.OCRRemUnderlines.ToString)
            SaveINISetting(iniFile, "OCR", "AutoRotate", OCRSettings.OCRAutoRotate.ToString)
            SaveINISetting(iniFile, "OCR", "RemoveSpeckles", OCRSettings.OCRDespeckle.ToString)
            SaveINISetting(iniFile, "OCR", "Thicken", OCRSettings.OCRThickenCharacters.ToString)
            SaveINISetting(iniFile, "OCR", "OCrSmooth", OCRSettings.OCRSmooth.ToString)
            SaveINISetting(iniFile, "OCR", "Threshold", OCRSettings.OCRAdaptiveThreshold.ToString)
            SaveINISetting(iniFile, "OCR", "InvertText", OCRSettings.OCRInvertText.ToString)
            SaveINISetting(iniFile, "OCR", "OCRMode", OCRSettings.OCRMode)

            'Add Audit settings to iniFile
            SaveINISetting(iniFile, "Redactions", "AuditInfractions", chkAuditInfractions.Checked)
            ' Both audit checkbox states are stored under Redactions, while the audit database
            ' values below go under Audits. The checkboxes are read directly, so the saved flags
            ' are whatever the UI shows at save time.
            SaveINISetting(iniFile, "Redactions", "AuditDetails", chkAuditDetails.Checked)
            SaveINISetting(iniFile, "Audits", "DBType", IRSession.AuditDBType)
            SaveINISetting(iniFile, "Audits", "SQLServer", IRSession.AuditSQLServer)
            SaveINISetting(iniFile, "Audits", "SQLDBName", IRSession.AuditSQLDBName)
            SaveINISetting(iniFile, "Audits", "UserID", IRSession.AuditUserName)
            SaveINISetting(iniFile, "Audits", "Password", IRSession.AuditUserPWD)

            ' The TWAIN source is saved both by index and by name under Scanning.
            SaveINISetting(iniFile, "Scanning", "Resolution", ScannerProps.ScanResolution.ToString)
            SaveINISetting(iniFile, "Scanning", "Mode", ScannerProps.Mode)
            SaveINISetting(iniFile, "Scanning", "TwainSourceIndex", ScannerProps.TwainSource.ToString)
            SaveINISetting(iniFile, "Scanning", "TwainSourceName", ScannerProps.TwainSourceName.ToString)

            SaveINISetting(iniFile, "Scanning", "Format", ScannerProps.Format)
            SaveINISetting(iniFile, "Scanning", "Duplex", ScannerProps.Duplex.ToString)

            ' save mining profile to INI
            SaveINISetting(iniFile, "Mining", "Profile", IRSession.MiningProfile)
            ' These indexing values are passed without ToString and rely on implicit conversion to
            ' the parameter type of SaveINISetting.
            SaveINISetting(iniFile, "Indexing", "SavetoDB", IndexProps.SavetoDB)
            SaveINISetting(iniFile, "Indexing", "SavetoCSV", IndexProps.SaveToCSV)
            SaveINISetting(iniFile, "Indexing", "SavetoXML", IndexProps.SaveTOXML)
            SaveINISetting(iniFile, "Indexing", "IndexDBType", IndexProps.IndexDBType)
            SaveINISetting(iniFile, "Indexing", "indexSQLServer", IndexProps.indexSQLServer)
            SaveINISetting(iniFile, "Indexing", "indexSQLDBName", IndexProps.indexSQLDBName)
            SaveINISetting(iniFile, "Indexing", "indexTableName", IndexProps.indexTableName)
            SaveINISetting(iniFile, "Indexing", "indexLibrary", IndexProps.indexLibrary)
            SaveINISetting(iniFile, "Indexing", "indexSQLLoginName", IndexProps.indexSQLLoginName)
            SaveINISetting(iniFile, "Indexing", "indexSQLPassword", IndexProps.indexSQLPassword)
            SaveINISetting(iniFile, "Indexing", "indexDSNName", IndexProps.indexDSNName)
            SaveINISetting(iniFile, "Indexing", "IndexDBName", IndexProps.IndexDBName)
            SaveINISetting(iniFile, "Indexing", "PreserveIndexValues", IndexProps.PreserveIndexValues)
            SaveINISetting(iniFile, "Indexing", "IndexProfileName", IndexProps.IndexProfileName)


        Catch ex As Exception
            MsgBox("Savesettings: " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Reads keys one at a time into iniSetting and assigns a value only when it passes a check.
    ''' Numeric keys must pass IsNumeric. Folder keys must not be Nothing, and the PDF and mail keys
    ''' must also be non-empty. A key that fails its check leaves the current in-memory value in
    ''' place. Only a subset of the keys that SaveSettings writes is read back here.
    ''' </summary>
    Private Sub LoadINISettings(iniFile As String)

        Try

            ' PDFEncryptType is set to 4 on every load, whatever the INI file contains.
            PDFSettings.PDFEncryptType = 4
            Dim iniSetting As String
            iniSetting = GetINISetting(iniFile, "General", "SizeLimit")
            ' A value such as "500" passes and is converted on assignment. An empty or non-numeric
            ' value such as "abc" leaves DocSizeLimit unchanged.
            If IsNumeric(iniSetting) Then
                IRSession.DocSizeLimit = iniSetting
            End If
            iniSetting = GetINISetting(iniFile, "General", "LoggingLevel")
            If IsNumeric(iniSetting) Then
                IRSession.loggingLevel = iniSetting
                ' CInt is used for the spinner, so a stored "2.5" passes IsNumeric and shows as 2,
                ' because CInt rounds halves to the even integer.
                NumericDebugger.Value = CInt(iniSetting)
            End If

            iniSetting = GetINISetting(iniFile, "General", "MouseWheelMode")
            If IsNumeric(iniSetting) Then
                IRSession.MouseWheelMode = iniSetting
            End If

            iniSetting = GetINISetting(iniFile, "General", "PDFResolution")
            If IsNumeric(iniSetting) Then
                IRSession.RenderDPI = iniSetting
                ' The resolution combo is filled from the converted session value, so a stored
                ' "300" shows as "300".
                cmbResolution.Text = IRSession.RenderDPI.ToString
            End If

            iniSetting = GetINISetting(iniFile, "General", "InboxFolder")
            ' Only Nothing is rejected here, so an empty string that GetINISetting returns is
            ' still accepted and clears the inbox folder and its textbox.
            If Not IsNothing(iniSetting) Then
                IRSession.inBoxFolder = iniSetting
                txtInBoxFolder.Text = IRSession.inBoxFolder
            End If
            iniSetting = GetINISetting(iniFile, "General", "RejectToQA")
            If Not IsNothing(iniSetting) Then
                ' The stored text, such as "True", is assigned directly. The Else branch resets
                ' the flag to False, so a missing key never keeps an earlier True.
                IRSession.RejectToQA = iniSetting
            Else
                IRSession.RejectToQA = False
            End If

            iniSetting = GetINISetting(iniFile, "General", "RejectToSource")
            If Not IsNothing(iniSetting) Then
                IRSession.RejectToSource = iniSetting
            Else
                IRSession.RejectToSource = False
            End If

            iniSetting = GetINISetting(iniFile, "General", "RejectToDest")
            If Not IsNothing(iniSetting) Then
                IRSession.RejectToDest = iniSetting
            Else
                IRSession.RejectToDest = False
            End If

            iniSetting = GetINISetting(iniFile, "Indexing", "PreserveIndexValues")
            If Not IsNothing(iniSetting) Then
                IndexProps.PreserveIndexValues = iniSetting

            Else
                IndexProps.PreserveIndexValues = False

            End If
            ' The checkbox is set after both branches, so it mirrors PreserveIndexValues whether
            ' or not the key was found.
            chkPreserveProperties.Checked = IndexProps.PreserveIndexValues

            iniSetting = GetINISetting(iniFile, "General", "PDFSaveIsMono")
            If Not IsNothing(iniSetting) AndAlso iniSetting.Length > 0 Then
                IRSession.PDFSaveIsMono = iniSetting
            End If
            ' The checkbox is updated even when the key is missing or empty, and then it shows the
            ' value IRSession already held.
            chkPDFISMono.Checked = IRSession.PDFSaveIsMono

            iniSetting = GetINISetting(iniFile, "General", "PDFcolor")
            If Not IsNothing(iniSetting) AndAlso iniSetting.Length > 0 Then
                IRSession.PDFColor = iniSetting
            End If

            iniSetting = GetINISetting(iniFile, "General", "pdfGreyscale")
            If Not IsNothing(iniSetting) AndAlso iniSetting.Length > 0 Then
                IRSession.PDFGreyscale = iniSetting
            End If
            'set current color setting
            If IRSession.PDFColor = True Then
                ' Color takes priority over greyscale when both flags are True. When neither is
                ' True, the black-and-white radio is chosen, so exactly one of the three is
                ' checked here.
                radioPDFColor.Checked = True
            ElseIf IRSession.PDFGreyscale = True Then
                radioPDFGrey.Checked = True
            Else
                radioPDFBW.Checked = True
            End If
            'Mail Settings
            iniSetting = GetINISetting(iniFile, "Mail", "Server")
            ' Each mail value replaces the session value only when it is non-empty. The textboxes
            ' are filled afterwards from IRSession, so a missing key shows the previous session
            ' value rather than a blank.
            If Not IsNothing(iniSetting) AndAlso iniSetting.Length > 0 Then
                IRSession.mailServer = iniSetting
            End If
            iniSetting = GetINISetting(iniFile, "Mail", "UserName")
            If Not IsNothing(iniSetting) AndAlso iniSetting.Length > 0 Then
                IRSession.MailUser = iniSetting
            End If
            iniSetting = GetINISetting(iniFile, "Mail", "UserPWD")
            If Not IsNothing(iniSetting) AndAlso iniSetting.Length > 0 Then
                IRSession.MailPWD = iniSetting
            End If
            iniSetting = GetINISetting(iniFile, "Mail", "Port")
            If Not IsNothing(iniSetting) AndAlso iniSetting.Length > 0 Then
                IRSession.mailPort = iniSetting
            End If
            iniSetting = GetINISetting(iniFile, "Mail", "EnableSSL")
            If Not IsNothing(iniSetting) AndAlso iniSetting.Length > 0 Then
                IRSession.MailEnableSSL = iniSetting
            End If
            iniSetting = GetINISetting(iniFile, "Mail", "Outlook")
            If Not IsNothing(iniSetting) AndAlso iniSetting.Length > 0 Then
                IRSession.mailOutlook = iniSetting
            End If
            txtEmailServer.Text = IRSession.mailServer
            txtEmailUser.Text = IRSession.MailUser
            txtEmailPassword.Text = IRSession.MailPWD
            ' The port is shown from the session value, which came from the INI text as a string.
            txtPort.Text = IRSession.mailPort
            chkMailEnableSSL.Checked = IRSession.MailEnableSSL
            radioOutlook.Checked = IRSession.mailOutlook
            ' The two radio buttons get opposite values, so one of Outlook or Others is always
            ' checked after a successful load.
            radioOthers.Checked = (Not IRSession.mailOutlook)

        Catch ex As Exception
            ' Any exception during loading skips every later key and every control update after
            ' the failing line.
            MsgBox("Savesettings: " & ex.Message)

        End Try
    End Sub
#End Region
#End Region

#Region "Functionality"

#Region "Menu Startup Setup"
    ''' <summary>
    ''' Collapses the splitter, applies dealer text, link and logo to the revision tile, then sets
    ''' the license text. The license branches are tested in order (evaluation, freemium, perpetual,
    ''' remaining days, expired) and the first match wins. Any exception is caught and ignored,
    ''' leaving later labels as they were.
    ''' </summary>
    Private Sub SetupStartupParams()
        Try
            CollapseSplitterToMenus()
            If CurrentUser.Dealer <> "" Then
                TileRevisionHistory.Text = CurrentUser.Dealer
            End If
            If CurrentUser.DealerURL <> "" Then
                ' The dealer URL is kept in the tile's Tag rather than its text, for whatever
                ' handles the tile's click.
                TileRevisionHistory.Tag = CurrentUser.DealerURL
            End If
            ' The logo is loaded only if the file exists, so a missing file leaves the tile's
            ' current image unchanged.
            If File.Exists(App_Path() & "brandlogo240.png") Then
                TileRevisionHistory.Image = New System.Drawing.Bitmap(App_Path() & "brandlogo240.png")
            End If

            If IRSession.isEvaluation Then
                Me.Text = Me.Text & " Trial License - NOT FOR RESALE"
            End If
            ' Evaluation is checked before every other license type, so an evaluation session
            ' shows "NFR License" even if other license flags are also set.
            If IRSession.isEvaluation Then
                tileLicensing.Text = "NFR License"
                lblLicenseType.Text = "NFR License"
            ElseIf IRSession.isFreemium = True Then
                tileLicensing.Text = "Free Restricted Use License"
                lblLicenseType.Text = "Free Restricted Use License"
            ElseIf IRSession.isPerpetual Then
                tileLicensing.Text = "Perpetual License"
                lblLicenseType.Text = "Perpetual License"
            ElseIf IRSession.EvaluationRemainingDays > 0 Then
                ' With 10 remaining days the tile turns Red and reads "Expires in 10 days", and
                ' LicenseExpires becomes now plus 10 days. The tile turns Orange when the days are
                ' 15 or more but fewer than itemCount, and Green otherwise.
                Dim RemainingDays As Integer = IRSession.EvaluationRemainingDays
                CurrentUser.LicenseExpires = Now().AddDays(IRSession.EvaluationRemainingDays)
                If RemainingDays < 15 Then
                    tileLicensing.TileColor = DevComponents.DotNetBar.Metro.eMetroTileColor.Red
                ElseIf RemainingDays < itemCount Then
                    tileLicensing.TileColor = DevComponents.DotNetBar.Metro.eMetroTileColor.Orange
                Else
                    tileLicensing.TileColor = DevComponents.DotNetBar.Metro.eMetroTileColor.Green
                End If
                lblLicenseType.Text = "Expires in " & RemainingDays.ToString & " days"
                tileLicensing.Text = lblLicenseType.Text
            ElseIf IRSession.isFreemium = True Then
                ExPanelNotifications.Expanded = True
                lblLicenseType.Text = "Restricted use Free Version."
                tileLicensing.Text = lblLicenseType.Text
                Me.Text = Me.Text & " Free Version"
            Else
                ExPanelNotifications.Expanded = True
                ' Here EvaluationRemainingDays is zero or negative, so a value of -3 gives an
                ' expiry date three days before now. The date is shown as MM/dd/yyyy, and
                ' CurrentUser.Authorized is set to False.
                CurrentUser.LicenseExpires = Now().AddDays(IRSession.EvaluationRemainingDays)
                lblLicenseType.Text = "Expired on " & CurrentUser.LicenseExpires.ToString("MM/dd/yyyy")
                CurrentUser.Authorized = False
                tileLicensing.Text = "Expired on " & vbCrLf & CurrentUser.LicenseExpires.ToString("MM/dd/yyyy")
                Me.Text = Me.Text & " Expired"
            End If
            ' The current user's email is shown whichever license branch ran, unless an exception
            ' occurred earlier.
            lblDocInfoCurrentUser.Text = "Current User: " & CurrentUser.EmailAddress

        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Setup ribbon tab based on licensed components and versions"
    ''' <summary>
    ''' Enables toolbar buttons from the flags. DocLoaded controls the assembly and pages buttons,
    ''' and DocPublished controls bookmarks, search, save and print. The privacy approve-all button
    ''' is disabled on every call, whatever the flags are.
    ''' </summary>
    Private Sub SetupUI(ByRef EnableDocItems As Boolean, ByRef DocLoaded As Boolean, ByRef DocPublished As Boolean)
        Dim BackColor As System.Drawing.Color
        If EnableDocItems = True Then
            BackColor = Color.White
        Else
            BackColor = Color.LightGray
        End If

        btnDocAssembly.Enabled = DocLoaded
        If DocLoaded = True Then
            BackColor = Color.White
        Else
            BackColor = Color.LightGray
        End If
        ' This runs unconditionally, so any code that needs approve-all enabled must set it after
        ' SetupUI returns.
        btnPrivacyApproveAll.Enabled = False
        btnPages2.Enabled = DocLoaded

        If DocPublished = True Then
            BackColor = Color.White
        Else
            BackColor = Color.LightGray
        End If

        btnBookmarks2.Enabled = DocPublished
        btnSearch2.Enabled = DocPublished
        btnSave.Enabled = DocPublished
        btnPrint1.Enabled = DocPublished
    End Sub

#End Region

#End Region

#End Region

End Class
