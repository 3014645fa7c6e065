' Holds part of a Windows Forms form: designer-declared DotNetBar, AdvTree and standard controls,
' five public events that let other code react to the form, one EldaDorAPI instance, and counters
' plus a DataSet kept as per-form state.
Imports SolreDor.EldaDorLib
Imports System.Data.SqlClient
Imports SolreDor.CommonArea
Imports DevComponents.DotNetBar
Imports Microsoft.SharePoint.Client
Imports DevComponents.Tree
Imports DevComponents.AdvTree
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Cryptography
Imports RestSharp

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmWatchFolder
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Declaring a control WithEvents lets methods attach to it with Handles clauses, and assigning
    ''' a new object to the field moves those handlers to it.
    ''' </summary>
    Friend WithEvents tabItemThreadManager As DevComponents.DotNetBar.TabItem
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
    Friend WithEvents CircularProgress1 As DevComponents.DotNetBar.Controls.CircularProgress
    Friend WithEvents btnProcessFolder As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btnStart As DevComponents.DotNetBar.ButtonX
    Friend WithEvents lblEdition As System.Windows.Forms.Label
    Friend WithEvents AdvTreeDocTypes As DevComponents.AdvTree.AdvTree
    Friend WithEvents Node3 As DevComponents.AdvTree.Node
    Friend WithEvents NodeConnector3 As DevComponents.AdvTree.NodeConnector
    Friend WithEvents ElementStyle2 As DevComponents.DotNetBar.ElementStyle
    Friend WithEvents mtExplore As DevComponents.DotNetBar.Metro.MetroTileItem
    Friend WithEvents ElementStyle3 As DevComponents.DotNetBar.ElementStyle
    Friend WithEvents tsProgress As System.Windows.Forms.ProgressBar

    ''' <summary>
    ''' Each event uses a named delegate type, so subscribers' handlers must match that delegate's
    ''' signature, and RaiseEvent with no subscribers does nothing.
    ''' </summary>
    Public Event ProfileChanged As ProfileChangedEventHandler
    Public Event CollapseLeftPanel As CollapseLeftPanelEventHandler
    Public Event ExpandLeftPanel As ExpandLeftPanelEventHandler
    Public Event ExceptionsFound As ExceptionsFoundEventHandler
    Public Event FileSenttoQA As FileSenttoQAEventHandler


    ''' <summary>
    ''' The New initializer runs when the form is constructed, so each form instance gets its own
    ''' EldaDorAPI object.
    ''' </summary>
    Dim IRServices As New EldaDorAPI

    ''' <summary>
    ''' Dim at class level makes these fields Private; the Boolean starts False and each Integer
    ''' starts at 0.
    ''' </summary>
    Dim nStopWatch As Boolean
    Dim NumDocsProcessed As Integer
    Dim maxFiles As Integer
    Dim batchexceptions As Integer
    Dim batchQACount As Integer
    Dim nTrialWatchedFiles As Integer
    ''' <summary>
    ''' Starts as Nothing and must be assigned before any of its members are read.
    ''' </summary>
    Dim WorkflowDataSet As DataSet
    Dim globalInfractions As Integer
    Dim globalfiles As Integer
    Dim FileCount As Integer
    Dim ProcessCount As Integer
End Class
