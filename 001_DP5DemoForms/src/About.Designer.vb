<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class About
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
        Me.pbAboutImage = New System.Windows.Forms.PictureBox
        Me.pbBanner = New System.Windows.Forms.PictureBox
        Me.lblRegTo = New System.Windows.Forms.Label
        Me.lblSerNo = New System.Windows.Forms.Label
        Me.lblLanguage = New System.Windows.Forms.Label
        Me.lblUser = New System.Windows.Forms.Label
        Me.lblSerial = New System.Windows.Forms.Label
        Me.lblLangVer = New System.Windows.Forms.Label
        Me.lblBanner = New System.Windows.Forms.Label
        Me.lblCaption = New System.Windows.Forms.Label
        Me.grpInfo = New System.Windows.Forms.GroupBox
        Me.lblVersionData = New System.Windows.Forms.Label
        Me.lblVersion = New System.Windows.Forms.Label
        Me.lblURL = New System.Windows.Forms.Label
        Me.lblWeb = New System.Windows.Forms.Label
        Me.lblEmailAddr = New System.Windows.Forms.Label
        Me.lblEmail = New System.Windows.Forms.Label
        Me.lblFaxNo = New System.Windows.Forms.Label
        Me.lblPhoneNo = New System.Windows.Forms.Label
        Me.lblCoName = New System.Windows.Forms.Label
        Me.lblLine1 = New System.Windows.Forms.Label
        Me.cmdClose = New System.Windows.Forms.Button
        CType(Me.pbAboutImage, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbBanner, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpInfo.SuspendLayout()
        Me.SuspendLayout()
        '
        'pbAboutImage
        '
        Me.pbAboutImage.Image = Global.DP5Demo.Forms.My.Resources.Resources.Left_Side_Bar_SM
        Me.pbAboutImage.Location = New System.Drawing.Point(0, 0)
        Me.pbAboutImage.Name = "pbAboutImage"
        Me.pbAboutImage.Size = New System.Drawing.Size(176, 333)
        Me.pbAboutImage.TabIndex = 0
        Me.pbAboutImage.TabStop = False
        '
        'pbBanner
        '
        Me.pbBanner.Image = Global.DP5Demo.Forms.My.Resources.Resources.TopBar
        Me.pbBanner.Location = New System.Drawing.Point(176, 0)
        Me.pbBanner.Name = "pbBanner"
        Me.pbBanner.Size = New System.Drawing.Size(339, 75)
        Me.pbBanner.TabIndex = 1
        Me.pbBanner.TabStop = False
        '
        'lblRegTo
        '
        Me.lblRegTo.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblRegTo.Location = New System.Drawing.Point(8, 208)
        Me.lblRegTo.Name = "lblRegTo"
        Me.lblRegTo.Size = New System.Drawing.Size(161, 17)
        Me.lblRegTo.TabIndex = 2
        Me.lblRegTo.Text = "Registered To:"
        Me.lblRegTo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblSerNo
        '
        Me.lblSerNo.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSerNo.Location = New System.Drawing.Point(8, 248)
        Me.lblSerNo.Name = "lblSerNo"
        Me.lblSerNo.Size = New System.Drawing.Size(161, 17)
        Me.lblSerNo.TabIndex = 3
        Me.lblSerNo.Text = "Serial Number:"
        Me.lblSerNo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblLanguage
        '
        Me.lblLanguage.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLanguage.Location = New System.Drawing.Point(8, 288)
        Me.lblLanguage.Name = "lblLanguage"
        Me.lblLanguage.Size = New System.Drawing.Size(161, 17)
        Me.lblLanguage.TabIndex = 4
        Me.lblLanguage.Text = "Language Version"
        Me.lblLanguage.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblLanguage.Visible = False
        '
        'lblUser
        '
        Me.lblUser.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUser.Location = New System.Drawing.Point(8, 224)
        Me.lblUser.Name = "lblUser"
        Me.lblUser.Size = New System.Drawing.Size(161, 17)
        Me.lblUser.TabIndex = 5
        Me.lblUser.Text = "<user>"
        Me.lblUser.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblSerial
        '
        Me.lblSerial.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSerial.Location = New System.Drawing.Point(8, 264)
        Me.lblSerial.Name = "lblSerial"
        Me.lblSerial.Size = New System.Drawing.Size(161, 17)
        Me.lblSerial.TabIndex = 6
        Me.lblSerial.Text = "<serial no>"
        Me.lblSerial.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblLangVer
        '
        Me.lblLangVer.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLangVer.Location = New System.Drawing.Point(8, 304)
        Me.lblLangVer.Name = "lblLangVer"
        Me.lblLangVer.Size = New System.Drawing.Size(161, 17)
        Me.lblLangVer.TabIndex = 7
        Me.lblLangVer.Text = "<language>"
        Me.lblLangVer.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblLangVer.Visible = False
        '
        'lblBanner
        '
        Me.lblBanner.BackColor = System.Drawing.Color.Transparent
        Me.lblBanner.Font = New System.Drawing.Font("Arial", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBanner.Image = Global.DP5Demo.Forms.My.Resources.Resources.TopBar
        Me.lblBanner.Location = New System.Drawing.Point(184, 9)
        Me.lblBanner.Name = "lblBanner"
        Me.lblBanner.Size = New System.Drawing.Size(321, 49)
        Me.lblBanner.TabIndex = 8
        Me.lblBanner.Text = "Image Recall 5 Demo Version"
        '
        'lblCaption
        '
        Me.lblCaption.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCaption.Image = Global.DP5Demo.Forms.My.Resources.Resources.TopBar
        Me.lblCaption.Location = New System.Drawing.Point(192, 41)
        Me.lblCaption.Name = "lblCaption"
        Me.lblCaption.Size = New System.Drawing.Size(297, 33)
        Me.lblCaption.TabIndex = 9
        Me.lblCaption.Text = "Help and Support Information"
        '
        'grpInfo
        '
        Me.grpInfo.Controls.Add(Me.lblVersionData)
        Me.grpInfo.Controls.Add(Me.lblVersion)
        Me.grpInfo.Controls.Add(Me.lblURL)
        Me.grpInfo.Controls.Add(Me.lblWeb)
        Me.grpInfo.Controls.Add(Me.lblEmailAddr)
        Me.grpInfo.Controls.Add(Me.lblEmail)
        Me.grpInfo.Controls.Add(Me.lblFaxNo)
        Me.grpInfo.Controls.Add(Me.lblPhoneNo)
        Me.grpInfo.Controls.Add(Me.lblCoName)
        Me.grpInfo.Controls.Add(Me.lblLine1)
        Me.grpInfo.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grpInfo.Location = New System.Drawing.Point(192, 80)
        Me.grpInfo.Name = "grpInfo"
        Me.grpInfo.Padding = New System.Windows.Forms.Padding(0)
        Me.grpInfo.Size = New System.Drawing.Size(313, 201)
        Me.grpInfo.TabIndex = 10
        Me.grpInfo.TabStop = False
        Me.grpInfo.Text = "Help and Support"
        '
        'lblVersionData
        '
        Me.lblVersionData.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVersionData.Location = New System.Drawing.Point(128, 176)
        Me.lblVersionData.Name = "lblVersionData"
        Me.lblVersionData.Size = New System.Drawing.Size(177, 17)
        Me.lblVersionData.TabIndex = 9
        Me.lblVersionData.Text = "<version>"
        '
        'lblVersion
        '
        Me.lblVersion.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVersion.Location = New System.Drawing.Point(8, 176)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(121, 17)
        Me.lblVersion.TabIndex = 8
        Me.lblVersion.Text = "Version Information:"
        '
        'lblURL
        '
        Me.lblURL.Font = New System.Drawing.Font("Arial", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Underline), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblURL.ForeColor = System.Drawing.SystemColors.Desktop
        Me.lblURL.Location = New System.Drawing.Point(93, 152)
        Me.lblURL.Name = "lblURL"
        Me.lblURL.Size = New System.Drawing.Size(153, 17)
        Me.lblURL.TabIndex = 7
        Me.lblURL.Text = "www.vendor.example"
        '
        'lblWeb
        '
        Me.lblWeb.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblWeb.Location = New System.Drawing.Point(48, 152)
        Me.lblWeb.Name = "lblWeb"
        Me.lblWeb.Size = New System.Drawing.Size(45, 17)
        Me.lblWeb.TabIndex = 6
        Me.lblWeb.Text = "http:"
        Me.lblWeb.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblEmailAddr
        '
        Me.lblEmailAddr.Font = New System.Drawing.Font("Arial", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Underline), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEmailAddr.ForeColor = System.Drawing.SystemColors.Desktop
        Me.lblEmailAddr.Location = New System.Drawing.Point(93, 136)
        Me.lblEmailAddr.Name = "lblEmailAddr"
        Me.lblEmailAddr.Size = New System.Drawing.Size(153, 17)
        Me.lblEmailAddr.TabIndex = 5
        Me.lblEmailAddr.Text = "support@vendor.example"
        '
        'lblEmail
        '
        Me.lblEmail.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEmail.Location = New System.Drawing.Point(48, 136)
        Me.lblEmail.Name = "lblEmail"
        Me.lblEmail.Size = New System.Drawing.Size(45, 17)
        Me.lblEmail.TabIndex = 4
        Me.lblEmail.Text = "e-mail:"
        Me.lblEmail.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblFaxNo
        '
        Me.lblFaxNo.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFaxNo.Location = New System.Drawing.Point(53, 120)
        Me.lblFaxNo.Name = "lblFaxNo"
        Me.lblFaxNo.Size = New System.Drawing.Size(169, 17)
        Me.lblFaxNo.TabIndex = 3
        Me.lblFaxNo.Text = "Fax: +44 (0) 1234 567 891"
        '
        'lblPhoneNo
        '
        Me.lblPhoneNo.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPhoneNo.Location = New System.Drawing.Point(53, 104)
        Me.lblPhoneNo.Name = "lblPhoneNo"
        Me.lblPhoneNo.Size = New System.Drawing.Size(169, 17)
        Me.lblPhoneNo.TabIndex = 2
        Me.lblPhoneNo.Text = "Tel: +44 (0) 1234 567 890"
        '
        'lblCoName
        '
        Me.lblCoName.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCoName.Location = New System.Drawing.Point(53, 88)
        Me.lblCoName.Name = "lblCoName"
        Me.lblCoName.Size = New System.Drawing.Size(169, 17)
        Me.lblCoName.TabIndex = 1
        Me.lblCoName.Text = "Sample Software Ltd"
        '
        'lblLine1
        '
        Me.lblLine1.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLine1.Location = New System.Drawing.Point(8, 16)
        Me.lblLine1.Name = "lblLine1"
        Me.lblLine1.Size = New System.Drawing.Size(297, 73)
        Me.lblLine1.TabIndex = 0
        Me.lblLine1.Text = "Image Recall 5 is the easy way to recover your lost files from all forms of hard " & _
            "drive and external drive!"
        '
        'cmdClose
        '
        Me.cmdClose.Location = New System.Drawing.Point(416, 288)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(81, 33)
        Me.cmdClose.TabIndex = 11
        Me.cmdClose.Text = "&Close"
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'About
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(514, 335)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.grpInfo)
        Me.Controls.Add(Me.lblCaption)
        Me.Controls.Add(Me.lblBanner)
        Me.Controls.Add(Me.lblLangVer)
        Me.Controls.Add(Me.lblSerial)
        Me.Controls.Add(Me.lblUser)
        Me.Controls.Add(Me.lblLanguage)
        Me.Controls.Add(Me.lblSerNo)
        Me.Controls.Add(Me.lblRegTo)
        Me.Controls.Add(Me.pbBanner)
        Me.Controls.Add(Me.pbAboutImage)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "About"
        Me.Padding = New System.Windows.Forms.Padding(9)
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Image Recall 5"
        CType(Me.pbAboutImage, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbBanner, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpInfo.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pbAboutImage As System.Windows.Forms.PictureBox
    Friend WithEvents pbBanner As System.Windows.Forms.PictureBox
    Friend WithEvents lblRegTo As System.Windows.Forms.Label
    Friend WithEvents lblSerNo As System.Windows.Forms.Label
    Friend WithEvents lblLanguage As System.Windows.Forms.Label
    Friend WithEvents lblUser As System.Windows.Forms.Label
    Friend WithEvents lblSerial As System.Windows.Forms.Label
    Friend WithEvents lblLangVer As System.Windows.Forms.Label
    Friend WithEvents lblBanner As System.Windows.Forms.Label
    Friend WithEvents lblCaption As System.Windows.Forms.Label
    Friend WithEvents grpInfo As System.Windows.Forms.GroupBox
    Friend WithEvents lblLine1 As System.Windows.Forms.Label
    Friend WithEvents lblCoName As System.Windows.Forms.Label
    Friend WithEvents lblFaxNo As System.Windows.Forms.Label
    Friend WithEvents lblPhoneNo As System.Windows.Forms.Label
    Friend WithEvents lblEmail As System.Windows.Forms.Label
    Friend WithEvents lblEmailAddr As System.Windows.Forms.Label
    Friend WithEvents lblURL As System.Windows.Forms.Label
    Friend WithEvents lblWeb As System.Windows.Forms.Label
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents lblVersionData As System.Windows.Forms.Label
    Friend WithEvents cmdClose As System.Windows.Forms.Button
End Class
