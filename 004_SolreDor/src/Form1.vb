' Main form that opens the cloud file dialog in one of two modes. The constructor makes sure a
' ComposerDownloads folder exists under the user's temp path before any dialog can use it. Each
' button then shows frmLoadCloudFiles modally and, on OK, builds that same download path.
Option Explicit On

Imports System.IO

Public Class Form1


    Public Sub New()

        If Not System.IO.Directory.Exists(System.IO.Path.GetTempPath() & "ComposerDownloads\") Then
            System.IO.Directory.CreateDirectory(System.IO.Path.GetTempPath() & "ComposerDownloads\")
        End If

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub btnLoadCloudFiles_Click(sender As Object, e As EventArgs) Handles btnLoadCloudFiles.Click

        Using oForm As New frmLoadCloudFiles("source", "")

        If oForm.ShowDialog() = DialogResult.OK Then
            Dim sDownloadPath As String = Path.Combine(Path.GetTempPath(), "ComposerDownloads\")
        End If

        End Using

    End Sub
    Private Sub btnDownload_Click(sender As Object, e As EventArgs) Handles btnDownload.Click

        SettingDatabaseFile = App_Path() & "EldaDorComposer.mdb"
        CurrentDoc.FileName = "c:\accounts\asamples\wellatix\wellatix2.pdf"

        ' Destination mode receives the current document's file name, which is set just above, so
        ' it must be assigned before the dialog is built.
        Using oForm As New frmLoadCloudFiles("destination", CurrentDoc.FileName)

        If oForm.ShowDialog() = DialogResult.OK Then
            Dim sDownloadPath As String = Path.Combine(Path.GetTempPath(), "ComposerDownloads\")
        End If

        End Using

    End Sub

End Class
