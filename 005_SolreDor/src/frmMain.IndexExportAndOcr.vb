' Writes mined index values to CSV and XML files beside an output file, checks the indexing
' panel's edit controls, and runs OCR on configured zones of the current page. ExportCSVXMLData
' takes a pipe-delimited value string and names its files by DocTypeProps.SaveCSVFrequency: one
' per output file, one per batch, or one per day. SaveXMLCSV writes four-field files from parallel
' name and value arrays. ValidData walks PanelIndexFile's controls and pairs each tagged one with
' EditableControlTypes and EditableRegexValues through a running counter, handing pattern checks
' to IsValidExpression. OCRRegion parses a zone string with GetZoneLocations, clips the page held
' in m_currentImage, runs one or both OCR paths chosen by ModCCP.OCRSettings.OCRMode, and in
' mining mode draws a region colored by confidence.
Imports System.IO
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports GdPicture14

Partial Public Class frmMain
  Inherits System.Windows.Forms.Form

#Region "Methods"
  ''' <summary>
  ''' inTextMined is pipe-delimited. For example "A|B|C|D" gives myCount 4, but only A, B and C
  ''' reach the XML as index1 to index3, named Zone1, Zone2 and zone3 from strValue. The CSV row
  ''' carries every value.
  ''' </summary>
  Private Sub ExportCSVXMLData(ByVal inTextMined As String, ByVal inBarcodes As String, ByVal outpath As String)
    Try

      ' Starts with FilePath because each CSV row is later prefixed with the output file's name.
      Dim strIndexFields As String = "FilePath|"
      Dim strValue As String = "Zone1|Zone2|zone3"
      Dim objStreamWriter As StreamWriter
      Dim myCount As Integer = 0
      Dim arrValues() As String = inTextMined.Split(CChar("|"))
      Dim arrIndexNames() As String = strValue.Split(CChar("|"))
      Dim i As Integer
      myCount = arrValues.Length

      ' Fields is read at positions 1 to 5. A blank name falls back to ZoneN, so the header always
      ' has six pipe-terminated columns, for example "FilePath|Invoice|Zone2|Zone3|Zone4|Zone5|".
      For i = 1 To 5
        If MiningProps.Fields(i).Name <> "" Then
          strIndexFields &= MiningProps.Fields(i).Name & "|"
        Else
          strIndexFields &= "Zone" & i.ToString & "|"
        End If
      Next

      'first export csv
      If IndexProps.SaveToCSV Or MiningProps.SaveCSV Then
        Dim strCSVFile As String

        ' Frequency 0 names the CSV after the output file (C:\out\doc7.pdf gives C:\out\doc7.csv).
        ' 1 makes one file per date and batch count. Any other value makes one file per date.
        If DocTypeProps.SaveCSVFrequency = 0 Then
          strCSVFile = Path.GetDirectoryName(outpath) & "\" & Path.GetFileNameWithoutExtension(outpath) & ".csv"
        ElseIf DocTypeProps.SaveCSVFrequency = 1 Then
          strCSVFile = Path.GetDirectoryName(outpath) & "\" & Now.Date.ToString("yyyy-MM-dd") & "(QCBatch" & ModCCP.IRSession.BatchCount.ToString & ").csv"
        Else
          strCSVFile = Path.GetDirectoryName(outpath) & "\" & Now.Date.ToString("yyyy-MM-dd") & ".csv"
        End If

        ' Appending keeps earlier rows in a shared daily or batch file. A per-file CSV that
        ' already exists is also appended to, not replaced.
        If File.Exists(strCSVFile) = True Then
          objStreamWriter = File.AppendText(strCSVFile)
        Else
          objStreamWriter = File.CreateText(strCSVFile)
        End If

        ' The row becomes file name, then values. Barcodes are concatenated directly with no
        ' separator added, so any column break must already be in inBarcodes.
        inTextMined = Path.GetFileName(outpath) & "|" & inTextMined
        If inBarcodes <> "" Then
          inTextMined &= inBarcodes
        End If
        ' Unless RemoveCSVHeader is set, the header is written only while the file is still
        ' empty.
        If Not DocTypeProps.RemoveCSVHeader AndAlso objStreamWriter.BaseStream.Length = 0 Then
          objStreamWriter.WriteLine(strIndexFields)
        End If
        ' Every single quote becomes a double quote, so values wrapped in ' inside inTextMined
        ' come out wrapped in ".
        objStreamWriter.WriteLine(Replace(inTextMined, "'", Chr(34)))
        objStreamWriter.Close()

        ' Only per-file mode reports "Saved". Daily and batch modes report "Appended" even when
        ' the file was just created.
        If DocTypeProps.SaveCSVFrequency = 0 Then
          popupNotification("   Saved CSV File " & Path.GetFileName(strCSVFile))
        Else
          popupNotification("   Appended CSV File " & Path.GetFileName(strCSVFile))
        End If

      End If

      'second export xml
      If IndexProps.SaveTOXML Or MiningProps.SaveXML Then
        Dim strXMLFile As String = ""
        ' Uses the same frequency rule as the CSV. In batch mode, though, the name uses "(Batch
        ' n)" where the CSV uses "(QCBatch n)", so the two files of one batch have different
        ' names.
        If DocTypeProps.SaveCSVFrequency = 0 Then
          strXMLFile = Path.GetDirectoryName(outpath) & "\" & Path.GetFileNameWithoutExtension(outpath) & ".xml"
        ElseIf DocTypeProps.SaveCSVFrequency = 1 Then
          strXMLFile = Path.GetDirectoryName(outpath) & "\" & Now.Date.ToString("yyyy-MM-dd") & "(Batch" & ModCCP.IRSession.BatchCount.ToString & ").xml"
        Else
          strXMLFile = Path.GetDirectoryName(outpath) & "\" & Now.Date.ToString("yyyy-MM-dd") & ".xml"
        End If

        Dim strXML As String
        ' With daily or batch naming an existing file's records are kept: the new ones go before
        ' its closing tag, so the file keeps one root.
        Dim priorXML As String = ""
        If DocTypeProps.SaveCSVFrequency <> 0 AndAlso File.Exists(strXMLFile) Then
          ' Removes every closing root tag and trailing whitespace, but keeps the declaration and
          ' opening tag, so the old records can be written back and more added after them.
          priorXML = File.ReadAllText(strXMLFile).Replace("</Index>", "").TrimEnd()
        End If
        ' CreateText truncates the file, which is why the old content has to be read into priorXML
        ' first.
        objStreamWriter = File.CreateText(strXMLFile)
        Using objStreamWriter
        If priorXML = "" Then
          objStreamWriter.WriteLine("<?xml version=""1.0"" ?>")
          objStreamWriter.WriteLine("<Index>")
        Else
          objStreamWriter.WriteLine(priorXML)
        End If
        Dim Index As Integer = 0
        ' The bound is the smaller of the value count and the three names. With two values only
        ' index1 and index2 are written; values past the third are dropped.
        For i = 0 To Math.Min(myCount, arrIndexNames.Length) - 1
          ' Index counts only the records actually written, so element names stay consecutive even
          ' when a name is Nothing and skipped.
          strXML = "<index" & Index + 1

          If Not IsNothing(arrIndexNames(i)) Then
            If arrIndexNames(i).ToLower = "filepath" Then
              arrValues(i) = outpath
            End If
            ' SecurityElement.Escape turns &, <, >, " and ' into entities in the value. The name
            ' attribute is written unescaped.
            strXML &= " name=""" & arrIndexNames(i) & """>" & System.Security.SecurityElement.Escape(arrValues(i))
            strXML &= "</index" & Index + 1 & ">"
            objStreamWriter.WriteLine(strXML)
            Index += 1
          End If

        Next
        objStreamWriter.WriteLine("</Index>")
        objStreamWriter.Close()
        End Using
      End If
    Catch ex As Exception
      ' Any exception, from I/O, a locked file or an array index, ends the export after logging at
      ' level 1 and showing a warning. A file written earlier in the call stays on disk.
      ModuleComm.WriteLog("    CSV/XML export failed: " & ex.Message, 1)
      popupWarning("CSV/XML export failed: " + ex.Message)
    End Try
  End Sub
  ''' <summary>
  ''' Reads only positions 1 to 4 of strxmlname and strXMLValue, so both arrays need at least five
  ''' elements; otherwise the index error is caught below. Both output files are recreated on every
  ''' call, never appended to.
  ''' </summary>
  Private Sub SaveXMLCSV(ByVal InProps As ModuleStartUp.MiningDef,
                            ByVal destFilePath As String,
                            ByVal strxmlname() As String,
                            ByVal strXMLValue() As String)

    Try
      Dim objStreamWriter As StreamWriter
      Dim sampleString As String
      Dim strValueString As String = ""
      Dim strNameString As String = ""
      Dim strRecordString As String = ""
      Dim strXML As String
      Dim i As Integer
      Dim Index As Integer = 0

      Dim fielcount As Integer = 4
      Dim targetDirectory As String
      targetDirectory = Path.GetDirectoryName(destFilePath)

      ' Creates the destination folder first so that the CreateText calls below cannot fail on a
      ' missing path.
      If Not Directory.Exists(targetDirectory) Then
        Directory.CreateDirectory(targetDirectory)
      End If

      If MiningProps.SaveCSV Then
        For i = 1 To fielcount
          sampleString = strXMLValue(i)
          sampleString = Replace(sampleString, "'", "''")
          strRecordString &= "'" & sampleString & "',"
          ' Header names are only collected when a header will be written. Both the header and the
          ' record line end with a trailing comma.
          If Not DocTypeProps.RemoveCSVHeader Then
            strNameString &= strxmlname(i) & ","
          End If
        Next
        objStreamWriter = File.CreateText(Path.GetDirectoryName(destFilePath) & "\" & Path.GetFileNameWithoutExtension(destFilePath) & ".csv")
        Using objStreamWriter
        If Not DocTypeProps.RemoveCSVHeader Then
          objStreamWriter.WriteLine(strNameString)
        End If
        objStreamWriter.WriteLine(Replace(strRecordString, "'", Chr(34)))
        objStreamWriter.Close()
        End Using
      End If

      'now write the out put for the xml
      If MiningProps.SaveXML Then
        ' Both branches build the same path, from destFilePath's folder and base name with an .xml
        ' extension.
        If MiningProps.FolderString = "" Then
          strXML = Path.GetDirectoryName(destFilePath) & "\" & Path.GetFileNameWithoutExtension(destFilePath) & ".xml"
        Else
          strXML = Path.GetDirectoryName(destFilePath) & "\" & Path.GetFileNameWithoutExtension(destFilePath) & ".xml"
        End If

        objStreamWriter = File.CreateText(strXML)
        Using objStreamWriter
        objStreamWriter.WriteLine("<?xml version=""1.0"" ?>")
        objStreamWriter.WriteLine("<Index>")
        For i = 1 To fielcount
          strValueString = "<index" & Index + 1
          If Not IsNothing(strxmlname(i)) Then
            ' A field named filepath gets destFilePath as its value. The assignment writes into
            ' the caller's array, since arrays are passed by reference.
            If strxmlname(i).ToLower = "filepath" Then
              strXMLValue(i) = destFilePath
            End If
            strValueString = strValueString & " name=" & Chr(34) & strxmlname(i) & Chr(34) & ">" & System.Security.SecurityElement.Escape(strXMLValue(i))
            strValueString &= "</index" & Index + 1 & ">"
            objStreamWriter.WriteLine(strValueString)
            Index += 1
          End If
        Next
        objStreamWriter.WriteLine("</Index>")
        objStreamWriter.Close()
        End Using
      End If

    Catch ex As Exception
      ModuleComm.WriteLog("    CSV/XML save failed: " & ex.Message, 1)
      popupWarning("CSV/XML save failed: " + ex.Message)
    End Try
  End Sub
#End Region

#Region "IndexingTab"
  Private Sub btnClearIndex_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClearIndex.Click
    ClearIndexFields()
  End Sub
  ''' <summary>
  ''' Resets only the direct TextBox and ComboBox children of PanelIndexFile, clearing their text
  ''' and setting the background back to white. DateTimePickers keep their values, and any exception
  ''' is ignored.
  ''' </summary>
  Private Sub ClearIndexFields()
    Try
      Dim ctl As Control
      For Each ctl In PanelIndexFile.Controls
        If TypeOf ctl Is TextBox Or TypeOf ctl Is ComboBox Then
          ctl.Text = ""
          ctl.BackColor = Color.White
        End If
      Next
    Catch ex As Exception

    End Try
  End Sub
  Private Sub PicOCR_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOCRField.Click
    ' Area-selection mode makes the next drag on the viewer select a zone. lblMouse shows the tag
    ' of myTextControl as a hint for which field the zone will fill.
    GdViewerIndexing.MouseMode = GdPicture14.ViewerMouseMode.MouseModeAreaSelection
    GdViewerIndexing.Cursor = Cursors.Cross
    If Not IsNothing(myTextControl) Then
      lblMouse.Text = CStr(myTextControl.Tag)
      lblMouse.Visible = True
    End If
  End Sub
  Private Sub btnIndexingFitWidth_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnIndexingFitWidth.Click
    ' Fitting to the viewer hides the mouse-mode hint label.
    GdViewerIndexing.SetZoomFitViewer()
    lblMouse.Text = "Zoom"
    lblMouse.Visible = False
  End Sub

  ''' <summary>
  ''' True while fields remain to edit. For example, CurrentEditCOntrol 3 with EditableCount 5 gives
  ''' True, and 5 with 5 gives False.
  ''' </summary>
  Private Function HasMoreTextControls() As Boolean
    If CurrentEditCOntrol >= EditableCount Then
      Return False
    Else
      Return True
    End If
  End Function

  ''' <summary>
  ''' Controls are read in the panel's collection order. i starts at 1 and goes up only for tagged
  ''' TextBox, ComboBox or DateTimePicker controls, so EditableControlTypes and EditableRegexValues
  ''' must be stored in that same order. The first failure returns False, with a warning unless
  ''' DisablePrompts is set.
  ''' </summary>
  Private Function ValidData() As Boolean
    Dim editCtl As Control
    Dim InValue As String = ""
    Dim tagValue As String = ""
    Dim msg As String = ""
    Dim i As Integer = 1

    For Each editCtl In PanelIndexFile.Controls

      InValue = ""
      tagValue = ""
      If TypeOf editCtl Is TextBox Or TypeOf editCtl Is ComboBox Or TypeOf editCtl Is DateTimePicker Then
        If editCtl.Tag IsNot Nothing Then
          tagValue = editCtl.Tag.ToString
        End If
      End If

      If TypeOf editCtl Is TextBox Then
        ' Only TextBoxes whose names start with txtValue_ get the date, numeric or pattern checks.
        If Mid(editCtl.Name, 1, 9) = "txtValue_" Then
          InValue = Trim(editCtl.Text)

          If EditableControlTypes(i).ToLower = "date" Then
            ' An empty date skips the type checks and jumps to the required-field test, so it
            ' fails only if the field is required.
            If InValue = "" Then
              GoTo skip
            End If
            Try
              Dim dateValue As DateTime
              ' The text must match IRSession.DateFormat exactly, parsed with en-US culture. It
              ' must also pass IsDate below, which uses the current culture, so a value in a
              ' different field order fails.
              If DateTime.TryParseExact(InValue, ModCCP.IRSession.DateFormat,
                                           New CultureInfo("en-US"),
                                           DateTimeStyles.None, dateValue) Then

              Else
                msg = "The field " & tagValue & " is not a valid date entry! " & IndexProps.IndexDateSource
                If IndexProps.DisablePrompts = False Then
                  popupWarning(msg)
                End If
                Return False
              End If

            Catch ex As Exception
              msg = "The field " & tagValue & " is not a valid date entry! " & IndexProps.IndexDateSource
              If IndexProps.DisablePrompts = False Then
                popupWarning(msg)
              End If
              Return False
            End Try

            If Not IsDate(InValue) Then
              msg = "The field " & tagValue & " is not a valid date entry! " & IndexProps.IndexDateSource
              If IndexProps.DisablePrompts = False Then
                popupWarning(msg)
              End If
              Return False
            End If

          ElseIf EditableControlTypes(i).ToLower = "numeric" Then
            ' Empty numeric fields pass here. Any non-empty text must satisfy VB's IsNumeric.
            If Not IsNumeric(InValue) And InValue <> "" Then
              msg = "The field " & tagValue & " is not a valid Numeric entry! "
              If IndexProps.DisablePrompts = False Then
                popupWarning(msg)
              End If
              Return False
            End If
          Else
            'check to see if it matches the regex
            If EditableRegexValues(i) <> "" Then
              ' The pattern check runs only when the control has a rule and its trimmed value is
              ' not blank.
              If Trim(InValue) <> "" Then
                ' With AutoIndex on, a "noocrvalue" entry skips the rule check for this control
                ' only.
                If IndexProps.AutoIndex And InValue.ToLower = "noocrvalue" Then
                  'skip the test
                ElseIf IsValidExpression(EditableRegexValues(i), InValue, tagValue) = False Then
                  Return False
                End If
              End If
            End If
          End If
        End If

      ElseIf TypeOf editCtl Is ComboBox Then
        ' A ComboBox value is read only when the name starts with combValue_. Other tagged combos
        ' keep InValue empty, so they fail if required.
        If Mid(editCtl.Name, 1, 10) = "combValue_" Then
          InValue = Trim(editCtl.Text)
        End If
      End If
skip:

      ' A DateTimePicker always has its text checked against the required list.
      If TypeOf editCtl Is DateTimePicker Then
        InValue = Trim(editCtl.Text)
      End If

      ' Required fields are matched by tag text. Only tagged controls move the counter, which
      ' keeps it aligned with the editable-field arrays.
      If tagValue <> "" Then
        If arrRequiredFields.Contains(tagValue) Then
          If Trim(InValue) = "" Then 'value is required
            msg = "Please enter values into all required fields."
            If IndexProps.DisablePrompts = False Then
              popupWarning(msg)
            End If
            Return False
          End If
        End If
        i += 1
      End If

    Next
    Return True
  End Function
  ''' <summary>
  ''' A direct Regex match passes at once. Otherwise the rule and the value are each wrapped in "Z"
  ''' and given to IRServices.MatchRegexPattern, and that result decides, with a warning on failure.
  ''' </summary>
  Private Function IsValidExpression(ByVal inRule As String, ByVal InValue As String, ByVal inField As String) As Boolean
    CheckDebugging()
    Dim rgxOptions As RegexOptions
    Try
      Dim msg As String = ""
      ' The Regex options are taken from ModCCP.SetRegexOptions, not set per rule.
      rgxOptions = ModCCP.SetRegexOptions

      Dim regexRule As New Regex(inRule, rgxOptions)
      If regexRule.IsMatch(InValue) Then
        Return True
      End If

      For Each regMatch As Match In regexRule.Matches(InValue)
        If regMatch.Value <> "" Then
          Return CBool(regMatch.Value)
        Else
          Return CBool(regMatch.Groups.Item(1).Value)
        End If
      Next

      If IRServices.MatchRegexPattern("Z" & inRule & "Z", "Z" & InValue & "Z") = False Then
        msg = "The value '" & InValue & "' does not match " & inField & "'s validation rule '" & inRule & "'."
        If IndexProps.DisablePrompts = False Then
          popupWarning(msg)
        End If
        Return False
      Else
        Return True
      End If

    Catch ex As Exception
      ' An invalid pattern or any other exception fails the value with a warning.
      If IndexProps.DisablePrompts = False Then
        popupWarning("The validation rule for " & inField & " could not be applied: " & ex.Message)
      End If
      Return False
    End Try
  End Function
#End Region

#Region "Ocr"
  ''' <summary>
  ''' Expects "tag:left:top:width:height[:page]". For example, "aocr:100:50.6:300:40:last" with
  ''' AnchorLeft 5 and AnchorTop 10 gives left 105, top 61, width 300, height 40 and page 99.
  ''' Exceptions are swallowed, so a short string leaves the later ByRef values unchanged.
  ''' </summary>
  Private Sub GetZoneLocations(ByVal zonestring As String,
                              ByRef zoneLeft As Integer,
                              ByRef zoneTop As Integer,
                              ByRef zonewidth As Integer,
                              ByRef zoneheight As Integer,
                              ByRef zonePage As Integer)
    Try
      Dim myzones = Split(zonestring, ":")
      ' Parsing through CDbl accepts decimal coordinates. CInt rounds half to even, so 12.5
      ' becomes 12.
      zoneLeft = CInt(CDbl(Trim(myzones(1))))
      zoneTop = CInt(CDbl(Trim(myzones(2))))
      zonewidth = CInt(CDbl(Trim(myzones(3))))
      zoneheight = CInt(CDbl(Trim(myzones(4))))
      Dim strPage As String = ""

      ' Only zones whose tag starts with aocr are shifted by the mining anchor offsets.
      If myzones(0).ToLower.StartsWith("aocr") Then
        zoneTop += MiningProps.AnchorTop
        zoneLeft += MiningProps.AnchorLeft
      End If

      ' A page is read only when there are exactly six parts. "last..." maps to 99, a number is
      ' used as is, and anything else gives page 1.
      If myzones.Length = 6 Then
        strPage = Trim(myzones(5))
        'support the last page code
        If strPage.ToLower.StartsWith("last") Then
          zonePage = 99
        ElseIf IsNumeric(strPage) Then
          zonePage = CInt(strPage)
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
  ''' Returns the cleaned zone text and sets ocrConfidence and ocrSource. With isIndexing False, it
  ''' OCRs the mining render and can draw an editable region on gdviewerminingOverview.
  ''' </summary>
  Private Function OCRRegion(ByVal intPage As Integer, ByVal iZone As Integer,
                              ByVal infield As ModuleStartUp.structTextMining,
                              ByRef ocrConfidence As Single,
                              ByVal isIndexing As Boolean, ByRef ocrSource As String, _
                              Optional ByVal AddRegion As Boolean = True) As String
    Dim rectHDefLeft As Single
    Dim rectHDefTop As Single
    Dim rectHDefWidth As Single
    Dim rectHDefHeight As Single
    Dim strText As String = ""
    Dim imageTemp As Integer
    Dim zonePage As Integer = 1
    ocrConfidence = 0

    Dim strZone As String = infield.zoneLocation
    Dim myLang As String = infield.ocrChars
    Dim name As String = "field" & iZone.ToString
    Dim targetColor As Color
    Dim intRegionId As Integer
    Dim regionResult As Integer

    If strZone = "" Then
      ocrConfidence = 0
      Return strText
    End If

    ' Zone strings shorter than four characters return empty text, with confidence left at 0.
    If strZone.Length < 4 Then
      Return strText
    End If

    GetZoneLocations(strZone, rectHDefLeft, rectHDefTop, _
                     rectHDefWidth, rectHDefHeight, zonePage)

    ' Zero width, which includes a string that failed to parse before the width, returns empty
    ' text.
    If rectHDefWidth = 0 Then
      Return ""
    End If

    ' Mining mode always OCRs mvarrenderpage. Indexing keeps whatever image m_currentImage already
    ' holds.
    If isIndexing = False Then
      m_currentImage = mvarrenderpage
    End If
    GDcurrentPDF.SelectPage(zonePage)

    ' A page is rendered at RenderDPI only when no image handle exists yet; an existing handle is
    ' reused as is.
    If m_currentImage = 0 Then
      m_currentImage = GDcurrentPDF.RenderPageToGdPictureImage(CSng(ModCCP.IRSession.RenderDPI), True, 0)
    End If

    ' imageTemp is a fresh local, so a clone is always made here. It is used only for the page
    ' size and is released on every exit path.
    If imageTemp = 0 Then
      imageTemp = _gdPictureImaging.CreateClonedGdPictureImage(m_currentImage)
    End If

    If imageTemp = 0 Then
      ModuleComm.WriteLog("Problem loading image handle", 1)
      Return ""
    End If

    Dim pageWidth As Double = _gdPictureImaging.GetWidth(imageTemp)
    Dim pageheight As Double = _gdPictureImaging.GetHeight(imageTemp)

    ' Only the zone's left edge is checked against the page width before the clip is taken.
    If pageWidth < rectHDefLeft Then
      popupNotification("  Warning, OCR zone location is out of the pages boundary.")
      _gdPictureImaging.ReleaseGdPictureImage(imageTemp)
      Return ""
    End If

    ' The clip comes from m_currentImage, not the clone. PerformZoneEnhancements then works on
    ' that clip.
    mvarOCRClip = _gdPictureImaging.CreateClonedGdPictureImageArea(m_currentImage, CInt(rectHDefLeft), CInt(rectHDefTop), CInt(rectHDefWidth), CInt(rectHDefHeight))

    IRServices.PerformZoneEnhancements(mvarOCRClip)

    Dim CONF1, CONF2 As Single
    Dim TEXT1, TEXT2, TEXT3 As String
    TEXT1 = ""
    TEXT2 = ""
    TEXT3 = ""
    CONF1 = 0
    CONF2 = 0

    ' Tess ___________________________________________________________________
    If ModCCP.OCRSettings.OCRMode.ToLower.Contains("tess") Or ModCCP.OCRSettings.OCRMode.ToLower.Contains("dual") Then
      IRServices.GDSetOCRROI(0, 0, 0, 0)
      TEXT2 = IRServices.GDOcrClipboard("", mvarOCRClip, CONF2, regionResult, myLang)
      _gdPictureImaging.TiffCloseMultiPageFile(imageTemp)
      _gdPictureImaging.ReleaseGdPictureImage(imageTemp)
      imageTemp = 0

      TEXT2 = ModCCP.PrepareOCRString(TEXT2)

      ocrSource = "Tess"
      ' With a rule, the text is cut down to the regex result and cleaned, and its confidence is
      ' recomputed from the result. Without a rule it is only cleaned.
      If infield.RegexRule <> "" Then
        TEXT2 = IRServices.GetRegexExpression(infield.RegexRule, TEXT2)
        TEXT2 = dfCleanupResults(TEXT2, False, "False")
        CONF2 = IRServices.GetOCRConfidence(TEXT2, CInt(CONF2))
      Else
        TEXT2 = dfCleanupResults(TEXT2, False, "False")
      End If

      ' An empty result forces confidence to 0, so it loses the dual-mode comparison.
      If TEXT2 = "" Then CONF2 = 0
      ocrConfidence = CONF2
      strText = TEXT2
    End If
    ' DOCU ______________________________
    If ModCCP.OCRSettings.OCRMode.ToLower.Contains("lanmerix") Or ModCCP.OCRSettings.OCRMode.ToLower.Contains("dual") Then

      ' This path reads from a file: the clip is saved as a CCITT4 TIFF in the temp folder, named
      ' by zone number and overwritten on the next OCR of that zone.
      Dim tempClipPath As String = ModCCP.Temp_Path() & "\" & iZone.ToString & "ocrClip.tif"
      _gdPictureImaging.SaveAsTIFF(mvarOCRClip, tempClipPath, TiffCompression.TiffCompressionCCITT4)
      ' Releases the clone here when the first path did not run.
      If imageTemp <> 0 Then
        _gdPictureImaging.TiffCloseMultiPageFile(imageTemp)
        _gdPictureImaging.ReleaseGdPictureImage(imageTemp)
        imageTemp = 0
      End If

      SetOCRProperties()

      TEXT1 = IRServices.OCRNicomClipboard(tempClipPath, CONF1, myLang)

      TEXT1 = ModCCP.PrepareOCRString(TEXT1)
      strText = TEXT1

      ocrSource = "DocNative"
      If infield.RegexRule <> "" Then
        TEXT1 = IRServices.GetRegexExpression(infield.RegexRule, TEXT1)
        strText = dfCleanupResults(TEXT1, False, "False")

      Else
        strText = dfCleanupResults(TEXT1, False, "False")
      End If

      If strText = "" Then CONF1 = 0
      ocrConfidence = CONF1
    End If

    If ModCCP.OCRSettings.OCRMode.ToLower.Contains("dual") Then

      ' Dual mode keeps the higher confidence, and ties go to Tess. For example, CONF2 80 against
      ' CONF1 85 picks the DocNative text.
      If CONF2 >= CONF1 Then
        strText = TEXT2
        ocrConfidence = CONF2
        ocrSource = "Tess"
      Else
        strText = TEXT1
        ocrConfidence = CONF1
        ocrSource = "DocNative"
      End If
    End If

    If strText.Length > 0 Then
      ' Each pair of spaces becomes one, in a single pass, so four spaces end up as two. One
      ' leading "_" and then one leading "-" are removed.
      strText = Replace(strText, "  ", " ")
      If strText.StartsWith("_") Then
        strText = Microsoft.VisualBasic.Right(strText, strText.Length - 1)
      End If
      If strText.StartsWith("-") Then
        strText = Microsoft.VisualBasic.Right(strText, strText.Length - 1)
      End If
      ' Right drops only one character, so a leading CR LF leaves the LF, which the next check
      ' removes: CR LF X becomes LF X and then X.
      If strText.StartsWith(vbCrLf) Then
        strText = Microsoft.VisualBasic.Right(strText, strText.Length - 1)
      End If
      If strText.StartsWith(vbLf) Then
        strText = Microsoft.VisualBasic.Right(strText, strText.Length - 1)
      End If
      strText = Trim(strText)
    End If

    strText = Trim(strText)
    ' Confidence is rounded half to even before the comparison in GetTargetColor: 79.5 becomes 80.
    targetColor = GetTargetColor(CInt(ocrConfidence))

    If isIndexing = False Then
      ' Regions use the zone's anchor-shifted coordinates. Only zones 1 to 5 have their region IDs
      ' kept in intRegionIDs; other zone numbers are drawn but not recorded.
      If AddRegion Then
        intRegionId = gdviewerminingOverview.AddRegion(name, CInt(rectHDefLeft), CInt(rectHDefTop), CInt(rectHDefWidth), CInt(rectHDefHeight), ForegroundMixMode.ForegroundMixModeMASKPEN, targetColor)
        If iZone = 1 Then
          intRegionIDs(1) = intRegionId
        ElseIf iZone = 2 Then
          intRegionIDs(2) = intRegionId
        ElseIf iZone = 3 Then
          intRegionIDs(3) = intRegionId
        ElseIf iZone = 4 Then
          intRegionIDs(4) = intRegionId
        ElseIf iZone = 5 Then
          intRegionIDs(5) = intRegionId
        End If
        gdviewerminingOverview.SetRegionEditable(intRegionId, True)
      End If
    End If

    ' Logs at level 1 before space removal, so the log shows the text with its spaces.
    ModuleComm.WriteLog("    OCR " & name & "= " & strText & "(" & ocrSource & " Confidence= " & ocrConfidence.ToString & "%", 1)
    If imageTemp <> 0 Then
      _gdPictureImaging.ReleaseGdPictureImage(imageTemp)
    End If
    imageTemp = 0

    If DocTypeProps.enhanceProps.zoneRemoveSpaces Then
      strText = Replace(strText, " ", "")
    End If
    Return strText
  End Function
  ''' <summary>
  ''' Green at or above MiningProps.QAConfidence, salmon below it.
  ''' </summary>
  Private Function GetTargetColor(ByVal inConfidence As Integer) As Color
    If inConfidence >= MiningProps.QAConfidence Then
      Return Color.LightGreen
    Else
      Return Color.LightSalmon
    End If
  End Function
#End Region

#Region "Work_Indexing"

  Private Sub btnIndexingZoomIn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnIndexZoomIn.Click
    GdViewerIndexing.ZoomIN()
  End Sub
  Private Sub btnIndexingZoomOut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnIndexZoomOut.Click
    GdViewerIndexing.ZoomOUT()
  End Sub
  Private Sub btnIndexingZoomWindow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnIndexZoomWindow.Click
    GdViewerIndexing.MouseMode = GdPicture14.ViewerMouseMode.MouseModeAreaZooming
    GdViewerIndexing.Cursor = Cursors.Cross
  End Sub
  Private Sub btnIndexingTurn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnIndexTurn.Click

    ' Rotates both the viewer and the current page of m_currentImage, so later zone clips are cut
    ' from the rotated pixels.
    GdViewerIndexing.Rotate(System.Drawing.RotateFlipType.Rotate90FlipNone)
    _gdPictureImaging.TiffSelectPage(m_currentImage, GdViewerIndexing.CurrentPage)
    _gdPictureImaging.Rotate(m_currentImage, System.Drawing.RotateFlipType.Rotate90FlipNone)

  End Sub
  Private Sub btnIndexingPan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnIndexPan.Click
    GdViewerIndexing.MouseMode = GdPicture14.ViewerMouseMode.MouseModePan
  End Sub
  Private Sub TabItemIndexing_Click(sender As Object, e As EventArgs) Handles TabSettingsIndexing.Click
    ' Bit 32 of featureSet1 controls whether the indexing settings tab opens.
    If (IRSession.featureSet1 And 32) <> 0 Then
      Me.tabMain.SelectedTab = Me.TabSettingsRight
      Me.TabControlSettings.SelectedTab = Me.TabSettingsIndexing
    Else
      popupWarning("Indexing functionality Is Not enabled for this license.")
    End If

  End Sub
#End Region

#Region "ViewUpdateIndexes"
  Private Sub BtnBrowseAccessDB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseAccessDB.Click

    ' An IndexDBType of "xls" filters for Excel files; any other type filters for Access .mdb
    ' files.
    If ModuleStartUp.IndexProps.IndexDBType = "xls" Then
      OpenFileDialog1.Filter = "Exell|*.xls"
    Else
      OpenFileDialog1.Filter = "Access|*.mdb"
    End If

    ' Preselects the configured database if it still exists on disk.
    If File.Exists(ModuleStartUp.IndexProps.IndexDBName) Then
      OpenFileDialog1.FileName = ModuleStartUp.IndexProps.IndexDBName
    Else
      OpenFileDialog1.FileName = ""
    End If

    If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
      If OpenFileDialog1.FileName <> "" Then
        txtIndexAccessDB.Text = OpenFileDialog1.FileName
        ' The chosen path is stored in IndexProps straight away, without a separate save step.
        ModuleStartUp.IndexProps.IndexDBName = txtIndexAccessDB.Text
      End If
    End If
  End Sub
  Private Sub optSharePoint_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optSharePoint.CheckedChanged
    ' SharePoint reuses the SQL group box, relabeled and moved to the Access box's position, with
    ' the table-name fields hidden.
    If optSharePoint.Checked Then
      ModuleStartUp.IndexProps.IndexDBType = "SharePoint"
      Me.gboxTargetAccess.Visible = False
      Me.gboxTargetSQL.Visible = True
      Me.gboxTargetSQL.Text = "Sharepoint"
      Me.lblTargetSQLDBName.Text = "Library"
      Me.lblTableName.Visible = False
      Me.txtTargetTableName.Visible = False
      Me.gboxTargetSQL.Top = gboxTargetAccess.Top
      btnSHarePointTest.Visible = True
    Else

      ' Unchecking only hides the test button. The rest of the layout is not restored in this
      ' handler.
      btnSHarePointTest.Visible = False

    End If
  End Sub
#End Region


End Class
