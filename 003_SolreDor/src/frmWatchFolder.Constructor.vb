' Holds the form's running counters, a shared DataSet and an EldaDorAPI instance; the constructor
' builds designer controls, and Dispose frees the designer container before the base form.
Imports SolreDor.EldaDorLib
Partial Public Class frmWatchFolder
    Inherits Form

    Private nTrialWatchedFiles As Integer = 0
    Dim IRServices As New EldaDorAPI

    Dim NumDocsProcessed As Integer = 0
    Dim batchexceptions As Integer = 0
    Dim batchQACount As Integer = 0
    Dim WorkflowDataSet As DataSet = New DataSet
    Dim globalInfractions As Integer = 0
    Dim globalfiles As Integer = 0

    Public Sub New()
        InitializeComponent()
    End Sub

    <DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The components container is released only on an explicit dispose call, and only if it
        ' was ever created.
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class
