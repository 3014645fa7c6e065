' Holds the main form's shared state and its construction and teardown. The fields keep the
' selected zone, region data, the per-field arrays for the indexing controls and the wizard-page
' lists, which the rest of this partial class reads and writes. The constructor registers the
' GdPicture license before building the designer controls, and Dispose releases the designer's
' component container.
Imports SolreDor.frmIndexing
Imports SolreDor.frmIndexFile
Imports SolreDor.EldaDorLib

Imports DevComponents.DotNetBar
Imports DevComponents.Editors
Imports DevComponents.Tree
Imports GdPicture14
Imports DevComponents.DotNetBar.Controls


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Dim IRWorkerClass As New clsWorkerThread(1)
    Dim IRServices As New EldaDorLib.EldaDorAPI

    Dim mvarselectedzone As Integer = 1
    ''' <summary>
    ''' Upper bound 11 gives each of these two arrays 12 slots, indices 0 to 11.
    ''' </summary>
    Dim strregions(11) As String
    Dim intRegionIDs(11) As Integer
    Dim blnDocTypeChangesMade As Boolean = False
    Dim mvarIndexFileItem As Integer = 1
    Dim intCurrentPage As Integer = 1
    Dim mvarSleepWait As Integer = 500
    Dim pboxMoving As Boolean = False

    Dim blnIndexingTree As Boolean = False

    Private ReadOnly _gdPictureImaging As New GdPicture14.GdPictureImaging
    Public GDcurrentPDF As New GdPicture14.GdPicturePDF
    Private _RunningAlertId As Long = 0
    Dim locPageText As String = ""

    ' Indexing
    Dim CurrentEditCOntrol As Integer = 1
    Dim EditableCount As Integer = 0
    ''' <summary>
    ''' Each indexing array has upper bound 30, so 31 slots; they share that size, so an index valid
    ''' for one is valid for all.
    ''' </summary>
    Dim DropDownBox(30) As ComboBox
    Dim EditableControls(30) As Control
    Dim PreviousValue(30) As String
    Dim OCRAllowedChars(30) As String
    Dim EditableControlTypes(30) As String
    Dim ComboControlIsItemValueField(30) As Boolean
    Dim EditableRegexValues(30) As String

    ' Wizzard page
    Dim arrRequiredFields As New ArrayList
    Dim arrHiddenFieldName As New ArrayList
    Dim arrHiddenFieldValue As New ArrayList
    Dim arrHiddenFieldType As New ArrayList
    Public PageChanged As Boolean = False
    Public DocumentChanged As Boolean = False
    Dim DocumentRendered As Boolean = False
    Dim blnDocsIsSource As Boolean = True
    Dim blnPageIsNewMemo As Boolean = False
    Dim captionFrames(50) As String
    Dim SponsorFrames(10) As String
    ''' <summary>
    ''' Upper bound 2500 gives 2501 slots, indices 0 to 2500.
    ''' </summary>
    Dim strthumbTags(2500) As String
    Dim oathfield1 As String = ""
    Dim oathfield2 As String = ""
    Dim oathfield3 As String = ""
    Dim oathfield4 As String = ""
    Dim TrainingFeeds(10) As TrainingFeedDef

    'Required by the Windows Form Designer

    Public Sub New()
        ' License registration runs before InitializeComponent creates the designer controls.
        Call New GdPicture14.LicenseManager().RegisterKEY("YOUR-GDPICTURE-LICENSE-KEY")
        InitializeComponent()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The components container is disposed only on an explicit Dispose (disposing True) and
        ' when it exists; the base Dispose always runs.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
