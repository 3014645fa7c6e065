' Exports per-document index and text-mining values to CSV and XML files, validates values typed
' into the indexing panel, and OCRs rectangular zones of the current page image. The export
' routines build a pipe- or comma-joined data line and a list of numbered `<indexN name="...">`
' elements from parallel name and value lists, and take output file names from the destination
' path. OCRRegion parses a zone string through GetZoneLocations, clips that area from the rendered
' page, runs one or both OCR engines according to OCRSettings.OCRMode, and keeps the text with the
' higher confidence, tinting an overview region through GetTargetColor. ValidData walks
' PanelIndexFile's controls in collection order, pairing each tagged control with the next entry
' of EditableControlTypes and EditableRegexValues, and hands pattern checks to IsValidExpression.
' The remaining handlers drive the indexing viewer's zoom, pan, rotate and area-selection modes
' and the index target settings.
#Region "Imports"

Imports System.ComponentModel
Imports System.Data
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports DevComponents.DotNetBar
Imports System.Xml
Imports System.Xml.Serialization
Imports GdPicture14
Imports System.Globalization
Imports System.Text.Encoding
Imports DevComponents.DotNetBar.Controls

Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports RestSharp

Imports SolreDor.EldaDorLib
Imports SolreDor.LanguageHelper
Imports System.Windows

Imports QlmLicenseLib


#End Region

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


#If Not Net5 Then

    ''' <summary>
    ''' Writes one record for a document: a CSV line if either CSV flag is set, then an XML block if
    ''' either XML flag is set. inTextMined holds pipe-separated zone values. The file name follows
    ''' DocTypeProps.SaveCSVFrequency: 0 reuses outpath's name (C:\out\inv1.tif gives
    ''' C:\out\inv1.csv), 1 uses the date plus the batch count, and any other value uses the date
    ''' alone. Errors are logged and shown as a warning, not rethrown.
    ''' </summary>
    Private Sub ExportCSVXMLData(ByVal inTextMined As String, ByVal inBarcodes As String, ByVal outpath As String)
        Try

            Dim filewriter As StreamWriter
            Dim CSVHeaderString As String = "FilePath|"                 'Stores CSV header  
            Dim CSVDefString As String = "Zone1|Zone2|zone3"             'Stores CSv Dataline
            Dim strLine As String      'Stores data line
            Dim strFileSuffix As String = ""
            Dim XMLString As String    'Stores XML data line
            Dim lngindex As Integer    'Stores index line number
            Dim NumElements As Integer
            Dim SplitRecord() As String 'Specifies the numbers of elements (zones)
            Dim SplitHeaders() As String 'Spilt the column names


            ' Split before the file name is prepended further down, so the XML loop pairs the zone
            ' values alone with the fixed header names.
            SplitRecord = inTextMined.Split(CChar("|"))
            ' XML element names come from the fixed CSVDefString, not from MiningProps.Fields, so
            ' the XML block gets at most three elements, named Zone1, Zone2 and zone3.
            SplitHeaders = CSVDefString.Split(CChar("|"))
            NumElements = SplitRecord.Length


            ' Fields are read at indexes 1 to 5, so the header always has FilePath plus five
            ' columns and ends with a pipe; an unnamed Fields(2) gives "Zone2|".
            For x As Integer = 1 To 5
                If MiningProps.Fields(x).Name <> "" Then
                    CSVHeaderString += MiningProps.Fields(x).Name + "|"
                Else
                    CSVHeaderString += "Zone" + x.ToString + "|"
                End If
            Next

            Dim outFilename As String
            If IndexProps.SaveToCSV = True Or MiningProps.SaveCSV = True Then
                If DocTypeProps.SaveCSVFrequency = 0 Then
                    outFilename = Path.GetDirectoryName(outpath) + "\" + Path.GetFileNameWithoutExtension(outpath) + ".csv"
                ElseIf DocTypeProps.SaveCSVFrequency = 1 Then '-batch
                    ' Batch mode names the file after the date and IRSession.BatchCount, so a
                    ' count of 3 gives "<yyyy-MM-dd>(QCBatch3).csv" and every document in that
                    ' batch appends to it.
                    outFilename = Path.GetDirectoryName(outpath) + "\" + Now.Date.ToString("yyyy-MM-dd") & "(QCBatch" + IRSession.BatchCount.ToString + ").csv"
                Else
                    outFilename = Path.GetDirectoryName(outpath) + "\" + Now.Date.ToString("yyyy-MM-dd") & ".csv"
                End If

                ' An existing file is appended to in every frequency mode, so exporting the same
                ' outpath twice in per-file mode adds a second line.
                If File.Exists(outFilename) Then
                    filewriter = File.AppendText(outFilename)
                Else
                    filewriter = File.CreateText(outFilename)
                End If

                ' The CSV line begins with outpath's file name. Barcodes are appended with no
                ' separator added here, so any column break must already be inside inBarcodes.
                inTextMined = Path.GetFileName(outpath) + "|" + inTextMined
                If inBarcodes <> "" Then
                    inTextMined += inBarcodes
                End If

                ' Unless RemoveCSVHeader is set, the header is written only while the file is
                ' still empty.
                If DocTypeProps.RemoveCSVHeader = False AndAlso filewriter.BaseStream.Length = 0 Then
                    filewriter.WriteLine(CSVHeaderString)
                End If

                ' Single quotes in the values are written as double quotes.
                filewriter.WriteLine(Replace(inTextMined, "'", Chr(34)))
                filewriter.Close()
                ' The message depends only on the frequency mode, not on whether the file already
                ' existed.
                If DocTypeProps.SaveCSVFrequency = 0 Then
                    popupNotification("   Saved CSV File " + Path.GetFileName(outFilename))
                Else
                    popupNotification("   Appended CSV File " + Path.GetFileName(outFilename))
                End If


            End If
            ' XML names mirror the CSV rules, but the batch name uses "(Batch" rather than
            ' "(QCBatch", so batch CSV and XML files do not share a base name.
            If IndexProps.SaveTOXML = True Or MiningProps.SaveXML = True Then
                Dim outXmlFile As String = ""
                If DocTypeProps.SaveCSVFrequency = 0 Then
                    outXmlFile = Path.GetDirectoryName(outpath) + "\" + Path.GetFileNameWithoutExtension(outpath) + ".xml"
                ElseIf DocTypeProps.SaveCSVFrequency = 1 Then '-batch
                    outXmlFile = Path.GetDirectoryName(outpath) + "\" + Now.Date.ToString("yyyy-MM-dd") & "(Batch" + IRSession.BatchCount.ToString + ").xml"
                Else
                    outXmlFile = Path.GetDirectoryName(outpath) + "\" + Now.Date.ToString("yyyy-MM-dd") & ".xml"
                End If


                ' In batch or daily mode an existing file's records are kept: the new ones go
                ' before its closing tag, so the file keeps one root.
                Dim priorXML As String = ""
                If DocTypeProps.SaveCSVFrequency <> 0 AndAlso File.Exists(outXmlFile) Then
                    ' Every "</Index>" in the old text is removed and the file is then rebuilt
                    ' with CreateText. Per-file mode (0) never reads the old file and simply
                    ' overwrites it.
                    priorXML = File.ReadAllText(outXmlFile).Replace("</Index>", "").TrimEnd()
                End If
                Using filewriter1 As StreamWriter = File.CreateText(outXmlFile)
                If priorXML = "" Then
                    filewriter1.WriteLine("<?xml version=""1.0"" ?>")
                    filewriter1.WriteLine("<Index>")
                Else
                    filewriter1.WriteLine(priorXML)
                End If

                lngindex = 0
                Dim strKeyData As String

                ' Bounded by the shorter list: "a|b" yields two elements, and "a|b|c|d" yields
                ' three, because there are only three header names.
                For lineindex As Integer = 0 To Math.Min(NumElements, SplitHeaders.Length) - 1

                    ' The element number comes from lngindex, which advances only when an element
                    ' is written, so numbering stays consecutive.
                    strKeyData = "<index" & lngindex + 1

                    If IsNothing(SplitHeaders(lineindex)) = False Then 'if the line matches an index fields push it
                        If SplitHeaders(lineindex).ToLower = "filepath" Then ' check if the filepath is being index
                            SplitRecord(lineindex) = outpath
                        End If
                        ' The value is escaped with SecurityElement.Escape, so characters such as
                        ' <, > and & in OCR text cannot break the element.
                        strKeyData = strKeyData + " name=" & Chr(34) & SplitHeaders(lineindex) & Chr(34) & ">" & System.Security.SecurityElement.Escape(SplitRecord(lineindex))
                        strKeyData = strKeyData + "</index" & lngindex + 1 & ">"

                        filewriter1.WriteLine(strKeyData)
                        lngindex = lngindex + 1
                    End If

                Next
                filewriter1.WriteLine("</Index>")
                filewriter1.Close()
                End Using
            End If

        Catch ex As Exception
            WriteLog("    CSV/XML export failed: " & ex.Message, 1)
            popupWarning("CSV/XML export failed: " + ex.Message)

        End Try

    End Sub

#End If


    ''' <summary>
    ''' Writes a single-record CSV and XML beside destFilePath, creating its folder first. Both
    ''' files are recreated on each call, never appended to. Names and values are read at indexes 1
    ''' to 4 only, so both arrays need at least five entries, and entry 0 is ignored.
    ''' </summary>
    Private Sub SaveXMLCSV(ByVal InProps As MiningDef, ByVal destFilePath As String, ByVal strxmlname() As String, ByVal strXMLValue() As String)


        Try
            Dim filewriter As StreamWriter
            Dim filewriter1 As StreamWriter
            Dim KeyData As String
            Dim XMLPathString As String = ""
            Dim strline As String = ""
            Dim CSVString As String = ""
            Dim strKeyData As String
            Dim strHeader As String = ""
            Dim XMLCounter As Integer = 0
            Dim NumbersOfMiningZones As Integer = 4
            Dim zoneindex As Integer


            'Create image destination path
            Dim imagedestinationpath As String
            imagedestinationpath = Path.GetDirectoryName(destFilePath)
            If Directory.Exists(imagedestinationpath) = False Then
                Directory.CreateDirectory(imagedestinationpath)
            End If

            If MiningProps.SaveCSV = True Then

                ' Each value is wrapped in single quotes with embedded quotes doubled, and the
                ' line is then written with every ' turned into ". Values A and O'Neil become
                ' 'A','O''Neil', and then "A","O""Neil",. The line ends with a trailing comma, and
                ' so does the header.
                For lineindex As Integer = 1 To NumbersOfMiningZones

                    KeyData = strXMLValue(lineindex)
                    KeyData = Replace(KeyData, "'", "''")

                    strline = strline + "'" + KeyData + "'" + ","
                    If DocTypeProps.RemoveCSVHeader = False Then
                        strHeader = strHeader + strxmlname(lineindex) + ","
                    End If

                Next

                filewriter = File.CreateText(Path.GetDirectoryName(destFilePath) + "\" + Path.GetFileNameWithoutExtension(destFilePath) + ".csv")
                Using filewriter

                If DocTypeProps.RemoveCSVHeader = False Then
                    filewriter.WriteLine(strHeader)
                End If

                filewriter.WriteLine(Replace(strline, "'", Chr(34)))
                filewriter.Close()
                End Using

            End If

            If MiningProps.SaveXML = True Then

                ' The XML path is always destFilePath with its extension replaced by .xml.
                If MiningProps.FolderString = "" Then

                    XMLPathString = Path.GetDirectoryName(destFilePath) + "\" + Path.GetFileNameWithoutExtension(destFilePath) + ".xml"

                Else

                    XMLPathString = Path.GetDirectoryName(destFilePath) + "\" + Path.GetFileNameWithoutExtension(destFilePath) + ".xml"

                End If

                filewriter1 = File.CreateText(XMLPathString)
                Using filewriter1
                filewriter1.WriteLine("<?xml version=""1.0"" ?>")
                filewriter1.WriteLine("<Index>")

                For zoneindex = 1 To NumbersOfMiningZones

                    strKeyData = ("<index" & XMLCounter + 1)
                    ' Zones with no name are skipped without using up an element number. A zone
                    ' named filepath gets destFilePath as its value, and because arrays are
                    ' reference types this also changes the caller's strXMLValue.
                    If IsNothing(strxmlname(zoneindex)) = False Then 'if the line matches an index fields push it
                        If strxmlname(zoneindex).ToLower = "filepath" Then
                            strXMLValue(zoneindex) = destFilePath
                        End If
                        strKeyData = strKeyData + " name=" & Chr(34) & strxmlname(zoneindex) & Chr(34) & ">" & System.Security.SecurityElement.Escape(strXMLValue(zoneindex))
                        strKeyData = strKeyData + "</index" & XMLCounter + 1 & ">"

                        filewriter1.WriteLine(strKeyData)
                        XMLCounter = XMLCounter + 1
                    End If
                Next

                filewriter1.WriteLine("</Index>")
                filewriter1.Close()
                End Using


            End If

        Catch ex As Exception
            WriteLog("    CSV/XML save failed: " & ex.Message, 1)
            popupWarning("CSV/XML save failed: " + ex.Message)

        End Try

    End Sub


    ''' <summary>
    ''' Serves both clear buttons: it blanks the fields and then redisplays them with True so the
    ''' panel is rebuilt from its reset state.
    ''' </summary>
    Private Sub btnClearIndex_Click(sender As System.Object, e As System.EventArgs) Handles btnClearIndex.Click, btnClearSearch2.Click
        ClearIndexFields()
        'make sure it resets
        DisplayIndexFields(True)
    End Sub


    ''' <summary>
    ''' Blanks and whitens only the TextBox and ComboBox controls directly inside PanelIndexFile;
    ''' DateTimePickers keep their values. Any exception is swallowed.
    ''' </summary>
    Private Sub ClearIndexFields()
        Try
            For Each ctl As Control In PanelIndexFile.Controls
                If (TypeOf (ctl) Is TextBox) Or (TypeOf (ctl) Is ComboBox) Then
                    ctl.Text = ""
                    ctl.BackColor = Color.White
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Puts the indexing viewer into area-selection mode so the next drag picks a zone. The Tag of
    ''' the active text control, which ValidData reads as the field name, is shown in lblMouse as a
    ''' hint.
    ''' </summary>
    Private Sub PicOCR_Click(sender As System.Object, e As System.EventArgs) Handles btnOCRField.Click
        'need to change the state of the mouse
        GdViewerIndexing.MouseMode = ViewerMouseMode.MouseModeAreaSelection

        GdViewerIndexing.Cursor = Cursors.Cross
        If Not IsNothing(myTextControl) Then
            lblMouse.Text = CStr(myTextControl.Tag)
            lblMouse.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Fits the page to the viewer and hides the mouse-mode label.
    ''' </summary>
    Private Sub btnIndexingFitWidth_Click(sender As System.Object, e As System.EventArgs) Handles btnIndexingFitWidth.Click
        GdViewerIndexing.SetZoomFitViewer()
        lblMouse.Text = "Zoom"
        lblMouse.Visible = False
    End Sub

    ''' <summary>
    ''' True while CurrentEditControl is below EditableCount; with 3 of 3 editable controls visited
    ''' it returns False.
    ''' </summary>
    Private Function HasMoreTextControls() As Boolean
        If CurrentEditControl >= EditableCount Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Checks the panel's controls in collection order and stops at the first failure, returning
    ''' False; warnings are suppressed when DisablePrompts is set. findex starts at 1 and advances
    ''' only for a tagged TextBox, ComboBox or DateTimePicker. EditableControlTypes and
    ''' EditableRegexValues must therefore be 1-based and in the same order as those controls.
    ''' </summary>
    Private Function ValidData() As Boolean
        'check data entered
        Dim inidata As String = ""
        Dim findex As Integer = 1
        Dim refxmlname As String = ""
        Dim strMsg As String = ""

        For Each ctl As Control In PanelIndexFile.Controls

            inidata = ""
            refxmlname = ""
            If (TypeOf (ctl) Is TextBox) Or (TypeOf (ctl) Is ComboBox) Or (TypeOf (ctl) Is DateTimePicker) Then
                If ctl.Tag IsNot Nothing Then
                    refxmlname = ctl.Tag.ToString()
                End If

            End If



            If TypeOf (ctl) Is TextBox Then
                ' Only text boxes named txtValue_ get type checks; other tagged controls still
                ' advance findex and go through the required check.
                If Mid(ctl.Name, 1, 9) = "txtValue_" Then
                    inidata = Trim(ctl.Text)
                    If EditableControlTypes(findex).ToLower = "date" Then
                        If inidata <> "" Then
                            Try
                                Dim datesetting As DateTime
                                ' The text must match IRSession.DateFormat exactly under en-US
                                ' rules, so a one-digit month fails a two-digit MM pattern. An
                                ' empty date passes here and is caught only by the required check.
                                Dim success As Boolean = DateTime.TryParseExact(inidata, IRSession.DateFormat, New CultureInfo("en-US"), DateTimeStyles.None, datesetting)
                                If success = False Then
                                    strMsg = "The field " + refxmlname + " is not a valid date entry! " + IndexProps.IndexDateSource
                                    If IndexProps.DisablePrompts = False Then
                                        popupWarning(strMsg)
                                    End If
                                    Return False
                                End If

                            Catch ex As Exception
                                strMsg = "The field " + refxmlname + " is not a valid date entry! " + IndexProps.IndexDateSource
                                If IndexProps.DisablePrompts = False Then
                                    popupWarning(strMsg)
                                End If
                                Return False
                            End Try

                            'legacy code
                            If Not IsDate(inidata) Then
                                strMsg = "The field " + refxmlname + " is not a valid date entry! " + IndexProps.IndexDateSource
                                If IndexProps.DisablePrompts = False Then
                                    popupWarning(strMsg)
                                End If
                                Return False
                            End If
                        End If

                    ElseIf EditableControlTypes(findex).ToLower = "numeric" Then
                        ' An empty numeric field passes this check.
                        If Not IsNumeric(inidata) And inidata <> "" Then
                            strMsg = "The field " + refxmlname + " is not a valid Numeric entry! "
                            If IndexProps.DisablePrompts = False Then
                                popupWarning(strMsg)
                            End If
                            Return False
                        End If

                    Else
                        ' Other field types are checked against their pattern only when the field
                        ' has both a pattern and a non-blank value.
                        If EditableRegexValues(findex) <> "" Then
                            If Trim(inidata) <> "" Then
                                ' An AutoIndex placeholder skips the rule check for this control
                                ' only.
                                If IndexProps.AutoIndex = True And inidata.ToLower = "noocrvalue" Then
                                    'skip the test
                                Else
                                    If IsValidExpression(EditableRegexValues(findex), inidata, refxmlname) = False Then
                                        Return False
                                    End If
                                End If
                            End If
                        End If


                    End If
                End If
            ElseIf TypeOf (ctl) Is ComboBox Then
                ' Combo box text is not checked for format; it is used only by the required-field
                ' check below.
                If Mid(ctl.Name, 1, 10) = "combValue_" Then
                    'need to validate the value
                    inidata = Trim(ctl.Text)
                End If

            End If

            If TypeOf (ctl) Is DateTimePicker Then
                inidata = Trim(ctl.Text)

            End If

            ' Required fields are looked up by tag name, and the value is trimmed, so whitespace
            ' alone counts as empty.
            If refxmlname <> "" Then
                If arrRequiredFields.Contains(refxmlname) Then
                    If Trim(inidata) = "" Then
                        strMsg = "Please enter values into all required fields."
                        If IndexProps.DisablePrompts = False Then
                            popupWarning(strMsg)
                        End If
                        Return False
                    End If
                End If
                findex = findex + 1

            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Returns True if the value matches inRule, built with the options from
    ''' ModCCP.SetRegexOptions. Otherwise IRServices.MatchRegexPattern decides, with the pattern and
    ''' value each wrapped in a Z at both ends, and a failure shows the value, field and rule.
    ''' </summary>
    Private Function IsValidExpression(ByVal inRule As String, ByVal InValue As String, ByVal inField As String) As Boolean
        Try
            Dim strMsg As String = ""
            Dim vOptions As RegexOptions = ModCCP.SetRegexOptions()

            Dim regexExpression As System.Text.RegularExpressions.Regex = New Regex(inRule, vOptions)
            If regexExpression.IsMatch(InValue) = True Then
                Return True
            End If

            For Each m As Match In regexExpression.Matches(InValue)
                If m.Value <> "" Then
                    Return m.Value
                Else
                    Return m.Groups(1).Value
                End If
            Next


            ' Any exception, including an invalid pattern, warns (unless prompts are disabled)
            ' and returns False.
            If IRServices.MatchRegexPattern("Z" + inRule + "Z", "Z" + InValue + "Z") = False Then
                strMsg = "The value '" & InValue & "' does not match " & inField & "'s validation rule '" & inRule & "'."
                If IndexProps.DisablePrompts = False Then
                    popupWarning(strMsg)
                End If
                Return False
            End If
            Return True
        Catch exRegEx As Exception
            If IndexProps.DisablePrompts = False Then
                popupWarning("The validation rule for " & inField & " could not be applied: " & exRegEx.Message)
            End If
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Parses "tag:left:top:width:height[:page]". Numbers go through CDbl and then CInt, so "100.6"
    ''' becomes 101. A tag starting with aocr is shifted by the mining anchor offsets.
    ''' "aocr1:100:200:300:50:last" gives 100+AnchorLeft, 200+AnchorTop, 300, 50 and page 99. Errors
    ''' are swallowed, so outputs after the failing part keep their previous values.
    ''' </summary>
    Private Sub GetZoneLocations(ByVal zonestring As String, ByRef zoneLeft As Integer, ByRef zoneTop As Integer, ByRef zonewidth As Integer, ByRef zoneheight As Integer, ByRef zonePage As Integer)
        Try

            Dim arrayZones() As String
            arrayZones = Split(zonestring, ":")

            zoneLeft = CInt(CDbl(Trim(arrayZones(1))))  'Left Offset
            zoneTop = CInt(CDbl(Trim(arrayZones(2))))  'Top Offset
            zonewidth = CInt(CDbl(Trim(arrayZones(3))))  'Width of selected zone
            zoneheight = CInt(CDbl(Trim(arrayZones(4))))  'Height of selected zone
            Dim pageNumber As String = ""
            If arrayZones(0).ToLower.StartsWith("aocr") Then
                zoneTop = zoneTop + MiningProps.AnchorTop
                zoneLeft = zoneLeft + MiningProps.AnchorLeft
            End If


            ' The page is read only when there are exactly six parts; a non-numeric page other
            ' than "last..." falls back to page 1.
            If arrayZones.Length = 6 Then
                pageNumber = Trim(arrayZones(5))  'Page number
                If pageNumber.ToLower.StartsWith("last") Then
                    zonePage = 99
                ElseIf IsNumeric(pageNumber) Then
                    zonePage = CInt(pageNumber)
                Else
                    zonePage = 1
                End If
            Else
                zonePage = 1
            End If

        Catch
        End Try

    End Sub


    ''' <summary>
    ''' OCRs one zone of page intPage and returns the cleaned text, setting ocrConfidence and
    ''' ocrSource. It returns "" when the zone string is empty or shorter than four characters, lies
    ''' on another page, or cannot be imaged. A "last" zone (page 99) matches only when intPage is
    ''' 99.
    ''' </summary>
    Private Function OCRRegion(ByVal intPage As Integer, ByVal iZone As Integer, ByVal infield As structTextMining, ByRef ocrConfidence As Single, ByVal isIndexing As Boolean, ByRef ocrSource As String, Optional ByVal AddRegion As Boolean = True) As String
        OCRRegion = ""
        Dim left As Single
        Dim top As Single
        Dim width As Single
        Dim height As Single
        Dim ocrTextTif As String
        Dim ocrtextDocuf As String
        Dim finalocr As String = ""
        Dim OCRPage As Integer = 1
        ocrConfidence = 0
        Dim zoneLocation As String = infield.zoneLocation
        Dim ocrChars As String = infield.ocrChars
        Dim KeyName As String = "field" + iZone.ToString
        Dim tiffConfidence As Single
        Dim docuXConfidence As Single
        Dim imgtemp As Integer
        Dim avgCharHeight As Integer

        If zoneLocation = "" Then
            ocrConfidence = 0
            Return finalocr
        End If

        If zoneLocation.Length < 4 Then
            Return finalocr
        End If


        GetZoneLocations(zoneLocation, left, top, width, height, OCRPage)
        If OCRPage <> intPage Then
            Return ""
        End If


        ' When not indexing, the mining page image is used; a zero handle is rendered from the PDF
        ' at IRSession.RenderDPI.
        If isIndexing = False Then
            m_currentImage = mvarrenderpage
        End If
        GDcurrentPDF.SelectPage(OCRPage)
        If m_currentImage = 0 Then m_currentImage = GDcurrentPDF.RenderPageToGdPictureImage(CSng(SolreDor.IRSession.RenderDPI), True)

        If imgtemp = 0 Then
            ' The clone is used only to read the page size for the bounds check and is released
            ' afterwards.
            imgtemp = _gdPictureImaging.CreateClonedGdPictureImage(m_currentImage)
        End If
        If imgtemp = 0 Then
            WriteLog("Problem loading image handle", 1)
            Return ""
        End If
        Dim imgWidth As Double = _gdPictureImaging.GetWidth(imgtemp)
        Dim imgHeight As Double = _gdPictureImaging.GetHeight(imgtemp)

        ' Only the left edge is checked against the page width; the zone's other edges are not
        ' checked here.
        If imgWidth < left Then
            popupNotification("  Warning, OCR zone location is out of the pages boundary.")
            _gdPictureImaging.ReleaseGdPictureImage(imgtemp)
            Return ""
        End If

        ' The clip is kept in the shared field mvarOCRClip and enhanced in place before any engine
        ' reads it.
        mvarOCRClip = _gdPictureImaging.CreateClonedGdPictureImageArea(m_currentImage, CInt(left), CInt(top), CInt(width), CInt(height))
        IRServices.PerformZoneEnhancements(mvarOCRClip)

        tiffConfidence = 0
        docuXConfidence = 0
        ocrTextTif = ""
        ocrtextDocuf = ""

        Dim clipimage As String = ""

        ' Engines are chosen by substrings of OCRMode; a mode containing "dual" runs both engines,
        ' this one first.
        If OCRSettings.OCRMode.ToLower.Contains("tess") Or OCRSettings.OCRMode.ToLower.Contains("dual") Then

            'clear any ROI's
            IRServices.GDSetOCRROI(0, 0, 0, 0)
            ocrTextTif = IRServices.GDOcrClipboard("", mvarOCRClip, tiffConfidence, avgCharHeight, ocrChars)

            _gdPictureImaging.TiffCloseMultiPageFile(imgtemp)
            _gdPictureImaging.ReleaseGdPictureImage(imgtemp)
            imgtemp = 0

            ocrTextTif = PrepareOCRString(ocrTextTif)
            ocrSource = "Tess"
            ' With a rule, the text is cut down to the regex result before cleanup, and the
            ' confidence is recalculated for that shorter text.
            If infield.RegexRule <> "" Then
                ocrTextTif = IRServices.GetRegexExpression(infield.RegexRule, ocrTextTif)
                ocrTextTif = dfCleanupResults(ocrTextTif, False, CStr(False))
                tiffConfidence = IRServices.GetOCRConfidence(ocrTextTif, tiffConfidence)
            Else
                ocrTextTif = dfCleanupResults(ocrTextTif, False, CStr(False))
            End If
            ' An empty result scores 0, so in dual mode it loses to any non-empty result from the
            ' other engine with a positive confidence.
            If ocrTextTif = "" Then
                tiffConfidence = 0
            End If
            ocrConfidence = tiffConfidence
            finalocr = ocrTextTif
        End If


        If OCRSettings.OCRMode.ToLower.Contains("docufi") Or OCRSettings.OCRMode.ToLower.Contains("dual") Then

            ' The clip is saved as a CCITT4 TIFF named after the zone, so zone 2 gives
            ' "2ocrClip.tif", overwritten on each call for that zone.
            clipimage = Temp_Path() + "\" + iZone.ToString + "ocrClip.tif"
            _gdPictureImaging.SaveAsTIFF(mvarOCRClip, clipimage, TiffCompression.TiffCompressionCCITT4)

            If imgtemp <> 0 Then
                _gdPictureImaging.TiffCloseMultiPageFile(imgtemp)
                _gdPictureImaging.ReleaseGdPictureImage(imgtemp)
                imgtemp = 0
            End If

            'set docu options
            SetOCRProperties()

            ocrtextDocuf = IRServices.OCRNicomClipboard(clipimage, docuXConfidence, ocrChars)
            ocrtextDocuf = PrepareOCRString(ocrtextDocuf)
            finalocr = ocrtextDocuf
            ocrSource = "DocNative"
            If infield.RegexRule <> "" Then
                ocrtextDocuf = IRServices.GetRegexExpression(infield.RegexRule, ocrtextDocuf)
                finalocr = dfCleanupResults(ocrtextDocuf, False, CStr(False))
            Else
                finalocr = dfCleanupResults(ocrtextDocuf, False, CStr(False))
            End If
            If (finalocr = "") Then
                docuXConfidence = 0
            End If
            ocrConfidence = docuXConfidence

        End If

        ' Ties go to the first engine: 80 against 80 picks Tess, and 70 against 85 picks
        ' DocNative.
        If OCRSettings.OCRMode.ToLower.Contains("dual") Then
            If tiffConfidence >= docuXConfidence Then
                finalocr = ocrTextTif ' tiffConfidence
                ocrConfidence = tiffConfidence
                ocrSource = "Tess"
            Else
                finalocr = ocrtextDocuf 'docuXConfidence
                ocrConfidence = docuXConfidence
                ocrSource = "DocNative"
            End If
        End If

        If finalocr.Length > 0 Then
            ' Each pair of spaces becomes one space in a single pass, so four spaces shrink to two
            ' rather than one.
            finalocr = Replace(finalocr, "  ", " ")
            If finalocr.StartsWith("_") Then
                finalocr = Microsoft.VisualBasic.Right(finalocr, finalocr.Length - 1)
            End If
            If finalocr.StartsWith("-") Then
                finalocr = Microsoft.VisualBasic.Right(finalocr, finalocr.Length - 1)
            End If
            ' Only one character is removed, which leaves the LF of a leading CRLF for the next
            ' check to strip.
            If finalocr.StartsWith(vbCrLf) Then
                finalocr = Microsoft.VisualBasic.Right(finalocr, finalocr.Length - 1)
            End If
            If finalocr.StartsWith(vbLf) Then
                finalocr = Microsoft.VisualBasic.Right(finalocr, finalocr.Length - 1)
            End If
            finalocr = Trim(finalocr)

        End If
        finalocr = Trim(finalocr)
        ' Confidence is rounded by CInt before the threshold test; with QAConfidence 80, a score
        ' of 79.6 rounds to 80 and is shown green.
        Dim targetcolor As Color = GetTargetColor(CInt(ocrConfidence))
        If isIndexing = False Then


            ' The zone is drawn on the overview viewer as an editable tinted region. Region IDs
            ' are kept in intRegionIDs only for zones 1 to 5; a higher zone is drawn, but its ID
            ' is not stored.
            If AddRegion = True Then
                Dim myRegion2 As Integer
                myRegion2 = gdviewerminingOverview.AddRegion(KeyName, CInt(left), CInt(top), CInt(width), CInt(height), ForegroundMixMode.ForegroundMixModeMaskPen, targetcolor)

                If iZone = 1 Then
                    intRegionIDs(1) = myRegion2
                ElseIf iZone = 2 Then
                    intRegionIDs(2) = myRegion2
                ElseIf iZone = 3 Then
                    intRegionIDs(3) = myRegion2
                ElseIf iZone = 4 Then
                    intRegionIDs(4) = myRegion2
                ElseIf iZone = 5 Then
                    intRegionIDs(5) = myRegion2
                End If

                gdviewerminingOverview.SetRegionEditable(myRegion2, True)

            End If

        End If



        WriteLog("    OCR " + KeyName + "= " + finalocr + "(" + ocrSource + " Confidence= " + ocrConfidence.ToString + "%", 1)

        If imgtemp <> 0 Then
            _gdPictureImaging.ReleaseGdPictureImage(imgtemp)
        End If
        imgtemp = 0

        ' Spaces are removed after logging, so the log shows the text before they are stripped.
        If DocTypeProps.enhanceProps.zoneRemoveSpaces = True Then
            finalocr = Replace(finalocr, " ", "")
        End If
        OCRRegion = finalocr

    End Function

    ''' <summary>
    ''' Green at or above MiningProps.QAConfidence, salmon below it.
    ''' </summary>
    Private Function GetTargetColor(ByVal inConfidence As Integer) As Color
        Dim targetColor As Color


        If inConfidence >= MiningProps.QAConfidence Then
            targetColor = Color.LightGreen

        Else
            targetColor = Color.LightSalmon
        End If

        Return targetColor

    End Function
    Private Sub btnIndexingZoomIn_Click(sender As System.Object, e As System.EventArgs) Handles btnIndexZoomIn.Click
        GdViewerIndexing.ZoomIN()

    End Sub

    Private Sub btnIndexingZoomOut_Click(sender As System.Object, e As System.EventArgs) Handles btnIndexZoomOut.Click
        GdViewerIndexing.ZoomOUT()
    End Sub

    Private Sub btnIndexingZoomWindow_Click(sender As System.Object, e As System.EventArgs) Handles btnIndexZoomWindow.Click
        GdViewerIndexing.MouseMode = ViewerMouseMode.MouseModeAreaZoom
        GdViewerIndexing.Cursor = Cursors.Cross
    End Sub


    ''' <summary>
    ''' Rotates both the displayed page and the matching page of m_currentImage, so zones drawn
    ''' afterwards are clipped from the rotated image.
    ''' </summary>
    Private Sub btnIndexingTurn_Click(sender As System.Object, e As System.EventArgs) Handles btnIndexTurn.Click
        GdViewerIndexing.Rotate(System.Drawing.RotateFlipType.Rotate90FlipNone)

        _gdPictureImaging.TiffSelectPage(m_currentImage, GdViewerIndexing.CurrentPage)
        _gdPictureImaging.Rotate(m_currentImage, System.Drawing.RotateFlipType.Rotate90FlipNone)

    End Sub

    Private Sub btnIndexingPan_Click(sender As System.Object, e As System.EventArgs) Handles btnIndexPan.Click
        GdViewerIndexing.MouseMode = ViewerMouseMode.MouseModePan
    End Sub



    ''' <summary>
    ''' Opens the indexing settings only when IRSession.DBIndexing is enabled for the license;
    ''' otherwise it shows a warning.
    ''' </summary>
    Private Sub TabItemIndexing_Click(sender As System.Object, e As System.EventArgs) Handles TabSettingsIndexing.Click
        If IRSession.DBIndexing = True Then
            tabMain.SelectedTab = TabSettingsRight
            TabControlSettings.SelectedTab = TabSettingsIndexing

        Else
            popupWarning("Indexing functionality Is Not enabled for this license.")
        End If
    End Sub


    ''' <summary>
    ''' Sets the file filter from IndexDBType and preselects the current database file if it exists.
    ''' Cancelling leaves the settings unchanged; a chosen path is stored in both the text box and
    ''' IndexProps.IndexDBName.
    ''' </summary>
    Private Sub BtnBrowseAccessDB_Click(sender As System.Object, e As System.EventArgs) Handles btnBrowseAccessDB.Click

        If IndexProps.IndexDBType = "xls" Then
            OpenFileDialog1.Filter = "Exell|*.xls"
        Else
            OpenFileDialog1.Filter = "Access|*.mdb"
        End If

        If File.Exists(IndexProps.IndexDBName) Then
            OpenFileDialog1.FileName = IndexProps.IndexDBName
        Else
            OpenFileDialog1.FileName = ""
        End If


        If OpenFileDialog1.ShowDialog <> System.Windows.Forms.DialogResult.OK Then Exit Sub


        If Not OpenFileDialog1.FileName = "" Then
            txtIndexAccessDB.Text = OpenFileDialog1.FileName
            IndexProps.IndexDBName = txtIndexAccessDB.Text
        End If
    End Sub


    ''' <summary>
    ''' SharePoint reuses the SQL group box, renamed and moved up to the Access box's position, with
    ''' the table name hidden. When the option is unchecked, this handler only hides the test
    ''' button.
    ''' </summary>
    Private Sub optSharePoint_CheckedChanged(sender As Object, e As EventArgs) Handles optSharePoint.CheckedChanged
        If optSharePoint.Checked = True Then
            IndexProps.IndexDBType = "SharePoint"
            gboxTargetAccess.Visible = False
            gboxTargetSQL.Visible = True
            gboxTargetSQL.Text = "Sharepoint"
            lblTargetSQLDBName.Text = "Library"
            lblTableName.Visible = False
            txtTargetTableName.Visible = False
            gboxTargetSQL.Top = gboxTargetAccess.Top
            btnSHarePointTest.Visible = True
        Else
            btnSHarePointTest.Visible = False
        End If
    End Sub
End Class
