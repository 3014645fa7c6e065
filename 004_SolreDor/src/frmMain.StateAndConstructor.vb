' Holds the main form's shared state and builds the form. The fields are module-level state read
' and written by the form's other partial files: worker-thread objects, GdPicture imaging and PDF
' objects, fixed-size arrays for regions, editable controls and thumbnails, and change flags. The
' constructor registers the GdPicture licence before building the designer UI, and Dispose
' releases the designer's components before handing off to the base form.
Imports System.CodeDom
Imports GdPicture14
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports Newtonsoft.Json.Linq
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports DevComponents.Editors
Imports DevComponents.Tree
Imports RestSharp
Imports nsoftware.CloudStorage

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Dim IRWorkerClass As New clsWorkerThread(1)
    Dim IRServices As New EldaDorLib.EldaDorAPI
    Dim mvarselectedzone As Integer = 1
    ''' <summary>
    ''' Upper bound 11 gives this array and intRegionIDs 12 slots each, indices 0 to 11.
    ''' </summary>
    Dim strregions(11) As String
    Dim intRegionIDs(11) As Integer
    Dim blnDocTypeChangesMade As Boolean = False
    Dim mvarIndexFileItem As Integer = 1
    Dim intCurrentPage As Integer = 1
    Dim mvarSleepWait As Integer = 500
    Dim pboxMoving As Boolean = False
    Dim blnIndexingTree As Boolean = False

    Private ReadOnly _gdPictureImaging As New GdPictureImaging
    Public GDcurrentPDF As New GdPicturePDF
    Private _RunningAlertId As Long = 0
    Dim locPageText As String = ""
    Dim CurrentEditControl As Integer = 1
    Dim EditableCount As Integer = 0
    ''' <summary>
    ''' These seven arrays share upper bound 30, so each has 31 slots, and one index reaches the
    ''' same slot in all of them.
    ''' </summary>
    Dim DropDownBox(30) As System.Windows.Forms.ComboBox
    Dim EditableControls(30) As System.Windows.Forms.Control
    Dim PreviousValue(30) As String
    Dim OCRAllowedChars(30) As String
    Dim EditableControlTypes(30) As String
    Dim ComboControlIsItemValueField(30) As Boolean
    Dim EditableRegexValues(30) As String

    ''' <summary>
    ''' These ArrayLists grow as items are added, unlike the fixed-size arrays above.
    ''' </summary>
    Dim arrRequiredFields As New ArrayList
    Dim arrHiddenFieldName As New ArrayList
    Dim arrHiddenFieldValue As New ArrayList
    Dim arrHiddenFieldType As New ArrayList
    Public PageChanged As Boolean = False
    Public DocumentChanged As Boolean = False
    Private DocumentRendered As Boolean = False
    Dim blnDocsIsSource As Boolean = True
    Dim blnPageIsNewMemo As Boolean = False
    Dim captionFrames(50) As String
    Dim SponsorFrames(10) As String
    ''' <summary>
    ''' Upper bound 2500 gives 2501 slots, indices 0 to 2500.
    ''' </summary>
    Dim strthumbTags(2500) As String

    Dim TrainingFeeds(10) As TrainingFeedDef
    Public aiCloudAPI As New AICloud.AICloudAPI

    Dim MyThread As New clsWorkerThread(1)

    Public Sub New()
        ' The licence is registered before InitializeComponent, so it is in place before any
        ' designer-built controls are created.
        Call New GdPicture14.LicenseManager().RegisterKEY("YOUR-GDPICTURE-LICENSE-KEY")
        InitializeComponent()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The components container is released only on an explicit Dispose (disposing is True),
        ' not during finalization, and only if the designer created it.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' The base Form disposal runs on every call, whichever branch was taken above.
        MyBase.Dispose(disposing)
    End Sub
End Class
