' Releases a processed document to its final location for one worker thread. ReleaseFile builds
' the destination path from per-thread mining settings and token templates, optionally enhances
' and OCRs the PDF, then moves, copies, merges or uploads the file and records the outcome in the
' database. ReleaseFile calls ExportCSVXMLData to write the mined and barcode values beside the
' released file. SavePDFtoMonoTIF separately turns a document's image file into a multipage TIFF
' and a PDF in the temp folder. All three methods read per-thread settings arrays and GdPicture
' objects indexed by _ThreadId, so each worker uses its own slot.
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Controls
Imports System.Threading
Imports System.IO
Imports nsoftware.InCloud
Imports Newtonsoft
Imports RestSharp
Imports nsoftware
Imports System.Runtime.InteropServices
Imports GdPicture14
Imports SolreDor.ModMining
Imports System.Text.RegularExpressions

Imports DevComponents.DotNetBar.SuperGrid
Imports DevComponents.Editors
Imports KellermanSoftware.SftpFtpShared
Imports KellermanSoftware.NetSftpLibrary
Imports KellermanSoftware.NetFtpLibrary
Imports SolreDor.AICloud
Imports SolreDor.ModCCP.STuseRec
Imports System.Net.Security
Imports System.Web.UI
Imports LicenseProtector_Net
Imports SautinSoft
Imports System.Drawing
Imports System.Data.SqlClient

Partial Public Class clsWorkerThread


    ''' <summary>
    ''' Returns True when the document is released, uploaded or moved, and False when it is rejected
    ''' or fails. outDestPath is ByRef, so the caller receives the final destination path, or an
    ''' empty string if the method rejects before a path is built. pageNum identifies the split page
    ''' and fills the page and sequence tokens.
    ''' </summary>
    Private Function ReleaseFile(ByRef inDoc As BatchItems, ByVal infile As String, ByRef outDestPath As String, ByVal strBarcodes As String, ByVal strTextmined As String, Optional ByVal pageNum As Integer = 1) As Boolean
        Dim suid As String = inDoc.GUIID
        Try
            Dim folderStr As String = ""


            WriteThreadLog("   ReleaseFile:" & outDestPath, 3)
            ' The incoming value is logged first and then discarded; the path is always rebuilt
            ' from the thread's settings.
            outDestPath = ""
            Dim destFilename As String = ""


            Dim FileName As String = MiningProps(_ThreadId).FileRenameString
            Dim ext As String
            ' With no input file name, the extension defaults to .pdf so the destination still
            ' gets a usable name.
            If infile.Length > 0 Then
                ext = System.IO.Path.GetExtension(infile)
            Else
                ext = ".pdf"
            End If
            destFilename = GetThreadFolderName(FileName, strBarcodes, strTextmined, pageNum, inDoc.sourcefile)

            ' An empty folder template means the file goes straight into DestinationFolder,
            ' handled by the Else branch below.
            If MiningProps(_ThreadId).FolderString <> "" Then

                folderStr = GetThreadOutputString(MiningProps(_ThreadId).FolderString, strBarcodes, strTextmined, "|", 0, "1")

                ' An empty resolved folder rejects the document with its page count, instead of
                ' writing into an unnamed folder.
                If folderStr = "" Then
                    RejectFile(inDoc, infile, "", "No value found for folder naming string:" & MiningProps(_ThreadId).FolderString)
                    ModDB.dbUpdateDocumentStatus(inDoc.GUIID, "Rejected", "", inDoc.PageCount)
                    Return False
                End If
                folderStr = ModCCP.ReplaceSpecialCharacters(folderStr, True)
                ' Microsoft.VisualBasic.Replace compares case-sensitively by default, so only the
                ' exact spellings listed here are substituted even though detection uses ToLower.
                ' For example, "%profile\%page" with DocumentType "Invoices" and pageNum 3 becomes
                ' "Invoices\3".
                If folderStr.ToLower.Contains("%split") Then folderStr = Microsoft.VisualBasic.Replace(folderStr, "%split", pageNum.ToString)
                If folderStr.ToLower.Contains("%seq") Then folderStr = Microsoft.VisualBasic.Replace(folderStr, "%seq", pageNum.ToString)
                If folderStr.ToLower.Contains("%page") Then
                    folderStr = Microsoft.VisualBasic.Replace(folderStr, "%page", pageNum.ToString)
                    folderStr = Microsoft.VisualBasic.Replace(folderStr, "%Page", pageNum.ToString)
                End If

                If folderStr.ToLower.Contains("%workflow") Then
                    folderStr = Microsoft.VisualBasic.Replace(folderStr, "%workflow", MiningProps(_ThreadId).WorkflowName)
                    folderStr = Microsoft.VisualBasic.Replace(folderStr, "%Workflow", MiningProps(_ThreadId).WorkflowName)
                End If

                If folderStr.ToLower.Contains("%profile") Then
                    folderStr = Microsoft.VisualBasic.Replace(folderStr, "%profile", MiningProps(_ThreadId).DocumentType)
                    folderStr = Microsoft.VisualBasic.Replace(folderStr, "%Profile", MiningProps(_ThreadId).DocumentType)
                End If
                ' The %qrfolder token takes the directory part of the first barcode field. The
                ' document is rejected when that directory does not exist, because the output
                ' would otherwise land in a folder that was never expected.
                If folderStr.ToLower.Contains("%qrfolder") Then
                    Dim TempDest As String = ModDB.GetDataKey(strBarcodes, 0, "|")
                    TempDest = System.IO.Path.GetDirectoryName(TempDest)
                    If System.IO.Directory.Exists(TempDest) = False Then
                        ModDB.dbUpdateDocumentStatus(suid, "Rejected", "The Destination directory does not exist.", 0)
                        Return False
                    End If
                    folderStr = folderStr.Replace("%qrfolder", TempDest)
                    ' When %barpath is present, folderStr is treated as a full path and is not
                    ' prefixed with DestinationFolder.
                    If folderStr.ToLower.Contains("%barpath") Then
                        folderStr = folderStr.Replace("%barpath", ModDB.GetDataKey(strBarcodes, 0, "|"))
                        outDestPath = folderStr & "\" & destFilename & ext
                    Else
                        outDestPath = folderStr & "\" & destFilename & ext
                    End If
                Else
                    If folderStr.ToLower.Contains("%barpath") Then
                        folderStr = folderStr.Replace("%barpath", ModDB.GetDataKey(strBarcodes, 0, "|"))
                        outDestPath = folderStr & "\" & destFilename & ext
                    Else
                        outDestPath = folderStr & "\" & destFilename & ext
                        ' Without %barpath or %qrfolder, the folder is relative. For example,
                        ' DestinationFolder "D:\Out", folder "Acme", name "Inv001" and ext ".pdf"
                        ' give "D:\Out\Acme\Inv001.pdf". Cloud destinations keep the relative
                        ' form.
                        If MiningProps(_ThreadId).DestinationFolder.ToLower.Contains("cloudservice:") = False Then
                            outDestPath = MiningProps(_ThreadId).DestinationFolder & "\" & outDestPath
                        End If
                    End If
                End If

            Else
                outDestPath = destFilename & ext
                outDestPath = MiningProps(_ThreadId).DestinationFolder & "\" & outDestPath
            End If

            ' For a destination starting with "CloudService:", only the remote folder is created,
            ' and the method returns without moving, enhancing or marking the document Completed.
            If MiningProps(_ThreadId).DestinationFolder.StartsWith("CloudService:") Then
                NotifyProgress("Saving file " & Path.GetFileName(outDestPath) & " to " & MiningProps(_ThreadId).DestinationFolder)
                If CreateCloudDirectory(MiningProps(_ThreadId).DestinationFolder, folderStr) Then
                    Return True
                Else
                    NotifyError("    failed creating cloud folder To the cloud")
                    Return False
                End If
            Else
                If IO.Directory.Exists(IO.Path.GetDirectoryName(outDestPath)) = False Then
                    Try
                        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(outDestPath))
                    Catch ex As Exception
                        ModuleStartUp.mvarExceptionCount += 1
                        ModDB.dbUpdateDocumentStatus(suid, "Rejected", "Problem creating destination directory " & outDestPath, 0)
                        ModDB.DBAddException(suid, "CreateDirectory", "CreateDirectory", "Problem creating destination director " & outDestPath)
                    End Try
                End If
            End If
            ' Uploading to the cloud API returns straight away in both outcomes, so the local
            ' move, export and Completed status are skipped. A failed upload sets the status to
            ' "Upload".
            If MiningProps(_ThreadId).SaveToDITClouds Then
                Dim fname As String = Path.GetFileName(infile)
                If AICloudAPI.SaveFileOnServer(infile) Then

                    NotifyStatus("    Document(s) saved To DocsInTheCloud As " & fname)
                    Return True
                Else
                    NotifyError("    Document failed uploading To the cloud")
                    ModDB.dbUpdateDocumentStatus(suid, "Upload", fname & " failed To upload", 0)
                    Return False
                End If
            End If
            ' A locked file gets a single retry after half a second. If it is still locked, the
            ' document is rejected. If it has been released, it is moved as is, which skips
            ' enhancement, export, OCR and the Completed status and falls through to Return True.
            If ThreadFileInUse(infile) Then
                Thread.Sleep(500)
                If ThreadFileInUse(infile) Then
                    ModuleStartUp.mvarExceptionCount += 1
                    ModDB.DBAddException(suid, "FileInUse", "Open File", "File Is In use by another process")
                    ModDB.dbUpdateDocumentStatus(suid, "Rejected", "File Is In use by another process", 0)
                    Return False
                Else
                    MoveFile(infile, outDestPath)
                End If
            Else
                ' Handles a file already at the destination: SequenceFileName picks a new numbered
                ' name, AppendToExisting keeps the file so it can be merged later, and otherwise
                ' the old file is deleted unless the session is processing a folder or watching
                ' for uploads.
                If System.IO.File.Exists(outDestPath) Then
                    If ModuleStartUp.DocTypePropsArray(_ThreadId).SequenceFileName Then
                        outDestPath = ModCCP.GetSequFileName(outDestPath)
                    ElseIf ModuleStartUp.DocTypePropsArray(_ThreadId).AppendToExisting Then
                        'do nothing
                    ElseIf ModCCP.IRSession.ProcessFolder = False And ModCCP.IRSession.watchDITC = False Then
                        System.IO.File.Delete(outDestPath)
                    End If
                End If
                ' Enhancements run when any one of the four settings is on, and they act on infile
                ' before it is OCRed or released.
                If ModuleStartUp.DocTypePropsArray(_ThreadId).enhanceProps.AutoRotate Or
                 ModuleStartUp.DocTypePropsArray(_ThreadId).enhanceProps.RemoveBlankPages Or MiningProps(_ThreadId).SearchablePDF _
                Or ModuleStartUp.DocTypePropsArray(_ThreadId).StampBarcodes Then
                    inDoc.LastSteps &= "PDFEnhance,"
                    PerformPDFEnhancements(inDoc, infile, ModuleStartUp.DocTypePropsArray(_ThreadId).enhanceProps.AutoRotate,
                                 ModuleStartUp.DocTypePropsArray(_ThreadId).enhanceProps.RemoveBlankPages,
                                 ModuleStartUp.DocTypePropsArray(_ThreadId).enhanceProps.BlankRatio)

                End If
                ' The export runs before the file is placed, so it depends only on the computed
                ' outDestPath and not on the file existing there.
                If MiningProps(_ThreadId).SaveCSV Or ModuleStartUp.IndexProps.SaveToCSV Or MiningProps(_ThreadId).SaveXML Then
                    ExportCSVXMLData(strTextmined, strBarcodes, outDestPath)
                End If
                Thread.Sleep(500)
                If MiningProps(_ThreadId).SearchablePDF Then
                    WriteThreadLog("   ReleaseFile:OCRING " & infile, 3)

                    ' Each thread keeps one GdPicturePDF slot, and any earlier instance is
                    ' disposed before the new document is loaded.
                    If threadGDPDF(_ThreadId) IsNot Nothing Then threadGDPDF(_ThreadId).Dispose()
                    threadGDPDF(_ThreadId) = New GdPicturePDF
                    threadGDPDF(_ThreadId).LoadFromFile(infile, True)
                    Try
                        Dim OCRProblem As String = ""

                        Dim ocrfileSave As String = ModCCP.Temp_Path() & inDoc.GUIID.ToString & "OCR.pdf"
                        NotifyProgress("OCRing")
                        AddHandler threadGDPDF(_ThreadId).OcrPagesProgress, AddressOf OcrPagesProgress
                        AddHandler threadGDPDF(_ThreadId).BeforePageOcr, AddressOf BeforePageOcr
                        AddHandler threadGDPDF(_ThreadId).OcrPagesDone, AddressOf OcrPagesDone

                        ' On success, the OCRed copy is saved to the temp folder as
                        ' "<GUID>OCR.pdf", and infile is pointed at it. Every later step then
                        ' moves or copies the searchable version instead of the original.
                        If GDTessOCRPages(threadGDPDF(_ThreadId), OCRProblem) = True Then
                            If IO.Directory.Exists(IO.Path.GetDirectoryName(outDestPath)) = False Then
                                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(outDestPath))
                            End If
                            threadGDPDF(_ThreadId).SaveToFile(ocrfileSave)
                            WriteThreadLog("   ReleaseFile: OCRSaved as " & ocrfileSave, 3)

                            _gdPictureOcr(_ThreadId).ReleaseOCRResults()
                            infile = ocrfileSave
                        Else
                            ModDB.DBAddException(inDoc.GUIID, "OCRPDF", "OCRAllPages", OCRProblem)
                        End If
                    Finally
                        ' The PDF is closed whether or not OCR succeeded, releasing its hold on
                        ' the source file before it is moved or copied.
                        threadGDPDF(_ThreadId).CloseDocument()
                    End Try
                End If
                ' A missing source file is only logged here, and the copy or move below then fails
                ' into the outer Catch.
                If System.IO.File.Exists(infile) = False Then
                    ModDB.DBAddException(inDoc.GUIID, "Created File", "Does not exist", "Source file does not exist")
                End If

                ' In append mode, an existing destination has infile merged into it, and infile is
                ' then deleted. Otherwise the file is moved into place, and the original source
                ' file is deleted.
                If ModuleStartUp.DocTypePropsArray(_ThreadId).AppendToExisting Then
                    If System.IO.File.Exists(outDestPath) Then
                        AppendFile(infile, outDestPath)
                        NotifyStatus("   Merged into <DestPath>\" & Path.GetFileName(outDestPath))
                        System.IO.File.Delete(infile)
                    Else
                        MoveFile(infile, outDestPath)
                        If MiningProps(_ThreadId).FolderString.ToLower.Contains("barpath") Then
                            NotifyStatus("   Saved as: " & outDestPath & " (FreeMem:" & getAvailableRAM & ")")
                        Else
                            NotifyStatus("   Saved as <DestPath>\" & Path.GetFileName(outDestPath) & " (FreeMem:" & getAvailableRAM & ")")
                        End If
                        If System.IO.File.Exists(inDoc.sourcefile) Then
                            WriteThreadLog("DeletingSourceFile", 3)
                            System.IO.File.Delete(inDoc.sourcefile)
                        End If
                    End If
                Else
                    If ModuleStartUp.DocTypePropsArray(_ThreadId).SequenceFileName Then
                        outDestPath = ModCCP.GetSequFileName(outDestPath)
                        ' In watch or folder-processing mode, the file is copied over any existing
                        ' target and infile is kept. Otherwise it is moved, and the original
                        ' source is deleted only on the last split page, for example on pageNum 4
                        ' of a 4-page document.
                        If ModCCP.IRSession.watchDITC Or ModCCP.IRSession.ProcessFolder Then
                            If System.IO.File.Exists(outDestPath) Then
                                System.IO.File.Delete(outDestPath)
                            End If
                            System.IO.File.Copy(infile, outDestPath)
                        Else
                            MoveFile(infile, outDestPath)

                            NotifyStatus("   Sequenced into <DestPath>\" & Path.GetFileName(outDestPath))
                            If System.IO.File.Exists(inDoc.sourcefile) And pageNum = inDoc.PageCount Then
                                WriteThreadLog("DeletingSourceFile", 3)
                                System.IO.File.Delete(inDoc.sourcefile)
                            End If
                        End If

                        NotifyStatus("   Saved Document as " & Path.GetFileName(outDestPath))

                    Else
                        ' The default mode overwrites: any earlier file and its .jpg sibling are
                        ' removed before copying, and infile is left where it is.
                        If System.IO.File.Exists(outDestPath) Then
                            System.IO.File.Delete(outDestPath)
                        End If
                        If System.IO.File.Exists(System.IO.Path.ChangeExtension(outDestPath, ".jpg")) Then
                            System.IO.File.Delete(System.IO.Path.ChangeExtension(outDestPath, ".jpg"))
                        End If
                        If ModuleStartUp.DocTypePropsArray(_ThreadId).SavetoJPG Then
                            ' The JPG output is read from infile with ".jpg" appended. For
                            ' example, "C:\temp\a.pdf.jpg" is copied to "D:\Out\Inv001.jpg".
                            System.IO.File.Copy(infile & ".jpg", System.IO.Path.ChangeExtension(outDestPath, ".jpg"))
                        Else
                            System.IO.File.Copy(infile, outDestPath)
                        End If


                        If MiningProps(_ThreadId).FolderString.ToLower.Contains("barpath") Then
                            NotifyStatus("   Saved as: " & folderStr & "\" & Path.GetFileName(outDestPath) & " (FreeMem:" & getAvailableRAM & ", Page: " & pageNum.ToString & ")")
                        Else
                            If ModuleStartUp.DocTypePropsArray(_ThreadId).SavetoJPG Then
                                NotifyStatus("   Saved as: <DestPath>\" & folderStr & "\" & Path.GetFileNameWithoutExtension(outDestPath) & " (FreeMem:" & getAvailableRAM & ", Page: " & pageNum.ToString & ")")
                            Else
                                NotifyStatus("   Saved as: <DestPath>\" & folderStr & "\" & Path.GetFileName(outDestPath) & " (FreeMem:" & getAvailableRAM & ", Page: " & pageNum.ToString & ")")
                            End If
                        End If

                    End If
                End If
                ' A notification mail for the released path goes to inDoc.EmailTo whenever
                ' emailing is enabled or the session watches for uploads.
                If MiningProps(_ThreadId).emailFile Or ModCCP.IRSession.watchDITC Then
                    Dim strSubject As String = "Your DocsInTheClouds File Is Processed"
                    Dim strEmailBody As String = "<BR></BR>"
                    strEmailBody &= "Congratulations, your document " & Path.GetFileName(outDestPath) & ", captured using MobileBot Capture, has been processed by the DocsInTheCloudS Services."
                    strEmailBody &= " We have performed the workflow tasks you requested using the profile:  " & MiningProps(_ThreadId).DocumentType & "."
                    strEmailBody &= "<BR></BR>The attached PDF file describes the MobileBot application and administration console, which brings cloud services to your iOS or Android mobile devices."
                    SendgridMail(outDestPath, True, inDoc.EmailTo, strSubject, strEmailBody, "info@cloud-service.example", "info@vendor.example")
                End If
                ' LastSteps records the final step: split runs add "PDFEnhance,", bookmark splits
                ' add "Bookmarked," and every other run adds "Released,".
                If MiningProps(_ThreadId).SplitFiles Then
                    inDoc.LastSteps &= "PDFEnhance,"
                Else
                    If ModuleStartUp.DocTypePropsArray(_ThreadId).BookmarkSplits Then
                        inDoc.LastSteps &= "Bookmarked,"
                    Else
                        inDoc.LastSteps &= "Released,"
                    End If
                End If

                ModDB.dbUpdateDocumentStatus(inDoc.GUIID, "Completed", "", inDoc.PageCount)

            End If

            Return True

        Catch ex As Exception
            ' Any unexpected failure rejects the document with the exception message. The
            ' exception record always carries the directory-creation labels, whatever the real
            ' cause was.
            ModuleStartUp.mvarExceptionCount += 1
            ModDB.dbUpdateDocumentStatus(suid, "Rejected", ex.Message, 0)
            ModDB.DBAddException(suid, "CreateDirectory", "CreateDirectory", "Problem creating destination directory.")
            Return False
        End Try

    End Function

    Private Sub ExportBatch2CSVXML(inBatchID As String)

    End Sub

    ''' <summary>
    ''' Writes one CSV row and/or XML index entries for the released file at outpath. Errors are
    ''' reported through NotifyError and not rethrown, so a failed export never fails the release.
    ''' </summary>
    Private Sub ExportCSVXMLData(ByVal inTextMined As String, ByVal inBarcodes As String, ByVal outpath As String)
        Try
            Dim objWriter As StreamWriter
            Dim strHeader As String = "FilePath|"
            Dim strXMLFLD As String = "Zone1|Zone2|zone3"
            Dim numArrayItems As Integer = 0
            ' The values are split here, before inTextMined is rewritten for the CSV row, so the
            ' XML part uses only the original mined fields.
            Dim strvalues() As String = inTextMined.Split("|")
            Dim strIndex() As String = strXMLFLD.Split("|")
            numArrayItems = strvalues.Length
            ' The header holds FilePath plus five zone columns, each taken from Fields(1) to
            ' Fields(5), falling back to "ZoneN" when a field has no name.
            For xMiner As Integer = 1 To 5
                If IsNothing(MiningProps(_ThreadId)) Then
                    strHeader &= "Zone" & xMiner.ToString & "|"
                Else
                    If MiningProps(_ThreadId).Fields(xMiner).Name <> "" Then
                        strHeader &= MiningProps(_ThreadId).Fields(xMiner).Name & "|"
                    Else
                        strHeader &= "Zone" & xMiner.ToString & "|"
                    End If
                End If
            Next
            If ModuleStartUp.IndexProps.SaveToCSV Or MiningProps(_ThreadId).SaveCSV Then

                Dim strCSVFile As String
                ' SaveCSVFrequency 0 gives one CSV per document beside it, for example
                ' "D:\Out\Inv001.csv". Frequency 1 gives one CSV per day and batch,
                ' "yyyy-MM-dd(Batch7).csv". Any other value gives one CSV per day.
                If ModuleStartUp.DocTypePropsArray(_ThreadId).SaveCSVFrequency = 0 Then
                    strCSVFile = Path.GetDirectoryName(outpath) & "\" & Path.GetFileNameWithoutExtension(outpath) & ".csv"
                ElseIf ModuleStartUp.DocTypePropsArray(_ThreadId).SaveCSVFrequency = 1 Then
                    strCSVFile = Path.GetDirectoryName(outpath) & "\" & Now.Date.ToString("yyyy-MM-dd") & "(Batch" & ModCCP.IRSession.BatchCount.ToString & ").csv"
                Else
                    strCSVFile = Path.GetDirectoryName(outpath) & "\" & Now.Date.ToString("yyyy-MM-dd") & ".csv"
                End If

                If File.Exists(strCSVFile) Then
                    objWriter = File.AppendText(strCSVFile)
                Else
                    objWriter = File.CreateText(strCSVFile)
                End If
                ' The row is the output file name, then the mined values, then the barcode string
                ' joined directly with no separator added.
                inTextMined = Path.GetFileName(outpath) & "|" & inTextMined
                If inBarcodes <> "" Then inTextMined &= inBarcodes
                ' The header is written only to an empty file, so daily or batch CSVs that receive
                ' many rows keep a single header.
                Dim appendCSVPath As Boolean = objWriter.BaseStream.Length > 0
                If ModuleStartUp.DocTypePropsArray(_ThreadId).RemoveCSVHeader = False And appendCSVPath = False Then
                    objWriter.WriteLine(strHeader)
                End If

                ' Single quotes in the values are turned into double quotes before the row is
                ' written.
                objWriter.WriteLine(Replace(inTextMined, "'", """"))
                objWriter.Close()
                If ModuleStartUp.DocTypePropsArray(_ThreadId).SaveCSVFrequency = 0 Then
                    NotifyStatus("   Saved CSV File " & Path.GetFileName(strCSVFile))
                Else
                    NotifyStatus("   Appended CSV File " & Path.GetFileName(strCSVFile))
                End If
            End If

            If ModuleStartUp.IndexProps.SaveTOXML Or MiningProps(_ThreadId).SaveXML Then

                Dim xmlPath As String = ""

                If ModuleStartUp.DocTypePropsArray(_ThreadId).SaveCSVFrequency = 0 Then
                    xmlPath = Path.GetDirectoryName(outpath) & "\" & Path.GetFileNameWithoutExtension(outpath) & ".xml"
                ElseIf ModuleStartUp.DocTypePropsArray(_ThreadId).SaveCSVFrequency = 1 Then
                    xmlPath = Path.GetDirectoryName(outpath) & "\" & Now.Date.ToString("yyyy-MM-dd") & "(Batch" & ModCCP.IRSession.BatchCount.ToString & ").xml"
                Else
                    xmlPath = Path.GetDirectoryName(outpath) & "\" & Now.Date.ToString("yyyy-MM-dd") & ".xml"
                End If

                Dim strXML As String
                Dim iCounter As Integer
                Dim xMiner As Integer

                Dim priorXML As String = ""
                ' For shared daily or batch XML files, the earlier content is read back with its
                ' closing Index tag removed. The whole file is then rewritten with the new entries
                ' and a fresh closing tag.
                If ModuleStartUp.DocTypePropsArray(_ThreadId).SaveCSVFrequency <> 0 AndAlso File.Exists(xmlPath) Then
                    priorXML = File.ReadAllText(xmlPath).Replace("</Index>", "").TrimEnd()
                End If

                Using objwriteXML As StreamWriter = File.CreateText(xmlPath)
                If priorXML = "" Then
                    objwriteXML.WriteLine("<?xml version=""1.0"" ?>")
                    objwriteXML.WriteLine("<Index>")
                Else
                    objwriteXML.WriteLine(priorXML)
                End If
                xMiner = 0

                ' Only as many entries as the three fixed zone names are written. For example,
                ' mined "A|B" gives index1 named Zone1 with value A and index2 named Zone2 with
                ' value B. Names and values are escaped for XML.
                For iCounter = 0 To Math.Min(numArrayItems, strIndex.Length) - 1
                    strXML = "<index" & CStr(xMiner + 1)
                    If Not IsNothing(strIndex(iCounter)) Then
                        If strIndex(iCounter).ToLower = "filepath" Then
                            strvalues(iCounter) = outpath
                        End If
                        strXML = strXML & " name=""" & System.Security.SecurityElement.Escape(strIndex(iCounter)) & """" & ">" & System.Security.SecurityElement.Escape(strvalues(iCounter))
                        strXML = strXML & "</index" & CStr(xMiner + 1) & ">"
                        objwriteXML.WriteLine(strXML)
                        xMiner = xMiner + 1
                    End If
                Next
                objwriteXML.WriteLine("</Index>")
                objwriteXML.Close()
                End Using
            End If

        Catch ex As Exception
            NotifyError("    Index data export failed: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Builds a multipage TIFF and a PDF from Indoc.ImageFile in the temp folder and stores their
    ''' paths in Indoc.MonoFile and Indoc.MonoPDF. The return value is always Nothing, and any
    ''' exception is caught without changing those two fields.
    ''' </summary>
    Private Function SavePDFtoMonoTIF(ByRef Indoc As BatchItems, ByVal infile As String)

        Try
            Dim suid As String = Indoc.GUIID
            Dim pageCount, gpImage, newPathID, firstPageID As Integer
            Dim resizeSuccess As GdPictureStatus = GdPictureStatus.OK
            Dim newPath As String = Path.GetFileNameWithoutExtension(Indoc.ImageFile)
            WriteThreadLog("SavePDFtoMonoTIF: Color:" & _PDFColor.ToString & " grey:" & _PDFGreyscale.ToString & " mono:" & _PDFGreyscale.ToString, 2)
            Dim PDFCompression As TiffCompression = TiffCompression.TiffCompressionCCITT4
            newPath &= "-mono.tif"
            gpImage = _gdPictureImaging(_ThreadId).CreateGdPictureImageFromFile(Indoc.ImageFile)
            pageCount = _gdPictureImaging(_ThreadId).GetPageCount(gpImage)
            ' GdPicture pages are 1-based. Each page is selected on the source image and cloned,
            ' so it can be converted without changing the loaded file.
            For pgStage As Integer = 1 To pageCount
                Dim clonedImageID As Integer
                _gdPictureImaging(_ThreadId).SelectPage(gpImage, pgStage)
                clonedImageID = _gdPictureImaging(_ThreadId).CreateClonedGdPictureImage(gpImage)

                ' Adaptive (Sauvola) binarization applies when enabled or when mono output is
                ' required, and the sensitivity setting is a percentage, so 35 becomes 0.35.
                ' Otherwise the page becomes 8-bit grey, or 1-bit when color is off, and color
                ' pages stay unchanged.
                If ModuleStartUp.DocTypePropsArray(_ThreadId).enhanceProps.PerformAdaptiveBinarization = True Or ModuleStartUp.DocTypePropsArray(_ThreadId).PDFSaveIsMono = True Then
                    _gdPictureImaging(_ThreadId).ConvertTo1BppSauvola(clonedImageID, ModuleStartUp.DocTypePropsArray(_ThreadId).enhanceProps.AdvSensitivity / 100, ModuleStartUp.DocTypePropsArray(_ThreadId).enhanceProps.AdvThreshold, ModuleStartUp.DocTypePropsArray(_ThreadId).enhanceProps.AdvSmoothKernel)
                Else
                    If _PDFGreyscale Then
                        _gdPictureImaging(_ThreadId).ConvertTo8BppGrayScale(clonedImageID)
                    ElseIf _PDFColor = False Then
                        _gdPictureImaging(_ThreadId).ConvertTo1BppAT(clonedImageID)
                    End If
                End If
                ' The first clone creates the multipage TIFF and must stay alive until the TIFF is
                ' finished, so its ID is kept and released at the end. Later clones are appended
                ' and released straight away.
                If pgStage = 1 Then
                    newPathID = _gdPictureImaging(_ThreadId).TiffCreateMultiPageFromGdPictureImage(clonedImageID)
                    firstPageID = clonedImageID
                Else
                    _gdPictureImaging(_ThreadId).TiffAppendPageFromGdPictureImage(newPathID, clonedImageID)
                    _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(clonedImageID)
                End If
            Next
            newPath = ModCCP.Temp_Path() & newPath

            Dim newPDFPath As String
            newPDFPath = ModCCP.Temp_Path() & Path.GetFileNameWithoutExtension(newPath) & ".pdf"
            ' The TIFF is saved with CCITT4 compression as "<ImageFile name>-mono.tif", and the
            ' PDF takes the same base name with a .pdf extension, both in the temp folder.
            _gdPictureImaging(_ThreadId).TiffSaveAsMultiPageFile(newPathID, newPath, PDFCompression)
            _gdPictureImaging(_ThreadId).TiffCloseMultiPageFile(newPathID)
            _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(gpImage)
            _gdPictureImaging(_ThreadId).PdfCreateFromMultipageTIFF(newPathID, newPDFPath, False, "ImageRamp", "LanmeRix LLC", "", "", "")
            _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(newPathID)
            _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(firstPageID)

            Indoc.MonoFile = newPath
            Indoc.MonoPDF = newPDFPath

        Catch ex As Exception

        End Try
        Return Nothing
    End Function

End Class
