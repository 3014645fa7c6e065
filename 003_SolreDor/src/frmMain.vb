' Holds the main form's state: a clsWorkerThread and an EldaDorAPI instance, GdPicture imaging and
' PDF objects, page, zone and index counters, and fixed-size arrays for editable controls, hidden
' fields and thumbnail tags. The constructor registers a GdPicture license and then calls
' InitializeComponent to build the controls, while Dispose releases the component container before
' handing off to the base form.
Imports System.Threading.Thread
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports SolreDor.EldaDorLib.ImageFuncs
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports DevComponents.DotNetBar.SuperGrid
Imports System.Drawing.Imaging
Imports System.Xml.Serialization
Imports System.Security
Imports System.Security.Cryptography
Imports ADOX
Imports SolreDor.EldaDorLib.clsAssemblerProject
Imports SolreDor.SquishFuncs
Imports SVR.Splash.TTRService
Imports System.Drawing.Printing
Imports GdPicture14
Imports nsoftware.CloudStorage

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Variables "

    Private IRWorkerClass As New clsWorkerThread(1)
    Private IRServices As New EldaDorLib.EldaDorAPI


    Private mvarselectedzone As Integer = 1

    ''' <summary>
    ''' Visual Basic array sizes give the upper index, so strregions and intRegionIDs each hold 12
    ''' slots, indexed 0 to 11.
    ''' </summary>
    Private strregions(11) As String
    Private intRegionIDs(11) As Integer
    Private blnDocTypeChangesMade As Boolean = False
    Private mvarIndexFileItem As Integer = 1

    Private intCurrentPage As Integer = 1

    Private mvarSleepWait As Integer = 500

    Private pboxMoving As Boolean = False
    Private blnIndexingTree As Boolean = False

    ''' <summary>
    ''' ReadOnly fixes only the reference after construction; the imaging object it points to can
    ''' still change state.
    ''' </summary>
    Private ReadOnly _gdPictureImaging As New GdPictureImaging
    Public GDcurrentPDF As GdPicturePDF = New GdPicturePDF
    Private _RunningAlertId As Long = 0

    Private locPageText As String = ""

#End Region

    Friend WithEvents thumbPages As ThumbnailEx
    Friend WithEvents ControlContainerItem1 As DevComponents.DotNetBar.ControlContainerItem
    Friend WithEvents TabControlLeftPanel As DevComponents.DotNetBar.TabControl
    Friend WithEvents TabControlPanel6 As DevComponents.DotNetBar.TabControlPanel

    Friend WithEvents TabBookmarks As DevComponents.DotNetBar.TabItem

    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog

    Friend WithEvents FlyoutMenu As DevComponents.DotNetBar.Controls.Flyout
    Friend WithEvents FlyoutMain As DevComponents.DotNetBar.Controls.Flyout
    Friend WithEvents FlyoutAnnotations As DevComponents.DotNetBar.Controls.Flyout

    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog

    Friend WithEvents FlyoutPages As DevComponents.DotNetBar.Controls.Flyout

    ' attributes to be indexed!
    Dim CurrentEditCOntrol As Integer = 1

    Dim EditableCount As Integer = 0
    ''' <summary>
    ''' Each of these arrays is declared with upper bound 30, giving 31 slots from 0 to 30; index 31
    ''' would raise IndexOutOfRangeException.
    ''' </summary>
    Dim DropDownBox(30) As ComboBox
    Dim EditableControls(30) As Control
    Dim PreviousValue(30) As String
    Dim OCRAllowedChars(30) As String
    Dim EditableControlTypes(30) As String
    Dim ComboControlIsItemValueField(30) As Boolean
    Dim EditableRegexValues(30) As String

    ''' <summary>
    ''' These ArrayList fields start empty and accept items of any type, so values read back from
    ''' them need casting.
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
    ''' With upper bound 2500 this array holds 2501 entries, indices 0 to 2500.
    ''' </summary>
    Dim strthumbTags(2500) As String
    Dim oathfield1 As String = ""
    Dim oathfield2 As String = ""
    Dim oathfield3 As String = ""
    Dim oathfield4 As String = ""

    Dim TrainingFeeds(10) As TrainingFeedDef

    Private components As System.ComponentModel.IContainer

    Friend WithEvents tabMain As DevComponents.DotNetBar.TabControl
    Friend WithEvents tabControlPanel1 As DevComponents.DotNetBar.TabControlPanel
    Friend WithEvents tabAuditor As DevComponents.DotNetBar.TabItem
    Friend WithEvents ContextMenuBar1 As DevComponents.DotNetBar.ContextMenuBar

    Public Sub New()
        ' The license is registered before InitializeComponent, so it is in place before the
        ' designer-generated controls are created.
        Dim oLicenseManager As New GdPicture14.LicenseManager
        oLicenseManager.RegisterKEY("YOUR-GDPICTURE-LICENSE-KEY")
        InitializeComponent()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Managed components are released only when disposing is True; a finalizer-driven call
        ' with False skips them.
        If disposing Then
            ' The Nothing check covers a form whose component container was never created.
            If components IsNot Nothing Then components.Dispose()
        End If
        ' The base form's cleanup runs for both values of disposing.
        MyBase.Dispose(disposing)
    End Sub

End Class
