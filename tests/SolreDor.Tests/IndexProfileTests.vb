' Exercises index profiles end to end through the real windows: each test builds a uniquely named
' profile in the dbindex table, drives frmMain and its dialogs on the STA thread that OnSta
' provides, and then asserts on the values it captured. Helpers come in three kinds: some seed or
' remove profile rows with raw Jet SQL, some play the user's clicks in the order the forms need,
' and some read results back. Shared globals such as IndexProps and DefaultiniFile are copied
' before each test and put back in Finally, so later tests start from the same state.
Imports System.Windows.Forms
Imports SolreDor
Imports SolreDor.ModCCP
Imports SolreDor.mIndexFile
Imports SolreDor.ModDB
Imports SolreDor.ModuleStartUp

''' <summary>
''' Index profiles: the profile editor's own OleDb calls reach the Jet stand-in, a saved
''' profile is listed, documents are indexed with it and found by a search.
''' </summary>
Public Class IndexProfileTests
    ''' <summary>A new profile's name is the name of the program's INI file: a new one for each test.</summary>
    Private Shared Function UseNewIniFile() As String
        ' The name is "Index" plus the first 8 hex digits of a new GUID (for example
        ' Index3f2a9c1b), so no two tests share a profile.
        Dim name As String = "Index" & Guid.NewGuid.ToString("N").Substring(0, 8)
        ' The INI path is taken from the same name, so the profile the editor creates can be
        ' predicted and checked for in the combo list.
        DefaultiniFile = App_Path() & "\settings\" & name & ".ini"
        Return name
    End Function

    ''' <summary>A profile of a previous session (the editor's filepath, Client: text, DocDate: date) in the main window's settings DB.</summary>
    Private Shared Function SavedProfile(Optional fileName As String = "%filepath") As String
        ' This name is fresh and independent of the INI file, so the profile exists only as
        ' dbindex rows in the settings database.
        Dim name As String = "Index" & Guid.NewGuid.ToString("N").Substring(0, 8), resp As String = ""
        Dim conn As String = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & App_Path() & "EldaDorComposer.mdb; User Id=; Password="
        ' The filepath row is hidden (ShowUI No) and its DefaultValue is the file-name template;
        ' the last test passes Invoice_%Client here.
        Assert.True(InsertRecord("INSERT INTO dbindex (IndexName, FieldName, DataType, DefaultValue, ShowUI, DisplayName, InputBoxType) VALUES ('" &
                                 name & "', 'filepath', 'Text', '" & fileName & "', No, 'FilePath', 'TextBox ')", conn, "access", resp), resp)
        ' Each triple is FieldName, DataType and DisplayOrder, so Client comes first (1) and
        ' DocDate second (2).
        For Each f As String() In {New String() {"Client", "Text", "1"}, New String() {"DocDate", "Date", "2"}}
            Assert.True(InsertRecord("INSERT INTO dbindex (IndexName, FieldName, DataType, ShowUI, DisplayName, InputBoxType, AllowModify, DisplayOrder) VALUES ('" &
                                     name & "', '" & f(0) & "', '" & f(1) & "', Yes, '" & f(0) & "', 'TextBox', Yes, " & f(2) & ")", conn, "access", resp), resp)
            ' A column is added for each visible field, with Text as the type even for DocDate.
            InsertDocumentsColumn(f(0), conn, "Text")
        Next
        Return name
    End Function

    Private Shared Sub DeleteProfile(name As String)
        ' All of the profile's rows go, including the extra ones some tests add (Batch, Stamp,
        ' Colour); the result is ignored because this only runs as cleanup.
        InsertRecord("DELETE * FROM dbindex WHERE IndexName='" & name & "'", "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & App_Path() & "EldaDorComposer.mdb", "access", "")
    End Sub

    ''' <summary>The user fills in frmIndexField when the editor's Add opens it.</summary>
    Private Shared Sub AddField(editor As frmIndexSettings, name As String, type As String)
        ' The answer is registered before the Add click, because the click is what opens
        ' frmIndexField.
        DbJobTests.AnswerNext(Function(d) TypeOf d Is frmIndexField,
                              Sub(d)
                                  Dim fld As frmIndexField = CType(d, frmIndexField)
                                  fld.txtFieldName.Text = name
                                  fld.combType.SelectedItem = type
                                  fld.cmdOK.PerformClick()
                              End Sub)
        editor.btnIndexAdd.PerformClick()
    End Sub

    ''' <summary>As a user does: the destination folder and profile are set, the PDF is opened and the Index tab is shown.</summary>
    Private Shared Sub OpenForIndexing(f As frmMain, profile As String, pdf As String, dest As String)
        ' The destination is filled in before the file is opened, and the profile is chosen only
        ' after the settings tab has been clicked.
        f.txtDocTypeDestFolder.Text = dest
        f.TabSettingsIndexing.PerformClick()
        f.combIndexProfile.SelectedItem = profile
        ' The file dialog's answer has to be in place before the open click shows the dialog;
        ' PickFile itself retries while Mono's thumbnail lock is held.
        PickFile(pdf)
        f.btnDocsOpenFile.PerformClick()
        f.RibbonTabIndex.PerformClick()
    End Sub

    ''' <summary>A blank one-page PDF at /tmp/(profile).pdf, the document a test opens for indexing.</summary>
    Private Shared Function BlankPdf(profile As String) As String
        ' The PDF is named after the profile, so the indexed copy can be found later by its name
        ' (the LIKE in the query and the File.Exists check).
        Dim pdf As String = "/tmp/" & profile & ".pdf", doc As New GdPicture14.GdPicturePDF
        doc.NewPDF() : doc.NewPage(600, 800) : doc.SaveToFile(pdf)
        Return pdf
    End Function

    ''' <summary>
    ''' Gives "FieldName:DataType" pairs in row order, e.g.
    ''' "filepath:Text,Client:Text,DocDate:Date", or "" when LoadIndexSettings fails.
    ''' </summary>
    Private Shared Function FieldList() As String
        If Not LoadIndexSettings() Then Return ""
        Return String.Join(",", IndexDataSet.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("FieldName") & ":" & r("DataType")))
    End Function

    <Fact>
    Public Sub IndexProfileIsCreatedListedAfterARestartEditedAndDeleted()
        ' The INI path and IndexProps are copied so the Finally block can put them back whatever
        ' the test does.
        Dim ini As String = DefaultiniFile, index As IndexingDef = IndexProps
        Dim profile As String = UseNewIniFile()
        Dim created, edited, editorList, deleted As String, listedAtStart, listedAfterRestart, listedAfterDelete As Boolean
        Try
            OnSta(Sub()
                      ' A message box whose text holds this phrase is answered Yes by
                      ' AnswerDialogs; all the others are closed.
                      AnswerYes.Add("would you like it added?")
                      Using f As frmMain = OpenMainWindow()
                          ' The name is new, so the test expects it to be missing from the list
                          ' before the profile is saved.
                          listedAtStart = f.combIndexProfile.Items.Contains(profile)
                          f.TabSettingsIndexing.PerformClick()
                          ' the profile indexes into an Access DB: the settings file itself
                          f.rbIndexAccess.Checked = True
                          f.txtIndexAccessDB.Text = SettingDatabaseFile
                          ' The editor is answered by adding two fields and saving; the filepath
                          ' field is expected to come first without being added here.
                          DbJobTests.AnswerNext(Function(d) TypeOf d Is frmIndexSettings,
                                                Sub(d)
                                                    AddField(CType(d, frmIndexSettings), "Client", "Text")
                                                    AddField(CType(d, frmIndexSettings), "DocDate", "Date")
                                                    CType(d, frmIndexSettings).cmdSave.PerformClick()
                                                End Sub)
                          f.btnProfileAdd.PerformClick()
                          created = FieldList()
                      End Using
                      ' IndexProps is reset between the two windows, so the second window has to
                      ' find the profile from stored settings, as it would after a restart.
                      IndexProps = index
                      Using f As frmMain = OpenMainWindow()
                          listedAfterRestart = f.combIndexProfile.Items.Contains(profile)
                          f.TabSettingsIndexing.PerformClick()
                          f.combIndexProfile.SelectedItem = profile
                          DbJobTests.AnswerNext(Function(d) TypeOf d Is frmIndexSettings,
                                                Sub(d)
                                                    ' The editor's list is read before Amount is added,
                                                    ' so it shows only the three fields that were saved.
                                                    editorList = String.Join(",", CType(d, frmIndexSettings).lvfields.Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
                                                    AddField(CType(d, frmIndexSettings), "Amount", "Numeric")
                                                    CType(d, frmIndexSettings).cmdSave.PerformClick()
                                                End Sub)
                          f.btnEditIndexProfile.PerformClick()
                          edited = FieldList()
                          ' The Yes answer is registered before the delete click, because the
                          ' click asks for confirmation.
                          AnswerYes.Add("delete the Index Profile")
                          f.btnProfileDelete.PerformClick()
                          listedAfterDelete = f.combIndexProfile.Items.Contains(profile)
                          ' After the delete the test expects "", which comes either from a failed
                          ' load or from there being no rows.
                          deleted = FieldList()
                      End Using
                  End Sub)
            Assert.False(listedAtStart)
            Assert.Equal("filepath:Text,Client:Text,DocDate:Date", created)
            Assert.True(listedAfterRestart)
            Assert.Equal("filepath,Client,DocDate", editorList)
            Assert.Equal("filepath:Text,Client:Text,DocDate:Date,Amount:Numeric", edited)
            Assert.False(listedAfterDelete)
            Assert.Equal("", deleted)
        Finally
            ' The INI file made for this test's profile name is removed before the previous path
            ' is put back.
            File.Delete(DefaultiniFile)
            DefaultiniFile = ini : IndexProps = index
        End Try
    End Sub

    ''' <summary>Saving an internal profile in the editor keeps each field's stored default, here the filepath field's %filepath.</summary>
    <Fact>
    Public Sub SavingAnInternalProfileInTheEditorKeepsTheFieldsDefaults()
        ' The profile is seeded with the default filepath template "%filepath".
        Dim index As IndexingDef = IndexProps, profile As String = SavedProfile(), stored As DataSet = Nothing
        Try
            OnSta(Sub()
                      Using f As frmMain = OpenMainWindow()
                          f.TabSettingsIndexing.PerformClick()
                          f.combIndexProfile.SelectedItem = profile
                          ' The editor is opened with internal profiles turned on and saved
                          ' without changes, so any change to the stored default could only come
                          ' from saving.
                          f.chkUseInternalProfiles.Checked = True
                          DbJobTests.AnswerNext(Function(d) TypeOf d Is frmIndexSettings, Sub(d) CType(d, frmIndexSettings).cmdSave.PerformClick())
                          f.btnEditIndexProfile.PerformClick()
                      End Using
                  End Sub)
            ' The value is read straight from dbindex after the window closes, not from the
            ' program's loaded settings.
            stored = getDataSet("SELECT DefaultValue FROM dbindex WHERE IndexName='" & profile & "' AND FieldName='filepath'", "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & App_Path() & "EldaDorComposer.mdb", "access")
            Assert.Equal("%filepath", stored.Tables(0).Rows(0)("DefaultValue").ToString)
        Finally
            IndexProps = index : DeleteProfile(profile)
        End Try
    End Sub

    ''' <summary>A loaded document is indexed with the profile's fields, its hidden ones (no input control, a default value; the last one a [date/time]) included.</summary>
    <Fact>
    Public Sub ALoadedDocumentIsIndexedWithTheProfilesFields()
        ' Two hidden fields follow Client (1) and DocDate (2): Batch has a fixed default and Stamp
        ' has [date/time], with orders 3 and 4.
        Dim index As IndexingDef = IndexProps, profile As String = SavedProfile(), resp As String = ""
        Dim conn As String = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & App_Path() & "EldaDorComposer.mdb; User Id=; Password="
        Assert.True(InsertRecord("INSERT INTO dbindex (IndexName, FieldName, DataType, DefaultValue, ShowUI, DisplayName, InputBoxType, DisplayOrder) VALUES ('" &
                                 profile & "', 'Batch', 'Text', 'B7', No, 'Batch', 'TextBox', 3)", conn, "access", resp), resp)
        Assert.True(InsertRecord("INSERT INTO dbindex (IndexName, FieldName, DataType, DefaultValue, ShowUI, DisplayName, InputBoxType, DisplayOrder) VALUES ('" &
                                 profile & "', 'Stamp', 'Text', '[date/time]', No, 'Stamp', 'TextBox', 4)", conn, "access", resp), resp)
        InsertDocumentsColumn("Batch", conn, "Text") : InsertDocumentsColumn("Stamp", conn, "Text")
        Dim pdf As String = BlankPdf(profile), dest As String = "/tmp/" & profile, fields As String = "", indexed As DataSet = Nothing
        ' The destination folder has to exist before indexing; it is deleted with its contents in
        ' Finally.
        Directory.CreateDirectory(dest)
        Try
            OnSta(Sub()
                      Using f As frmMain = OpenMainWindow()
                          OpenForIndexing(f, profile, pdf, dest)
                          ' Only fields that have an input control get a TextBox tagged with the
                          ' field name, so the hidden Batch and Stamp are expected to be absent.
                          fields = String.Join(",", f.PanelIndexFile.Controls.OfType(Of TextBox).Select(Function(t) t.Tag))
                          ' The apostrophe in O'Neil tests quoting on the way in; the query below
                          ' doubles it ('O''Neil') to match.
                          f.PanelIndexFile.Controls.OfType(Of TextBox).First(Function(t) t.Tag = "Client").Text = "O'Neil"
                          f.btnIndexDoc2.PerformClick()
                          ' WaitFor pumps the message loop until the toast appears, because the
                          ' indexing reports its end only through that toast.
                          WaitFor(Function() Shown.Any(Function(m) m.Contains("Indexed as")))
                          ' This query runs inside OnSta because OnSta puts SettingDatabaseFile
                          ' back to its earlier value when the body ends.
                          indexed = getDataSet("SELECT * FROM Documents WHERE Client='O''Neil' AND FilePath LIKE '%" & profile & ".pdf'", "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & SettingDatabaseFile, "access")
                      End Using
                  End Sub)
            Assert.Equal("Client,DocDate", fields)
            Assert.Contains(Shown, Function(m) m.Contains("Indexed as " & dest))
            Assert.True(File.Exists(dest & "/" & profile & ".pdf"))
            Assert.Equal(1, indexed.Tables(0).Rows.Count)
            Assert.Equal("B7", indexed.Tables(0).Rows(0)("Batch").ToString)
            ' The Stamp value is passed as the failure message, so a value that is not a date
            ' shows up in the test output.
            Assert.True(IsDate(indexed.Tables(0).Rows(0)("Stamp").ToString), indexed.Tables(0).Rows(0)("Stamp").ToString)
        Finally
            IndexProps = index : DeleteProfile(profile)
            File.Delete(pdf)
            Directory.Delete(dest, True)
        End Try
    End Sub

    ''' <summary>The columns given as [(4-7)] take characters 4 to 7 of the text back to the caller.</summary>
    <Fact>
    Public Sub TextByColumnGivesTheColumnsText()
        Dim text As String = "unset"
        ' Columns are counted from 1 and the range is inclusive: in INV20260114 characters 4 to 7
        ' are 2, 0, 2 and 6, giving 2026.
        GetTextbyColumn("INV20260114", "[(4-7)]", text)
        Assert.Equal("2026", text)
    End Sub

    ''' <summary>A dropdown whose source has a blank value before its default still shows the default, and the fields after it.</summary>
    <Fact>
    Public Sub ADropdownShowsItsDefaultPastABlankSourceValue()
        Dim index As IndexingDef = IndexProps, profile As String = SavedProfile(), resp As String = "", picked As String = "", fields As String = ""
        Dim pdf As String = BlankPdf(profile), db As String = "/tmp/" & profile & ".mdb"
        ' Colour has order 0, so it comes before Client and DocDate; its default is Beta and its
        ' list comes from the Colour column of the Colours table.
        Assert.True(InsertRecord("INSERT INTO dbindex (IndexName, FieldName, DataType, DefaultValue, ShowUI, DisplayName, InputBoxType, AllowModify, DisplayOrder, DropDownSourceTable, DropDownTextField) VALUES ('" &
                                 profile & "', 'Colour', 'Text', 'Beta', Yes, 'Colour', 'DropDownBox', Yes, 0, 'Colours', 'Colour')", "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & App_Path() & "EldaDorComposer.mdb; User Id=; Password=", "access", resp), resp)
        ' The dropdown's source is a separate Access file in /tmp, with a blank row inserted
        ' before Beta.
        For Each sql As String In {"CREATE TABLE Colours (Colour VARCHAR(20))", "INSERT INTO Colours (Colour) VALUES ('')", "INSERT INTO Colours (Colour) VALUES ('Beta')"}
            Assert.True(InsertRecord(sql, "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & db & "; User Id=; Password=", "access", resp), resp)
        Next
        Try
            OnSta(Sub()
                      Using f As frmMain = OpenMainWindow()
                          f.TabSettingsIndexing.PerformClick()
                          f.combIndexProfile.SelectedItem = profile
                          ' The index database is pointed at that file after the profile is chosen
                          ' and before the document is opened, when the dropdown is filled.
                          IndexProps.IndexDBType = "Access"
                          IndexProps.IndexDBName = db
                          PickFile(pdf)
                          f.btnDocsOpenFile.PerformClick()
                          f.RibbonTabIndex.PerformClick()
                          ' Single also checks that the panel holds exactly one ComboBox.
                          picked = f.PanelIndexFile.Controls.OfType(Of ComboBox).Single.Text
                          fields = String.Join(",", f.PanelIndexFile.Controls.OfType(Of TextBox).Select(Function(t) t.Tag))
                      End Using
                  End Sub)
            Assert.Equal("Beta", picked)
            Assert.Equal("Client,DocDate", fields)
        Finally
            IndexProps = index : DeleteProfile(profile)
            File.Delete(pdf) : File.Delete(db)
        End Try
    End Sub

    ''' <summary>A file-name template with capitals keeps them: Invoice_%Client names the document Invoice_Acme.pdf.</summary>
    <Fact>
    Public Sub TheIndexedFileNameKeepsTheCaseOfItsTemplate()
        ' The template has capitals, so with Client set to Acme the expected file name is
        ' Invoice_Acme.pdf, case kept.
        Dim index As IndexingDef = IndexProps, profile As String = SavedProfile("Invoice_%Client")
        Dim pdf As String = BlankPdf(profile), dest As String = "/tmp/" & profile
        Directory.CreateDirectory(dest)
        Try
            OnSta(Sub()
                      Using f As frmMain = OpenMainWindow()
                          OpenForIndexing(f, profile, pdf, dest)
                          f.PanelIndexFile.Controls.OfType(Of TextBox).First(Function(t) t.Tag = "Client").Text = "Acme"
                          f.btnIndexDoc2.PerformClick()
                          ' On failure the message lists every text that was shown, joined with "
                          ' / ".
                          Assert.True(WaitFor(Function() Shown.Any(Function(m) m.Contains("Indexed as " & dest))), String.Join(" / ", Shown))
                      End Using
                  End Sub)
            ' The destination folder must hold exactly that one file and nothing else.
            Assert.Equal({"Invoice_Acme.pdf"}, Directory.GetFiles(dest).Select(Function(p) Path.GetFileName(p)))
        Finally
            IndexProps = index : DeleteProfile(profile)
            File.Delete(pdf)
            Directory.Delete(dest, True)
        End Try
    End Sub

    ''' <summary>With auto-index on, a field holding the no-OCR placeholder does not end the checks: an empty required field after it still stops the indexing.</summary>
    <Fact>
    Public Sub AnAutoIndexPlaceholderLeavesTheRequiredFieldsAfterItChecked()
        Dim index As IndexingDef = IndexProps, profile As String = SavedProfile(), resp As String = ""
        Dim conn As String = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & App_Path() & "EldaDorComposer.mdb"
        ' Client gets an uppercase-only rule; NoOCRValue contains lowercase letters, so it would
        ' not match the rule.
        Assert.True(InsertRecord("UPDATE dbindex SET RegexRule='^[A-Z]+$' WHERE IndexName='" & profile & "' AND FieldName='Client'", conn, "access", resp), resp)
        ' DocDate becomes required and is left empty, so the required check should still stop the
        ' indexing.
        Assert.True(InsertRecord("UPDATE dbindex SET Required=Yes WHERE IndexName='" & profile & "' AND FieldName='DocDate'", conn, "access", resp), resp)
        Dim pdf As String = BlankPdf(profile), dest As String = "/tmp/" & profile
        Directory.CreateDirectory(dest)
        Try
            OnSta(Sub()
                      Using f As frmMain = OpenMainWindow()
                          OpenForIndexing(f, profile, pdf, dest)
                          f.chkAutoIndex.Checked = True
                          f.PanelIndexFile.Controls.OfType(Of TextBox).First(Function(t) t.Tag = "Client").Text = "NoOCRValue"
                          f.btnIndexDoc2.PerformClick()
                          ' No file may reach the destination folder, checked right after the
                          ' click.
                          Assert.Empty(Directory.GetFiles(dest))
                          Assert.True(WaitFor(Function() Shown.Any(Function(m) m.Contains("required fields"))), String.Join(" / ", Shown))
                      End Using
                  End Sub)
        Finally
            IndexProps = index : DeleteProfile(profile)
            File.Delete(pdf)
            Directory.Delete(dest, True)
        End Try
    End Sub

    <Fact>
    Public Sub ASearchListsTheDocumentsIndexedWithAValue()
        ' The client value includes the unique profile name, so only this test's documents match
        ' the search.
        Dim index As IndexingDef = IndexProps, profile As String = SavedProfile(), client As String = "Acme " & profile, found As New List(Of String)
        Try
            OnSta(Sub()
                      Using f As frmMain = OpenMainWindow()
                          f.RibbonTabSearch.PerformClick()
                          f.cmbSearchDB2.SelectedItem = profile
                          For Each d As String In {"a", "b"}
                              ' Each call indexes two fields with a value count of 2 and a new
                              ' GUID, into paths a and b; the test expects every call to succeed.
                              Assert.True(IndexToDB({"Client", "DocDate"}, {client, "01/02/2026"}, 2, "/tmp/" & profile & d & ".pdf", Guid.NewGuid.ToString))
                          Next
                          ' A third document with a different client must not be counted in the
                          ' search for client.
                          Assert.True(IndexToDB({"Client"}, {"Other " & profile}, 1, "/tmp/" & profile & "c.pdf", Guid.NewGuid.ToString))
                          For Each value As String In {client, "None " & profile}
                              ' The Client text box in the index panel doubles as the search
                              ' input.
                              f.PanelIndexFile.Controls.OfType(Of TextBox).First(Function(t) t.Tag = "Client").Text = value
                              f.btnIndexingSearch1.PerformClick()
                              ' Each entry records the first tree node's text and its number of
                              ' children, e.g. "2 Results Of 2, 2" for the two matching documents.
                              found.Add(f.TreeGXSearch.Nodes(0).Text & ", " & f.TreeGXSearch.Nodes(0).Nodes.Count)
                          Next
                      End Using
                  End Sub)
            Assert.Equal({"2 Results Of 2, 2", "0 Results Of 0, 0"}, found)
        Finally
            IndexProps = index : DeleteProfile(profile)
        End Try
    End Sub

    ''' <summary>A language other than English loads its texts from the dbLanguage table.</summary>
    <Fact>
    Public Sub LanguageTextsLoadFromTheSettingsDB()
        ' IRSession and langMainDic are copied because loading a language replaces them.
        Dim session As IRSessionDef = IRSession, texts As Hashtable = langMainDic, resp As String = ""
        Dim ini As String = "/tmp/" & Guid.NewGuid.ToString("N") & ".ini", db As String = SettingDatabaseFile, text As String = ""
        ' The INI file selects Dutch, so the Dutch column of dbLanguage should be used.
        File.WriteAllText(ini, "[General]" & vbLf & "Language=Dutch" & vbLf)
        Try
            OnSta(Sub()
                      ' A new settings database path is set inside OnSta, which puts
                      ' SettingDatabaseFile back once the body ends.
                      SettingDatabaseFile = "/tmp/" & Guid.NewGuid.ToString("N") & ".mdb"
                      Assert.True(InsertRecord("INSERT INTO dbLanguage (ID, FormObj, English, Dutch) VALUES ('77', 'btnIndexDoc2', 'Index', 'Indexeren')",
                                               "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & SettingDatabaseFile, "access", resp), resp)
                      loadLanguages(ini)
                      text = GetLanguageText("77", "Index")
                      ' The file is deleted here, while SettingDatabaseFile still holds its path.
                      File.Delete(SettingDatabaseFile)
                  End Sub)
            Assert.Equal("Indexeren", text)
            ' An empty Shown list means no message box, alert or toast appeared while the
            ' languages loaded.
            Assert.Empty(Shown)
        Finally
            IRSession = session : langMainDic = texts
            File.Delete(ini)
        End Try
    End Sub
End Class
