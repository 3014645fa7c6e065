<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnLoadCloudFiles = New System.Windows.Forms.Button()
        Me.btnDownload = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'btnLoadCloudFiles
        '
        Me.btnLoadCloudFiles.Location = New System.Drawing.Point(124, 44)
        Me.btnLoadCloudFiles.Name = "btnLoadCloudFiles"
        Me.btnLoadCloudFiles.Size = New System.Drawing.Size(85, 54)
        Me.btnLoadCloudFiles.TabIndex = 0
        Me.btnLoadCloudFiles.Text = "Download"
        Me.btnLoadCloudFiles.UseVisualStyleBackColor = True
        '
        'btnDownload
        '
        Me.btnDownload.Location = New System.Drawing.Point(296, 44)
        Me.btnDownload.Name = "btnDownload"
        Me.btnDownload.Size = New System.Drawing.Size(85, 54)
        Me.btnDownload.TabIndex = 1
        Me.btnDownload.Text = "Upload"
        Me.btnDownload.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(494, 186)
        Me.Controls.Add(Me.btnDownload)
        Me.Controls.Add(Me.btnLoadCloudFiles)
        Me.Name = "Form1"
        Me.Text = "Form1"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btnLoadCloudFiles As Button
    Friend WithEvents btnDownload As Button
End Class
