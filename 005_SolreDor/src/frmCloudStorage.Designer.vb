<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCloudStorage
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
        Me.components = New System.ComponentModel.Container()
        Me.lblZoneName = New System.Windows.Forms.Label()
        Me.txtCloudStorageName = New System.Windows.Forms.TextBox()
        Me.cmdCancel = New DevComponents.DotNetBar.ButtonX()
        Me.btnSave = New DevComponents.DotNetBar.ButtonX()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmbCloudIOType = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.ComboItemSource = New DevComponents.Editors.ComboItem()
        Me.ComboItemDest = New DevComponents.Editors.ComboItem()
        Me.cmbCloudType = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.ComboItemAmazon = New DevComponents.Editors.ComboItem()
        Me.ComboItemBox = New DevComponents.Editors.ComboItem()
        Me.ComboItemDropBox = New DevComponents.Editors.ComboItem()
        Me.ComboItemGoogleDrive = New DevComponents.Editors.ComboItem()
        Me.ComboItemOneDrive = New DevComponents.Editors.ComboItem()
        Me.ComboItemFTP = New DevComponents.Editors.ComboItem()
        Me.ComboItemSFTP = New DevComponents.Editors.ComboItem()
        Me.ComboItemSharepoint = New DevComponents.Editors.ComboItem()
        Me.lblCloud1 = New System.Windows.Forms.Label()
        Me.txtCloud1 = New System.Windows.Forms.TextBox()
        Me.lblCloud2 = New System.Windows.Forms.Label()
        Me.txtCloud2 = New System.Windows.Forms.TextBox()
        Me.lblCloud3 = New System.Windows.Forms.Label()
        Me.txtCloud3 = New System.Windows.Forms.TextBox()
        Me.lblCLoud4 = New System.Windows.Forms.Label()
        Me.txtCloud4 = New System.Windows.Forms.TextBox()
        Me.btnAuthenticateCloud = New DevComponents.DotNetBar.ButtonX()
        Me.Oauth1 = New nsoftware.CloudStorage.Oauth(Me.components)
        Me.Dropbox1 = New nsoftware.CloudStorage.Dropbox(Me.components)
        Me.Amazons31 = New nsoftware.CloudStorage.Amazons3(Me.components)
        Me.Googledrive1 = New nsoftware.CloudStorage.Googledrive(Me.components)
        Me.Onedrive1 = New nsoftware.async.CloudStorage.Onedrive(Me.components)
        Me.lblawsBuckets = New System.Windows.Forms.Label()
        Me.cmbAWSBuckets = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.Box1 = New nsoftware.CloudStorage.Box(Me.components)
        Me.Azurefile1 = New nsoftware.CloudStorage.Azurefile(Me.components)
        Me.lblAuthResponse = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblZoneName
        '
        Me.lblZoneName.AutoSize = True
        Me.lblZoneName.BackColor = System.Drawing.Color.Transparent
        Me.lblZoneName.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblZoneName.ForeColor = System.Drawing.Color.AliceBlue
        Me.lblZoneName.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblZoneName.Location = New System.Drawing.Point(268, 15)
        Me.lblZoneName.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblZoneName.Name = "lblZoneName"
        Me.lblZoneName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblZoneName.Size = New System.Drawing.Size(45, 16)
        Me.lblZoneName.TabIndex = 152
        Me.lblZoneName.Text = "Name"
        Me.lblZoneName.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtCloudStorageName
        '
        Me.txtCloudStorageName.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCloudStorageName.Location = New System.Drawing.Point(271, 39)
        Me.txtCloudStorageName.Margin = New System.Windows.Forms.Padding(4)
        Me.txtCloudStorageName.Name = "txtCloudStorageName"
        Me.txtCloudStorageName.Size = New System.Drawing.Size(206, 26)
        Me.txtCloudStorageName.TabIndex = 151
        '
        'cmdCancel
        '
        Me.cmdCancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.cmdCancel.BackColor = System.Drawing.Color.Transparent
        Me.cmdCancel.ColorTable = CType(0, DevComponents.DotNetBar.eButtonColor)
        Me.cmdCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.Location = New System.Drawing.Point(459, 349)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Shape = New DevComponents.DotNetBar.RoundRectangleShapeDescriptor(2)
        Me.cmdCancel.Size = New System.Drawing.Size(116, 44)
        Me.cmdCancel.Symbol = ChrW(&HF00D)
        Me.cmdCancel.SymbolSize = 32.0!
        Me.cmdCancel.TabIndex = 150
        Me.cmdCancel.Text = "Close"
        Me.cmdCancel.TextColor = System.Drawing.Color.White
        '
        'btnSave
        '
        Me.btnSave.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnSave.BackColor = System.Drawing.Color.Transparent
        Me.btnSave.ColorTable = CType(0, DevComponents.DotNetBar.eButtonColor)
        Me.btnSave.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSave.Location = New System.Drawing.Point(592, 349)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Shape = New DevComponents.DotNetBar.RoundRectangleShapeDescriptor(2)
        Me.btnSave.Size = New System.Drawing.Size(116, 44)
        Me.btnSave.Symbol = ChrW(&HF019)
        Me.btnSave.SymbolSize = 32.0!
        Me.btnSave.TabIndex = 149
        Me.btnSave.Text = "Save"
        Me.btnSave.TextColor = System.Drawing.Color.White
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.AliceBlue
        Me.Label1.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label1.Location = New System.Drawing.Point(53, 15)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(143, 16)
        Me.Label1.TabIndex = 153
        Me.Label1.Text = "Select Cloud Storage"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.AliceBlue
        Me.Label2.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Label2.Location = New System.Drawing.Point(519, 15)
        Me.Label2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(56, 16)
        Me.Label2.TabIndex = 154
        Me.Label2.Text = "IO Type"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'cmbCloudIOType
        '
        Me.cmbCloudIOType.DisplayMember = "Text"
        Me.cmbCloudIOType.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmbCloudIOType.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbCloudIOType.FormattingEnabled = True
        Me.cmbCloudIOType.ItemHeight = 20
        Me.cmbCloudIOType.Items.AddRange(New Object() {Me.ComboItemSource, Me.ComboItemDest})
        Me.cmbCloudIOType.Location = New System.Drawing.Point(522, 39)
        Me.cmbCloudIOType.Name = "cmbCloudIOType"
        Me.cmbCloudIOType.Size = New System.Drawing.Size(128, 26)
        Me.cmbCloudIOType.Style = CType(9, DevComponents.DotNetBar.eDotNetBarStyle)
        Me.cmbCloudIOType.TabIndex = 155
        '
        'ComboItemSource
        '
        Me.ComboItemSource.Text = "Source"
        '
        'ComboItemDest
        '
        Me.ComboItemDest.Text = "Destination"
        '
        'cmbCloudType
        '
        Me.cmbCloudType.DisplayMember = "Text"
        Me.cmbCloudType.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmbCloudType.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbCloudType.FormattingEnabled = True
        Me.cmbCloudType.ItemHeight = 20
        Me.cmbCloudType.Items.AddRange(New Object() {Me.ComboItemAmazon, Me.ComboItemBox, Me.ComboItemDropBox, Me.ComboItemGoogleDrive, Me.ComboItemOneDrive, Me.ComboItemFTP, Me.ComboItemSFTP, Me.ComboItemSharepoint})
        Me.cmbCloudType.Location = New System.Drawing.Point(56, 39)
        Me.cmbCloudType.Name = "cmbCloudType"
        Me.cmbCloudType.Size = New System.Drawing.Size(189, 26)
        Me.cmbCloudType.Style = CType(9, DevComponents.DotNetBar.eDotNetBarStyle)
        Me.cmbCloudType.TabIndex = 156
        '
        'ComboItemAmazon
        '
        Me.ComboItemAmazon.Text = "AmazonS3"
        '
        'ComboItemBox
        '
        Me.ComboItemBox.Text = "Box"
        '
        'ComboItemDropBox
        '
        Me.ComboItemDropBox.Text = "Dropbox"
        '
        'ComboItemGoogleDrive
        '
        Me.ComboItemGoogleDrive.Text = "GoogleDrive"
        '
        'ComboItemOneDrive
        '
        Me.ComboItemOneDrive.Text = "OneDrive"
        '
        'ComboItemFTP
        '
        Me.ComboItemFTP.Text = "FTP"
        '
        'ComboItemSFTP
        '
        Me.ComboItemSFTP.Text = "SFTP"
        '
        'ComboItemSharepoint
        '
        Me.ComboItemSharepoint.Text = "Sharepoint"
        '
        'lblCloud1
        '
        Me.lblCloud1.AutoSize = True
        Me.lblCloud1.BackColor = System.Drawing.Color.Transparent
        Me.lblCloud1.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCloud1.ForeColor = System.Drawing.Color.AliceBlue
        Me.lblCloud1.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblCloud1.Location = New System.Drawing.Point(53, 73)
        Me.lblCloud1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCloud1.Name = "lblCloud1"
        Me.lblCloud1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblCloud1.Size = New System.Drawing.Size(45, 16)
        Me.lblCloud1.TabIndex = 158
        Me.lblCloud1.Text = "Name"
        Me.lblCloud1.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.lblCloud1.Visible = False
        '
        'txtCloud1
        '
        Me.txtCloud1.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCloud1.Location = New System.Drawing.Point(56, 97)
        Me.txtCloud1.Margin = New System.Windows.Forms.Padding(4)
        Me.txtCloud1.Name = "txtCloud1"
        Me.txtCloud1.Size = New System.Drawing.Size(403, 22)
        Me.txtCloud1.TabIndex = 157
        Me.txtCloud1.Visible = False
        '
        'lblCloud2
        '
        Me.lblCloud2.AutoSize = True
        Me.lblCloud2.BackColor = System.Drawing.Color.Transparent
        Me.lblCloud2.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCloud2.ForeColor = System.Drawing.Color.AliceBlue
        Me.lblCloud2.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblCloud2.Location = New System.Drawing.Point(53, 123)
        Me.lblCloud2.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCloud2.Name = "lblCloud2"
        Me.lblCloud2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblCloud2.Size = New System.Drawing.Size(45, 16)
        Me.lblCloud2.TabIndex = 160
        Me.lblCloud2.Text = "Name"
        Me.lblCloud2.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.lblCloud2.Visible = False
        '
        'txtCloud2
        '
        Me.txtCloud2.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCloud2.Location = New System.Drawing.Point(56, 147)
        Me.txtCloud2.Margin = New System.Windows.Forms.Padding(4)
        Me.txtCloud2.Name = "txtCloud2"
        Me.txtCloud2.Size = New System.Drawing.Size(403, 22)
        Me.txtCloud2.TabIndex = 159
        Me.txtCloud2.Visible = False
        '
        'lblCloud3
        '
        Me.lblCloud3.AutoSize = True
        Me.lblCloud3.BackColor = System.Drawing.Color.Transparent
        Me.lblCloud3.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCloud3.ForeColor = System.Drawing.Color.AliceBlue
        Me.lblCloud3.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblCloud3.Location = New System.Drawing.Point(53, 172)
        Me.lblCloud3.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCloud3.Name = "lblCloud3"
        Me.lblCloud3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblCloud3.Size = New System.Drawing.Size(45, 16)
        Me.lblCloud3.TabIndex = 162
        Me.lblCloud3.Text = "Name"
        Me.lblCloud3.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.lblCloud3.Visible = False
        '
        'txtCloud3
        '
        Me.txtCloud3.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCloud3.Location = New System.Drawing.Point(56, 196)
        Me.txtCloud3.Margin = New System.Windows.Forms.Padding(4)
        Me.txtCloud3.Name = "txtCloud3"
        Me.txtCloud3.Size = New System.Drawing.Size(281, 26)
        Me.txtCloud3.TabIndex = 161
        Me.txtCloud3.Visible = False
        '
        'lblCLoud4
        '
        Me.lblCLoud4.AutoSize = True
        Me.lblCLoud4.BackColor = System.Drawing.Color.Transparent
        Me.lblCLoud4.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCLoud4.ForeColor = System.Drawing.Color.AliceBlue
        Me.lblCLoud4.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblCLoud4.Location = New System.Drawing.Point(53, 224)
        Me.lblCLoud4.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblCLoud4.Name = "lblCLoud4"
        Me.lblCLoud4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblCLoud4.Size = New System.Drawing.Size(45, 16)
        Me.lblCLoud4.TabIndex = 164
        Me.lblCLoud4.Text = "Name"
        Me.lblCLoud4.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.lblCLoud4.Visible = False
        '
        'txtCloud4
        '
        Me.txtCloud4.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCloud4.Location = New System.Drawing.Point(56, 248)
        Me.txtCloud4.Margin = New System.Windows.Forms.Padding(4)
        Me.txtCloud4.Name = "txtCloud4"
        Me.txtCloud4.Size = New System.Drawing.Size(661, 22)
        Me.txtCloud4.TabIndex = 163
        Me.txtCloud4.Visible = False
        '
        'btnAuthenticateCloud
        '
        Me.btnAuthenticateCloud.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnAuthenticateCloud.BackColor = System.Drawing.Color.Transparent
        Me.btnAuthenticateCloud.ColorTable = CType(0, DevComponents.DotNetBar.eButtonColor)
        Me.btnAuthenticateCloud.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnAuthenticateCloud.Location = New System.Drawing.Point(56, 280)
        Me.btnAuthenticateCloud.Name = "btnAuthenticateCloud"
        Me.btnAuthenticateCloud.Shape = New DevComponents.DotNetBar.RoundRectangleShapeDescriptor(2)
        Me.btnAuthenticateCloud.Size = New System.Drawing.Size(168, 44)
        Me.btnAuthenticateCloud.Symbol = ChrW(&HF084)
        Me.btnAuthenticateCloud.SymbolSize = 32.0!
        Me.btnAuthenticateCloud.TabIndex = 165
        Me.btnAuthenticateCloud.Text = "Authenticate"
        Me.btnAuthenticateCloud.TextColor = System.Drawing.Color.White
        '
        'Oauth1
        '
        Me.Oauth1.About = "Cloud Storage 2022 [Build 8343]"
        '
        'Dropbox1
        '
        Me.Dropbox1.About = "Cloud Storage 2022 [Build 8343]"
        '
        'Amazons31
        '
        Me.Amazons31.About = "Cloud Storage 2022 [Build 8343]"
        '
        'Googledrive1
        '
        Me.Googledrive1.About = "Cloud Storage 2022 [Build 8343]"
        '
        'Onedrive1
        '
        Me.Onedrive1.About = "Cloud Storage 2022 [Build 8343]"
        '
        'lblawsBuckets
        '
        Me.lblawsBuckets.AutoSize = True
        Me.lblawsBuckets.BackColor = System.Drawing.Color.Transparent
        Me.lblawsBuckets.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblawsBuckets.ForeColor = System.Drawing.Color.AliceBlue
        Me.lblawsBuckets.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblawsBuckets.Location = New System.Drawing.Point(357, 173)
        Me.lblawsBuckets.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblawsBuckets.Name = "lblawsBuckets"
        Me.lblawsBuckets.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblawsBuckets.Size = New System.Drawing.Size(91, 16)
        Me.lblawsBuckets.TabIndex = 170
        Me.lblawsBuckets.Text = "AWS Buckets"
        Me.lblawsBuckets.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.lblawsBuckets.Visible = False
        '
        'cmbAWSBuckets
        '
        Me.cmbAWSBuckets.DisplayMember = "Text"
        Me.cmbAWSBuckets.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cmbAWSBuckets.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbAWSBuckets.FormattingEnabled = True
        Me.cmbAWSBuckets.ItemHeight = 20
        Me.cmbAWSBuckets.Location = New System.Drawing.Point(360, 196)
        Me.cmbAWSBuckets.Name = "cmbAWSBuckets"
        Me.cmbAWSBuckets.Size = New System.Drawing.Size(215, 26)
        Me.cmbAWSBuckets.Style = CType(9, DevComponents.DotNetBar.eDotNetBarStyle)
        Me.cmbAWSBuckets.TabIndex = 169
        Me.cmbAWSBuckets.Visible = False
        '
        'Box1
        '
        Me.Box1.About = "Cloud Storage 2022 [Build 8343]"
        '
        'Azurefile1
        '
        Me.Azurefile1.About = "Cloud Storage 2022 [Build 8343]"
        '
        'lblAuthResponse
        '
        Me.lblAuthResponse.AutoSize = True
        Me.lblAuthResponse.BackColor = System.Drawing.Color.Transparent
        Me.lblAuthResponse.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAuthResponse.ForeColor = System.Drawing.Color.LightGreen
        Me.lblAuthResponse.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblAuthResponse.Location = New System.Drawing.Point(140, 327)
        Me.lblAuthResponse.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblAuthResponse.Name = "lblAuthResponse"
        Me.lblAuthResponse.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblAuthResponse.Size = New System.Drawing.Size(80, 18)
        Me.lblAuthResponse.TabIndex = 171
        Me.lblAuthResponse.Text = "Response"
        Me.lblAuthResponse.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'frmCloudStorage
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.SteelBlue
        Me.ClientSize = New System.Drawing.Size(741, 405)
        Me.Controls.Add(Me.lblAuthResponse)
        Me.Controls.Add(Me.lblawsBuckets)
        Me.Controls.Add(Me.cmbAWSBuckets)
        Me.Controls.Add(Me.btnAuthenticateCloud)
        Me.Controls.Add(Me.lblCLoud4)
        Me.Controls.Add(Me.txtCloud4)
        Me.Controls.Add(Me.lblCloud3)
        Me.Controls.Add(Me.txtCloud3)
        Me.Controls.Add(Me.lblCloud2)
        Me.Controls.Add(Me.txtCloud2)
        Me.Controls.Add(Me.lblCloud1)
        Me.Controls.Add(Me.txtCloud1)
        Me.Controls.Add(Me.cmbCloudType)
        Me.Controls.Add(Me.cmbCloudIOType)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblZoneName)
        Me.Controls.Add(Me.txtCloudStorageName)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Name = "frmCloudStorage"
        Me.Text = "frmCloudStorage"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblZoneName As Label
    Friend WithEvents txtCloudStorageName As TextBox
    Friend WithEvents cmdCancel As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btnSave As DevComponents.DotNetBar.ButtonX
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents cmbCloudIOType As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents cmbCloudType As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents ComboItemSource As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItemDest As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItemAmazon As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItemDropBox As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItemGoogleDrive As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItemFTP As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItemSFTP As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItemSharepoint As DevComponents.Editors.ComboItem
    Friend WithEvents lblCloud1 As Label
    Friend WithEvents txtCloud1 As TextBox
    Friend WithEvents lblCloud2 As Label
    Friend WithEvents txtCloud2 As TextBox
    Friend WithEvents lblCloud3 As Label
    Friend WithEvents txtCloud3 As TextBox
    Friend WithEvents lblCLoud4 As Label
    Friend WithEvents txtCloud4 As TextBox
    Friend WithEvents btnAuthenticateCloud As DevComponents.DotNetBar.ButtonX
    Friend WithEvents Oauth1 As nsoftware.CloudStorage.Oauth
    Friend WithEvents Dropbox1 As nsoftware.CloudStorage.Dropbox
    Friend WithEvents Amazons31 As nsoftware.CloudStorage.Amazons3
    Friend WithEvents Googledrive1 As nsoftware.CloudStorage.Googledrive
    Friend WithEvents Onedrive1 As nsoftware.async.CloudStorage.Onedrive
    Friend WithEvents lblawsBuckets As Label
    Friend WithEvents cmbAWSBuckets As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents ComboItemOneDrive As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItemBox As DevComponents.Editors.ComboItem
    Friend WithEvents Box1 As nsoftware.CloudStorage.Box
    Friend WithEvents Azurefile1 As nsoftware.CloudStorage.Azurefile
    Friend WithEvents lblAuthResponse As Label
End Class
