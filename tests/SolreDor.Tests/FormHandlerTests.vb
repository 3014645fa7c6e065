' These tests open the main window, or the PDF save-options dialog on its own, and drive it as a
' user would: they click buttons, check options, select items and type text. Each then asserts on
' the window's own controls and on program-wide state such as OCRSettings, PDFSettings,
' MiningProps, IRSession and strPrivacyAuditConn. Every test passes its steps as a lambda to OnSta
' and disposes the window through Using. Tests that change globals save them first and put them
' back in Finally, so a failing assert cannot leak a changed value into later tests. Database
' names and keys come from a fresh GUID, so repeated runs do not collide.
Imports System.Windows.Forms
Imports SolreDor
Imports SolreDor.ModCCP
Imports SolreDor.ModDB
Imports SolreDor.ModuleStartUp

''' <summary>
''' The main window's controls, used as a user does, reach the program's handlers.
''' </summary>
Public Class FormHandlerTests
    <Fact>
    Public Sub NavigationButtonsSwitchAreasAndTheWatchScreenOpensInsideTheMainWindow()
        OnSta(Sub()
                  Using f As frmMain = OpenMainWindow()
                      f.btnQCDashboard.PerformClick()
                      ' QC Dashboard must select the watch tab, while QC Viewer selects the
                      ' annotations tab and also the left-hand QC tab.
                      Assert.Same(f.TabItemWatch, f.tabMain.SelectedTab)
                      f.btnQCViewer.PerformClick()
                      Assert.Same(f.TabItemAnnotations, f.tabMain.SelectedTab)
                      Assert.Same(f.TabLeftQC, f.TabControlLeft.SelectedTab)
                      f.TabItemWatching.PerformClick()
                      ' The watch screen is looked for as a child control of the watch tab panel,
                      ' not as a separate window; Single fails if there is none or more than one.
                      Dim watch As frmWatchFolder = f.TabControlPanelWatch.Controls.OfType(Of frmWatchFolder).Single
                      Assert.True(watch.Visible)
                      Assert.Same(f.TabItemWatch, f.tabMain.SelectedTab)
                  End Using
              End Sub)
    End Sub

    ''' <summary>The Watch tab opened again shows the same watch screen; none piles up behind it.</summary>
    <Fact>
    Public Sub TheWatchTabOpenedTwiceKeepsOneWatchScreen()
        OnSta(Sub()
                  Using f As frmMain = OpenMainWindow()
                      f.TabItemWatching.PerformClick()
                      ' This instance is kept so that the second opening can be compared with it
                      ' by reference.
                      Dim watch As frmWatchFolder = f.TabControlPanelWatch.Controls.OfType(Of frmWatchFolder).Single
                      ' Switching to another area first makes the next click on TabItemWatching a
                      ' real reopening of the tab, not a click on the tab that is already
                      ' selected.
                      f.btnQCViewer.PerformClick()
                      f.TabItemWatching.PerformClick()
                      ' Assert.Same checks identity, so a newly built watch screen fails the test
                      ' even if it is the only one left.
                      Assert.Same(watch, f.TabControlPanelWatch.Controls.OfType(Of frmWatchFolder).Single)
                      Assert.Same(f.TabItemWatch, f.tabMain.SelectedTab)
                  End Using
              End Sub)
    End Sub

    <Fact>
    Public Sub SettingsControlsChangeTheProgramsSettings()
        OnSta(Sub()
                  Using f As frmMain = OpenMainWindow()
                      ' No save is clicked, so each control's own change handler must write the
                      ' setting it belongs to.
                      f.rbOCRUseDocuFi.Checked = True
                      Assert.Equal("docufi", OCRSettings.OCRMode)
                      f.comboPDFEncryption.SelectedIndex = 1
                      Assert.Equal(1, PDFSettings.PDFEncryptType)
                      f.txtDocTypeDestFolder.Text = "/tmp/released"
                      Assert.Equal("/tmp/released", MiningProps.DestinationFolder)
                  End Using
              End Sub)
    End Sub

    ''' <summary>SQL Server audit settings typed after the option is chosen are the ones the audit connects with.</summary>
    <Fact>
    Public Sub SqlServerAuditSettingsTypedAfterTheOptionReachTheAuditConnection()
        ' Both globals are captured before the window opens, because the audit settings below
        ' write into them.
        Dim conn As String = strPrivacyAuditConn, session As IRSessionDef = IRSession
        Try
            OnSta(Sub()
                      Using f As frmMain = OpenMainWindow()
                          ' The SQL option is chosen before any field is typed, so each later
                          ' keystroke must rebuild the connection string from all four fields, in
                          ' the order Server, Database, User ID, Password, each ending with a
                          ' semicolon.
                          f.optDBSQL.Checked = True
                          f.txtAuditSQLServer.Text = "auditsrv"
                          f.txtAuditSQLDBName.Text = "audit"
                          f.txtAuditSQLLogin.Text = "qc"
                          f.txtAuditSQLPassword.Text = "secret"
                          Assert.Equal("Server=auditsrv;Database=audit;User ID=qc;Password=secret;", strPrivacyAuditConn)
                      End Using
                  End Sub)
        Finally
            strPrivacyAuditConn = conn : IRSession = session
        End Try
    End Sub

    ''' <summary>A mail server typed while Send Grid is chosen stays when the user then picks Others.</summary>
    <Fact>
    Public Sub AMailServerTypedStaysWhenOthersIsPickedAfterSendGrid()
        Dim session As IRSessionDef = IRSession
        Try
            OnSta(Sub()
                      Using f As frmMain = OpenMainWindow()
                          ' The order matters: the server is typed while Send Grid is chosen, and
                          ' then Others must neither clear the box nor leave IRSession.mailServer
                          ' holding a different value.
                          f.radioSendGrid.Checked = True
                          f.txtEmailServer.Text = "smtp.example.com"
                          f.radioOthers.Checked = True
                          ' Checking Others must uncheck Send Grid, so only one mail option is
                          ' chosen at a time.
                          Assert.False(f.radioSendGrid.Checked)
                          Assert.Equal("smtp.example.com", f.txtEmailServer.Text)
                          Assert.Equal("smtp.example.com", IRSession.mailServer)
                      End Using
                  End Sub)
        Finally
            IRSession = session
        End Try
    End Sub

    ''' <summary>A saved profile appears in the doc-type tree; clicking it opens it for editing.</summary>
    <Fact>
    Public Sub DocTypeTreeOpensASavedProfileForEditing()
        Dim name As String = "Profile" & Guid.NewGuid.ToString("N").Substring(0, 8)
        OnSta(Sub()
                  Using f As frmMain = OpenMainWindow()
                      Dim props As New MiningDef With {.DocumentType = name, .DestinationFolder = "/tmp/" & name}
                      ' The profile is written straight to the settings DB rather than through the
                      ' window, so the tree only lists it after btnRefreshProfiles reloads the
                      ' profiles.
                      Assert.True(DBCreateProfileSettings(name, "", props))
                      f.btnRefreshProfiles.PerformClick()
                      ' Profiles are the children of the tree's first root node; Single fails if
                      ' the name is missing or listed twice.
                      Dim node = f.AdvTreeDocTypes.Nodes(0).Nodes.Cast(Of DevComponents.AdvTree.Node).Single(Function(n) n.Text = name)
                      node.PerformClick()
                      Assert.Equal(name, f.lblProfileName.Text)
                      Assert.Equal("/tmp/" & name, f.txtDocTypeDestFolder.Text)
                      Assert.True(f.txtDocTypeDestFolder.Enabled)
                      ' an unsaved edit is dropped when the profile is opened for editing again
                      f.txtDocTypeDestFolder.Text = "/tmp/elsewhere"
                      ' Edit reloads the stored profile, so the typed "/tmp/elsewhere" is replaced
                      ' by the saved destination.
                      f.btnDocTypeEdit.PerformClick()
                      Assert.Equal("/tmp/" & name, f.txtDocTypeDestFolder.Text)
                  End Using
              End Sub)
    End Sub

    ''' <summary>Search results: a selected result shows its page; the export copies the list; the zoom steps undo each other.</summary>
    <Fact>
    Public Sub SearchResultsShowTheirPageExportAndZoom()
        OnSta(Sub()
                  Using f As frmMain = OpenMainWindow()
                      ' An in-memory PDF with three blank pages gives page 3 for the selected
                      ' result to jump to.
                      Dim pdf As New GdPicture14.GdPicturePDF
                      pdf.NewPDF()
                      For i As Integer = 1 To 3
                          pdf.NewPage(600, 800)
                      Next
                      f.GdViewer1.DisplayFromGdPicturePDF(pdf)
                      ' The first row has 3 both in its third column and in its Tag, so the viewer
                      ' is expected to move to page 3 when the row is selected. The second row
                      ' uses 2 in the same places.
                      f.lstSearchResults.Items.Add(New ListViewItem(New String() {"123-45-6789", "1", "3", "SSN"}) With {.Tag = 3})
                      f.lstSearchResults.Items.Add(New ListViewItem(New String() {"4111 1111 1111 1111", "1", "2", "Card"}) With {.Tag = 2})
                      f.lstSearchResults.Items(0).Selected = True
                      Assert.Equal(3, f.GdViewer1.CurrentPage)
                      f.btnPrivacyExport.PerformClick()
                      ' The export puts its report on the clipboard, so the test reads it back
                      ' from there.
                      Dim report As String = System.Windows.Forms.Clipboard.GetText()
                      Assert.Contains("Suspect SSN Found", report)
                      ' The card row must appear as its quoted value followed by its two numbers,
                      ' separated by commas, and the SSN row must produce a "Suspect SSN Found"
                      ' line.
                      Assert.Contains("'4111 1111 1111 1111',1,2", report)
                      Dim zoom As Single = f.treeGXResults.Zoom
                      f.btnZoomSearchIn.PerformClick()
                      ' One step in multiplies the zoom by 1.25, for example 1.0 becomes 1.25. One
                      ' step out must bring back the starting value, compared to three decimal
                      ' places.
                      Assert.Equal(zoom * 1.25F, f.treeGXResults.Zoom, 3)
                      f.btnZoomSearchOut.PerformClick()
                      Assert.Equal(zoom, f.treeGXResults.Zoom, 3)
                  End Using
              End Sub)
    End Sub

    ''' <summary>In the PDF save options, PDF/A clears encryption along with the restrictions, so the PDF/A save is not encrypted.</summary>
    <Fact>
    Public Sub PdfAInTheSaveOptionsClearsEncryptionWithTheRestrictions()
        OnSta(Sub()
                  ' The dialog is shown without being modal, so its handlers run while the test
                  ' sets its controls.
                  Using dlg As New frmSave
                      dlg.Show()
                      dlg.chkDisableCopy.Checked = True
                      dlg.chkDisablePrint.Checked = True
                      ' Checking a copy or print restriction turns encryption on by itself.
                      Assert.True(dlg.chkEncrypt.Checked)
                      dlg.chksaveToPDFA.Checked = True
                      Assert.False(dlg.chkEncrypt.Checked)
                      ' After PDF/A has cleared encryption, the save must store SaveToPDFA as True
                      ' and PDFEncrypt as False in PDFSettings.
                      dlg.btnSave.PerformClick()
                      Assert.True(PDFSettings.SaveToPDFA)
                      Assert.False(PDFSettings.PDFEncrypt)
                  End Using
              End Sub)
    End Sub

    ''' <summary>In the PDF save options, a user password that differs from its confirmation is not stored: the dialog stays open.</summary>
    <Fact>
    Public Sub AUserPasswordUnlikeItsConfirmationIsNotSavedInTheSaveOptions()
        OnSta(Sub()
                  ' The user password is cleared first, so an empty value after the save shows
                  ' that nothing was stored, rather than an old value left behind.
                  PDFSettings.PDFUserPassword = ""
                  Using dlg As New frmSave
                      dlg.Show()
                      ' A restriction and matching owner passwords are given, so only the user
                      ' mismatch between "reader" and "raeder" can block the save.
                      dlg.chkDisablePrint.Checked = True
                      dlg.txtOwner1.Text = "owner"
                      dlg.txtOwner2.Text = "owner"
                      dlg.txtUser1.Text = "reader"
                      dlg.txtUser2.Text = "raeder"
                      dlg.btnSave.PerformClick()
                      Assert.Equal("", PDFSettings.PDFUserPassword)
                      ' When the passwords fail to match, the dialog must stay open.
                      Assert.True(dlg.Visible)
                  End Using
              End Sub)
    End Sub

    ''' <summary>Documents held in Releasing go back to QC.</summary>
    <Fact>
    Public Sub ClearReleasesReturnsReleasingDocumentsToQC()
        Dim id As String = Guid.NewGuid.ToString
        OnSta(Sub()
                  Using f As frmMain = OpenMainWindow()
                      ' One infraction row with status Releasing is added under a fresh GUID, so
                      ' the query below can only match this row.
                      Assert.True(DBAddPrivacyInfraction("/tmp/in/" & id & ".pdf", "/tmp/out", "qc@example.com", 1, "SSN", id, "Releasing"))
                      f.TabWorkflowUI.PerformClick()
                      f.btnWorkflowClearReleases.PerformClick()
                      ' The status is read straight from the audit DB, with the program's audit
                      ' connection and DB type, so the check does not depend on what the window
                      ' shows.
                      Dim rows As DataSet = getDataSet("SELECT Status FROM FileInfractions WHERE UniqueID='" & id & "'", strPrivacyAuditConn, IRSession.AuditDBType)
                      Assert.Equal("QC", rows.Tables(0).Rows(0)("Status").ToString)
                      ' out of the queue again: a later window's start opens the first QC row
                      dbUpdateQCStatus(id, "Deleted", "")
                  End Using
              End Sub)
    End Sub

    ''' <summary>An anchor word pasted with a space in it loses the space and keeps all its letters.</summary>
    <Fact>
    Public Sub AnAnchorWordPastedWithASpaceKeepsItsLetters()
        OnSta(Sub()
                  Using f As frmMain = OpenMainWindow()
                      f.txtAnchorWord.Text = ""
                      ' Setting SelectedText on an empty box acts like a paste. The handler must
                      ' drop the space and keep every letter, both in the box and in
                      ' MiningProps.AnchorString.
                      f.txtAnchorWord.SelectedText = "Invoice No"
                      Assert.Equal("InvoiceNo", f.txtAnchorWord.Text)
                      Assert.Equal("InvoiceNo", MiningProps.AnchorString)
                  End Using
              End Sub)
    End Sub

    ''' <summary>A search profile with two navigation fields shows the choice between them.</summary>
    <Fact>
    Public Sub ASearchProfileWithTwoNavigationFieldsOffersTheChoice()
        ' The results are copied into these locals inside the lambda and asserted after the window
        ' has closed.
        Dim index As IndexingDef = IndexProps, resp As String = "", shown As Boolean, count As Integer
        Dim name As String = "Nav" & Guid.NewGuid.ToString("N").Substring(0, 8)
        ' The connection uses the Jet OLE DB provider on the program's own .mdb file in App_Path.
        Dim conn As String = "Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & App_Path() & "EldaDorComposer.mdb; User Id=; Password="
        ' Two fields, Region and Branch, are added as shown, modifiable drop-down fields with
        ' display order 1 and 2. Each also gets a matching Text column added through
        ' InsertDocumentsColumn.
        For Each f As String() In {New String() {"Region", "1"}, New String() {"Branch", "2"}}
            ' InsertRecord puts its error text in resp, and resp becomes the message if the assert
            ' fails.
            Assert.True(mIndexFile.InsertRecord("INSERT INTO dbindex (IndexName, FieldName, DataType, ShowUI, DisplayName, InputBoxType, AllowModify, DisplayOrder) VALUES ('" &
                                                name & "', '" & f(0) & "', 'Text', Yes, '" & f(0) & "', 'DropDownBox', Yes, " & f(1) & ")", conn, "access", resp), resp)
            mIndexFile.InsertDocumentsColumn(f(0), conn, "Text")
        Next
        Try
            OnSta(Sub()
                      Using f As frmMain = OpenMainWindow()
                          f.RibbonTabSearch.PerformClick()
                          ' Choosing the profile is expected to fill cmbNavigationFields with its
                          ' two fields and make that box visible.
                          f.cmbSearchDB2.SelectedItem = name
                          count = f.cmbNavigationFields.Items.Count
                          shown = f.cmbNavigationFields.Visible
                      End Using
                  End Sub)
            Assert.Equal(2, count)
            Assert.True(shown)
        Finally
            ' IndexProps was captured before the window opened and is put back here; the profile's
            ' dbindex rows are then deleted by name.
            IndexProps = index
            mIndexFile.InsertRecord("DELETE * FROM dbindex WHERE IndexName='" & name & "'", conn, "access", "")
        End Try
    End Sub
End Class
