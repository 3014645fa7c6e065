' Releases one processed document. ReleaseFile builds the destination path from the thread's
' folder and rename templates, filling in placeholders from barcode values, mined text, the page
' number, the workflow and the profile. It then sends the file to a cloud destination, or prepares
' the local folder and moves, copies, appends or sequences the file there. Along the way it may
' run PDF enhancements, export index data through ExportCSVXMLData, and make the file searchable
' with OCR, replacing infile with the OCR result. Every step reads the per-thread settings
' MiningProps(_ThreadId) and DocTypePropsArray(_ThreadId) and the shared IRSession flags.
' SavePDFtoMonoTIF separately turns the document image into a converted multi-page TIFF and a PDF
' made from it, and records both paths on the batch item.
Imports System.IO
Imports System.Threading
Imports GdPicture14

Partial Public Class clsWorkerThread


    ''' <summary>
    ''' Returns True when the document is released, uploaded or completed in the cloud, and False
    ''' when it is rejected or a cloud step fails. outDestPath is ByRef: the caller gets back the
    ''' final path, which can be renamed by sequencing.
    ''' </summary>
    Private Function ReleaseFile(ByRef inDoc As BatchItems, ByVal infile As String, ByRef outDestPath As String, ByVal strBarcodes As String, ByVal strTextmined As String, Optional ByVal pageNum As Integer = 1) As Boolean

        Dim mvarGUIID As String = inDoc.GUIID
        Dim NewName As String
        Dim tFolder As String
        Try


            Dim tmpStr As String = ""
            ' This logs the incoming value of outDestPath before it is cleared below.
            WriteThreadLog("   ReleaseFile:" & outDestPath, 3)

            ' Cleared first, so a rejection before the path is built hands the caller an empty
            ' string.
            outDestPath = ""
            Dim FileRenameString As String = MiningProps(_ThreadId).FileRenameString
            Dim FileExtension As String
            ' An empty infile defaults to ".pdf". Otherwise the extension is kept with its dot and
            ' its case, so "scan.TIF" gives ".TIF".
            If infile.Length > 0 Then FileExtension = Path.GetExtension(infile) Else FileExtension = ".pdf"
            ' tFolder becomes the file name, without extension, at the end of every destination
            ' path built below.
            tFolder = GetThreadFolderName(FileRenameString, strBarcodes, strTextmined, pageNum, inDoc.sourcefile)
            If MiningProps(_ThreadId).FolderString <> "" Then
                ' The folder template is expanded against the barcode and mined-text values. An
                ' empty result means nothing could fill it, and the document is rejected before
                ' any file is touched.
                tmpStr = GetThreadOutputString(MiningProps(_ThreadId).FolderString, strBarcodes, strTextmined, "|", False, "1")
                Dim tmpStr3 As String = ""
                If tmpStr = "" Then
                    RejectFile(inDoc, infile, tmpStr3, "No value found for folder naming string:" & MiningProps(_ThreadId).FolderString)
                    dbUpdateDocumentStatus(inDoc.GUIID, "Rejected", "", inDoc.PageCount)
                    Return False
                End If
                'Find any special string and replace with the profile and Workflow

                tmpStr = ReplaceSpecialCharacters(tmpStr, True)
                If (tmpStr.ToLower.Contains("%split")) Then
                    ' For example, with pageNum 3, "Batch_%split" becomes "Batch_3". %seq and
                    ' %page below give the same number.
                    tmpStr = Replace(tmpStr, "%split", pageNum.ToString)
                End If


                If (tmpStr.ToLower.Contains("%seq")) Then
                    tmpStr = Replace(tmpStr, "%seq", pageNum.ToString)
                End If


                'Global String for Page #
                If tmpStr.ToLower.Contains("%page") Then
                    ' Both the lower-case and the capitalised spellings are substituted, one after
                    ' the other.
                    tmpStr = Replace(tmpStr, "%page", pageNum.ToString)
                    tmpStr = Replace(tmpStr, "%Page", pageNum.ToString)
                End If
                'Replace Workflow and Profile String
                If tmpStr.ToLower.Contains("%workflow") Then
                    tmpStr = Replace(tmpStr, "%workflow", MiningProps(_ThreadId).WorkflowName)
                    tmpStr = Replace(tmpStr, "%Workflow", MiningProps(_ThreadId).WorkflowName)
                End If

                If tmpStr.ToLower.Contains("%profile") Then
                    tmpStr = Replace(tmpStr, "%profile", MiningProps(_ThreadId).DocumentType)
                    tmpStr = Replace(tmpStr, "%Profile", MiningProps(_ThreadId).DocumentType)
                End If

                'manage if we have a special folder naming allocation from QR

                Dim myFolname As String

                If tmpStr.ToLower.Contains("%qrfolder") Then
                    ' The first barcode value is read as a full path, and only its directory part
                    ' is kept. For example, "C:\Cases\101\item.pdf" gives "C:\Cases\101".
                    myFolname = GetDataKey(strBarcodes, 0, "|")

                    myFolname = Path.GetDirectoryName(myFolname)
                    ' Unlike the normal branch further down, a missing QR-derived folder is not
                    ' created. The document is rejected instead, and outDestPath is still empty.
                    If Not Directory.Exists(myFolname) Then
                        dbUpdateDocumentStatus(mvarGUIID, "Rejected", "The Destination directory does not exist.", 0)
                        Return False
                    End If

                    ' String.Replace matches exactly, so only the lower-case %qrfolder spelling is
                    ' substituted here.
                    tmpStr = tmpStr.Replace("%qrfolder", myFolname)
                    If tmpStr.ToLower.Contains("%barpath") Then
                        tmpStr = tmpStr.Replace("%barpath", GetDataKey(strBarcodes, 0, "|"))
                        ' The QR and %barpath paths are used exactly as expanded.
                        ' DestinationFolder is not prepended to them.
                        outDestPath = tmpStr & "\" & tFolder & FileExtension
                    Else
                        outDestPath = tmpStr & "\" & tFolder & FileExtension
                    End If

                ElseIf tmpStr.ToLower.Contains("%barpath") Then
                    tmpStr = tmpStr.Replace("%barpath", GetDataKey(strBarcodes, 0, "|"))
                    outDestPath = tmpStr & "\" & tFolder & FileExtension

                Else
                    ' Only this plain-template branch places the expanded folder under
                    ' DestinationFolder. A destination containing "cloudservice:" in any case
                    ' keeps a relative path.
                    outDestPath = tmpStr & "\" & tFolder & FileExtension
                    If Not MiningProps(_ThreadId).DestinationFolder.ToLower.Contains("cloudservice:") Then
                        outDestPath = MiningProps(_ThreadId).DestinationFolder & "\" & outDestPath
                    End If
                End If

            Else
                ' With no folder template, the file goes straight into DestinationFolder. For
                ' example, "D:\Out" with tFolder "Inv42" and ".pdf" gives "D:\Out\Inv42.pdf".
                outDestPath = tFolder & FileExtension

                If Not MiningProps(_ThreadId).DestinationFolder.ToLower.Contains("cloudservice:") Then outDestPath = MiningProps(_ThreadId).DestinationFolder & "\" & outDestPath
            End If
            '--------Manage if this file needs to go to DocsInTheCloud----------'

            If MiningProps(_ThreadId).DestinationFolder.StartsWith("CloudService:") Then
                ' The cloud test just above uses a case-sensitive StartsWith, while the prefix
                ' tests before it lower-case the value.
                NotifyProgress("Saving file " & Path.GetFileName(outDestPath) & " to " & MiningProps(_ThreadId).DestinationFolder)
                ' On success, the document is marked Completed and the function returns.
                ' Enhancement, export, OCR and the local move below are all skipped on this path.
                If CreateCloudDirectory(MiningProps(_ThreadId).DestinationFolder, tmpStr, infile, outDestPath) Then
                    inDoc.LastSteps &= "Released,"
                    dbUpdateDocumentStatus(inDoc.GUIID, "Completed", "", inDoc.PageCount)
                    Return True
                Else
                    NotifyError("    failed creating cloud folder To the cloud")


                    Return False
                End If
            Else
                ' If the folder cannot be created, a rejection and an exception are recorded, but
                ' execution carries on. The later copy or move then fails into the outer Catch.
                If Not Directory.Exists(Path.GetDirectoryName(outDestPath)) Then
                    Try
                        Directory.CreateDirectory(Path.GetDirectoryName(outDestPath))
                    Catch ex As Exception
                        mvarExceptionCount += 1
                        dbUpdateDocumentStatus(mvarGUIID, "Rejected", "Problem creating destination directory " & outDestPath, 0)
                        DBAddException(mvarGUIID, "CreateDirectory", "CreateDirectory", "Problem creating destination director " & outDestPath)


                    End Try
                End If

            End If


            ' When cloud upload is enabled, the source file is uploaded and the function returns
            ' at once. No local release and no Completed status update happen on this path.
            If MiningProps(_ThreadId).SaveToDITClouds = True Then
                NewName = Path.GetFileName(infile)
                If AICloud.AICloudAPI.SaveFileOnServer(infile) = True Then
                    NotifyStatus("    Document(s) saved To DocsInTheCloud As " & NewName)
                    Return True
                Else
                    NotifyError("    Document failed uploading To the cloud")
                    dbUpdateDocumentStatus(mvarGUIID, "Upload", NewName & " failed To upload", 0)
                    Return False
                End If

            End If
            ' A file found in use gets one more check after 500 ms. If it is free then, it is only
            ' moved. The enhancement, export, OCR and Completed steps in the Else branch do not
            ' run, yet the function still returns True.
            If ThreadFileInUse(infile) Then
                Thread.Sleep(500)
                If ThreadFileInUse(infile) Then
                    mvarExceptionCount += 1
                    DBAddException(mvarGUIID, "FileInUse", "Open File", "File Is In use by another process")
                    dbUpdateDocumentStatus(mvarGUIID, "Rejected", "File Is In use by another process", 0)
                    Return False
                Else

                    MoveFile(infile, outDestPath)
                End If


            Else
                ' When the destination already exists, sequencing picks a new name. Otherwise,
                ' unless the file is to be appended, the old file is deleted, but only when
                ' neither folder processing nor watching is active.
                If File.Exists(outDestPath) Then

                    If DocTypePropsArray(_ThreadId).SequenceFileName Then
                        outDestPath = GetSequFileName(outDestPath)
                    ElseIf DocTypePropsArray(_ThreadId).AppendToExisting = False Then

                        If IRSession.ProcessFolder = False And IRSession.watchDITC = False Then File.Delete(outDestPath)

                    End If


                End If

                '------------Perform any PDF Enhancements--------------'

                If DocTypePropsArray(_ThreadId).enhanceProps.AutoRotate Or DocTypePropsArray(_ThreadId).enhanceProps.RemoveBlankPages Or MiningProps(_ThreadId).SearchablePDF Or DocTypePropsArray(_ThreadId).StampBarcodes Then
                    ' Any one of these four flags triggers the enhancement call, which works on
                    ' infile before OCR and release.
                    inDoc.LastSteps &= "PDFEnhance,"
                    PerformPDFEnhancements(inDoc, infile, DocTypePropsArray(_ThreadId).enhanceProps.AutoRotate, DocTypePropsArray(_ThreadId).enhanceProps.RemoveBlankPages, DocTypePropsArray(_ThreadId).enhanceProps.BlankRatio)
                End If

                If MiningProps(_ThreadId).SaveCSV Or IndexProps.SaveToCSV Or MiningProps(_ThreadId).SaveXML Then
                    ' Index data is written against outDestPath, so per-file CSV and XML outputs
                    ' land beside the released document.
                    ExportCSVXMLData(strTextmined, strBarcodes, outDestPath)
                End If

                Thread.Sleep(500)
                '----------------------Perform OCR Operation--------------------' 
                If MiningProps(_ThreadId).SearchablePDF = True Then
                    WriteThreadLog("   ReleaseFile:OCRING " & infile, 3)
                    ' The per-thread PDF object is disposed and recreated, so each OCR run starts
                    ' from a fresh instance loaded from infile.
                    If threadGDPDF(_ThreadId) IsNot Nothing Then threadGDPDF(_ThreadId).Dispose()
                    threadGDPDF(_ThreadId) = New GdPicturePDF
                    threadGDPDF(_ThreadId).LoadFromFile(infile, True)
                    Try
                        Dim OCRErrors As String = ""
                        Dim OCRPath As String = Temp_Path() & inDoc.GUIID.ToString() & "OCR.pdf"

                        NotifyProgress("OCRing")

                        ' The OCR events are wired to this thread's progress handlers before the
                        ' pages are processed.
                        AddHandler threadGDPDF(_ThreadId).OcrPagesProgress, AddressOf OcrPagesProgress
                        AddHandler threadGDPDF(_ThreadId).BeforePageOcr, AddressOf BeforePageOcr
                        AddHandler threadGDPDF(_ThreadId).OcrPagesDone, AddressOf OcrPagesDone
                        ' On success, the OCR result is saved to a temp file named after the
                        ' document GUID, and infile is switched to it, so every release step below
                        ' sends the searchable copy. On failure, the errors are logged and the
                        ' original infile is released.
                        If GDTessOCRPages(threadGDPDF(_ThreadId), OCRErrors) = True Then
                            If Not Directory.Exists(Path.GetDirectoryName(outDestPath)) Then Directory.CreateDirectory(Path.GetDirectoryName(outDestPath))


                            threadGDPDF(_ThreadId).SaveToFile(OCRPath)
                            WriteThreadLog("   ReleaseFile: OCRSaved as " & OCRPath, 3)
                            _gdPictureOcr(_ThreadId).ReleaseOCRResults()
                            infile = OCRPath

                        Else
                            DBAddException(inDoc.GUIID, "OCRPDF", "OCRAllPages", OCRErrors)
                        End If
                    Finally
                        ' The document is closed whether OCR succeeded, failed or threw.
                        threadGDPDF(_ThreadId).CloseDocument()
                    End Try

                End If
                '---------------------Release New File------------------------------------------------------------'

                If File.Exists(infile) = False Then
                    ' A missing source is only recorded here. The following copy or move then
                    ' throws into the outer Catch, which rejects the document.
                    DBAddException(inDoc.GUIID, "Created File", "Does not exist", "Source file does not exist")


                End If
                ' Append mode merges into an existing destination and deletes infile. With no
                ' existing file, infile is moved there and the original source file is deleted.
                If DocTypePropsArray(_ThreadId).AppendToExisting Then

                    If File.Exists(outDestPath) Then
                        AppendFile(infile, outDestPath)

                        NotifyStatus("   Merged into <DestPath>\" & Path.GetFileName(outDestPath))
                        File.Delete(infile)

                    Else
                        MoveFile(infile, outDestPath)
                        If MiningProps(_ThreadId).FolderString.ToLower.Contains("barpath") Then
                            NotifyStatus("   Saved as: " & outDestPath & " (FreeMem:" & getAvailableRAM() & ")")
                        Else
                            NotifyStatus("   Saved as <DestPath>\" & Path.GetFileName(outDestPath) & " (FreeMem:" & getAvailableRAM() & ")")
                        End If


                        If File.Exists(inDoc.sourcefile) Then
                            WriteThreadLog("DeletingSourceFile", 3)
                            File.Delete(inDoc.sourcefile)
                        End If
                    End If
                ElseIf DocTypePropsArray(_ThreadId).SequenceFileName Then

                    ' The sequenced name is worked out again at this point. When watching or
                    ' folder processing, a copy is made and infile stays in place.
                    outDestPath = GetSequFileName(outDestPath)
                    If IRSession.watchDITC Or IRSession.ProcessFolder Then
                        If File.Exists(outDestPath) Then
                            File.Delete(outDestPath)
                        End If
                        File.Copy(infile, outDestPath)
                    Else
                        MoveFile(infile, outDestPath)
                        NotifyStatus("   Sequenced into <DestPath>\" & Path.GetFileName(outDestPath))
                        ' A split document's source is deleted only when its last page is
                        ' released. For example, with a 3-page document, the delete happens on
                        ' pageNum 3.
                        If File.Exists(inDoc.sourcefile) And pageNum = inDoc.PageCount Then
                            WriteThreadLog("DeletingSourceFile", 3)
                            File.Delete(inDoc.sourcefile)
                        End If

                    End If

                    NotifyStatus("   Saved Document as " & Path.GetFileName(outDestPath))
                Else

                    ' Default mode overwrites: any existing output and its .jpg sibling are
                    ' removed first. infile is copied, not moved, so it remains afterwards.
                    If File.Exists(outDestPath) Then File.Delete(outDestPath)
                    If File.Exists(Path.ChangeExtension(outDestPath, ".jpg")) Then File.Delete(Path.ChangeExtension(outDestPath, ".jpg"))
                    If DocTypePropsArray(_ThreadId).SavetoJPG Then

                        ' With JPG output, the file at infile plus ".jpg" (for example
                        ' "a.pdf.jpg") is copied to the destination with its extension changed to
                        ' ".jpg".
                        File.Copy(infile & ".jpg", Path.ChangeExtension(outDestPath, ".jpg"))
                    Else

                        File.Copy(infile, outDestPath)
                    End If


                    If MiningProps(_ThreadId).FolderString.ToLower.Contains("barpath") Then
                        NotifyStatus("   Saved as: " & tmpStr & "\" & Path.GetFileName(outDestPath) & " (FreeMem:" & getAvailableRAM() & ", Page: " & pageNum.ToString() & ")")

                    Else
                        If DocTypePropsArray(_ThreadId).SavetoJPG Then
                            NotifyStatus("   Saved as: <DestPath>\" & tmpStr & "\" & Path.GetFileNameWithoutExtension(outDestPath) & " (FreeMem:" & getAvailableRAM() & ", Page: " & pageNum.ToString() & ")")

                        Else
                            NotifyStatus("   Saved as: <DestPath>\" & tmpStr & "\" & Path.GetFileName(outDestPath) & " (FreeMem:" & getAvailableRAM() & ", Page: " & pageNum.ToString() & ")")

                        End If
                    End If


                End If
                ' Mail is sent when the emailFile setting is on or IRSession is watching, with the
                ' released path as the attachment argument and inDoc.EmailTo as the recipient.
                If MiningProps(_ThreadId).emailFile Or IRSession.watchDITC Then
                    Dim messageBody As String = "<BR></BR>"
                    messageBody &= "Congratulations, your document " & Path.GetFileName(outDestPath) & ", captured using MobileBot Capture, has been processed by the DocsInTheCloudS Services."
                    messageBody &= " We have performed the workflow tasks you requested using the profile:  " & MiningProps(_ThreadId).DocumentType & "."
                    messageBody &= "<BR></BR>The attached PDF file describes the MobileBot application and administration console, which brings cloud services to your iOS or Android mobile devices."
                    SendgridMail(outDestPath, True, inDoc.EmailTo, "Your DocsInTheClouds File Is Processed", messageBody, "info@cloudservice.example", "info@vendor.example")
                End If
                ' The step marker appended to LastSteps is chosen here. Split files get the same
                ' "PDFEnhance," marker as enhanced files.
                If MiningProps(_ThreadId).SplitFiles = True Then
                    inDoc.LastSteps &= "PDFEnhance,"
                ElseIf DocTypePropsArray(_ThreadId).BookmarkSplits Then
                    inDoc.LastSteps &= "Bookmarked,"
                Else
                    inDoc.LastSteps &= "Released,"
                End If


                ' Completed is only reached through this Else branch. The in-use retry branch
                ' above moves the file without updating the status.
                dbUpdateDocumentStatus(inDoc.GUIID, "Completed", "", inDoc.PageCount)


            End If
            Return True


        Catch ex As Exception
            ' Any exception not handled above rejects the document, with the exception message as
            ' the reason.
            mvarExceptionCount += 1
            dbUpdateDocumentStatus(mvarGUIID, "Rejected", ex.Message, 0)
            DBAddException(mvarGUIID, "CreateDirectory", "CreateDirectory", "Problem creating destination directory.")
            Return False
        End Try

    End Function

    Private Sub ExportBatch2CSVXML(ByVal inBatchID As String)

    End Sub
    ''' <summary>
    ''' Writes one index record per call. CSV lines are pipe-separated: the released file name, then
    ''' the mined text, then the barcode string, which is appended with no separator added.
    ''' </summary>
    Private Sub ExportCSVXMLData(ByVal inTextMined As String, ByVal inBarcodes As String, ByVal outpath As String)

        Try


            Dim strWriteText As StreamWriter
            Dim strFields As String = "FilePath|"
            Dim strVals As String = "Zone1|Zone2|zone3"
            Dim fldCount As Integer = 0
            Dim xmlLine As String
            Dim valnames() As String = inTextMined.Split("|")
            Dim fldnames() As String = strVals.Split("|")
            fldCount = valnames.Length
            ' The header takes five field names from Fields(1) to Fields(5), falling back to
            ' "ZoneN" for empty names. Without settings, it is
            ' "FilePath|Zone1|Zone2|Zone3|Zone4|Zone5|".
            For i = 1 To 5
                If IsNothing(MiningProps(_ThreadId)) Then
                    strFields &= "Zone" & i.ToString & "|"
                Else
                    If MiningProps(_ThreadId).Fields(i).Name <> "" Then
                        strFields &= MiningProps(_ThreadId).Fields(i).Name & "|"
                    Else
                        strFields &= "Zone" & i.ToString & "|"

                    End If
                End If

            Next

            If IndexProps.SaveToCSV Or MiningProps(_ThreadId).SaveCSV Then
                Dim CSVPath As String
                ' SaveCSVFrequency 0 writes one CSV per released file. A value of 1 writes one
                ' date-stamped file per batch number, and any other value writes one file per day.
                If DocTypePropsArray(_ThreadId).SaveCSVFrequency = 0 Then
                    CSVPath = Path.GetDirectoryName(outpath) & "\" & Path.GetFileNameWithoutExtension(outpath) & ".csv"
                ElseIf (DocTypePropsArray(_ThreadId).SaveCSVFrequency = 1) Then
                    CSVPath = Path.GetDirectoryName(outpath) & "\" & Now.Date.ToString("yyyy-MM-dd") & "(Batch" & IRSession.BatchCount.ToString & ").csv"
                Else
                    CSVPath = Path.GetDirectoryName(outpath) & "\" & Now.Date.ToString("yyyy-MM-dd") & ".csv"
                End If



                If File.Exists(CSVPath) Then
                    strWriteText = File.AppendText(CSVPath)
                Else
                    strWriteText = File.CreateText(CSVPath)
                End If
                inTextMined = Path.GetFileName(outpath) & "|" & inTextMined
                If inBarcodes <> "" Then inTextMined &= inBarcodes
                ' The header is written only into an empty file, so a shared daily or batch file
                ' gets it once. RemoveCSVHeader turns it off completely.
                If Not DocTypePropsArray(_ThreadId).RemoveCSVHeader And strWriteText.BaseStream.Length = 0 Then
                    strWriteText.WriteLine(strFields)
                End If

                ' Single quotes in the record are written as double quotes.
                strWriteText.WriteLine(Replace(inTextMined, "'", Chr(34)))
                strWriteText.Close()
                If DocTypePropsArray(_ThreadId).SaveCSVFrequency = 0 Then
                    NotifyStatus("   Saved CSV File " & Path.GetFileName(CSVPath))
                Else

                    NotifyStatus("   Appended CSV File " & Path.GetFileName(CSVPath))
                End If

            End If

            If IndexProps.SaveTOXML Or MiningProps(_ThreadId).SaveXML Then
                Dim XMLPath As String = ""
                If DocTypePropsArray(_ThreadId).SaveCSVFrequency = 0 Then
                    XMLPath = Path.GetDirectoryName(outpath) & "\" & Path.GetFileNameWithoutExtension(outpath) & ".xml"
                ElseIf (DocTypePropsArray(_ThreadId).SaveCSVFrequency = 1) Then
                    XMLPath = Path.GetDirectoryName(outpath) & "\" & Now.Date.ToString("yyyy-MM-dd") & "(Batch" & IRSession.BatchCount.ToString & ").xml"
                Else
                    XMLPath = Path.GetDirectoryName(outpath) & "\" & Now.Date.ToString("yyyy-MM-dd") & ".xml"
                End If


                Dim priorXML As String = ""
                ' For shared files, the existing XML is read back with its closing tag removed and
                ' rewritten ahead of the new entries, and the closing tag is added again at the
                ' end. Per-file XML always starts fresh.
                If DocTypePropsArray(_ThreadId).SaveCSVFrequency <> 0 AndAlso File.Exists(XMLPath) Then
                    priorXML = File.ReadAllText(XMLPath).Replace("</Index>", "").TrimEnd()
                End If

                Using xmlWriteText As StreamWriter = File.CreateText(XMLPath)
                If priorXML = "" Then
                    xmlWriteText.WriteLine("<?xml version=""1.0"" ?>")
                    xmlWriteText.WriteLine("<Index>")
                Else
                    xmlWriteText.WriteLine(priorXML)
                End If
                Dim Cnt As Integer = 0
                ' The number of entries is the smaller of the mined value count and the three
                ' fixed names. For example, mined text "a|b" gives index1 "Zone1" = "a" and index2
                ' "Zone2" = "b".
                For i As Integer = 0 To Math.Min(fldCount, fldnames.Length) - 1
                    xmlLine = "<index" & (Cnt + 1)
                    If Not IsNothing(fldnames(i)) Then
                        If fldnames(i).ToLower = "filepath" Then valnames(i) = outpath
                        ' SecurityElement.Escape turns characters such as <, & and quotes into XML
                        ' entities in both the name and the value.
                        xmlLine &= " name=" & Chr(34) & System.Security.SecurityElement.Escape(fldnames(i)) & Chr(34) & ">" & System.Security.SecurityElement.Escape(valnames(i))
                        xmlLine &= "</index" & (Cnt + 1) & ">"
                        xmlWriteText.WriteLine(xmlLine)
                        Cnt = Cnt + 1

                    End If

                Next
                xmlWriteText.WriteLine("</Index>")
                xmlWriteText.Close()
                End Using
            End If
        Catch ex As Exception
            NotifyError("    Index data export failed: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    '''  If using odtoxtmono mull options create a TIF file with mono pages and save as PDF Mono file
    ''' </summary>
    Private Function SavePDFtoMonoTIF(ByRef Indoc As BatchItems, ByVal infile As String)

        ' Builds the TIFF from Indoc.ImageFile, page by page, then a PDF from that TIFF. Both go
        ' to the temp folder with a "-mono" suffix on the source file name.
        Try
            Dim newImage As Integer
            Dim tifimage As Integer
            Dim MonoTIF As String = Path.GetFileNameWithoutExtension(Indoc.ImageFile)
            Dim MonoPDF As String


            Dim compression As TiffCompression
            WriteThreadLog("SavePDFtoMonoTIF: Color:" & _PDFColor.ToString & " grey:" & _PDFGreyscale.ToString & " mono:" & _PDFGreyscale.ToString, 2)
            ' CCITT Group 4 compression is fixed for the saved TIFF, whatever conversion each page
            ' received.
            compression = TiffCompression.TiffCompressionCCITT4
            MonoTIF &= "-mono.tif"


            newImage = _gdPictureImaging(_ThreadId).CreateGdPictureImageFromFile(Indoc.ImageFile)
            Dim srcPage, firstPage As Integer
            For i = 1 To _gdPictureImaging(_ThreadId).GetPageCount(newImage)
                _gdPictureImaging(_ThreadId).SelectPage(newImage, i)
                srcPage = _gdPictureImaging(_ThreadId).CreateClonedGdPictureImage(newImage)

                ' Adaptive binarisation or mono saving uses Sauvola, with sensitivity given as a
                ' percentage, so 35 becomes 0.35. Otherwise greyscale gives 8-bit grey, non-colour
                ' gives 1-bit, and colour pages stay unchanged.
                If DocTypePropsArray(_ThreadId).enhanceProps.PerformAdaptiveBinarization Or DocTypePropsArray(_ThreadId).PDFSaveIsMono Then
                    _gdPictureImaging(_ThreadId).ConvertTo1BppSauvola(srcPage, DocTypePropsArray(_ThreadId).enhanceProps.AdvSensitivity / 100, DocTypePropsArray(_ThreadId).enhanceProps.AdvThreshold, DocTypePropsArray(_ThreadId).enhanceProps.AdvSmoothKernel)
                ElseIf _PDFGreyscale Then
                    _gdPictureImaging(_ThreadId).ConvertTo8BppGrayScale(srcPage)

                ElseIf Not _PDFColor Then
                    _gdPictureImaging(_ThreadId).ConvertTo1BppAT(srcPage)
                End If

                ' The first page's clone starts the multi-page TIFF and is kept until the end.
                ' Each later clone is appended and then released at once.
                If i = 1 Then
                    tifimage = _gdPictureImaging(_ThreadId).TiffCreateMultiPageFromGdPictureImage(srcPage)
                    firstPage = srcPage
                Else
                    _gdPictureImaging(_ThreadId).TiffAppendPageFromGdPictureImage(tifimage, srcPage)
                    _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(srcPage)
                End If


            Next
            'save

            MonoTIF = Temp_Path() & MonoTIF
            ' The PDF name follows the TIFF name. For example, "scan-mono.tif" gives
            ' "scan-mono.pdf" in the same temp folder.
            MonoPDF = Temp_Path() & Path.GetFileNameWithoutExtension(MonoTIF) & ".pdf"
            ' The TIFF is saved and closed, and the source image is released, before the PDF is
            ' created from the same TIFF handle.
            _gdPictureImaging(_ThreadId).TiffSaveAsMultiPageFile(tifimage, MonoTIF, compression)

            _gdPictureImaging(_ThreadId).TiffCloseMultiPageFile(tifimage)
            _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(newImage)
            _gdPictureImaging(_ThreadId).PdfCreateFromMultipageTIFF(tifimage, MonoPDF, False, "ImageRamp", "Sample Imaging Co", "", "", "")

            _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(tifimage)
            _gdPictureImaging(_ThreadId).ReleaseGdPictureImage(firstPage)

            ' Both temp paths are stored on the batch item for later steps to use.
            Indoc.MonoFile = MonoTIF
            Indoc.MonoPDF = MonoPDF

        Catch ex As Exception

        End Try

    End Function


End Class
