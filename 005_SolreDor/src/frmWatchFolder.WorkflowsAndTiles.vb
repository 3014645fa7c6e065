' Processes scanned documents for a folder-watching form and drives its dashboard tiles.
' Image-based PDFs are made searchable by replacing each page with an OCR'd copy. The obsolete
' workflow routine then runs each rule's phrase search and adds redactions, highlights and audit
' records. Files that fail are renamed in place with a .rejected suffix or moved to the QC folder,
' and the counters batchexceptions and batchQACount feed the tile text. Tile handlers query
' DocsProcessed with an optional CREATEDDATE filter from DateInputWatch and bind the result to
' DataGridAudit, and the Start button toggles the watch timer through its Tag text.
Imports DevComponents
Imports DevComponents.DotNetBar
Imports DevComponents.Editors
Imports DevComponents.DotNetBar.Controls
Imports GdPicture14
Imports System.Data.OleDb
Imports System.Threading
Imports SolreDor.EldaDorLib
Imports System.IO
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Collections
Imports RestSharp
Imports Newtonsoft.Json

Partial Public Class frmWatchFolder
    Inherits System.Windows.Forms.Form

#Region "Obsolete"
    <Obsolete>
    Private Function ProcessWorkflows(guid As String, filename As String, strdestfile As String, inDocType As String, wfDataSet As DataSet) As Boolean
        Dim PdfDoc As GdPicturePDF = Nothing
        Try
            Dim TaskTmpLocation As String


            If IsNothing(wfDataSet) Then
                Return True
            End If
            If wfDataSet.Tables.Count = 0 Then
                Return True
            End If
            Dim tasktype As String
            Dim taskname As String
            Dim redactMethod As String
            Dim taskparams As String
            Dim numFoundPhrases As Integer = 0
            ' aryPhrases receives the phrases found by PDFFindinPDF and has room for 1000 entries
            ' (indexes 0 to 999).
            Dim aryPhrases(999) As String
            Dim aryPageList(999) As Integer
            Dim numRedactions As Integer = 0
            ' pgNumber is set once and not changed in this routine, so every SelectPage and helper
            ' call receives 1. PgCurrent is passed to SearchText as the occurrence to find, and
            ' restarts at 1 for each phrase.
            Dim pgNumber As Integer = 1
            Dim HostPageCount As Integer = 0
            Dim PgCurrent As Integer = 1

            Dim infrStartRow As Integer = 0
            Dim infNewCount As Integer = 0
            Dim infraction As String = ""
            PdfDoc = New GdPicturePDF
            PdfDoc.LoadFromFile(filename, True)

            ' OCR runs once, before any rule, so the text searches below can find recognized text
            ' in image documents. An OCR failure is recorded as an exception, but the rules still
            ' run.
            If (inDocType.ToLower = "pdfimage") Or (inDocType.ToLower = "image") Then
                rtbLogging.Text = rtbLogging.Text & "  OCRing File" & vbCrLf
                If OCRPDF(PdfDoc) Then
                    dbUpdateDocumentLastStep(guid, "OCR")
                Else
                    DBAddException(guid, "OCRPDF", "OCRAllPages", "Problem OCRING File.")
                End If
            End If

            For i As Integer = 0 To wfDataSet.Tables(0).Rows.Count - 1
                Dim wfrow As DataRow = wfDataSet.Tables(0).Rows(i)
                taskname = wfrow("TaskName")
                tasktype = wfrow("Tasktype")
                redactMethod = wfrow("RedactionMethod")
                taskparams = wfrow("TaskParams")
                rtbLogging.Text = rtbLogging.Text & "  -Processing Workflow rule: " & taskname & vbCrLf
                ' Marks where this rule's hits start in lvInfractions. The image branch then reads
                ' items infrStartRow + intInst - 1. For example, with 4 items already listed and 3
                ' hits, it reads items 4, 5 and 6.
                infrStartRow = lvInfractions.Items.Count
                If infrStartRow < 0 Then
                    infrStartRow = 0
                End If
                Select Case tasktype.ToLower
                    Case "redact", "audit", "redactaudit"
                        If (inDocType.ToLower = "pdfimage") Or (inDocType.ToLower = "image") Then
                            ' lvInfractions is passed to the helper, and the loop below reads the
                            ' hit text back from that list. The list must therefore hold one new
                            ' item per counted hit.
                            numFoundPhrases = IRServices.PDFImageGetRegexHitCount(PdfDoc, taskname, taskparams, 1, lvInfractions, True, True)
                            For intInst As Integer = 1 To numFoundPhrases
                                PgCurrent = 1
                                PdfDoc.SelectPage(pgNumber)
                                Dim hitLeft, hitTop, hitWidth, hitHeight As Single
                                ' Each pass finds the next occurrence of the same text, because
                                ' PgCurrent is incremented at the end of the loop body. The loop
                                ' stops when SearchText returns False.
                                While (PdfDoc.SearchText(lvInfractions.Items(infrStartRow + intInst - 1).Text, PgCurrent, False, True, True, hitLeft, hitTop, hitWidth, hitHeight))
                                    ' Contains is used so that "redactaudit" takes both the redact
                                    ' and the audit paths, while "redact" and "audit" each take
                                    ' only one.
                                    If tasktype.ToLower.Contains("redact") Then
                                        IRServices.PDFImageAddRedactRegion(PdfDoc, redactMethod, taskname, pgNumber, PgCurrent, hitLeft, hitTop, hitWidth, hitHeight, True)
                                    End If
                                    If tasktype.ToLower.Contains("audit") Then
                                        'If real create the audit record...(that it was redact and not just highlighted or redacted)
                                        DBAddPrivacyDetails(strPrivacyAuditConn, CurrentUser.EmailAddress, taskname, lvInfractions.Items(infrStartRow + intInst - 1).Text, pgNumber, PgCurrent, hitLeft & "|" & hitTop & "|" & hitWidth & "|" & hitHeight, filename, guid)

                                    End If
                                    PgCurrent += 1
                                End While

                            Next
                        Else
                            PgCurrent = 1
                            ' For text PDFs, the helper returns the hit count and fills
                            ' aryPhrases. Each phrase becomes a list row with four columns:
                            ' phrase, rule name, page number and the rule's total hit count.
                            numFoundPhrases = IRServices.PDFFindinPDF(taskname, taskparams, PdfDoc, pgNumber, aryPhrases)
                            For intInst As Integer = 1 To numFoundPhrases

                                Dim ItemX As New ListViewItem
                                ItemX.Text = aryPhrases(intInst - 1)
                                ItemX.SubItems.Add(taskname)
                                ItemX.SubItems.Add(pgNumber.ToString)
                                ItemX.SubItems.Add(numFoundPhrases.ToString)
                                lvInfractions.Items.Add(ItemX)
                                PgCurrent = 1
                                Dim hitLeft, hitTop, hitWidth, hitHeight As Single
                                While (PdfDoc.SearchText(ItemX.Text, PgCurrent, False, True, True, hitLeft, hitTop, hitWidth, hitHeight))
                                    If tasktype.ToLower.Contains("redact") Then
                                        IRServices.PDFImageAddRedactRegion(PdfDoc, redactMethod, taskname, pgNumber, PgCurrent, hitLeft, hitTop, hitWidth, hitHeight, True)
                                    End If
                                    ' On this branch, audit hits are also marked with a
                                    ' "highlight" region before the audit detail record is
                                    ' written. The image branch writes only the record.
                                    If tasktype.ToLower.Contains("audit") Then
                                        'If real create the audit record...
                                        IRServices.PDFImageAddRedactRegion(PdfDoc, "highlight", taskname, pgNumber, PgCurrent, hitLeft, hitTop, hitWidth, hitHeight, True)
                                        ' Hit coordinates are stored as one text field, joined
                                        ' with "|" in the order left, top, width, height.
                                        DBAddPrivacyDetails(strPrivacyAuditConn, CurrentUser.EmailAddress, taskname, ItemX.Text, pgNumber, PgCurrent, hitLeft & "|" & hitTop & "|" & hitWidth & "|" & hitHeight, filename, guid)
                                    End If
                                    PgCurrent += 1
                                End While

                            Next
                        End If

                        ' Only rules with hits add to the document's totals. The rule names
                        ' accumulate with a trailing separator; two matching rules named A and B
                        ' give "A|B|".
                        If numFoundPhrases > 0 Then
                            infNewCount += numFoundPhrases
                            infraction = infraction & taskname & "|"
                        End If

                    Case "split", "bookmark"

                End Select

            Next
            ' The document is saved to strdestfile even when no rule matched. A save status other
            ' than OK is logged as an exception, but the function still returns True.
            PdfDoc.SaveToFile(strdestfile)
            Dim PDFStatus As GdPictureStatus = PdfDoc.GetStat
            If PDFStatus <> GdPictureStatus.OK Then
                DBAddException(guid, "ProcessWorkflow", "Saving File", PDFStatus.ToString)

            End If
            PdfDoc.CloseDocument()
            ' At most one infraction summary is written per document, with the total hit count and
            ' the "qc" value.
            If infNewCount > 0 Then
                DBAddPrivacyInfraction(filename, strdestfile, CurrentUser.EmailAddress, infNewCount, infraction, guid, "qc")
            End If

            Return True

        Catch ex As Exception
            ' Any exception returns False without logging. The document may be left unsaved; it is
            ' closed.
            If PdfDoc IsNot Nothing Then PdfDoc.CloseDocument()
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Replaces each page of inPDF with an OCR'd version while keeping the page order and page
    ''' count. It returns True once the loop ends, even when some pages were skipped, and False only
    ''' on an exception.
    ''' </summary>
    Private Function OCRPDF(ByRef inPDF As GdPicturePDF) As Boolean
        Dim PDFOut As New GdPictureImaging
        Dim newOCRPDF As New GdPicturePDF
        Try
            Dim ImgID2 As Integer
            Dim intNumPages As Integer
            intNumPages = inPDF.GetPageCount
            For intCurrentZone As Integer = 1 To intNumPages
                ' DoEvents keeps the form responsive during long documents. It also lets other UI
                ' events run while the document is half converted.
                Windows.Forms.Application.DoEvents()

                inPDF.SelectPage(intCurrentZone)

                ' The page is rendered at IRSession.RenderDPI, reduced to 1 bit per pixel and
                ' saved as a CCITT4 TIFF. The image is released right after saving, so images do
                ' not pile up across pages.
                ImgID2 = inPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True, 0)
                PDFOut.ConvertTo1Bpp(ImgID2)
                Dim saveStatus As GdPictureStatus = PDFOut.SaveAsTIFF(ImgID2, Temp_Path() & "\ocrClip.tif", TiffCompression.TiffCompressionCCITT4)
                PDFOut.ReleaseGdPictureImage(ImgID2)
                ' If the TIFF cannot be saved, the original page stays in place and the loop moves
                ' to the next page.
                If saveStatus <> GdPictureStatus.OK Then Continue For

                ' These OCR options are shared settings on IRServices. They are set before each
                ' OCR call so every page uses the same values.
                IRServices.OCRThickenCharacters = False
                IRServices.OCRRemUnderlines = False
                IRServices.OCRRemoveGridLines = True

                ' The TIFF and the OCR output reuse the same two temp file names, so each page
                ' overwrites the previous page's files.
                If IRServices.OCRNicomZone("fullpage", Temp_Path() & "\ocrClip.tif", 1, 1, Temp_Path() & "\ocrpage.pdf") Then
                    newOCRPDF.LoadFromFile(Temp_Path() & "\ocrpage.pdf", True)
                    ' The new page is appended, swapped into position, and the old page (now last)
                    ' is deleted. With 5 pages and page 2: the clone becomes page 6, pages 2 and 6
                    ' swap, and page 6 is deleted, leaving the new page at position 2.
                    inPDF.ClonePage(newOCRPDF, 1)
                    inPDF.SwapPages(intCurrentZone, inPDF.GetPageCount)
                    inPDF.DeletePage(inPDF.GetPageCount)
                    newOCRPDF.CloseDocument()
                End If


            Next

            Return True

        Catch ex As Exception
            Return False
        Finally
            ' Cleanup in Finally runs on both success and exception paths, and releases the helper
            ' PDF and the imaging object.
            newOCRPDF.CloseDocument()
            newOCRPDF.Dispose()
            PDFOut.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' This overload does no work and always returns True, so callers passing only a GUID and file
    ''' name always see success.
    ''' </summary>
    Private Function ProcessWorkflows(guid As String, filename As String) As Boolean
        Try
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#Region "MoveFiles"

    ''' <summary>
    ''' Counts the failure in both counters, then sets batchexceptions to the module-wide count, so
    ''' the Rejects tile shows ModuleStartUp.mvarExceptionCount. If File.Move throws, the counters
    ''' are already raised, no status or exception record is written, and the result is False.
    ''' </summary>
    Private Function RejectFile(inGUID As String, InFile As String, Optional ByVal IntPageCount As Integer = 0) As Boolean
        Try
            ModuleStartUp.mvarExceptionCount += 1
            batchexceptions += 1
            File.Move(InFile, InFile & ".rejected")
            WriteLog("MoveFile: Error moving the file " & InFile, 1)
            batchexceptions = ModuleStartUp.mvarExceptionCount
            ' A page count of zero or less is stored as 0.
            If IntPageCount > 0 Then
                dbUpdateDocumentStatus(inGUID, "Rejected", "This file has been rejected.", IntPageCount)
            Else
                dbUpdateDocumentStatus(inGUID, "Rejected", "This file has been rejected.", 0)
            End If
            DBAddException(inGUID, "Rejected", "RejectFile", "This file has been rejected.")
            ' Update the UI
            mtRejects.TileColor = DevComponents.DotNetBar.Metro.eMetroTileColor.Red
            ' Tile text uses DotNetBar markup; Chr(34) supplies the quotes around the font size.
            mtRejects.Text = "<b><font size=" & Chr(34) & "+10" & Chr(34) & "> " & batchexceptions.ToString & "</font><br/></b>"
            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Moves the file into the QC folder, named by its GUID plus the original extension, and
    ''' records status "QC" with inDesc. batchQACount is raised before the move, so a failed move
    ''' still counts but raises no event and returns False.
    ''' </summary>
    Private Function QAFile(inGUID As String, InFile As String, inDesc As String, Optional ByVal IntPageCount As Integer = 0) As Boolean
        Try
            Dim strDestFile As String
            batchQACount += 1
            strDestFile = ModuleStartUp.QCFolder & "\" & inGUID & Path.GetExtension(InFile)

            If File.Exists(strDestFile) Then
                ' On a name clash, the new name comes from GetSequFileName applied to the source
                ' path.
                strDestFile = GetSequFileName(InFile)
            End If

            File.Move(InFile, strDestFile)
            dbUpdateDocumentStatus(inGUID, "QC", inDesc, IntPageCount)
            ' Update the UI
            mtQA.Text = "<b><font size=" & Chr(34) & "+8" & Chr(34) & "> " & batchQACount.ToString & " Total</font><br/></b>"
            ' The event is raised only after the move and the status update succeed.
            RaiseEvent FileSenttoQA(inGUID)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


#End Region


    ''' <summary>
    ''' Scans every running process for a loaded module whose path equals strFile, ignoring case.
    ''' Each matching process is added once because the module loop exits on the first match, and
    ''' the result is an empty list when nothing matches.
    ''' </summary>
    Private Function getFileProcesses(strFile As String) As ArrayList
        Dim Procs As New ArrayList
        Procs.Clear()
        Dim S() As System.Diagnostics.Process
        Dim Pr As System.Diagnostics.Process
        Dim strMsg As String
        Dim strParts() As String
        Dim result As New List(Of Boolean)
        Dim i As Integer
        Dim j As Integer

        S = System.Diagnostics.Process.GetProcesses

        ' Only loaded modules are compared, so a process that has the file open as data, rather
        ' than loaded, is not listed.
        For i = 0 To S.GetUpperBound(0)
            Pr = S(i)

            Try
                If Not Pr.HasExited Then
                    ' Reading Modules (or HasExited) throws for processes this one cannot
                    ' inspect. Those are skipped by the empty Catch.
                    Dim mc As ProcessModuleCollection = Pr.Modules
                    For j = 0 To mc.Count - 1
                        If mc.Item(j).FileName.ToLower.CompareTo(strFile.ToLower) = 0 Then
                            Procs.Add(Pr)
                            Exit For
                        End If
                    Next
                End If
            Catch ex As Exception
            End Try
        Next
        Return Procs

    End Function

    ''' <summary>
    ''' Opens the file for shared read access with the legacy FileOpen and closes it at once. Any
    ''' exception counts as "in use"; a missing file returns False. Because the open allows sharing,
    ''' only locks that deny read sharing are detected.
    ''' </summary>
    Public Function FileInUse(ByVal sFile As String) As Boolean
        If File.Exists(sFile) Then
            Try
                Dim ff As Short = FreeFile()
                FileOpen(ff, sFile, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
                FileClose(ff)
                Return False
            Catch
                FileInUse = True
            End Try
        Else
            FileInUse = False
        End If

    End Function

    ''' <summary>
    ''' A file named svcstop.txt in the application folder ends the process. Application.Exit is
    ''' followed by End, so the program stops right here instead of returning to the caller.
    ''' </summary>
    Private Sub checkSvcStatus()
        Try
            If File.Exists((App_Path() & "\svcstop.txt")) Then
                WriteLog("   Service Stopped", 1)
                Application.Exit()
                End
            End If
        Catch ex As Exception
            WriteLog("   checkSvcStatus Exception " & ex.Message, 1)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first free name of the form title_N.ext in the same folder, for N from 1 to
    ''' 1000. If report.pdf and report_1.pdf exist, the result is report_2.pdf. A name that does not
    ''' exist is returned unchanged, and so is the original path when all 1000 names are taken.
    ''' </summary>
    Private Function getBackupFileName(origfileName As String) As String
        Dim intCurrentFile As Integer
        Dim strfileName As String
        Dim strDirector As String = Path.GetDirectoryName(origfileName)
        Dim strfileTitle As String = Path.GetFileNameWithoutExtension(origfileName)
        Dim strDestFile As String
        Dim strfileExt As String = Path.GetExtension(origfileName)

        If Not File.Exists(origfileName) Then
            Return origfileName
        End If

        For intCurrentFile = 1 To 1000
            strfileName = strfileTitle & "_" & intCurrentFile & strfileExt

            strDestFile = strDirector & "\" & strfileName
            If Not File.Exists(strDestFile) Then
                Return strDestFile
            End If
        Next
        Return origfileName
    End Function


#Region "controlMethods"

    Private Sub cmdBrowseFolder1_Click(sender As Object, e As EventArgs)

        ' Instead of opening a folder picker, the button shows a notice that source folders are
        ' set in the profile's Input/Output settings.
        DesktopAlert.Show("Please configure your source folder within the selected profile Input/Output settings.", ChrW(&HF005).ToString, eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.Blue, eAlertPosition.TopRight, 7, 0, AddressOf AlertClicked)

    End Sub

    Private Sub cmdBrowseOut1_Click(sender As Object, e As EventArgs)

        DesktopAlert.Show("Please configure your output folder within the selected profile Input/Output settings.", ChrW(&HF005).ToString, eSymbolSet.Awesome, Color.Empty, eDesktopAlertColor.Blue, eAlertPosition.TopRight, 7, 0, AddressOf AlertClicked)
    End Sub

    Private Sub LoadProfile()

    End Sub

    Private Sub AlertClicked(alertId As Long)
        'Alert was clicked
    End Sub

#End Region

    ''' <summary>
    ''' Runs two queries against the audit connection: completed documents (status beginning
    ''' "Complete") into DataGridAudit, and split records into DataGridAuditDetails. If the first
    ''' query yields no tables, the split query is skipped. Any exception is logged rather than
    ''' shown.
    ''' </summary>
    Private Sub mtProcessed_Click(sender As Object, e As EventArgs) Handles mtProcessed.Click
        Try
            sTabControlWatching.SelectedTab = tabAudit
            Dim auditds As New DataSet
            Dim splitds As New DataSet
            Dim sqlstr As String = "SELECT  ID, FileName, ProfileName, WorkFlow,  LastStep, ExtractedText, ExtractedBarcodes, CreatedDate, PagesProcessedCount  from DocsProcessed where Status like 'Complete%' "
            If DateInputWatch.IsEmpty Then
            Else
                ' Access needs # date delimiters, here in year-month-day form, and other databases
                ' take a quoted string. ToShortDateString follows the current culture, so the
                ' database must parse that format.
                If IRSession.AuditDBType.ToLower = "access" Then
                    sqlstr = sqlstr & " AND CREATEDDATE >= #" & DateInputWatch.Value.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) & "#;"
                Else
                    sqlstr = sqlstr & " AND CREATEDDATE >= '" & DateInputWatch.Value.ToShortDateString & "';"
                End If
            End If
            auditds = getDataSet(sqlstr, strPrivacyAuditConn, IRSession.AuditDBType)
            If auditds.Tables.Count = 0 Then
                Exit Sub
            End If
            DataGridAudit.DataSource = auditds.Tables(0)
            ' Widths are set by column index, so they follow the SELECT column order. Only the
            ' first seven of the nine selected columns get a width.
            DataGridAudit.Columns(0).Width = 55
            DataGridAudit.Columns(1).Width = 125
            DataGridAudit.Columns(2).Width = 100
            DataGridAudit.Columns(3).Width = 100
            DataGridAudit.Columns(4).Width = 225
            DataGridAudit.Columns(5).Width = 225
            DataGridAudit.Columns(6).Width = 125
            DataGridAudit.Refresh()
            Dim rcnt As Integer = auditds.Tables(0).Rows.Count

            ' The tile text is replaced here with the completed count, and the split count is
            ' appended below, so the tile shows both.
            mtProcessed.Text = "<b><font size=" & Chr(34) & "+8" & Chr(34) & "> " & rcnt.ToString & "</font><br/></b>"
            sTabControlWatching.SelectedTab = tabAudit
            ' The two split queries share the same SELECT and differ only in how the date filter
            ' is quoted.
            If IRSession.AuditDBType.ToLower = "access" Then
                sqlstr = "SELECT ID, FileName, ProfileName, WorkFlow, ExtractedText, ExtractedBarcodes, CreatedDate from DocsProcessed where Status='Split' "

                If DateInputWatch.IsEmpty Then
                Else
                    sqlstr = sqlstr & " AND CREATEDDATE >= #" & DateInputWatch.Value.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) & "#;"
                End If

            Else
                sqlstr = "SELECT ID, FileName, ProfileName, WorkFlow, ExtractedText, ExtractedBarcodes, CreatedDate from DocsProcessed where Status='Split' "

                If DateInputWatch.IsEmpty Then
                Else
                    sqlstr = sqlstr & " AND CREATEDDATE >= '" & DateInputWatch.Value.ToShortDateString & "';"
                End If

            End If
            splitds = getDataSet(sqlstr, strPrivacyAuditConn, IRSession.AuditDBType)
            If splitds.Tables.Count = 0 Then
                Exit Sub
            End If
            DataGridAuditDetails.DataSource = splitds.Tables(0)
            rcnt = splitds.Tables(0).Rows.Count

            mtProcessed.Text &= "<b><font size=" & Chr(34) & "+2" & Chr(34) & "> " & rcnt.ToString & " Splits</font><br/></b>"


            TabItemAuditFiles.Text = "Processed Files"
            TabItemDetails.Text = "Splits Created"
            TabItemDetails.Visible = True
        Catch ex As Exception
            WriteLog("   mtProcessed_Click Exception " & ex.Message, 1)
        End Try

    End Sub

#Region "MetroTilePanels"
    Private Sub mtExceptions_Click(sender As Object, e As EventArgs) Handles mtExceptions.Click
        ' Shows the status tab with its error log page selected instead of querying the database.
        sTabControlWatching.SelectedTab = tabItemStatus
        TabControlRight.SelectedTab = TabItemErrorLog

    End Sub

    Private Sub mtPendingTasks_Click(sender As Object, e As EventArgs) Handles mtPendingTasks.Click
        sTabControlWatching.SelectedTab = tabAudit

        Dim ds As New DataSet
        ' Pending and Releasing documents are listed together; both count toward the tile number.
        Dim sqlstr As String = "SELECT ID, FileName, ProfileName, WorkFlow, ExtractedText, ExtractedBarcodes, CreatedDate  from DocsProcessed where (Status='Pending' or Status='Releasing') "

        If DateInputWatch.IsEmpty Then
        Else
            If IRSession.AuditDBType.ToLower = "access" Then
                sqlstr = sqlstr & " AND CREATEDDATE >= #" & DateInputWatch.Value.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) & "#;"
            Else
                sqlstr = sqlstr & " AND CREATEDDATE >= '" & DateInputWatch.Value.ToShortDateString & "';"
            End If
        End If
        ds = getDataSet(sqlstr, strPrivacyAuditConn, IRSession.AuditDBType)
        If ds.Tables.Count = 0 Then
            Exit Sub
        End If
        DataGridAudit.DataSource = ds.Tables(0)
        DataGridAudit.Columns(0).Width = 55
        DataGridAudit.Columns(1).Width = 325
        DataGridAudit.Columns(2).Width = 100
        DataGridAudit.Columns(3).Width = 100
        DataGridAudit.Columns(4).Width = 225
        DataGridAudit.Columns(5).Width = 225
        DataGridAudit.Columns(6).Width = 125
        DataGridAudit.Refresh()
        Dim rcnt As Integer = ds.Tables(0).Rows.Count


        mtPendingTasks.Text = "<br/><b><font size=" & Chr(34) & "+8" & Chr(34) & "> " & rcnt.ToString & "</font><br/></b>"
        TabItemDetails.Visible = False
        TabItemAuditFiles.Text = "Pending Files"

    End Sub

    Private Sub mtRejects_Click(sender As Object, e As EventArgs) Handles mtRejects.Click
        sTabControlWatching.SelectedTab = tabAudit

        Dim ds As New DataSet
        ' LIKE '%Rejected%' matches any status that contains "Rejected", not only the exact value.
        Dim sqlstr As String = "SELECT ID, FileName, profileName, Status, LastStep, Description, Createddate FROM DocsProcessed WHERE STATUS like '%Rejected%' "

        If DateInputWatch.IsEmpty Then
        Else
            If IRSession.AuditDBType.ToLower = "access" Then
                sqlstr = sqlstr & " AND CREATEDDATE >= #" & DateInputWatch.Value.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) & "#;"
            Else
                sqlstr = sqlstr & " AND CREATEDDATE >= '" & DateInputWatch.Value.ToShortDateString & "';"
            End If
        End If
        ds = getDataSet(sqlstr, strPrivacyAuditConn, IRSession.AuditDBType)
        If ds.Tables.Count = 0 Then
            Exit Sub
        End If
        DataGridAudit.DataSource = ds.Tables(0)
        DataGridAudit.Columns(0).Width = 55
        DataGridAudit.Columns(1).Width = 220
        DataGridAudit.Columns(2).Width = 125
        DataGridAudit.Columns(3).Width = 125
        DataGridAudit.Columns(4).Width = 125
        DataGridAudit.Columns(5).Width = 425
        DataGridAudit.Refresh()
        Dim rcnt As Integer = ds.Tables(0).Rows.Count


        mtRejects.Text = "<br/><b><font size=" & Chr(34) & "+8" & Chr(34) & "> " & rcnt.ToString & "</font><br/></b>"
        TabItemDetails.Visible = False
        TabItemAuditFiles.Text = "Rejected Files"
    End Sub
#End Region

#Region "Start/Stop Watch Folder"
    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)


        ' Licensing is checked first, so a freemium session can neither start nor stop watching
        ' from this button.
        If IRSession.isFreemium Then
            popupFreemium("This feature is only available with licensed versions of " & Application.ProductName)
            Exit Sub
        End If
        ' btnStart.Tag holds the run state as text and is compared in lower case, so "Running"
        ' matches. The Tag must already hold a string for the late-bound ToLower call.
        If btnStart.Tag.tolower = "running" Then
            btnStart.Tag = "Stopped"
            btnStart.Text = "Stopped"
            btnStart.SymbolColor = System.Drawing.Color.OrangeRed
            StopWatch()
            scWatch.SplitterDistance = 0
            Exit Sub
        Else
            sTabControlWatching.SelectedTab = tabWatching
            btnStart.Tag = "Running"
            btnStart.Text = "Running"
            btnStart.SymbolColor = System.Drawing.Color.DarkGreen
            ' Starting opens the splitter to 270, and stopping collapses it to 0.
            scWatch.SplitterDistance = 270
            StartProcess()
        End If


    End Sub
    Private Sub popupFreemium(inString As String)
        Try
            ' Toast failures are swallowed so that a licensing notice can never raise an error.
            ToastNotification.ToastBackColor = Color.MediumPurple
            ToastNotification.Show(Me, inString, My.Resources._513_light_bulb, 5000, eToastGlowColor.Blue, eToastPosition.MiddleCenter)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' The label reads "Processing" or "Watching" depending on IRSession.ProcessFolder, and the
    ''' form is narrowed to 350. mvarExceptionCount is reset so that StopWatch reports only the
    ''' exceptions from this run.
    ''' </summary>
    Private Sub StartProcess()
        WriteLog("Start button Selected", 2)
        blnIsWatching = True
        If IRSession.ProcessFolder Then
            lblStartTitle.Text = "Processing"
        Else
            lblStartTitle.Text = "Watching"
        End If
        lblStartTitle.ForeColor = Color.LightGreen

        RaiseEvent CollapseLeftPanel()
        TimerWatch.Enabled = True

        mvarExceptionCount = 0
        WriteLog("Starting Timer Event" & vbCrLf, 2)
        Me.Width = 350

        TimerWatch.Start()
    End Sub


    Private Sub StopWatch()
        blnIsWatching = False
        ' Disabling and stopping the timer ends further watch ticks. blnIsWatching is cleared
        ' first.
        TimerWatch.Enabled = False
        TimerWatch.Stop()
        lblStartTitle.Text = "Stopped Watching"
        lblStartTitle.ForeColor = Color.Red
        ' The toast and ExceptionsFound event appear only when this run recorded at least one
        ' exception.
        If mvarExceptionCount > 0 Then
            ToastNotification.Show(Me, " (" & mvarExceptionCount & ") Exceptions were encountered.  Please review the notifications.", My.Resources._513_light_bulb, 5000, eToastGlowColor.Blue, eToastPosition.BottomRight)
            RaiseEvent ExceptionsFound(mvarExceptionCount)
        End If
    End Sub
#End Region

#Region "QC"
    Private Sub mtQA_Click(sender As Object, e As EventArgs) Handles mtQA.Click
        sTabControlWatching.SelectedTab = tabAudit

        Dim ds As New DataSet
        Dim sqlstr As String = "SELECT ID, ProfileName, SourceFile, LastStep, Description, CreatedDate FROM DocsProcessed WHERE STATUS='QC' "

        If DateInputWatch.IsEmpty Then
        Else
            If IRSession.AuditDBType.ToLower = "access" Then
                sqlstr = sqlstr & " AND CREATEDDATE >= #" & DateInputWatch.Value.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture) & "#;"
            Else
                sqlstr = sqlstr & " AND CREATEDDATE >= '" & DateInputWatch.Value.ToShortDateString & "';"
            End If
        End If
        ds = getDataSet(sqlstr, strPrivacyAuditConn, IRSession.AuditDBType)
        If ds.Tables.Count = 0 Then
            Exit Sub
        End If
        DataGridAudit.DataSource = ds.Tables(0)
        DataGridAudit.Columns(0).Width = 55
        DataGridAudit.Columns(1).Width = 150
        DataGridAudit.Columns(2).Width = 150
        DataGridAudit.Columns(3).Width = 325
        DataGridAudit.Columns(4).Width = 325
        DataGridAudit.Columns(5).Width = 125
        DataGridAudit.Refresh()
        Dim rcnt As Integer = ds.Tables(0).Rows.Count


        mtQA.Text = "<br/><b><font size=" & Chr(34) & "+8" & Chr(34) & "> " & rcnt.ToString & " Total</font><br/></b>"
        ' Resets batchQACount to the database count, so later QAFile calls keep counting from the
        ' real total.
        batchQACount = rcnt
        TabItemAuditFiles.Text = "Quality Control Files"
        TabItemDetails.Visible = False
    End Sub


    Private Sub btnInfractions_Click(sender As Object, e As EventArgs)
        ' Switches to the infractions tab and repaints the list built up by the workflow searches.
        sTabControlWatching.SelectedTab = sTabItemInfractions
        lvInfractions.Refresh()
    End Sub

#End Region

End Class
