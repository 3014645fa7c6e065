Imports System.IO

''' <summary>
''' The files of a cloud connection whose location is a folder this computer reaches (a synced
''' cloud folder or a network share): list, copy down and copy up.
''' </summary>
Public Class clsCloudFolders
    Private ReadOnly _type As String
    Private ReadOnly _root As String

    Public Sub New(ByVal inType As String, ByVal inLocation As String)
        _type = inType
        _root = If(inLocation, "").Trim
    End Sub

    Public ReadOnly Property IsReachable As Boolean
        Get
            Return _root <> "" AndAlso Directory.Exists(_root)
        End Get
    End Property

    Public Function ListFiles() As List(Of String)
        Dim names As New List(Of String)
        For Each f As String In Directory.GetFiles(_root)
            names.Add(Path.GetFileName(f))
        Next
        names.Sort()
        Return names
    End Function

    Public Function Download(ByVal inName As String, ByVal inToFolder As String) As Boolean
        Try
            File.Copy(Path.Combine(_root, inName), Path.Combine(inToFolder, inName), True)
            Return True
        Catch ex As Exception
            WriteLog("clsCloudFolders.Download (" & _type & "): " & ex.Message, 1)
            Return False
        End Try
    End Function

    Public Function Upload(ByVal inFile As String, ByVal inName As String) As Boolean
        Try
            File.Copy(inFile, Path.Combine(_root, inName), True)
            Return True
        Catch ex As Exception
            WriteLog("clsCloudFolders.Upload (" & _type & "): " & ex.Message, 1)
            Return False
        End Try
    End Function
End Class
