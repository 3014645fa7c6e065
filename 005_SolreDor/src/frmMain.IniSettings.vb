' Moves application settings between shared settings objects (IRSession, OCRSettings,
' DocTypeProps, ScannerProps, MiningProps, IndexProps), INI files and the form's controls.
' LoadINISettings reads keys from one INI file into those objects and pushes part of the result
' onto controls. LoadAppSettingsUI copies the objects' current values onto a wider set of controls
' and trims three viewers' context menus. SaveSettings writes the objects back to the default INI
' file and to a per-name file under the settings folder. None of these methods reads controls back
' into the objects, and each wraps its work in one Try, so an exception skips every step after the
' failing one.
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Only fills controls from the settings objects, so the controls show whatever those objects
    ''' hold at the time of the call, for example after LoadINISettings has run.
    ''' </summary>
    Private Sub LoadAppSettingsUI()
        Try
            WriteLog("LoadAppSettingsUI", 4)

            '   the items as numbers may change in the future

            GdViewerEnhanceBefore.RemoveItemMenu(1)
            GdViewerEnhanceBefore.RemoveItemMenu(6)
            GdViewerEnhanceBefore.RemoveItemMenu(7)
            GdViewerEnhanceBefore.RemoveItemMenu(8)
            GdViewerEnhanceBefore.RemoveItemMenu(16)
            GdViewerEnhanceBefore.RemoveItemMenu(17)
            GdViewerEnhanceBefore.RemoveItemMenu(32)
            GdViewerEnhanceBefore.RemoveItemMenu(40)
            GdViewerEnhanceBefore.RemoveItemMenu(41)


            ' The same nine item numbers are removed from each of the three viewers, so their
            ' menus stay alike; a change to the list has to be made in all three blocks.
            GdViewerOCROriginal.RemoveItemMenu(1)
            GdViewerOCROriginal.RemoveItemMenu(6)
            GdViewerOCROriginal.RemoveItemMenu(7)
            GdViewerOCROriginal.RemoveItemMenu(8)
            GdViewerOCROriginal.RemoveItemMenu(16)
            GdViewerOCROriginal.RemoveItemMenu(17)
            GdViewerOCROriginal.RemoveItemMenu(32)
            GdViewerOCROriginal.RemoveItemMenu(40)
            GdViewerOCROriginal.RemoveItemMenu(41)


            GdViewerOCRImageProcessed.RemoveItemMenu(1)
            GdViewerOCRImageProcessed.RemoveItemMenu(6)
            GdViewerOCRImageProcessed.RemoveItemMenu(7)
            GdViewerOCRImageProcessed.RemoveItemMenu(8)
            GdViewerOCRImageProcessed.RemoveItemMenu(16)
            GdViewerOCRImageProcessed.RemoveItemMenu(17)
            GdViewerOCRImageProcessed.RemoveItemMenu(32)
            GdViewerOCRImageProcessed.RemoveItemMenu(40)
            GdViewerOCRImageProcessed.RemoveItemMenu(41)


            chkOCRInvert.Checked = OCRSettings.OCrInvertText
            chkOCRThickenCharacters.Checked = OCRSettings.OCRThickenCharacters
            chkOCRAdaptive.Checked = OCRSettings.OCRAdaptiveThreshold

            ' This checkbox and chkOCRThickenCharacters both show the same OCRThickenCharacters
            ' value.
            chkOCRZoneThicken.Checked = OCRSettings.OCRThickenCharacters
            ' Unlike its neighbours, this value comes from DocTypeProps.enhanceProps rather than
            ' OCRSettings.
            chkOCRZoneRemoveSpaces.Checked = DocTypeProps.enhanceProps.zoneRemoveSpaces

            chkOCRDespeckle.Checked = OCRSettings.OCRDespeckle
            chkOCRRemoveUnderlines.Checked = OCRSettings.OCRRemUnderlines
            chkOCRRemGarbage.Checked = OCRSettings.OCRRemGarbage
            chkOCRZoneRemoveLines.Checked = OCRSettings.OCRRemoveGridLines

            NumericDebugger.Value = IRSession.loggingLevel
            chkOCRAutoRotate.Checked = OCRSettings.OCRAutoRotate

            chkOCRisOthers.Checked = OCRSettings.OCRisOthers
            chkOCRisUpper.Checked = OCRSettings.OCRisUpper
            chkOCRisLower.Checked = OCRSettings.OCRisLower
            chkOCRisNumeric.Checked = OCRSettings.OCRisNumeric

            txtOCRSpecialCharacters.Text = OCRSettings.OCRSpecialChars
            intInputBatchWatchDelay.Value = IRSession.TimerWatchDelay

            ' Comparisons ignore case. A Nothing OCRMode, AuditDBType or ScannerProps.Mode throws
            ' in ToLower and skips every control set after it. Any mode other than "lanmerix" or
            ' "dual", including "tesseract", selects rbOCRUseGoogle.
            If OCRSettings.OCRMode.ToLower = "tesseract" Then
                rbOCRUseGoogle.Checked = True
            ElseIf OCRSettings.OCRMode.ToLower = "lanmerix" Then
                rbOCRUseLanmeRix.Checked = True
            ElseIf OCRSettings.OCRMode.ToLower = "dual" Then
                rbOCRHighestConfidence.Checked = True
            Else
                rbOCRUseGoogle.Checked = True
            End If

            ' A False OCRFast selects the accurate option, so exactly one of the two radios is
            ' set.
            If OCRSettings.OCRFast Then
                rbOCRFast.Checked = True
            Else
                rbOCRAccurate.Checked = True
            End If
            cboxRejectToQA.Checked = IRSession.RejectToQA
            cboxRejectToDest.Checked = IRSession.RejectToDest
            cboxRejectToSource.Checked = IRSession.RejectToSource

            ' There is no Else branch, so an audit type other than these three leaves all three
            ' database radios as they were. "docsitc" maps to the cloud option.
            If IRSession.AuditDBType.ToLower = "access" Then
                optDBAccess.Checked = True
            ElseIf IRSession.AuditDBType.ToLower = "sql" Then
                optDBSQL.Checked = True
            ElseIf IRSession.AuditDBType.ToLower = "docsitc" Then
                optDBCloud.Checked = True
            End If
            ' The DPI goes in as free text, not as a list index, so a value that is not among the
            ' combo's items still shows.
            cmbResolution.Text = IRSession.RenderDPI.ToString

            txtInBoxFolder.Text = IRSession.inBoxFOlder
            chkPDFISMono.Checked = DocTypeProps.PDFSaveIsMono
            ' Colour wins over greyscale when both flags are True. Only the black-and-white branch
            ' enables chkPerformDynamicBinarization; the other two branches leave its Enabled
            ' state unchanged.
            If DocTypeProps.PDFColor Then
                radioPDFColor.Checked = True
            ElseIf DocTypeProps.PDFGreyscale Then
                radioPDFGrey.Checked = True
            Else
                radioPDFBW.Checked = True
                chkPerformDynamicBinarization.Enabled = True
            End If

            txtEmailServer.Text = IRSession.mailServer
            txtEmailUser.Text = IRSession.MailUser
            txtEmailPassword.Text = IRSession.MailPWD
            txtPort.Text = IRSession.mailPort
            chkMailEnableSSL.Checked = IRSession.MailEnableSSL
            ' The two mail radios always get opposite values from the one mailOutlook flag.
            radioOutlook.Checked = IRSession.mailOutlook
            radioOthers.Checked = Not IRSession.mailOutlook
            chkMineForBarcodes.Checked = MiningProps.BarcodeMining
            txtAuditSQLServer.Text = IRSession.AuditSQLServer
            txtAuditSQLDBName.Text = IRSession.AuditSQLDBName
            txtAuditSQLLogin.Text = IRSession.AuditUserName
            txtAuditSQLPassword.Text = IRSession.AuditUserPWD

            chkDuplex.Checked = ScannerProps.Duplex
            ' A TwainSource past the end of cmbScanners is not applied.
            If cmbScanners.Items.Count > 0 AndAlso ScannerProps.TwainSource < cmbScanners.Items.Count Then
                cmbScanners.SelectedIndex = ScannerProps.TwainSource
            End If

            ' Maps 200, 300, 400 and 600 DPI to indices 0 to 3. Any other value, such as 150,
            ' shows index 0 while ScannerProps.ScanResolution itself stays 150, and SaveSettings
            ' writes that stored value, not the combo.
            If ScannerProps.ScanResolution = 200 Then
                cmbScanResolution.SelectedIndex = 0
            ElseIf ScannerProps.ScanResolution = 300 Then
                cmbScanResolution.SelectedIndex = 1
            ElseIf ScannerProps.ScanResolution = 400 Then
                cmbScanResolution.SelectedIndex = 2
            ElseIf ScannerProps.ScanResolution = 600 Then
                cmbScanResolution.SelectedIndex = 3
            Else
                cmbScanResolution.SelectedIndex = 0
            End If

            ' "bw" and "color" choose their radios, and any other mode falls back to greyscale.
            If ScannerProps.Mode.ToLower = "bw" Then
                rButtonBW.Checked = True
            ElseIf ScannerProps.Mode.ToLower = "color" Then
                rButtonColor.Checked = True
            Else
                rButtonGreyscale.Checked = True
            End If

        Catch ex As Exception
            ' Logged at level 1. The controls not yet reached keep their earlier state.
            WriteLog("LoadAppSettingsUI: " + ex.Message, 1)
        End Try

    End Sub
    ''' <summary>
    ''' iniFile is a bare name, not a path. General and audit keys go to DefaultiniFile whatever
    ''' name is passed, and all other keys go to the file built from the name.
    ''' </summary>
    Private Sub SaveSettings(ByVal iniFile As String)
        ' Every key is written as soon as its call runs. An exception part way through, for
        ' example from a Nothing TwainSourceName at its ToString, leaves the earlier keys saved
        ' and the later ones unwritten.
        Try

            ModuleStartUp.SaveINISetting(DefaultiniFile, "General", "TimerWatchDelay", IRSession.TimerWatchDelay.ToString)
            ModuleStartUp.SaveINISetting(DefaultiniFile, "General", "LoggingLevel", IRSession.loggingLevel)
            ModuleStartUp.SaveINISetting(DefaultiniFile, "Audits", "DBType", IRSession.AuditDBType)
            ModuleStartUp.SaveINISetting(DefaultiniFile, "Audits", "SQLServer", IRSession.AuditSQLServer)
            ModuleStartUp.SaveINISetting(DefaultiniFile, "Audits", "SQLDBName", IRSession.AuditSQLDBName)
            ModuleStartUp.SaveINISetting(DefaultiniFile, "Audits", "UserID", IRSession.AuditUserName)
            ModuleStartUp.SaveINISetting(DefaultiniFile, "Audits", "Password", IRSession.AuditUserPWD)

            ' For a name "Invoices", the path becomes App_Path() followed by
            ' "settings\Invoices.ini".
            iniFile = App_Path() & "settings\" + iniFile + ".ini"

            ModuleStartUp.SaveINISetting(iniFile, "General", "AppendToExisting", DocTypeProps.AppendToExisting)
            ModuleStartUp.SaveINISetting(iniFile, "General", "SequenceFileName", DocTypeProps.SequenceFileName)
            ModuleStartUp.SaveINISetting(iniFile, "General", "MouseWheelMode", IRSession.MouseWheelMode.ToString)
            ' Booleans are written through ToString as "True" or "False", which CBool in
            ' LoadINISettings reads back.
            ModuleStartUp.SaveINISetting(iniFile, "General", "RejectToQA", IRSession.RejectToQA.ToString)
            ModuleStartUp.SaveINISetting(iniFile, "General", "RejectToSource", IRSession.RejectToSource.ToString)
            ModuleStartUp.SaveINISetting(iniFile, "General", "RejectToDest", IRSession.RejectToDest.ToString)
            ModuleStartUp.SaveINISetting(iniFile, "General", "pdfGreyscale", DocTypeProps.PDFGreyscale.ToString)
            ModuleStartUp.SaveINISetting(iniFile, "General", "pdfcolor", DocTypeProps.PDFColor.ToString)
            ModuleStartUp.SaveINISetting(iniFile, "General", "InboxFolder", IRSession.inBoxFOlder)
            ModuleStartUp.SaveINISetting(iniFile, "General", "PDFResolution", IRSession.RenderDPI.ToString)
            ModuleStartUp.SaveINISetting(iniFile, "General", "SizeLimit", IRSession.DocSizeLimit.ToString)
            ModuleStartUp.SaveINISetting(iniFile, "General", "SizeManager", IRSession.DocSizeManager.ToString)
            ModuleStartUp.SaveINISetting(iniFile, "Mail", "Server", IRSession.mailServer)
            ModuleStartUp.SaveINISetting(iniFile, "Mail", "UserName", IRSession.MailUser)
            ModuleStartUp.SaveINISetting(iniFile, "Mail", "UserPWD", IRSession.MailPWD)
            ModuleStartUp.SaveINISetting(iniFile, "Mail", "Port", IRSession.mailPort.ToString)
            ModuleStartUp.SaveINISetting(iniFile, "Mail", "EnableSSL", IRSession.MailEnableSSL.ToString)
            ModuleStartUp.SaveINISetting(iniFile, "Mail", "Outlook", IRSession.mailOutlook.ToString)
            ModuleStartUp.SaveINISetting(iniFile, "OCR", "SpecialCharacters", OCRSettings.OCRSpecialChars)
            ModuleStartUp.SaveINISetting(iniFile, "OCR", "IsNumeric", OCRSettings.OCRisNumeric.ToString)
            ModuleStartUp.SaveINISetting(iniFile, "OCR", "IsLower", OCRSettings.OCRisLower.ToString)
            ModuleStartUp.SaveINISetting(iniFile, "OCR", "IsUpper", OCRSettings.OCRisUpper.ToString)
            ModuleStartUp.SaveINISetting(iniFile, "OCR", "IsOthers", OCRSettings.OCRisOthers.ToString)
            ModuleStartUp.SaveINISetting(iniFile, "OCR", "RemoveGridLines", OCRSettings.OCRRemoveGridLines.ToString)
            ModuleStartUp.SaveINISetting(iniFile, "OCR", "RemoveGarbage", OCRSettings.OCRRemGarbage.ToString)
            ModuleStartUp.SaveINISetting(iniFile, "OCR", "RemoveUnderlines", OCRSettings.OCRRemUnderlines.ToString)
            ModuleStartUp.SaveINISetting(iniFile, "OCR", "AutoRotate", OCRSettings.OCRAutoRotate.ToString)
            ModuleStartUp.SaveINISetting(iniFile, "OCR", "RemoveSpeckles", OCRSettings.OCRDespeckle.ToString)
            ModuleStartUp.SaveINISetting(iniFile, "OCR", "Thicken", OCRSettings.OCRThickenCharacters.ToString)
            ModuleStartUp.SaveINISetting(iniFile, "OCR", "OCrSmooth", OCRSettings.OCRSmooth.ToString)
            ModuleStartUp.SaveINISetting(iniFile, "OCR", "Threshold", OCRSettings.OCRAdaptiveThreshold.ToString)
            ModuleStartUp.SaveINISetting(iniFile, "OCR", "InvertText", OCRSettings.OCrInvertText.ToString)
            ModuleStartUp.SaveINISetting(iniFile, "OCR", "OCRMode", OCRSettings.OCRMode)

            ModuleStartUp.SaveINISetting(iniFile, "Indexing", "IndexProfileName", IndexProps.IndexProfileName)

            ModuleStartUp.SaveINISetting(iniFile, "Scanning", "Resolution", ScannerProps.ScanResolution.ToString)
            ModuleStartUp.SaveINISetting(iniFile, "Scanning", "Mode", ScannerProps.Mode)
            ModuleStartUp.SaveINISetting(iniFile, "Scanning", "TwainSourceIndex", ScannerProps.TwainSource.ToString)
            ModuleStartUp.SaveINISetting(iniFile, "Scanning", "TwainSourceName", ScannerProps.TwainSourceName.ToString)
            ModuleStartUp.SaveINISetting(iniFile, "Scanning", "Format", ScannerProps.Format)
            ModuleStartUp.SaveINISetting(iniFile, "Scanning", "Duplex", ScannerProps.Duplex.ToString)
            ModuleStartUp.SaveINISetting(iniFile, "Mining", "Profile", IRSession.MiningProfile)
            ModuleStartUp.SaveINISetting(iniFile, "Indexing", "PreserveIndexValues", IndexProps.PreserveIndexValues)

            ' CStr turns the cloud selections into text the same way ToString does for the other
            ' keys.
            ModuleStartUp.SaveINISetting(iniFile, "Cloud", "SourceSelected", CStr(DocTypeProps.CloudSourceSelected))
            ModuleStartUp.SaveINISetting(iniFile, "Cloud", "DestSelected", CStr(DocTypeProps.CloudDestSelected))

        Catch ex As Exception
            ' A failure only shows a message box here and is not logged, unlike the two load
            ' methods.
            MsgBox("Savesettings: " + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' iniFile is passed unchanged to GetINISetting, so callers must give the full path, unlike
    ''' SaveSettings, which builds the path from a name.
    ''' </summary>
    Private Sub LoadINISettings(ByVal iniFile As String)
        Try
            ' Set on every load, before any key is read, whether or not the file exists.
            PDFSettings.PDFEncryptType = 4
            Dim strValue As String

            strValue = GetINISetting(iniFile, "General", "SizeLimit")
            ' A missing or non-numeric value leaves DocSizeLimit unchanged. "3.7" passes IsNumeric
            ' and CInt rounds it to 4, while a number too large for Integer throws and skips every
            ' key after it.
            If IsNumeric(strValue) Then
                IRSession.DocSizeLimit = CInt(strValue)
            End If

            strValue = GetINISetting(iniFile, "General", "LoggingLevel")
            If IsNumeric(strValue) Then
                IRSession.loggingLevel = CInt(strValue)
                ' The debugger control is updated here as well as in LoadAppSettingsUI, so it
                ' reflects the file even if the UI load is not run.
                NumericDebugger.Value = CInt(strValue)
            End If

            strValue = GetINISetting(iniFile, "General", "MouseWheelMode")
            If IsNumeric(strValue) Then
                IRSession.MouseWheelMode = CLng(strValue)
            End If

            strValue = GetINISetting(iniFile, "General", "PDFResolution")
            If IsNumeric(strValue) Then
                IRSession.RenderDPI = CLng(strValue)
                cmbResolution.Text = IRSession.RenderDPI.ToString
            End If

            strValue = GetINISetting(iniFile, "General", "InboxFolder")
            ' Only Nothing is filtered out, so an empty string replaces the inbox folder.
            If Not IsNothing(strValue) Then
                IRSession.inBoxFOlder = strValue
                txtInBoxFolder.Text = IRSession.inBoxFOlder
            End If

            strValue = GetINISetting(iniFile, "General", "RejectToQA")
            ' CBool accepts "True", "False" and numeric text, where 0 is False and anything else
            ' is True. Empty or other text throws, and the catch then skips all later keys.
            If Not IsNothing(strValue) Then
                IRSession.RejectToQA = CBool(strValue)

            Else
                ' A Nothing value resets the flag to False rather than keeping the previous value,
                ' unlike the PDF and mail keys below.
                IRSession.RejectToQA = False
            End If

            strValue = GetINISetting(iniFile, "General", "RejectToSource")
            If Not IsNothing(strValue) Then
                IRSession.RejectToSource = CBool(strValue)

            Else
                IRSession.RejectToSource = False
            End If

            strValue = GetINISetting(iniFile, "General", "RejectToDest")
            If Not IsNothing(strValue) Then
                IRSession.RejectToDest = CBool(strValue)

            Else
                IRSession.RejectToDest = False
            End If



            strValue = GetINISetting(iniFile, "Indexing", "PreserveIndexValues")
            If Not IsNothing(strValue) Then
                IndexProps.PreserveIndexValues = CBool(strValue)

            Else
                IndexProps.PreserveIndexValues = False
            End If
            ' This checkbox is set only here, not in LoadAppSettingsUI.
            chkPreserveProperties.Checked = IndexProps.PreserveIndexValues


            ' SaveSettings writes no key for this value or for the three Redactions keys below, so
            ' they come only from what the file already holds.
            strValue = GetINISetting(iniFile, "General", "PDFSaveIsMono")
            If Not IsNothing(strValue) Then
                ' The length check keeps CBool away from an empty string, so an empty key keeps
                ' the previous PDFSaveIsMono.
                If strValue.Length > 0 Then
                    DocTypeProps.PDFSaveIsMono = CBool(strValue)
                End If
            End If
            chkPDFISMono.Checked = DocTypeProps.PDFSaveIsMono

            strValue = GetINISetting(iniFile, "General", "PDFcolor")
            If Not IsNothing(strValue) Then
                If strValue.Length > 0 Then
                    DocTypeProps.PDFColor = CBool(strValue)
                End If
            End If

            strValue = GetINISetting(iniFile, "General", "pdfGreyscale")
            If Not IsNothing(strValue) Then
                If strValue.Length > 0 Then
                    DocTypeProps.PDFGreyscale = CBool(strValue)

                End If
            End If
            ' For the three audit flags, an empty value forces False, while a Nothing value leaves
            ' the flag unchanged.
            strValue = GetINISetting(iniFile, "Redactions", "AuditInfractions")
            If Not IsNothing(strValue) Then
                If strValue.Length > 0 Then
                    DocTypeProps.AuditInfractions = CBool(strValue)
                Else
                    DocTypeProps.AuditInfractions = False
                End If
            End If
            strValue = GetINISetting(iniFile, "Redactions", "AuditDetails")
            If Not IsNothing(strValue) Then
                If strValue.Length > 0 Then
                    DocTypeProps.AuditDetails = CBool(strValue)
                Else
                    DocTypeProps.AuditDetails = False
                End If
            End If
            strValue = GetINISetting(iniFile, "Redactions", "AuditReleasetoQC")
            If Not IsNothing(strValue) Then
                If strValue.Length > 0 Then
                    DocTypeProps.AuditReleasetoQC = CBool(strValue)
                Else
                    DocTypeProps.AuditReleasetoQC = False
                End If
            End If
            chkAuditInfractions.Checked = DocTypeProps.AuditInfractions
            chkAuditDetails.Checked = DocTypeProps.AuditDetails
            chkkAuditSendtoQC.Checked = DocTypeProps.AuditReleasetoQC

            ' Same precedence as in LoadAppSettingsUI, colour before greyscale, but
            ' chkPerformDynamicBinarization is not touched here.
            If DocTypeProps.PDFColor Then
                radioPDFColor.Checked = True
            ElseIf DocTypeProps.PDFGreyscale Then
                radioPDFGrey.Checked = True
            Else
                radioPDFBW.Checked = True
            End If

            ' Each mail key changes its setting only when it is present and non-empty; otherwise
            ' the previous value stays.
            strValue = GetINISetting(iniFile, "Mail", "Server")
            If Not IsNothing(strValue) Then
                If strValue.Length > 0 Then IRSession.mailServer = strValue

            End If

            strValue = GetINISetting(iniFile, "Mail", "UserName")
            If Not IsNothing(strValue) Then
                If strValue.Length > 0 Then IRSession.MailUser = strValue

            End If

            strValue = GetINISetting(iniFile, "Mail", "UserPWD")
            If Not IsNothing(strValue) Then
                If strValue.Length > 0 Then IRSession.MailPWD = strValue

            End If

            strValue = GetINISetting(iniFile, "Mail", "Port")
            If Not IsNothing(strValue) Then
                ' A non-numeric port makes CInt throw, which skips EnableSSL, Outlook and the
                ' control updates below.
                If strValue.Length > 0 Then IRSession.mailPort = CInt(strValue)

            End If

            strValue = GetINISetting(iniFile, "Mail", "EnableSSL")
            If Not IsNothing(strValue) Then
                If strValue.Length > 0 Then IRSession.MailEnableSSL = CBool(strValue)

            End If

            strValue = GetINISetting(iniFile, "Mail", "Outlook")
            If Not IsNothing(strValue) Then
                If strValue.Length > 0 Then IRSession.mailOutlook = CBool(strValue)

            End If
            ' The mail controls are refreshed only after all mail keys are read, so an earlier
            ' exception leaves them showing the old values.
            txtEmailServer.Text = IRSession.mailServer
            txtEmailUser.Text = IRSession.MailUser
            txtEmailPassword.Text = IRSession.MailPWD
            txtPort.Text = IRSession.mailPort
            chkMailEnableSSL.Checked = IRSession.MailEnableSSL
            radioOutlook.Checked = IRSession.mailOutlook
            radioOthers.Checked = Not IRSession.mailOutlook

        Catch ex As Exception

            ' Shows a message and logs at level 1. Settings already read keep their new values,
            ' and the rest keep their previous ones.
            MsgBox("Savesettings: " + ex.Message)
            WriteLog("SaveSettings" + ex.Message, 1)
        End Try

    End Sub

End Class
