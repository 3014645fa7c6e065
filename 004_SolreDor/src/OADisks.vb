Imports System.IO

''' <summary>Information about a disk volume of this computer.</summary>
Public Class OADisks
    ''' <summary>
    ''' Reads the file system of the volume that holds inPath; False when the volume is not ready
    ''' or unknown. The framework gives no volume serial, so outSerial is left as it is.
    ''' </summary>
    Public Function rgbGetVolume(ByVal inPath As String, ByRef outSerial As String, ByRef outFileSystem As String) As Boolean
        Try
            Dim root As String = Path.GetPathRoot(Path.GetFullPath(inPath))
            Dim volume As New DriveInfo(root)
            If Not volume.IsReady Then Return False
            outFileSystem = volume.DriveFormat
            Return True
        Catch ex As Exception
            WriteLog("rgbGetVolume: " & ex.Message, 1)
            Return False
        End Try
    End Function
End Class
