' Exports mined or indexed field values to pipe or comma delimited CSV files and simple XML files.
' It also checks index-panel entries against type, regex and required-field rules, and OCRs
' rectangular zones of a rendered page with one or two engines. The rest handles indexing viewer
' buttons and target-database options. Both export routines write an Index root holding numbered
' index elements. ValidData walks PanelIndexFile controls with a counter that lines up with
' EditableControlTypes and EditableRegexValues. OCRRegion parses a zone string through
' GetZoneLocations, clips m_currentImage, picks text and confidence by OCRSettings.OCRMode, and
' colors overview regions through GetTargetColor.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.IO.Ports
Imports vb = Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.Text.RegularExpressions
Imports System.Net.Mail
Imports EldaDorLibrary
Imports System.Runtime.InteropServices
Imports Microsoft.SharePoint.Client
Imports System.Linq
Imports RestSharp
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Security.Cryptography

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes one CSV row and one XML file for a document. Any exception is logged and not
    ''' rethrown, so the caller never learns that a write failed.
    ''' </summary>
    Private Sub ExportCSVXMLData(inTextMined As String, inBarcodes As String, outpath As String)
        Try
            '/////////////////////////////////////////////////////////////////////////////////
            'Lets create the CSV data
            Dim CSV_Str As String = "FilePath" & "|"
            ' The XML element names are fixed to three entries, so at most three mined values
            ' reach the XML file however many the input holds.
            Dim XMLName_Str As String = "Zone1|Zone2|zone3"
            Dim fieldcount As Integer = 0
            ' inTextMined is pipe-delimited; an empty string still splits into one empty element,
            ' so fieldcount is at least 1.
            Dim FieldValues() As String = inTextMined.Split("|")
            Dim FieldNames() As String = XMLName_Str.Split("|")
            fieldcount = FieldValues.Length
            ' The header has FilePath plus five columns named from MiningProps.Fields(1) to
            ' Fields(5); an unnamed field gets a default, e.g. an empty name for field 3 becomes
            ' Zone3.
            For x As Integer = 1 To 5
                If MiningProps.Fields(x).Name <> "" Then
                    CSV_Str &= MiningProps.Fields(x).Name & "|"
                Else
                    CSV_Str &= "Zone" & x.ToString & "|"
                End If
            Next
            Dim outCsvPath As String
            Dim csvFile As StreamWriter
            ' Either the indexing flag or the mining flag turns the CSV on; Or evaluates both
            ' sides.
            If IndexProps.SaveToCSV = True Or MiningProps.SaveCSV Then
                'IR 10.1.225.7090 Change the filename to tbe batch not the date
                If DocTypeProps.SaveCSVFrequency = 0 Then
                    ' Frequency 0 gives one CSV per document, named after outpath, e.g.
                    ' C:\out\doc1.pdf gives C:\out\doc1.csv.
                    outCsvPath = Path.GetDirectoryName(outpath) & "\" & Path.GetFileNameWithoutExtension(outpath) & ".csv"
                ElseIf DocTypeProps.SaveCSVFrequency = 1 Then
                    ' Frequency 1 gives one file per date and batch, e.g. the date followed by
                    ' (QCBatch3).csv when BatchCount is 3.
                    outCsvPath = Path.GetDirectoryName(outpath) & "\" & Now.Date.ToString("yyyy-MM-dd") & "(QCBatch" & IRSession.BatchCount.ToString & ").csv"
                Else
                    ' Any other frequency value gives one CSV per day in the output folder.
                    outCsvPath = Path.GetDirectoryName(outpath) & "\" & Now.Date.ToString("yyyy-MM-dd") & ".csv"
                End If
                ' An existing file is appended to, so daily and batch files gather rows; with
                ' frequency 0 a second run for the same document also appends a row to its file.
                If System.IO.File.Exists(outCsvPath) Then
                    csvFile = System.IO.File.AppendText(outCsvPath)
                Else
                    csvFile = System.IO.File.CreateText(outCsvPath)
                End If

                ' The output file name is put first so the row lines up with the FilePath header
                ' column.
                inTextMined = Path.GetFileName(outpath) & "|" &
                    inTextMined
                ' Barcodes are joined with no delimiter added here, so any separator has to be
                ' part of inBarcodes itself.
                If inBarcodes <> "" Then
                    inTextMined &= inBarcodes
                End If
                ' The header is checked against the stream length after opening, so an appended
                ' file that already has rows gets no second header.
                Dim removeheader As Boolean = False
                ' Unless RemoveCSVHeader is set, the header is written only while the file is
                ' still empty.
                If Not DocTypeProps.RemoveCSVHeader AndAlso csvFile.BaseStream.Length = 0 Then
                    csvFile.WriteLine(CSV_Str)
                End If
                ' Every single quote in the row is written as a double quote.
                csvFile.WriteLine(Replace(inTextMined, "'", Chr(34)))
                csvFile.Close()
                'IR 10.1.225.7090 Change the filename to tbe batch not the date
                If DocTypeProps.SaveCSVFrequency = 0 Then
                    ' Only per-document files are reported as saved; daily and batch files are
                    ' reported as appended even on their first row.
                    popupNotification("   Saved CSV File " & System.IO.Path.GetFileName(outCsvPath))
                Else
                    popupNotification("   Appended CSV File " & System.IO.Path.GetFileName(outCsvPath))
                End If
            End If
            ' XML output uses the same frequency rule as the CSV to pick its file name.
            If IndexProps.SaveTOXML = True Or MiningProps.SaveXML Then
                Dim strXMLOut As String = ""
                'IR 10.1.225.7090 Change the filename to tbe batch not the date
                If DocTypeProps.SaveCSVFrequency = 0 Then
                    strXMLOut = Path.GetDirectoryName(outpath) & "\" & Path.GetFileNameWithoutExtension(outpath) & ".xml"
                ElseIf DocTypeProps.SaveCSVFrequency = 1 Then
                    ' Batch XML files use (Batch N) while batch CSV files use (QCBatch N), so the
                    ' names of the two files differ beyond the extension.
                    strXMLOut = Path.GetDirectoryName(outpath) & "\" & Now.Date.ToString("yyyy-MM-dd") & "(Batch" & IRSession.BatchCount.ToString & ").xml"
                Else
                    strXMLOut = Path.GetDirectoryName(outpath) & "\" & Now.Date.ToString("yyyy-MM-dd") & ".xml"
                End If
                '/////////////////////////////////////////////////////////////////////////////////
                'Now the XML data
                Dim XMLstrout As String = ""
                ' A daily or batch XML file keeps its earlier records: the new ones go before
                ' its closing tag, so the file keeps one root.
                Dim priorXML As String = ""
                If DocTypeProps.SaveCSVFrequency <> 0 AndAlso File.Exists(strXMLOut) Then
                    ' Removing every </Index> and trailing whitespace leaves the declaration, the
                    ' open root tag and the earlier records, so the rewrite below can add records
                    ' before a single new closing tag.
                    priorXML = File.ReadAllText(strXMLOut).Replace("</Index>", "").TrimEnd()
                End If
                ' CreateText truncates the file, which is why any earlier content has to be read
                ' before this point.
                Using xmlOut As StreamWriter = System.IO.File.CreateText(strXMLOut)
                If priorXML = "" Then
                    xmlOut.WriteLine("<?xml version=""1.0"" ?>")
                    xmlOut.WriteLine("<Index>")
                Else
                    xmlOut.WriteLine(priorXML)
                End If
                Dim fldcount As Integer = 0
                ' Element numbers follow fldcount, so they stay consecutive when a name is
                ' skipped.
                For indx As Integer = 0 To Math.Min(fieldcount, FieldNames.Length) - 1
                    ' The element name carries the counter, e.g. the first value written becomes
                    ' <index1 name="Zone1">value</index1>.
                    XMLstrout = "<index" & fldcount + 1
                    If Not IsNothing(FieldNames(indx)) Then
                        ' A field whose name is filepath, in any letter case, has its value
                        ' replaced by the full outpath.
                        If FieldNames(indx).ToLower = "filepath" Then
                            FieldValues(indx) = outpath
                        End If
                        XMLstrout &= " name=""" & FieldNames(indx) & """>" &
                            System.Security.SecurityElement.Escape(FieldValues(indx))
                        XMLstrout &= "</index" & fldcount + 1 & ">"
                        xmlOut.WriteLine(XMLstrout)
                        fldcount += 1
                    End If
                Next
                xmlOut.WriteLine("</Index>")

                ' The explicit Close is followed by Dispose at End Using, which is harmless for a
                ' closed writer.
                xmlOut.Close()
                End Using
            End If
            '/////////////////////////////////////////////////////////////////////////////
        Catch ex As Exception
            ' Failures are logged at level 1 and shown as a warning, and then the method returns
            ' normally.
            WriteLog("    CSV/XML export failed: " & ex.Message, 1)
            popupWarning("CSV/XML export failed: " + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes a per-document CSV and XML from two parallel arrays of names and values that are read
    ''' from index 1. MiningProps.SaveCSV and MiningProps.SaveXML decide which files are produced.
    ''' </summary>
    Private Sub SaveXMLCSV(InProps As MiningDef, destFilePath As String, strxmlname() As String, strXMLValue() As String)
        Try
            Dim w As StreamWriter
            Dim CreateCSVFile As Boolean = True
            Dim Xmlfile As StreamWriter
            Dim CsvStr As String = ""
            Dim outval As String = ""
            'Output to XML
            Dim strXMLout As String = ""
            Dim XMLstrout As String = ""
            Dim XMLTempout As String = ""
            Dim CsvTempout As String = ""
            Dim CsvHeader As String = ""
            Dim i As Integer
            Dim x As Integer = 0
            ' fieldnum limits the output to array slots 1 to 4 and slot 0 is never read, so both
            ' arrays need at least five elements; shorter arrays raise an index error that the
            ' Catch logs.
            Dim fieldnum As Integer = 4
            Dim csvout As StreamWriter
            Dim strCSVout As String
            Dim folderpath As String = Path.GetDirectoryName(destFilePath)
            ' The destination folder is created first so both CreateText calls below have a
            ' directory to write into.
            If Not Directory.Exists(folderpath) Then
                Directory.CreateDirectory(folderpath)
            End If

            '/////////////////////////////////////////////////////////////////////////////////
            'Write data to a csv file 
            If MiningProps.SaveCSV Then

                For indx As Integer = 1 To fieldnum
                    outval = strXMLValue(indx)
                    ' Quotes are escaped in two stages: each value has its single quotes doubled
                    ' and is wrapped in single quotes, then the write step turns all single quotes
                    ' into double quotes. E.g. O'Neil becomes 'O''Neil', and is written as
                    ' "O""Neil", with a trailing comma.
                    outval = Replace(outval, "'", "''")
                    CsvStr &= "'" & outval & "',"
                    ' Header names are gathered only when headers are wanted, so CsvHeader stays
                    ' empty otherwise.
                    If Not DocTypeProps.RemoveCSVHeader Then
                        CsvHeader &= strxmlname(indx) & ","
                    End If
                Next
                strCSVout = Path.GetDirectoryName(destFilePath) & "\" & Path.GetFileNameWithoutExtension(destFilePath) & ".csv"
                ' CreateText overwrites any earlier CSV for this document; unlike
                ' ExportCSVXMLData, this method never appends.
                csvout = System.IO.File.CreateText(strCSVout)
                Using csvout
                If Not DocTypeProps.RemoveCSVHeader Then
                    csvout.WriteLine(CsvHeader)
                End If
                csvout.WriteLine(Replace(CsvStr, "'", Chr(34)))
                csvout.Close()
                End Using
            End If
            '/////////////////////////////////////////////////////////////////////////////////
            'now create an xml file 
            If MiningProps.SaveXML Then

                If MiningProps.FolderString = "" Then
                    strXMLout = Path.GetDirectoryName(destFilePath) & "\" & Path.GetFileNameWithoutExtension(destFilePath) & ".xml"
                Else
                    strXMLout = Path.GetDirectoryName(destFilePath) & "\" & Path.GetFileNameWithoutExtension(destFilePath) & ".xml"
                End If

                ' The XML file is also overwritten each time, with no merging of earlier records.
                Xmlfile = System.IO.File.CreateText(strXMLout)
                Using Xmlfile
                Xmlfile.WriteLine("<?xml version=""1.0"" ?>")
                Xmlfile.WriteLine("<Index>")
                For indx As Integer = 1 To fieldnum
                    ' x counts only the elements actually written, so a Nothing name is skipped
                    ' without leaving a gap in the numbering.
                    XMLstrout = "<index" & x + 1
                    If Not IsNothing(strxmlname(indx)) Then
                        ' As in ExportCSVXMLData, a field named filepath takes the destination
                        ' path; here that also changes the caller's array, since arrays are
                        ' reference types.
                        If strxmlname(indx).ToLower = "filepath" Then
                            strXMLValue(indx) = destFilePath
                        End If
                        XMLstrout &= " name=""" & strxmlname(indx) & """>" &
                            System.Security.SecurityElement.Escape(strXMLValue(indx))
                        XMLstrout &= "</index" & x + 1 & ">"
                        Xmlfile.WriteLine(XMLstrout)
                        x += 1
                    End If
                Next
                Xmlfile.WriteLine("</Index>")
                Xmlfile.Close()
                End Using
            End If
        Catch ex As Exception
            WriteLog("    CSV/XML save failed: " & ex.Message, 1)
            popupWarning("CSV/XML save failed: " + ex.Message)
        End Try
    End Sub


    Private Sub btnClearIndex_Click(sender As Object, e As EventArgs) Handles btnClearIndex.Click
        ClearIndexFields()
    End Sub
    ''' <summary>
    ''' Blanks every TextBox and ComboBox placed directly on PanelIndexFile and resets its
    ''' background to white. Nested controls and DateTimePickers are left as they are, and any error
    ''' is swallowed.
    ''' </summary>
    Private Sub ClearIndexFields()
        Try
            Dim anctrl As Control
            For Each anctrl In PanelIndexFile.Controls
                If TypeOf anctrl Is TextBox Or TypeOf anctrl Is ComboBox Then
                    anctrl.Text = ""
                    anctrl.BackColor = System.Drawing.Color.White
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Switches the indexing viewer to area selection so the user can draw an OCR zone, and shows
    ''' the active field's Tag in lblMouse as a hint.
    ''' </summary>
    Private Sub PicOCR_Click(sender As Object, e As EventArgs) Handles btnOCRField.Click
        GdViewerIndexing.MouseMode = GdPicture14.ViewerMouseMode.MouseModeAreaSelection
        GdViewerIndexing.Cursor = Cursors.Cross
        'IR 10.1.225.8992 Change the empty to Nothing
        If Not IsNothing(myTextControl) Then
            lblMouse.Text = myTextControl.Tag
            lblMouse.Visible = True

        End If
    End Sub
    ''' <summary>
    ''' Fitting the page hides the mouse hint and leaves "Zoom" as its text.
    ''' </summary>
    Private Sub btnIndexingFitWidth_Click(sender As Object, e As EventArgs) Handles btnIndexingFitWidth.Click
        GdViewerIndexing.SetZoomFitViewer()
        lblMouse.Text = "Zoom"
        lblMouse.Visible = False
    End Sub

    ''' <summary>
    ''' True while CurrentEditCOntrol is below EditableCount, e.g. 3 of 5 gives True and 5 of 5
    ''' gives False.
    ''' </summary>
    Private Function HasMoreTextControls() As Boolean
        If CurrentEditCOntrol < EditableCount Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Checks the index controls in the panel's control order and returns False at the first
    ''' failure, after a warning unless DisablePrompts is set; it returns True only when every
    ''' control passes.
    ''' </summary>
    Private Function ValidData() As Boolean
        Dim anctrl As Control
        Dim InVal As String = ""
        Dim intValue As Integer
        Dim ctrlField As String = ""
        Dim origValue As String = ""
        Dim strPrompt As String = ""
        Dim datevalue As Date
        Dim dateok As Boolean
        Dim conditionalValue As String = ""
        ' i starts at 1 and moves on only for controls with a non-empty Tag, so the nth tagged
        ' control is checked against entry n of EditableControlTypes and EditableRegexValues. The
        ' panel's control order must match the order those arrays were filled in.
        Dim i As Integer = 1
        For Each anctrl In PanelIndexFile.Controls
            InVal = ""
            ctrlField = ""
            If TypeOf anctrl Is TextBox Or TypeOf anctrl Is ComboBox Or TypeOf anctrl Is DateTimePicker Then
                If Not anctrl.Tag Is Nothing Then
                    ctrlField = anctrl.Tag.ToString
                End If
            End If
            If TypeOf anctrl Is TextBox Then
                ' Only TextBoxes named with the txtValue_ prefix are type-checked and read; any
                ' other tagged TextBox keeps InVal empty, so it fails if it is required.
                If Mid(anctrl.Name, 1, 9) = "txtValue_" Then
                    InVal = Trim(anctrl.Text)
                    'check if date field and set message
                    If EditableControlTypes(i).ToLower = "date" Then
                        If InVal <> "" Then
                            Try
                                Dim tmpDate As Date
                                Dim provider As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("en-US")
                                ' The entry must match IRSession.DateFormat exactly under en-US
                                ' rules; e.g. with MM/dd/yyyy, a day-first entry whose day is
                                ' above 12 fails here.
                                If Date.TryParseExact(InVal, IRSession.DateFormat, provider, Globalization.DateTimeStyles.None, tmpDate) Then
                                Else
                                    strPrompt = "The field " & ctrlField & " is not a valid date entry! " &
                                            IndexProps.IndexDateSource
                                    If Not IndexProps.DisablePrompts Then
                                        popupWarning(strPrompt)
                                    End If
                                    Return False

                                End If
                            Catch exd As Exception
                                strPrompt = "The field " & ctrlField & " is not a valid date entry! " &
                                            IndexProps.IndexDateSource
                                If Not IndexProps.DisablePrompts Then
                                    popupWarning(strPrompt)
                                End If
                                Return False
                            End Try
                            ' IsDate then checks the same text with the current culture, so a date
                            ' must pass both tests.
                            If Not IsDate(InVal) Then
                                strPrompt = "The field " & ctrlField & " is not a valid date entry! " &
                                            IndexProps.IndexDateSource

                                If Not IndexProps.DisablePrompts Then
                                    popupWarning(strPrompt)
                                End If
                                Return False
                            End If
                        End If
                    ElseIf EditableControlTypes(i).ToLower = "numeric" Then
                        ' An empty value passes the numeric check; only non-empty text that is not
                        ' numeric fails.
                        If Not IsNumeric(InVal) And InVal <> "" Then
                            strPrompt = "The field " & ctrlField & " is not a valid Numeric entry! "
                            If Not IndexProps.DisablePrompts Then
                                popupWarning(strPrompt)
                            End If
                            Return False
                        End If

                    Else
                        ' The regex check runs only when the field has a rule and the trimmed
                        ' value is not empty, so optional fields may stay blank.
                        If EditableRegexValues(i) <> "" Then
                            If Trim(InVal) <> "" Then
                                ' In auto-index mode a "noocrvalue" placeholder skips the rule
                                ' check for this field only.
                                If IndexProps.AutoIndex And InVal.ToLower = "noocrvalue" Then
                                    'skip the test
                                ElseIf Not IsValidExpression(EditableRegexValues(i), InVal, ctrlField) Then
                                    Return False
                                End If
                            End If
                        End If
                    End If
                End If
            ElseIf TypeOf anctrl Is ComboBox Then
                ' ComboBoxes are only read for the required-field check below and get no format
                ' check.
                If Mid(anctrl.Name, 1, 10) = "combValue_" Then
                    InVal = Trim(anctrl.Text)
                End If
            End If
            ' DateTimePicker text is always read, so a required picker passes whenever it shows a
            ' value.
            If TypeOf anctrl Is DateTimePicker Then
                InVal = Trim(anctrl.Text)
            End If
            If Not ctrlField = "" Then
                ' The required check runs for every tagged control, whatever its type, e.g. an
                ' empty required combo fails even though combos skip format checks.
                If arrRequiredFields.Contains(ctrlField) Then
                    If Trim(InVal) = "" Then
                        strPrompt = "Please enter values into all required fields."
                        If Not IndexProps.DisablePrompts Then
                            popupWarning(strPrompt)
                        End If
                        Return False
                    End If
                End If
                ' The counter moves on only after the required check, so a control that returns
                ' early never advances it.
                i += 1
            End If

        Next
        Return True
    End Function
    ''' <summary>
    ''' Returns True when inRule matches anywhere in InValue, because IsMatch is not anchored. If it
    ''' does not match, IRServices.MatchRegexPattern is tried as a second test, and if that also
    ''' fails the user is warned and False is returned.
    ''' </summary>
    Private Function IsValidExpression(ByVal inRule As String, ByVal InValue As String, ByVal inField As String) As Boolean
        Try
            Dim strPrompt As String = ""

            ' SetRegexOptions supplies the options, so case and other matching behaviour follow
            ' that shared setting.
            Dim regexOp As RegexOptions = SetRegexOptions()
            ' A pattern that does not compile throws and is caught below, which warns and
            ' returns False.
            Dim reRequired As Regex = New Regex(inRule, regexOp)
            If reRequired.IsMatch(InValue) Then
                Return True
            Else
                For Each m As Match In reRequired.Matches(InValue)
                    If (m.Value <> "") Then
                        Return m.Value
                    Else
                        Return m.Groups(1).Value
                    End If
                Next
                ' The second test puts a Z at both ends of the pattern and of the value, e.g. rule
                ' \d+ and value 12 become Z\d+Z and Z12Z.
                If Not IRServices.MatchRegexPattern("Z" & inRule & "Z", "Z" & InValue & "Z") Then

                    strPrompt = "The value '" & InValue & "' does not match " & inField & "'s validation rule '" & inRule & "'."
                    If Not IndexProps.DisablePrompts Then
                        popupWarning(strPrompt)
                    End If
                    Return False
                End If
            End If
            Return True
        Catch exRegEx As Exception
            If Not IndexProps.DisablePrompts Then
                popupWarning("The validation rule for " & inField & " could not be applied: " & exRegEx.Message)
            End If
            Return False
        End Try
    End Function

#Region "OCR Processing"


    ''' <summary>
    ''' Parses a colon-separated zone string. Element 0 is a tag, elements 1 to 4 are left, top,
    ''' width and height, and an optional element 5 is the page. Any exception is swallowed, so
    ''' outputs not yet assigned keep the values the caller passed in.
    ''' </summary>
    Private Sub GetZoneLocations(ByVal zonestring As String, ByRef zoneLeft As Integer, ByRef zoneTop As Integer, ByRef zonewidth As Integer, ByRef zoneheight As Integer, ByRef zonePage As Integer)
        Try
            Dim arrcoords() As String = Split(zonestring, ":")
            ' CDbl followed by CInt accepts decimal coordinates and rounds half to even, e.g. 10.5
            ' becomes 10 and 11.5 becomes 12.
            zoneLeft = CInt(CDbl(Trim(arrcoords(1))))
            zoneTop = CInt(CDbl(Trim(arrcoords(2))))
            zonewidth = CInt(CDbl(Trim(arrcoords(3))))
            zoneheight = CInt(CDbl(Trim(arrcoords(4))))
            Dim pagevalue As String = ""
            ' A tag starting with aocr marks the zone as relative to an anchor, so
            ' MiningProps.AnchorLeft and AnchorTop are added, e.g. left 100 with AnchorLeft 20
            ' gives 120.
            If arrcoords(0).ToLower.StartsWith("aocr") Then
                zoneTop = zoneTop + MiningProps.AnchorTop
                zoneLeft = zoneLeft + MiningProps.AnchorLeft
            End If
            ' A page is read only when there are exactly six elements; any other count defaults to
            ' page 1.
            If arrcoords.Length = 6 Then
                pagevalue = Trim(arrcoords(5))
                ' A page value starting with last sets 99, a numeric value is used as given, and
                ' anything else falls back to page 1.
                If pagevalue.ToLower.StartsWith("last") Then
                    zonePage = 99
                ElseIf IsNumeric(pagevalue) Then
                    zonePage = CInt(pagevalue)
                Else
                    zonePage = 1
                End If
            Else
                zonePage = 1
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' OCRs one zone of the current page and returns the cleaned text. The ByRef ocrConfidence and
    ''' ocrSource report the confidence and the engine of the result kept. Outside indexing, it can
    ''' also draw the zone on the mining overview.
    ''' </summary>
    Private Function OCRRegion(intPage As Integer, iZone As Integer, infield As structTextMining, ByRef ocrConfidence As Single, isIndexing As Boolean, ByRef ocrSource As String, Optional AddRegion As Boolean = True) As String
        'Initialize
        OCRRegion = ""
        Dim ocrRegionID As Integer
        Dim noOcr As String = "1"
        Dim zonePage As Integer = 1
        Dim zoneLeft, zoneTop, zonewidth, zoneheight As Single
        Dim HandleImage As Integer
        ' Confidence is reset first, so every early return below reports 0.
        ocrConfidence = 0

        'get zone coordinates
        Dim zoneString As String = infield.zoneLocation
        Dim zoneOCR As String = infield.ocrChars
        Dim zoneName As String = "field" & iZone.ToString()
        Dim o As Object

        ' An empty zone string returns an empty result without touching any image.
        If zoneString = "" Then
            ocrConfidence = 0
            Return OCRRegion
        End If
        ' A string shorter than four characters cannot hold the coordinates, so it returns empty
        ' too.
        If zoneString.Length < 4 Then
            Return OCRRegion
        End If
        GetZoneLocations(zoneString, zoneLeft, zoneTop, zonewidth, zoneheight, zonePage)

        ' A width of 0, which is also what a failed parse leaves, is treated as having no zone.
        If zonewidth = 0 Then
            OCRRegion = ""
            Return OCRRegion
        End If
        ' Outside indexing the mining render page becomes the source image; while indexing,
        ' m_currentImage keeps the image it already holds.
        If Not isIndexing Then
            m_currentImage = mvarrenderpage
        End If

        GDcurrentPDF.SelectPage(zonePage)
        ' A page is rendered at IRSession.RenderDPI only when no image is held, so a loaded
        ' m_currentImage is reused whatever zonePage says.
        If m_currentImage = 0 Then
            m_currentImage = GDcurrentPDF.RenderPageToGdPictureImage(IRSession.RenderDPI, True, 0)

        End If

        If HandleImage = 0 Then
            ' The clone is used only for the page-size check and is released on every path below.
            HandleImage = _gdPictureImaging.CreateClonedGdPictureImage(m_currentImage)
        End If
        If HandleImage = 0 Then
            WriteLog("Problem loading image handle", 1)
            Return ""
        End If
        Dim PageWidth As Double = _gdPictureImaging.GetWidth(HandleImage)
        Dim PageHeight As Double = _gdPictureImaging.GetHeight(HandleImage)
        ' Only the left edge is compared with the page width; a zone that starts past the right
        ' edge releases the clone and returns empty.
        If PageWidth < zoneLeft Then
            popupNotification("  Warning, OCR zone location is out of the pages boundary.")
            _gdPictureImaging.ReleaseGdPictureImage(HandleImage)
            Return OCRRegion
        End If

        ' The clip is cut from m_currentImage itself, and the zone enhancements change only that
        ' clip.
        mvarOCRClip = _gdPictureImaging.CreateClonedGdPictureImageArea(m_currentImage, zoneLeft, zoneTop,
            zonewidth, zoneheight)

        IRServices.PerformZoneEnhancements(mvarOCRClip)

        Dim imagestate As GdPicture14.GdPictureStatus = GdPicture14.GdPictureStatus.OK
        Dim OCRoutstring As String = ""
        Dim intTempConfidence As Single = 0
        Dim TessConfidence As Single = 0
        Dim DocTextout As String = ""
        Dim strOCRClipFile As String = ""
        Dim ocrConfidenceLevel As Integer

        'IR 10.1.225.4788 GDPicture reports the incorrect confidence. Use Tesseract

        If OCRSettings.OCRMode.ToLower.Contains("tess") Or OCRSettings.OCRMode.ToLower.Contains("dual") Then
            'IR10.1.224.9536 - clear the current OCR-ROI coordinates before performing the OCR
            Call IRServices.GDSetOCRROI(0, 0, 0, 0)
            ' GDOcrClipboard fills TessConfidence by reference; zoneOCR passes on the field's
            ' ocrChars setting.
            OCRoutstring = IRServices.GDOcrClipboard("", mvarOCRClip, TessConfidence, ocrConfidenceLevel, zoneOCR)
            _gdPictureImaging.TiffCloseMultiPageFile(HandleImage)
            _gdPictureImaging.ReleaseGdPictureImage(HandleImage)
            HandleImage = 0
            OCRoutstring = PrepareOCRString(OCRoutstring)
            ocrSource = "Tess"
            If infield.RegexRule <> "" Then
                OCRoutstring = IRServices.GetRegexExpression(infield.RegexRule, OCRoutstring)
                OCRoutstring = dfCleanupResults(OCRoutstring, False, CStr(False))
                ' With a regex rule, confidence is recomputed from the extracted text rather than
                ' taken from the raw OCR score.
                TessConfidence = IRServices.GetOCRConfidence(OCRoutstring, TessConfidence)
            Else
                OCRoutstring = dfCleanupResults(OCRoutstring, False, CStr(False))
            End If
            ' An empty result counts as zero confidence, so in dual mode a blank read cannot beat
            ' a real one on score.
            If OCRoutstring = "" Then
                TessConfidence = 0
            End If

            ocrConfidence = TessConfidence

            OCRRegion = OCRoutstring
        End If
        ' The second engine reads the clip from a TIFF in the temp folder named by zone, e.g. zone
        ' 2 writes 2ocrClip.tif, so a later call for the same zone overwrites it.
        If OCRSettings.OCRMode.ToLower.Contains("docufi") Or OCRSettings.OCRMode.ToLower.Contains("dual") Then
            strOCRClipFile = ModCCP.Temp_Path & "\" & iZone.ToString & "ocrClip.tif"
            _gdPictureImaging.SaveAsTIFF(mvarOCRClip, strOCRClipFile,
                        GdPicture14.TiffCompression.TiffCompressionCCITT4)

            ' The clone is released here only if the Tesseract branch has not already done so.
            If HandleImage <> 0 Then
                _gdPictureImaging.TiffCloseMultiPageFile(HandleImage)
                _gdPictureImaging.ReleaseGdPictureImage(HandleImage)
                HandleImage = 0
            End If

            ' OCR properties are set just before the clipboard OCR so the call runs with the
            ' current settings.
            SetOCRProperties()

            DocTextout = IRServices.OCRNicomClipboard(strOCRClipFile,
                intTempConfidence, zoneOCR)

            DocTextout = PrepareOCRString(DocTextout)
            ' The raw prepared text is stored first and then replaced by the cleaned result below.
            OCRRegion = DocTextout
            ocrSource = "DocNative"
            If infield.RegexRule <> "" Then
                DocTextout = IRServices.GetRegexExpression(infield.RegexRule, DocTextout)
                OCRRegion = dfCleanupResults(DocTextout, False, CStr(False))
            Else
                OCRRegion = dfCleanupResults(DocTextout, False, CStr(False))
            End If
            If OCRRegion = "" Then
                intTempConfidence = 0
            End If

            ocrConfidence = intTempConfidence
        End If

        If OCRSettings.OCRMode.ToLower.Contains("dual") Then
            ' Ties go to Tesseract, e.g. 80 against 80 keeps the Tess text and source.
            If TessConfidence >= intTempConfidence Then
                OCRRegion = OCRoutstring
                ocrConfidence = TessConfidence
                ocrSource = "Tess"
            Else
                OCRRegion = DocTextout
                ocrConfidence = intTempConfidence
                ocrSource = "DocNative"
            End If
        End If

        'cleanup OCR'd text
        If OCRRegion.Length > 0 Then
            ' Replace collapses each pair of spaces once, so a run of three spaces becomes two,
            ' not one.
            OCRRegion = Replace(OCRRegion, "  ", " ") 'replace double spaces
            ' Each leading character is removed at most once, in the order underscore, hyphen, CR,
            ' LF, e.g. "_-x" becomes "x" but "-_x" stays "_x".
            If OCRRegion.StartsWith("_") Then
                OCRRegion = Microsoft.VisualBasic.Right(OCRRegion, OCRRegion.Length - 1)
            End If
            If OCRRegion.StartsWith("-") Then
                OCRRegion = Microsoft.VisualBasic.Right(OCRRegion, OCRRegion.Length - 1)
            End If
            ' vbCrLf is two characters but only one is removed, which leaves a line feed for the
            ' next check to strip.
            If OCRRegion.StartsWith(vbCrLf) Then
                OCRRegion = Microsoft.VisualBasic.Right(OCRRegion, OCRRegion.Length - 1)
            End If
            If OCRRegion.StartsWith(vbLf) Then
                OCRRegion = Microsoft.VisualBasic.Right(OCRRegion, OCRRegion.Length - 1)
            End If
            OCRRegion = Trim(OCRRegion)
        End If
        OCRRegion = Trim(OCRRegion)
        ' The Single confidence is converted to Integer for GetTargetColor, with rounding, e.g.
        ' 79.6 is passed as 80.
        Dim NewColor As System.Drawing.Color = GetTargetColor(ocrConfidence)
        If isIndexing Then
        Else
            ' Regions are drawn only in mining mode and when AddRegion is set; zones 1 to 5 store
            ' their region IDs in intRegionIDs, and other zones are drawn but not stored.
            If AddRegion Then
                ocrRegionID = gdviewerminingOverview.AddRegion(zoneName, zoneLeft, zoneTop, zonewidth, zoneheight, GdPicture14.ForegroundMixMode.ForegroundMixModeMaskPen, NewColor)
                If iZone = 1 Then
                    intRegionIDs(1) = ocrRegionID
                ElseIf iZone = 2 Then
                    intRegionIDs(2) = ocrRegionID
                ElseIf iZone = 3 Then
                    intRegionIDs(3) = ocrRegionID
                ElseIf iZone = 4 Then
                    intRegionIDs(4) = ocrRegionID
                ElseIf iZone = 5 Then
                    intRegionIDs(5) = ocrRegionID
                End If

                gdviewerminingOverview.SetRegionEditable(ocrRegionID, True)
            End If

        End If
        WriteLog("    OCR " & zoneName & "= " & OCRRegion & "(" & ocrSource & " Confidence= " & ocrConfidence.ToString & "%", 1)
        If HandleImage <> 0 Then
            _gdPictureImaging.ReleaseGdPictureImage(HandleImage)
        End If
        HandleImage = 0
        ' Spaces are removed after logging, so the log shows the text before this step.
        If DocTypeProps.enhanceProps.zoneRemoveSpaces Then
            OCRRegion = Replace(OCRRegion, " ", "")
        End If

        Return OCRRegion


    End Function
    ''' <summary>
    ''' Confidence at or above MiningProps.QAConfidence shows light green, below it light salmon,
    ''' e.g. with a threshold of 80, a value of 80 is green and 79 is salmon.
    ''' </summary>
    Private Function GetTargetColor(inConfidence As Integer) As System.Drawing.Color
        If inConfidence >= MiningProps.QAConfidence Then
            Return System.Drawing.Color.LightGreen
        Else
            Return System.Drawing.Color.LightSalmon
        End If
    End Function
#End Region
    Private Sub btnIndexingZoomIn_Click(sender As Object, e As EventArgs) Handles btnIndexZoomIn.Click
        GdViewerIndexing.ZoomIN()
    End Sub

    Private Sub btnIndexingZoomOut_Click(sender As Object, e As EventArgs) Handles btnIndexZoomOut.Click
        GdViewerIndexing.ZoomOUT()
    End Sub

    Private Sub btnIndexingZoomWindow_Click(sender As Object, e As EventArgs) Handles btnIndexZoomWindow.Click
        GdViewerIndexing.MouseMode = GdPicture14.ViewerMouseMode.MouseModeAreaZooming
        GdViewerIndexing.Cursor = Cursors.Cross
    End Sub

    Private Sub btnIndexingTurn_Click(sender As Object, e As EventArgs) Handles btnIndexTurn.Click
        ' The viewer and the held image are both turned, so later zone clips are cut from the
        ' rotated page; TiffSelectPage first moves the image to the viewer's current page.
        GdViewerIndexing.Rotate(RotateFlipType.Rotate90FlipNone)
        _gdPictureImaging.TiffSelectPage(m_currentImage, GdViewerIndexing.CurrentPage)
        _gdPictureImaging.Rotate(m_currentImage, RotateFlipType.Rotate90FlipNone)
    End Sub

    Private Sub btnIndexingPan_Click(sender As Object, e As EventArgs) Handles btnIndexPan.Click
        GdViewerIndexing.MouseMode = GdPicture14.ViewerMouseMode.MouseModePan
    End Sub

    Private Sub TabItemIndexing_Click(sender As Object, e As EventArgs) Handles TabSettingsIndexing.Click
        ' Indexing opens only when the IndexingEnabled bit is set in the session's featureSet1
        ' mask.
        If (IRSession.featureSet1 And Feature_1.IndexingEnabled) <> 0 Then
            tabMain.SelectedTab = TabSettingsRight
            TabControlSettings.SelectedTab = TabSettingsIndexing
        Else
            popupWarning("Indexing functionality Is Not enabled for this license.")
        End If
    End Sub

    Private Sub BtnBrowseAccessDB_Click(sender As Object, e As EventArgs) Handles btnBrowseAccessDB.Click
        ' The dialog filter follows the stored database type: xls files for Excel, otherwise
        ' Access mdb files.
        If IndexProps.IndexDBType = "xls" Then
            OpenFileDialog1.Filter = "Exell|*.xls"
        Else
            OpenFileDialog1.Filter = "Access|*.mdb"
        End If

        ' The stored path is preselected only if that file still exists.
        If System.IO.File.Exists(IndexProps.IndexDBName) Then
            OpenFileDialog1.FileName = IndexProps.IndexDBName
        Else
            OpenFileDialog1.FileName = ""
        End If
        ' A chosen file is saved to both the text box and IndexProps, so the setting takes effect
        ' without another save step.
        If Me.OpenFileDialog1.ShowDialog = DialogResult.OK Then
            If OpenFileDialog1.FileName <> "" Then
                txtIndexAccessDB.Text = OpenFileDialog1.FileName
                IndexProps.IndexDBName = txtIndexAccessDB.Text
            End If

        End If
    End Sub

    ''' <summary>
    ''' SharePoint reuses the SQL group box, relabelled for a library, with the table-name field
    ''' hidden and the box moved to where the Access box sits.
    ''' </summary>
    Private Sub optSharePoint_CheckedChanged(sender As Object, e As EventArgs) Handles optSharePoint.CheckedChanged
        If optSharePoint.Checked Then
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
            ' When unchecked, only the test button is hidden; IndexDBType and the group boxes stay
            ' as they were set.
            btnSHarePointTest.Visible = False
        End If
    End Sub

    Private Sub rbIndexSQL_CheckedChanged(sender As Object, e As EventArgs) Handles rbIndexSQL.CheckedChanged
        ' SQL shows the table-name field again and uses the same SQL group box position as
        ' SharePoint.
        If rbIndexSQL.Checked Then
            IndexProps.IndexDBType = "SQL"
            gboxTargetAccess.Visible = False
            gboxTargetSQL.Visible = True
            gboxTargetSQL.Text = "SQL Server"
            lblTargetSQLDBName.Text = "Database"
            lblTableName.Visible = True
            txtTargetTableName.Visible = True
            gboxTargetSQL.Top = gboxTargetAccess.Top
        End If
    End Sub
End Class
