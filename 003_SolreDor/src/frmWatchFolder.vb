' Declares part of a Windows Forms window: its designer-held controls (a label, a document-type
' tree with a node and connector, tiles, element styles and a progress bar), five public events,
' and private counters and a flag.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Threading
Imports System.Drawing.Printing
Imports Microsoft.Win32
Imports GdPicture14

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmWatchFolder
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets handler methods attach to these controls through Handles clauses; assigning
    ''' a new instance to a field moves those handlers to it.
    ''' </summary>
    Friend WithEvents lblEdition As System.Windows.Forms.Label
    Friend WithEvents AdvTreeDocTypes As DevComponents.AdvTree.AdvTree
    Friend WithEvents Node3 As DevComponents.AdvTree.Node
    Friend WithEvents NodeConnector3 As DevComponents.AdvTree.NodeConnector
    Friend WithEvents ElementStyle2 As DevComponents.DotNetBar.ElementStyle
    Friend WithEvents mtExplore As DevComponents.DotNetBar.Metro.MetroTileItem
    Friend WithEvents ElementStyle3 As DevComponents.DotNetBar.ElementStyle
    Friend WithEvents tsProgress As System.Windows.Forms.ProgressBar

    Private maxFiles As Integer
    ''' <summary>
    ''' Subscribers must match each event's delegate type; raising an event with no subscribers does
    ''' nothing.
    ''' </summary>
    Public Event ProfileChanged As ProfileChangedEventHandler
    Public Event CollapseLeftPanel As CollapseLeftPanelEventHandler
    Public Event ExpandLeftPanel As ExpandLeftPanelEventHandler
    Public Event ExceptionsFound As ExceptionsFoundEventHandler
    Public Event FileSenttoQA As FileSenttoQAEventHandler

    ''' <summary>
    ''' These fields start at zero and False until assigned.
    ''' </summary>
    Private FileCount As Integer
    Private ProcessCount As Integer
    Private nStopWatch As Boolean

End Class
