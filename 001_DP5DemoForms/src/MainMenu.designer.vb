<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainMenu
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainMenu))
        Me.grpMainOptions = New System.Windows.Forms.GroupBox()
        Me.lblIntCon = New System.Windows.Forms.Label()
        Me.optUpdates = New System.Windows.Forms.RadioButton()
        Me.optHelp = New System.Windows.Forms.RadioButton()
        Me.optRecover = New System.Windows.Forms.RadioButton()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmdExit = New System.Windows.Forms.Button()
        Me.cmdNext = New System.Windows.Forms.Button()
        Me.lblCopyright = New System.Windows.Forms.Label()
        Me.lblHint = New System.Windows.Forms.Label()
        Me.lblBanner = New System.Windows.Forms.Label()
        Me.pbLeftImage = New System.Windows.Forms.PictureBox()
        Me.pbTopBar = New System.Windows.Forms.PictureBox()
        Me.dlgDestDir = New System.Windows.Forms.FolderBrowserDialog()
        Me.grpMainOptions.SuspendLayout()
        CType(Me.pbLeftImage, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbTopBar, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grpMainOptions
        '
        Me.grpMainOptions.Controls.Add(Me.lblIntCon)
        Me.grpMainOptions.Controls.Add(Me.optUpdates)
        Me.grpMainOptions.Controls.Add(Me.optHelp)
        Me.grpMainOptions.Controls.Add(Me.optRecover)
        Me.grpMainOptions.Controls.Add(Me.Label1)
        Me.grpMainOptions.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grpMainOptions.Location = New System.Drawing.Point(192, 112)
        Me.grpMainOptions.Name = "grpMainOptions"
        Me.grpMainOptions.Padding = New System.Windows.Forms.Padding(0)
        Me.grpMainOptions.Size = New System.Drawing.Size(433, 313)
        Me.grpMainOptions.TabIndex = 2
        Me.grpMainOptions.TabStop = False
        Me.grpMainOptions.Text = "Main Menu"
        '
        'lblIntCon
        '
        Me.lblIntCon.Location = New System.Drawing.Point(16, 280)
        Me.lblIntCon.Name = "lblIntCon"
        Me.lblIntCon.Size = New System.Drawing.Size(241, 17)
        Me.lblIntCon.TabIndex = 6
        Me.lblIntCon.Text = "(* requires internet connection)"
        '
        'optUpdates
        '
        Me.optUpdates.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optUpdates.Location = New System.Drawing.Point(32, 180)
        Me.optUpdates.Name = "optUpdates"
        Me.optUpdates.Size = New System.Drawing.Size(377, 25)
        Me.optUpdates.TabIndex = 3
        Me.optUpdates.Text = "Check for updates*"
        Me.optUpdates.UseVisualStyleBackColor = True
        '
        'optHelp
        '
        Me.optHelp.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optHelp.Location = New System.Drawing.Point(32, 130)
        Me.optHelp.Name = "optHelp"
        Me.optHelp.Size = New System.Drawing.Size(377, 25)
        Me.optHelp.TabIndex = 2
        Me.optHelp.Text = "Help and Support"
        Me.optHelp.UseVisualStyleBackColor = True
        '
        'optRecover
        '
        Me.optRecover.Checked = True
        Me.optRecover.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optRecover.Location = New System.Drawing.Point(32, 80)
        Me.optRecover.Name = "optRecover"
        Me.optRecover.Size = New System.Drawing.Size(377, 25)
        Me.optRecover.TabIndex = 1
        Me.optRecover.TabStop = True
        Me.optRecover.Text = "Recover My Data (and Advanced Tools)"
        Me.optRecover.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(8, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(417, 41)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Please select one of the following options and click Next:"
        '
        'cmdExit
        '
        Me.cmdExit.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdExit.Location = New System.Drawing.Point(520, 432)
        Me.cmdExit.Name = "cmdExit"
        Me.cmdExit.Size = New System.Drawing.Size(89, 33)
        Me.cmdExit.TabIndex = 6
        Me.cmdExit.Text = "&Exit"
        Me.cmdExit.UseVisualStyleBackColor = True
        '
        'cmdNext
        '
        Me.cmdNext.Location = New System.Drawing.Point(208, 431)
        Me.cmdNext.Name = "cmdNext"
        Me.cmdNext.Size = New System.Drawing.Size(89, 33)
        Me.cmdNext.TabIndex = 5
        Me.cmdNext.Text = "&Next >"
        Me.cmdNext.UseVisualStyleBackColor = True
        '
        'lblCopyright
        '
        Me.lblCopyright.BackColor = System.Drawing.Color.Transparent
        Me.lblCopyright.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblCopyright.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCopyright.ForeColor = System.Drawing.Color.White
        Me.lblCopyright.Image = Global.DP5Demo.Forms.My.Resources.Resources.CopyrightBG
        Me.lblCopyright.Location = New System.Drawing.Point(0, 456)
        Me.lblCopyright.Margin = New System.Windows.Forms.Padding(0)
        Me.lblCopyright.Name = "lblCopyright"
        Me.lblCopyright.Size = New System.Drawing.Size(180, 17)
        Me.lblCopyright.TabIndex = 5
        Me.lblCopyright.Text = "©2010 TeldaRio"
        Me.lblCopyright.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblHint
        '
        Me.lblHint.BackColor = System.Drawing.Color.Transparent
        Me.lblHint.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHint.Image = Global.DP5Demo.Forms.My.Resources.Resources.TopBar
        Me.lblHint.Location = New System.Drawing.Point(200, 56)
        Me.lblHint.Name = "lblHint"
        Me.lblHint.Size = New System.Drawing.Size(425, 33)
        Me.lblHint.TabIndex = 4
        Me.lblHint.Text = "Use the wizard below to navigate around the application"
        '
        'lblBanner
        '
        Me.lblBanner.BackColor = System.Drawing.Color.Transparent
        Me.lblBanner.Font = New System.Drawing.Font("Microsoft Sans Serif", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBanner.Image = Global.DP5Demo.Forms.My.Resources.Resources.TopBar
        Me.lblBanner.Location = New System.Drawing.Point(192, 7)
        Me.lblBanner.Name = "lblBanner"
        Me.lblBanner.Size = New System.Drawing.Size(433, 37)
        Me.lblBanner.TabIndex = 3
        Me.lblBanner.Text = "Welcome to TeldaRio 5"
        '
        'pbLeftImage
        '
        Me.pbLeftImage.BackColor = System.Drawing.Color.White
        Me.pbLeftImage.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.pbLeftImage.Image = Global.DP5Demo.Forms.My.Resources.Resources.Left_Side_Bar
        Me.pbLeftImage.Location = New System.Drawing.Point(0, 0)
        Me.pbLeftImage.Margin = New System.Windows.Forms.Padding(0)
        Me.pbLeftImage.Name = "pbLeftImage"
        Me.pbLeftImage.Size = New System.Drawing.Size(180, 473)
        Me.pbLeftImage.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.pbLeftImage.TabIndex = 0
        Me.pbLeftImage.TabStop = False
        '
        'pbTopBar
        '
        Me.pbTopBar.BackColor = System.Drawing.Color.White
        Me.pbTopBar.BackgroundImage = Global.DP5Demo.Forms.My.Resources.Resources.TopBar
        Me.pbTopBar.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pbTopBar.Location = New System.Drawing.Point(180, -48)
        Me.pbTopBar.Margin = New System.Windows.Forms.Padding(0)
        Me.pbTopBar.Name = "pbTopBar"
        Me.pbTopBar.Size = New System.Drawing.Size(453, 147)
        Me.pbTopBar.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pbTopBar.TabIndex = 1
        Me.pbTopBar.TabStop = False
        '
        'MainMenu
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(633, 473)
        Me.Controls.Add(Me.cmdNext)
        Me.Controls.Add(Me.cmdExit)
        Me.Controls.Add(Me.lblCopyright)
        Me.Controls.Add(Me.lblHint)
        Me.Controls.Add(Me.lblBanner)
        Me.Controls.Add(Me.grpMainOptions)
        Me.Controls.Add(Me.pbLeftImage)
        Me.Controls.Add(Me.pbTopBar)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "MainMenu"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "TeldaRio 5"
        Me.grpMainOptions.ResumeLayout(False)
        CType(Me.pbLeftImage, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbTopBar, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pbLeftImage As System.Windows.Forms.PictureBox
    Friend WithEvents pbTopBar As System.Windows.Forms.PictureBox
    Friend WithEvents grpMainOptions As System.Windows.Forms.GroupBox
    Friend WithEvents lblBanner As System.Windows.Forms.Label
    Friend WithEvents lblHint As System.Windows.Forms.Label
    Friend WithEvents lblCopyright As System.Windows.Forms.Label
    Friend WithEvents cmdExit As System.Windows.Forms.Button
    Friend WithEvents cmdNext As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents optRecover As System.Windows.Forms.RadioButton
    Friend WithEvents optHelp As System.Windows.Forms.RadioButton
    Friend WithEvents lblIntCon As System.Windows.Forms.Label
    Friend WithEvents optUpdates As System.Windows.Forms.RadioButton
    Friend WithEvents dlgDestDir As System.Windows.Forms.FolderBrowserDialog
End Class
