' Moves settings between the shared settings objects (IRSession, OCRSettings, DocTypeProps,
' ScannerProps, MiningProps, IndexProps), INI files and the form's controls. LoadAppSettingsUI
' only copies values the objects already hold into controls, and strips file-processing menu items
' from three viewers. LoadINISettings reads one profile INI into the objects and refreshes some
' controls itself. SaveSettings writes the objects back, putting global keys in DefaultiniFile and
' profile keys in settings\<name>.ini. Each method catches its own exceptions, so one failing line
' skips every step after it in that method.
Imports DevComponents.DotNetBar
Imports System.Data.SqlClient
Imports GdPicture14
Imports nsoftware
Imports System.Runtime.CompilerServices
Imports System.ServiceProcess
Imports System.Drawing.Imaging
Imports System.Net.Mail

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads nothing from disk, so the controls show whatever the settings objects hold when it
    ''' runs. Any exception is logged at level 1 and the remaining assignments are skipped. For
    ''' example, if OCRSettings.OCRMode is Nothing, its ToLower call throws, and the reject, audit,
    ''' PDF, mail and scanner controls keep their previous state.
    ''' </summary>
    Private Sub LoadAppSettingsUI()
        Try

            ' Logged at level 4, the most detailed level this file uses.
            WriteLog("LoadAppSettingsUI", 4)
            'filters for viewers
            GdViewerEnhanceBefore.RemoveItemMenu(mnuifilesToolStripMenuItem)
            GdViewerEnhanceBefore.RemoveItemMenu(miIncludeSubFolders)
            GdViewerEnhanceBefore.RemoveItemMenu(miBatesNumberingPrefix)
            GdViewerEnhanceBefore.RemoveItemMenu(miBatesNumberingsuffix)
            GdViewerEnhanceBefore.RemoveItemMenu(mnuifilesincreaseContrstToolStripMenuItem)
            GdViewerEnhanceBefore.RemoveItemMenu(mnuifilesChangeOrderToolStripMenuItem)
            GdViewerEnhanceBefore.RemoveItemMenu(mnuiOCR)
            GdViewerEnhanceBefore.RemoveItemMenu(miXToPDF)
            GdViewerEnhanceBefore.RemoveItemMenu(miAddCoversheet)

            ' Same nine items as the block above. To hide another menu item from the viewers, it
            ' must be added to all three blocks.
            GdViewerOCROriginal.RemoveItemMenu(mnuifilesToolStripMenuItem)
            GdViewerOCROriginal.RemoveItemMenu(miIncludeSubFolders)
            GdViewerOCROriginal.RemoveItemMenu(miBatesNumberingPrefix)
            GdViewerOCROriginal.RemoveItemMenu(miBatesNumberingsuffix)
            GdViewerOCROriginal.RemoveItemMenu(mnuifilesincreaseContrstToolStripMenuItem)
            GdViewerOCROriginal.RemoveItemMenu(mnuifilesChangeOrderToolStripMenuItem)
            GdViewerOCROriginal.RemoveItemMenu(mnuiOCR)
            GdViewerOCROriginal.RemoveItemMenu(miXToPDF)
            GdViewerOCROriginal.RemoveItemMenu(miAddCoversheet)

            GdViewerOCRImageProcessed.RemoveItemMenu(mnuifilesToolStripMenuItem)
            GdViewerOCRImageProcessed.RemoveItemMenu(miIncludeSubFolders)
            GdViewerOCRImageProcessed.RemoveItemMenu(miBatesNumberingPrefix)
            GdViewerOCRImageProcessed.RemoveItemMenu(miBatesNumberingsuffix)
            GdViewerOCRImageProcessed.RemoveItemMenu(mnuifilesincreaseContrstToolStripMenuItem)
            GdViewerOCRImageProcessed.RemoveItemMenu(mnuifilesChangeOrderToolStripMenuItem)
            GdViewerOCRImageProcessed.RemoveItemMenu(mnuiOCR)
            GdViewerOCRImageProcessed.RemoveItemMenu(miXToPDF)
            GdViewerOCRImageProcessed.RemoveItemMenu(miAddCoversheet)

            'general
            chkOCRInvert.Checked = OCRSettings.OCrInvertText
            ' chkOCRThickenCharacters and chkOCRZoneThicken are both loaded from
            ' OCRThickenCharacters, so they always start out equal.
            chkOCRThickenCharacters.Checked = OCRSettings.OCRThickenCharacters
            chkOCRAdaptive.Checked = OCRSettings.OCRAdaptiveThreshold
            chkOCRZoneThicken.Checked = OCRSettings.OCRThickenCharacters
            ' This value comes from DocTypeProps.enhanceProps rather than OCRSettings, and
            ' SaveSettings in this file writes no key for it.
            chkOCRZoneRemoveSpaces.Checked = DocTypeProps.enhanceProps.zoneRemoveSpaces
            chkOCRDespeckle.Checked = OCRSettings.OCRDespeckle
            chkOCRRemoveUnderlines.Checked = OCRSettings.OCRRemUnderlines
            chkOCRRemGarbage.Checked = OCRSettings.OCRRemGarbage
            ' The zone "remove lines" box reflects OCRRemoveGridLines, which is saved under the
            ' key RemoveGridLines.
            chkOCRZoneRemoveLines.Checked = OCRSettings.OCRRemoveGridLines
            NumericDebugger.Value = IRSession.loggingLevel
            chkOCRAutoRotate.Checked = OCRSettings.OCRAutoRotate

            chkOCRisOthers.Checked = OCRSettings.OCRisOthers
            chkOCRisUpper.Checked = OCRSettings.OCRisUpper
            chkOCRisLower.Checked = OCRSettings.OCRisLower
            chkOCRisNumeric.Checked = OCRSettings.OCRisNumeric
            txtOCRSpecialCharacters.Text = OCRSettings.OCRSpecialChars
            intInputBatchWatchDelay.Value = IRSession.TimerWatchDelay
            ' The comparisons ignore case through ToLower, so "DocuFi" selects rbOCRUseDocuFi.
            ' Both "tesseract" and any unrecognised mode select rbOCRUseGoogle.
            If OCRSettings.OCRMode.ToLower = "tesseract" Then
                rbOCRUseGoogle.Checked = True
            ElseIf OCRSettings.OCRMode.ToLower = "docufi" Then
                rbOCRUseDocuFi.Checked = True
            ElseIf OCRSettings.OCRMode.ToLower = "dual" Then
                rbOCRHighestConfidence.Checked = True
            Else
                rbOCRUseGoogle.Checked = True
            End If

            ' Exactly one of the two speed radios is set, so a False flag means accurate mode.
            If OCRSettings.OCRFast Then
                rbOCRFast.Checked = True
            Else
                rbOCRAccurate.Checked = True
            End If

            'reject rules
            cboxRejectToQA.Checked = IRSession.RejectToQA
            cboxRejectToDest.Checked = IRSession.RejectToDest
            cboxRejectToSource.Checked = IRSession.RejectToSource

            'Audit
            If IRSession.AuditDBType.ToLower = "access" Then
                optDBAccess.Checked = True
            ElseIf IRSession.AuditDBType.ToLower = "sql" Then
                optDBSQL.Checked = True
            ElseIf IRSession.AuditDBType.ToLower = "docsitc" Then
                optDBCloud.Checked = True
            End If

            'pdf
            cmbResolution.Text = IRSession.RenderDPI.ToString
            txtInBoxFolder.Text = IRSession.inBoxFOlder

            'save is monochrome
            chkPDFISMono.Checked = DocTypeProps.PDFSaveIsMono
            ' Colour takes precedence over greyscale when both flags are True, and B/W is the
            ' fallback. Only the B/W branch enables chkPerformDynamicBinarization. The other
            ' branches never disable it, so it keeps whatever state it already had.
            If DocTypeProps.PDFColor Then
                radioPDFColor.Checked = True
            ElseIf DocTypeProps.PDFGreyscale Then
                radioPDFGrey.Checked = True
            Else
                radioPDFBW.Checked = True

                chkPerformDynamicBinarization.Enabled = True
            End If


            'mailing settings

            txtEmailServer.Text = IRSession.mailServer
            txtEmailUser.Text = IRSession.MailUser
            txtEmailPassword.Text = IRSession.MailPWD
            txtPort.Text = IRSession.mailPort
            chkMailEnableSSL.Checked = IRSession.MailEnableSSL

            ' The two radios are set as complements, so exactly one mail transport is shown.
            radioOutlook.Checked = IRSession.mailOutlook
            radioOthers.Checked = Not IRSession.mailOutlook
            ' Barcode mining comes from MiningProps, which is separate from the OCR and
            ' document-type settings above.
            chkMineForBarcodes.Checked = MiningProps.BarcodeMining

            'SQLAudit DB 
            txtAuditSQLServer.Text = IRSession.AuditSQLServer
            txtAuditSQLDBName.Text = IRSession.AuditSQLDBName
            txtAuditSQLLogin.Text = IRSession.AuditUserName
            txtAuditSQLPassword.Text = IRSession.AuditUserPWD

            'scanner
            chkDuplex.Checked = ScannerProps.Duplex
            ' TwainSource is used as a list index. A stored index past the end of the scanner list
            ' is not applied.
            If cmbScanners.Items.Count > 0 AndAlso ScannerProps.TwainSource < cmbScanners.Items.Count Then
                cmbScanners.SelectedIndex = ScannerProps.TwainSource
            End If


            ' Maps a DPI value to a list position: 200→0, 300→1, 400→2, 600→3. Any other value,
            ' such as 150, falls back to index 0, the same as 200. This depends on
            ' cmbScanResolution listing its items in that order.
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

            ' The comparison ignores case. Anything other than "bw" or "color", including an empty
            ' mode, selects greyscale.
            If ScannerProps.Mode.ToLower = "bw" Then
                rButtonBW.Checked = True
            ElseIf ScannerProps.Mode.ToLower = "color" Then
                rButtonColor.Checked = True
            Else
                rButtonGreyscale.Checked = True
            End If

        Catch ex As Exception
            ' Logged at level 1 so the failure is recorded even at low logging levels.
            WriteLog("LoadAppSettingsUI: " & ex.Message, 1)
        End Try
    End Sub

    ''' <summary>
    ''' iniFile is a profile name, not a path. For example, "Claims" becomes App_Path() &amp;
    ''' "settings\Claims.ini". Every value is taken from the settings objects rather than the
    ''' controls, so edits must already have been copied into the objects. An error shows a message
    ''' box, and no keys after the failing one are written.
    ''' </summary>
    Private Sub SaveSettings(iniFile As String)
        Try


            'save general
            SaveINISetting(DefaultiniFile, "General", "TimerWatchDelay", IRSession.TimerWatchDelay.ToString)
            SaveINISetting(DefaultiniFile, "General", "LoggingLevel", IRSession.loggingLevel)

            SaveINISetting(DefaultiniFile, "Audits", "DBType", IRSession.AuditDBType)
            SaveINISetting(DefaultiniFile, "Audits", "SQLServer", IRSession.AuditSQLServer)
            SaveINISetting(DefaultiniFile, "Audits", "SQLDBName", IRSession.AuditSQLDBName)
            SaveINISetting(DefaultiniFile, "Audits", "UserID", IRSession.AuditUserName)
            SaveINISetting(DefaultiniFile, "Audits", "Password", IRSession.AuditUserPWD)


            'save specific
            iniFile = App_Path() & "settings\" & iniFile & ".ini"
            ' LoadINISettings reads back SizeLimit, MouseWheelMode, PDFResolution, InboxFolder,
            ' the three Reject keys and PreserveIndexValues. It does not read AppendToExisting,
            ' SequenceFileName, or the OCR, Scanning, Mining and Cloud keys.
            SaveINISetting(iniFile, "General", "AppendToExisting", DocTypeProps.AppendToExisting)
            SaveINISetting(iniFile, "General", "SequenceFileName", DocTypeProps.SequenceFileName)
            ' Stored as text, then parsed with CLng by LoadINISettings only when IsNumeric accepts
            ' it.
            SaveINISetting(iniFile, "General", "MouseWheelMode", IRSession.MouseWheelMode.ToString)
            SaveINISetting(iniFile, "General", "RejectToQA", IRSession.RejectToQA.ToString)
            SaveINISetting(iniFile, "General", "RejectToDest", IRSession.RejectToDest.ToString)
            SaveINISetting(iniFile, "General", "RejectToSource", IRSession.RejectToSource.ToString)
            'save pdf settings
            SaveINISetting(iniFile, "General", "InboxFolder", IRSession.inBoxFOlder)
            SaveINISetting(iniFile, "General", "PDFResolution", IRSession.RenderDPI.ToString)
            SaveINISetting(iniFile, "General", "SizeLimit", IRSession.DocSizeLimit.ToString)
            SaveINISetting(iniFile, "General", "SizeManager", IRSession.DocSizeManager.ToString)

            'save mail
            SaveINISetting(iniFile, "Mail", "Server", IRSession.mailServer)
            SaveINISetting(iniFile, "Mail", "UserName", IRSession.MailUser)
            SaveINISetting(iniFile, "Mail", "UserPWD", IRSession.MailPWD)
            SaveINISetting(iniFile, "Mail", "Port", IRSession.mailPort.ToString)
            SaveINISetting(iniFile, "Mail", "EnableSSL", IRSession.MailEnableSSL.ToString)

            ' Written with ToString. LoadINISettings assigns the string straight back to the
            ' property.
            SaveINISetting(iniFile, "Mail", "Outlook", IRSession.mailOutlook.ToString)

            'OCr settings
            SaveINISetting(iniFile, "OCR", "SpecialCharacters", OCRSettings.OCRSpecialChars)
            SaveINISetting(iniFile, "OCR", "IsNumeric", OCRSettings.OCRisNumeric.ToString)
            SaveINISetting(iniFile, "OCR", "IsLower", OCRSettings.OCRisLower.ToString)
            SaveINISetting(iniFile, "OCR", "IsUpper", OCRSettings.OCRisUpper.ToString)
            SaveINISetting(iniFile, "OCR", "IsOthers", OCRSettings.OCRisOthers.ToString)
            SaveINISetting(iniFile, "OCR", "RemoveGridLines", OCRSettings.OCRRemoveGridLines.ToString)
            SaveINISetting(iniFile, "OCR", "RemoveGarbage", OCRSettings.OCRRemGarbage.ToString)
            SaveINISetting(iniFile, "OCR", "RemoveUnderlines", OCRSettings.OCRRemUnderlines.ToString)
            SaveINISetting(iniFile, "OCR", "AutoRotate", OCRSettings.OCRAutoRotate.ToString)
            ' Several key names differ from their properties: RemoveSpeckles holds OCRDespeckle,
            ' Thicken holds OCRThickenCharacters and Threshold holds OCRAdaptiveThreshold.
            SaveINISetting(iniFile, "OCR", "RemoveSpeckles", OCRSettings.OCRDespeckle.ToString)
            SaveINISetting(iniFile, "OCR", "Thicken", OCRSettings.OCRThickenCharacters.ToString)
            SaveINISetting(iniFile, "OCR", "OCrSmooth", OCRSettings.OCRSmooth.ToString)
            SaveINISetting(iniFile, "OCR", "Threshold", OCRSettings.OCRAdaptiveThreshold.ToString)
            SaveINISetting(iniFile, "OCR", "InvertText", OCRSettings.OCrInvertText.ToString)
            SaveINISetting(iniFile, "OCR", "OCRMode", OCRSettings.OCRMode)

            SaveINISetting(iniFile, "Indexing", "IndexProfileName", IndexProps.IndexProfileName)
            'scan
            SaveINISetting(iniFile, "Scanning", "Resolution", ScannerProps.ScanResolution.ToString)
            SaveINISetting(iniFile, "Scanning", "Mode", ScannerProps.Mode)
            ' Both the list index and the source name are saved. LoadAppSettingsUI selects the
            ' scanner by the index alone.
            SaveINISetting(iniFile, "Scanning", "TwainSourceIndex", ScannerProps.TwainSource.ToString)

            SaveINISetting(iniFile, "Scanning", "TwainSourceName", ScannerProps.TwainSourceName.ToString)

            SaveINISetting(iniFile, "Scanning", "Format", ScannerProps.Format)

            SaveINISetting(iniFile, "Scanning", "Duplex", ScannerProps.Duplex.ToString)

            SaveINISetting(iniFile, "Mining", "Profile", IRSession.MiningProfile)

            ' LoadINISettings reads this back and falls back to False when the key is missing.
            SaveINISetting(iniFile, "Indexing", "PreserveIndexValues", IndexProps.PreserveIndexValues)
            SaveINISetting(iniFile, "Cloud", "SourceSelected", DocTypeProps.CloudSourceSelected)
            SaveINISetting(iniFile, "Cloud", "DestSelected", DocTypeProps.CloudDestSelected)

        Catch ex As Exception
            ' The user sees the message, but nothing is written to the log.
            MsgBox("Savesettings: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Unlike SaveSettings, iniFile is used here as a complete path, exactly as passed. Missing
    ''' keys are handled differently from key to key. Numeric keys apply only when IsNumeric accepts
    ''' the text. The Reject keys and PreserveIndexValues default to False. The PDF, redaction and
    ''' mail keys keep their current value when missing. INI strings are assigned straight to typed
    ''' properties, so text that cannot convert throws and skips the rest of the method.
    ''' </summary>
    Private Sub LoadINISettings(iniFile As String)
        Try

            ' Set unconditionally before anything is read, whatever the file contains.
            PDFSettings.PDFEncryptType = EncryptionType.egtUseOutputIntent

            Dim tempString As String
            tempString = GetINISetting(iniFile, "General", "SizeLimit")
            ' Non-numeric text, for example "10MB", leaves DocSizeLimit unchanged.
            If IsNumeric(tempString) Then IRSession.DocSizeLimit = tempString
            tempString = GetINISetting(iniFile, "General", "LoggingLevel")
            ' The level is applied to both the session and the debugger control in one step.
            If IsNumeric(tempString) Then
                IRSession.loggingLevel = tempString
                NumericDebugger.Value = CInt(tempString)
            End If
            tempString = GetINISetting(iniFile, "General", "MouseWheelMode")
            If IsNumeric(tempString) Then IRSession.MouseWheelMode = CLng(tempString)
            tempString = GetINISetting(iniFile, "General", "PDFResolution")
            If IsNumeric(tempString) Then
                IRSession.RenderDPI = CLng(tempString)
                cmbResolution.Text = IRSession.RenderDPI.ToString
            End If
            tempString = GetINISetting(iniFile, "General", "InboxFolder")
            ' Only a Nothing result is skipped. Any returned string, including an empty one,
            ' replaces inBoxFOlder and the text box.
            If Not IsNothing(tempString) Then
                IRSession.inBoxFOlder = tempString
                txtInBoxFolder.Text = IRSession.inBoxFOlder
            End If
            ' The text is converted to Boolean on assignment. "True" and "False", as SaveSettings
            ' writes them, round-trip correctly. Text such as "yes" throws and is handled by the
            ' catch.
            tempString = GetINISetting(iniFile, "General", "RejectToQA")
            If Not IsNothing(tempString) Then
                IRSession.RejectToQA = tempString
            Else
                IRSession.RejectToQA = False
            End If
            tempString = GetINISetting(iniFile, "General", "RejectToSource")
            If Not IsNothing(tempString) Then
                IRSession.RejectToSource = tempString
            Else
                IRSession.RejectToSource = False
            End If
            tempString = GetINISetting(iniFile, "General", "RejectToDest")
            If Not IsNothing(tempString) Then
                IRSession.RejectToDest = tempString
            Else
                IRSession.RejectToDest = False
            End If
            ' SaveSettings writes this key from IndexProps. Here it is set through
            ' ModuleStartUp.IndexProps, and the checkbox is refreshed from it.
            tempString = GetINISetting(iniFile, "Indexing", "PreserveIndexValues")
            If Not IsNothing(tempString) Then
                ModuleStartUp.IndexProps.PreserveIndexValues = tempString
            Else
                ModuleStartUp.IndexProps.PreserveIndexValues = False
            End If
            chkPreserveProperties.Checked = ModuleStartUp.IndexProps.PreserveIndexValues
            ' SaveSettings in this file writes none of PDFSaveIsMono, PDFcolor or pdfGreyscale.
            ' Here a missing or empty value keeps the current flag.
            tempString = GetINISetting(iniFile, "General", "PDFSaveIsMono")
            If Not IsNothing(tempString) Then
                If tempString.Length > 0 Then
                    DocTypeProps.PDFSaveIsMono = tempString
                End If
            End If
            chkPDFISMono.Checked = DocTypeProps.PDFSaveIsMono

            tempString = GetINISetting(iniFile, "General", "PDFcolor")
            If Not IsNothing(tempString) Then
                If tempString.Length > 0 Then
                    DocTypeProps.PDFColor = tempString
                End If
            End If
            tempString = GetINISetting(iniFile, "General", "pdfGreyscale")
            If Not IsNothing(tempString) Then
                If tempString.Length > 0 Then
                    DocTypeProps.PDFGreyscale = tempString
                End If
            End If
            ' Unlike the PDF keys, a present but empty redaction value sets the flag to False.
            ' Only a missing key leaves it unchanged.
            tempString = GetINISetting(iniFile, "Redactions", "AuditInfractions")
            If Not IsNothing(tempString) Then
                If tempString.Length > 0 Then
                    DocTypeProps.AuditInfractions = tempString
                Else
                    DocTypeProps.AuditInfractions = False
                End If
            End If
            tempString = GetINISetting(iniFile, "Redactions", "AuditDetails")
            If Not IsNothing(tempString) Then
                If tempString.Length > 0 Then
                    DocTypeProps.AuditDetails = tempString
                Else
                    DocTypeProps.AuditDetails = False
                End If
            End If
            tempString = GetINISetting(iniFile, "Redactions", "AuditReleasetoQC")
            If Not IsNothing(tempString) Then
                If tempString.Length > 0 Then
                    DocTypeProps.AuditReleasetoQC = tempString
                Else
                    DocTypeProps.AuditReleasetoQC = False
                End If
            End If


            ' All three audit checkboxes are refreshed after the keys are read, so they reflect
            ' the kept values too.
            chkAuditInfractions.Checked = DocTypeProps.AuditInfractions
            chkAuditDetails.Checked = DocTypeProps.AuditDetails
            chkkAuditSendtoQC.Checked = DocTypeProps.AuditReleasetoQC


            ' Uses the same precedence as LoadAppSettingsUI, colour over greyscale over B/W, but
            ' leaves chkPerformDynamicBinarization untouched.
            If DocTypeProps.PDFColor Then
                radioPDFColor.Checked = True
            ElseIf DocTypeProps.PDFGreyscale Then
                radioPDFGrey.Checked = True
            Else
                radioPDFBW.Checked = True
            End If
            'mail settings
            tempString = GetINISetting(iniFile, "Mail", "Server")
            If Not IsNothing(tempString) Then
                If tempString.Length > 0 Then
                    IRSession.mailServer = tempString
                End If
            End If
            tempString = GetINISetting(iniFile, "Mail", "UserName")
            If Not IsNothing(tempString) Then

                If tempString.Length > 0 Then
                    IRSession.MailUser = tempString
                End If
            End If
            tempString = GetINISetting(iniFile, "Mail", "UserPWD")
            If Not IsNothing(tempString) Then
                If tempString.Length > 0 Then
                    IRSession.MailPWD = tempString
                End If
            End If
            tempString = GetINISetting(iniFile, "Mail", "Port")
            If Not IsNothing(tempString) Then
                If tempString.Length > 0 Then
                    ' The port arrives as text and is assigned without a numeric check.
                    IRSession.mailPort = tempString
                End If
            End If
            tempString = GetINISetting(iniFile, "Mail", "EnableSSL")
            If Not IsNothing(tempString) Then
                If tempString.Length > 0 Then
                    IRSession.MailEnableSSL = tempString
                End If
            End If

            tempString = GetINISetting(iniFile, "Mail", "Outlook")
            If Not IsNothing(tempString) Then
                If tempString.Length > 0 Then
                    IRSession.mailOutlook = tempString
                End If
            End If

            ' The mail controls are refreshed once, after all mail keys have been read.
            txtEmailServer.Text = IRSession.mailServer
            txtEmailUser.Text = IRSession.MailUser
            txtEmailPassword.Text = IRSession.MailPWD
            txtPort.Text = IRSession.mailPort
            chkMailEnableSSL.Checked = IRSession.MailEnableSSL

            ' The radios are set as complements, matching LoadAppSettingsUI.
            radioOutlook.Checked = IRSession.mailOutlook
            radioOthers.Checked = Not IRSession.mailOutlook

        Catch ex As Exception
            ' The message and log text say "Savesettings" even though the failure happened while
            ' loading. The log entry is written at level 1.
            MsgBox("Savesettings: " & ex.Message)
            WriteLog("SaveSettings" & ex.Message, 1)
        End Try
    End Sub


End Class
