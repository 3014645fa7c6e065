' Holds the main form's state as fields: mouse-down coordinates, selected region and annotation
' numbers, GdPicture OCR objects and page indexes, editing controls for index fields,
' training-mode strings and counters, and references to DotNetBar tabs, flyouts, a GdPicture
' thumbnail strip and file dialogs. Fields declared with Dim at class level are Private, so only
' this class reads or writes them.
Imports System.Drawing.Imaging
Imports System.Data.OleDb
Imports System.IO.Compression
Imports System.ComponentModel
Imports GdPicture14
Imports System.Math
Imports System.Drawing.Text
Imports System.Net.Mail
Imports DevComponents.AdvTree
Imports SolreDor.EldaDor.Classes
Imports SolreDor.EldaDorLib
Imports nsoftware.CloudStorage
Imports SolreDor.EldaDor.Cloud.GooglePrimitives
Imports SolreDor.EldaDor.Cloud
Imports System.Net.Http
Imports Microsoft.SharePoint.Client
Imports SolreDor.EldaDor.Cloud.ServiceClient

Partial Public Class frmMain

    Inherits System.Windows.Forms.Form
    Private Const strBrand As String = "BrileVan"
    Protected license As QLM.LicenseValidator
    ''' <summary>
    ''' These keep their values between events, so a later event can compare against the stored
    ''' position.
    ''' </summary>
    Dim mousedownx As Integer
    Dim mousedowny As Integer
    Dim mvarSelectedRegion As Integer
    Dim mvarselectedregionname As String
    Dim mvarAnchorROIRegion As Integer
    Dim strDocTypeFile As String
    Dim mvarrenderpage As Integer

    Dim rootBookmarkID As Integer

    Dim mvarLastAnnotation As Integer

    ''' <summary>
    ''' Color is a structure, so until it is assigned this field holds Color.Empty rather than
    ''' Nothing.
    ''' </summary>
    Dim MyRedactionColor As Color
    Dim MyLastFolder As String

    Dim mvarOCRClip As Integer
    'Setup GdPicture OCR Object AT The class View Level
    ''' <summary>
    ''' An enum field starts at the enum's zero value, not at an "unset" state, so code cannot tell
    ''' an untouched field from a deliberate choice of that member.
    ''' </summary>
    Private _documentFormat As GdPicture14.DocumentFormat
    Private _gdPictureOcr As GdPictureOCR
    Private _document As Ocr.Document

    'This is the current Document Page.
    Private _currentImage As Integer
    ''' <summary>
    ''' m_currentImage and _currentImage are separate Integer fields, so assigning one leaves the
    ''' other unchanged.
    ''' </summary>
    Private m_currentImage As Integer
    Private m_thresholdedimage As Integer

    Dim OriginalPageSize As Single
    Dim mySelectionStart As Integer
    ''' <summary>
    ''' These control references start as Nothing and point at a control only after code assigns
    ''' one.
    ''' </summary>
    Dim myTextControl As TextBox
    Dim myComboControl As ComboBox
    Dim myDateControl As DateTimePicker
    Dim indexDBName As String

    Dim myFirstControl As TextBox
    Const itemCount As Integer = 30
    Dim totalfields As Integer

    Dim theImage As PictureBox
    Dim m_TabMouseDown As DevComponents.DotNetBar.TabItem

    Dim myTitleDefault As String

    'Variables for Training Mode
    Dim strTextFields As String
    ''' <summary>
    ''' One Dim with commas declares three separate Private String fields, and each starts as
    ''' Nothing.
    ''' </summary>
    Dim oathfield2 As String,
            oathfield3 As String,
            oathfield4 As String
    Private TrainingFeedCount As Integer
    Private lastFormId As Integer

    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' WithEvents lets any method with a Handles clause for these controls receive their events
    ''' once the field is assigned.
    ''' </summary>
    Friend WithEvents tabMain As DevComponents.DotNetBar.TabControl
    Friend WithEvents tabControlPanel1 As DevComponents.DotNetBar.TabControlPanel
    Friend WithEvents tabAuditor As DevComponents.DotNetBar.TabItem
    Friend WithEvents ContextMenuBar1 As DevComponents.DotNetBar.ContextMenuBar
    Friend WithEvents thumbPages As GdPicture14.ThumbnailEx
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

End Class
