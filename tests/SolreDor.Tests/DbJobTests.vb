Imports System.Windows.Forms
Imports SolreDor
Imports SolreDor.ModDB
Imports SolreDor.ModuleStartUp

''' <summary>
''' The settings DB jobs, driven from the main window: a doc-type profile is created and
''' deleted; a search filter is saved and listed.
''' </summary>
Public Class DbJobTests
    ''' <summary>The user answers the next dialog that fits, while the handler waits on it.</summary>
    Friend Shared Sub AnswerNext(fits As Func(Of Form, Boolean), answer As Action(Of Form))
        Dim t As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               Dim d As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(fits)
                               If d IsNot Nothing Then t.Dispose() : answer(d)
                           End Sub
        t.Start()
    End Sub

    <Fact>
    Public Sub DocTypeProfileIsCreatedWithTheNewButtonAndDeleted()
        Dim name As String = "DocType" & Guid.NewGuid.ToString("N").Substring(0, 8)
        Dim ini As String = DefaultiniFile, kept As Byte() = If(File.Exists(ini), File.ReadAllBytes(ini), Nothing)
        Try
            OnSta(Sub()
                      Using f As frmMain = OpenMainWindow()
                          ' the name is typed into the program's InputBox
                          AnswerNext(Function(d) d.GetType Is GetType(Form) AndAlso d.Controls.OfType(Of TextBox).Any,
                                     Sub(d)
                                         d.Controls.OfType(Of TextBox).Single.Text = name
                                         d.AcceptButton.PerformClick()
                                     End Sub)
                          f.btnCreateNew.PerformClick()
                          Assert.Equal(name, f.lblProfileName.Text)
                          f.txtDocTypeSourceFolder.Text = "/tmp/" & name & "/in"
                          f.txtDocTypeDestFolder.Text = "/tmp/" & name & "/out"
                          f.btnSaveDocType.PerformClick()
                          Dim props As New MiningDef
                          Assert.True(LoadProfileDBSettings(name, props))
                          Assert.Equal("/tmp/" & name & "/in", props.SourceFolder)
                          f.btnRefreshProfiles.PerformClick()
                          f.AdvTreeDocTypes.SelectedNode = f.AdvTreeDocTypes.Nodes(0).Nodes.Cast(Of DevComponents.AdvTree.Node).Single(Function(n) n.Text = name)
                          f.btnDocTypeDelete.PerformClick()
                          Assert.DoesNotContain(f.AdvTreeDocTypes.Nodes(0).Nodes.Cast(Of DevComponents.AdvTree.Node), Function(n) n.Text = name)
                          Assert.False(LoadProfileDBSettings(name, props))
                      End Using
                  End Sub)
        Finally
            ' the save writes the program's INI and the profile's barcode INI
            If kept Is Nothing Then File.Delete(ini) Else File.WriteAllBytes(ini, kept)
            File.Delete(App_Path() & "settings\" & name & ".ini")
        End Try
    End Sub

    <Fact>
    Public Sub SearchFilterIsSavedAndListed()
        Dim name As String = "Filter" & Guid.NewGuid.ToString("N").Substring(0, 8)
        Dim db As String = "/tmp/" & name & ".mdb", index As IndexingDef = IndexProps
        Try
            OnSta(Sub()
                      Using f As frmMain = OpenMainWindow()
                          ' an Access index DB, as a search profile sets it, with one search field filled in
                          IndexProps.IndexDBType = "Access"
                          IndexProps.IndexDBName = db
                          f.RibbonTabSearch.PerformClick()
                          f.btnNavigationAdvSearch2.PerformClick()
                          f.PanelIndexFile.Controls.Add(New TextBox With {.Tag = "Client", .Text = "O'Neil"})
                          AnswerNext(Function(d) TypeOf d Is frmSearchFilter,
                                     Sub(d)
                                         CType(d, frmSearchFilter).txtFilterName.Text = name
                                         CType(d, frmSearchFilter).btnSaveFilter.PerformClick()
                                     End Sub)
                          f.btnSearchFilterAdd.PerformClick()
                          f.LoadSearchFilters(name)
                          ' the item's name is not asserted: the DotNetBar stand-in's ComboBoxItem.Text drops it
                          Dim item = f.cmbSearchFilters2.Items.Cast(Of DevComponents.DotNetBar.ComboBoxItem).Single
                          Assert.Equal("Client LIKE '%O''Neil%' ", item.Tag)
                      End Using
                  End Sub)
        Finally
            IndexProps = index
            File.Delete(db)
        End Try
    End Sub
End Class
