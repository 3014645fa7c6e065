' Declares the main window's shared state: a license validator, mouse and region selection values,
' OCR engine objects, image identifiers, controls built for index fields, and references to the
' controls on the OCR, email, bookmark and page panels. Every member here is a field, so whichever
' code sets one decides what the others see. Object fields start as Nothing and numeric fields
' start at zero until something assigns them.
Imports System.Drawing.Imaging
Imports System.Data.SqlClient
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar.SuperGrid
Imports PdfSharp.Pdf.IO
Imports GdPicture14
Imports System.Runtime.Remoting.Messaging
Imports System.ServiceProcess
Imports System.Configuration.Install
Imports System.Deployment.Application
Imports System.Drawing.Drawing2D
Imports System.Windows
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports System.Security.Cryptography
Imports RestSharp
Imports OutlookMsgLib
Imports nsoftware.CloudStorage
Imports System.Security.Cryptography.X509Certificates
Imports QlmLicenseLib
Imports System.Net.Mail
Imports System.Data.OleDb
Imports Microsoft.SharePoint.Client
Imports Microsoft.SharePoint
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports nsoftware.InSecureBlackbox
Imports GdPicture14.REMOTEMODE
Imports System.Web
Imports DevComponents.DotNetBar.Metro
Imports SolreDor.AICloud
Imports SolreDor.ImageRampLib
Imports System.Xml.Serialization
Imports Common_Tools.CombinedTools
Imports Extenua_Imaging.Reducer

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Protected rather than Private, so forms that inherit from this one can reach the validator
    ''' directly.
    ''' </summary>
    Protected license As QLM.LicenseValidator


    ''' <summary>
    ''' Together with mousedowny, this keeps the X and Y of one mouse press, so the position can be
    ''' read back after the button is released.
    ''' </summary>
    Dim mousedownx As Integer
    Dim mousedowny As Integer


    'used to store region components


    Dim mvarSelectedRegion As Integer
    ''' <summary>
    ''' Stored alongside the integer region selection. Nothing here keeps the two in step, so any
    ''' code that changes one must also update the other.
    ''' </summary>
    Dim mvarselectedregionname As String
    Private mvarAnchorROIRegion As Integer

    Private strDocTypeFile As String
    Private mvarrenderpage As Integer

    Private rootBookmarkID As Integer
    Private mvarLastAnnotation As Integer

    ''' <summary>
    ''' As a Color structure it starts as Color.Empty, not black, until a color is assigned.
    ''' </summary>
    Private MyRedactionColor As Color
    Private MyLastFolder As String 'store the last folder for saved form output

    Private mvarOCRClip As Integer


#Region "Private Variables and global access"
    ''' <summary>
    ''' These OCR objects come from the GdPicture library. Each stays Nothing until created, so code
    ''' that reads them must create them first.
    ''' </summary>
    Private _documentFormat As DocumentFormat
    Private _gdPictureOcr As GdPictureOCR
    Private _document As Ocr.Document

    ''' <summary>
    ''' This and m_currentImage are two separate fields despite their near-identical names. Setting
    ''' one leaves the other unchanged, so code that mixes them can read a stale value.
    ''' </summary>
    Private _currentImage As Integer
    Private m_currentImage As Integer

    ''' <summary>
    ''' Declared as an Integer because GdPicture refers to images by integer identifiers rather than
    ''' by object references.
    ''' </summary>
    Private m_thresholdedimage As Integer
    Private OriginalPageSize As Single 'possibly obsolted

    Dim mySelectionStart As Integer 'possibly obsolete

    ''' <summary>
    ''' These three controls hold one control of each kind (text box, combo box and date picker),
    ''' and each is replaced when a new field control of that kind is assigned.
    ''' </summary>
    Private myTextControl As System.Windows.Forms.TextBox
    Private myComboControl As System.Windows.Forms.ComboBox
    Private myDateControl As System.Windows.Forms.DateTimePicker
    Private indexDBName As String

    Private myFirstControl As System.Windows.Forms.TextBox
    Private Const itemCount As Integer = 30 ' 30 fields maximum
    ''' <summary>
    ''' Unlike the constant above, this count can change at run time. Only the constant sets the
    ''' upper limit.
    ''' </summary>
    Private totalfields As Integer

    Private theImage As PictureBox
    Private m_TabMouseDown As DevComponents.DotNetBar.TabItem
    Private myTitleDefault As String

    Private myFont As System.Drawing.Font

    Private strTextFields As String


    Private TrainingFeedCount As Integer
    Private lastFormId As Integer

    ''' <summary>
    ''' Because these fields are declared WithEvents, any handler bound to one with Handles is
    ''' detached from the old control and attached to the new one whenever the field is reassigned.
    ''' </summary>
    Friend WithEvents panelOCR As Panel
    Friend WithEvents grpZoneOCR As GroupBox
    Friend WithEvents rbOCRTopThird As RadioButton
    Friend WithEvents rbOCRTopCenter As RadioButton
    Friend WithEvents rbOCRAllZones As RadioButton
    Friend WithEvents rbOCRTopRight As RadioButton
    Friend WithEvents rbOCRTopLeft As RadioButton
    Friend WithEvents GroupBox22 As GroupBox
    Friend WithEvents rbOCRFast As RadioButton
    Friend WithEvents rbOCRAccurate As RadioButton
    Friend WithEvents GroupBox19 As GroupBox
    Friend WithEvents chkThreaded As CheckBox
    Friend WithEvents rbOCRUseGoogle As RadioButton
    Friend WithEvents rbOCRUseLanmeRix As RadioButton
    Friend WithEvents GroupBox20 As GroupBox
    Friend WithEvents chkOCRRemGarbage As CheckBox
    Friend WithEvents chkOCRRemoveUnderlines As CheckBox
    Friend WithEvents chkOCRAutoRotate As CheckBox
    Friend WithEvents chkOCRInvert As CheckBox
    Friend WithEvents Label22 As Label
    Friend WithEvents chkOCRisOthers As CheckBox
    Friend WithEvents Label23 As Label
    Friend WithEvents chkOCRisNumeric As CheckBox
    Friend WithEvents txtOCRSpecialCharacters As TextBox
    Friend WithEvents chkOCRisLower As CheckBox
    Friend WithEvents chkOCRisUpper As CheckBox
    Friend WithEvents chkOCRZoneRemoveSpaces As CheckBox
    Friend WithEvents chkOCRDespeckle As CheckBox
    Friend WithEvents chkOCRZoneRemoveLines As CheckBox
    Friend WithEvents chkOCRThickenCharacters As CheckBox
    Friend WithEvents TabSettingsOCR As DevComponents.DotNetBar.TabItem
    Friend WithEvents Label53 As Label
    ''' <summary>
    ''' This is the IntegerInput editor on the OCR settings tab, so it holds a whole number rather
    ''' than text.
    ''' </summary>
    Friend WithEvents IntCOnfidence As DevComponents.Editors.IntegerInput
    Friend WithEvents TabControlPanel15 As DevComponents.DotNetBar.TabControlPanel
    Friend WithEvents panelEmailSettings As Panel
    Friend WithEvents GroupBoxgMail As GroupBox
    Friend WithEvents btnTestEmail As DevComponents.DotNetBar.ButtonX
    Friend WithEvents lblpvPassword As Label
    Friend WithEvents txtEmailPassword As TextBox
    Friend WithEvents lblpvUserName As Label
    Friend WithEvents txtEmailUser As TextBox
    Friend WithEvents lblPVServer As Label
    Friend WithEvents txtEmailServer As TextBox
    Friend WithEvents GroupBox10 As GroupBox
    Friend WithEvents radioOthers As RadioButton
    Friend WithEvents radioOutlook As RadioButton
    Friend WithEvents TabSettingsEmail As DevComponents.DotNetBar.TabItem
    Friend WithEvents radioSendGrid As RadioButton
    Friend WithEvents ControlContainerItem1 As DevComponents.DotNetBar.ControlContainerItem
    Friend WithEvents TabControlLeftPanel As DevComponents.DotNetBar.TabControl
    Friend WithEvents TabControlPanel6 As DevComponents.DotNetBar.TabControlPanel
    Friend WithEvents TabBookmarks As DevComponents.DotNetBar.TabItem
    Friend WithEvents OpenFileDialog1 As OpenFileDialog
    Friend WithEvents FlyoutMain As DevComponents.DotNetBar.Controls.Flyout
    Friend WithEvents SaveFileDialog1 As SaveFileDialog
    Friend WithEvents FlyoutPages As DevComponents.DotNetBar.Controls.Flyout
#End Region

    ''' <summary>
    ''' Typed as IContainer, this container holds components that are not controls, and it stays
    ''' Nothing until it is created.
    ''' </summary>
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' Like the other tab controls, this is declared WithEvents, so its event handlers follow the
    ''' field whenever it is reassigned.
    ''' </summary>
    Friend WithEvents tabMain As DevComponents.DotNetBar.TabControl
    Friend WithEvents tabControlPanel1 As DevComponents.DotNetBar.TabControlPanel
    Friend WithEvents tabItemAuditor As DevComponents.DotNetBar.TabItem
    Friend WithEvents ContextMenuBar1 As DevComponents.DotNetBar.ContextMenuBar

End Class
