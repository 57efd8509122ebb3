<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Recovery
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Recovery))
        Me.grpRecover = New System.Windows.Forms.GroupBox
        Me.spcDriveContents = New System.Windows.Forms.SplitContainer
        Me.lblDrives = New System.Windows.Forms.Label
        Me.tvDrives = New System.Windows.Forms.TreeView
        Me.grpDetails = New System.Windows.Forms.GroupBox
        Me.pnlScanOn = New System.Windows.Forms.Panel
        Me.LoadingLabel = New System.Windows.Forms.Label
        Me.lblInstructions = New System.Windows.Forms.Label
        Me.cmdRecover = New System.Windows.Forms.Button
        Me.lblRecovery = New System.Windows.Forms.Label
        Me.prgRecovery = New System.Windows.Forms.ProgressBar
        Me.lblFoundFiles = New System.Windows.Forms.Label
        Me.cmdShowItems = New System.Windows.Forms.Button
        Me.lblMessages = New System.Windows.Forms.Label
        Me.lstMessages = New System.Windows.Forms.ListBox
        Me.lblFileName = New System.Windows.Forms.Label
        Me.lblDirName = New System.Windows.Forms.Label
        Me.lblFileCount = New System.Windows.Forms.Label
        Me.lblDirCount = New System.Windows.Forms.Label
        Me.lblCurrDir = New System.Windows.Forms.Label
        Me.lblCurrFile = New System.Windows.Forms.Label
        Me.lblNoOfDirs = New System.Windows.Forms.Label
        Me.lblNoOfFiles = New System.Windows.Forms.Label
        Me.lblScanHeading = New System.Windows.Forms.Label
        Me.prgScanning = New System.Windows.Forms.ProgressBar
        Me.lblProgress = New System.Windows.Forms.Label
        Me.tvFoundFiles = New System.Windows.Forms.TreeView
        Me.DriveDetailsView = New System.Windows.Forms.ListView
        Me.ItemColumn = New System.Windows.Forms.ColumnHeader
        Me.DetailColumn = New System.Windows.Forms.ColumnHeader
        Me.lblScanning = New System.Windows.Forms.Label
        Me.cmdBack = New System.Windows.Forms.Button
        Me.cmdStart = New System.Windows.Forms.Button
        Me.lblCopyright = New System.Windows.Forms.Label
        Me.lblHint = New System.Windows.Forms.Label
        Me.lblBanner = New System.Windows.Forms.Label
        Me.pbLeftImage = New System.Windows.Forms.PictureBox
        Me.pbTopBar = New System.Windows.Forms.PictureBox
        Me.cmdStop = New System.Windows.Forms.Button
        Me.tmCallback = New System.Windows.Forms.Timer(Me.components)
        Me.dlgDestDir = New System.Windows.Forms.FolderBrowserDialog
        Me.grpRecover.SuspendLayout()
        Me.spcDriveContents.Panel1.SuspendLayout()
        Me.spcDriveContents.Panel2.SuspendLayout()
        Me.spcDriveContents.SuspendLayout()
        Me.grpDetails.SuspendLayout()
        Me.pnlScanOn.SuspendLayout()
        CType(Me.pbLeftImage, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbTopBar, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grpRecover
        '
        Me.grpRecover.Controls.Add(Me.spcDriveContents)
        Me.grpRecover.Controls.Add(Me.lblScanning)
        Me.grpRecover.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grpRecover.Location = New System.Drawing.Point(192, 112)
        Me.grpRecover.Name = "grpRecover"
        Me.grpRecover.Padding = New System.Windows.Forms.Padding(0)
        Me.grpRecover.Size = New System.Drawing.Size(640, 313)
        Me.grpRecover.TabIndex = 2
        Me.grpRecover.TabStop = False
        Me.grpRecover.Text = "Recovery Wizard"
        '
        'spcDriveContents
        '
        Me.spcDriveContents.BackColor = System.Drawing.Color.Transparent
        Me.spcDriveContents.Dock = System.Windows.Forms.DockStyle.Fill
        Me.spcDriveContents.IsSplitterFixed = True
        Me.spcDriveContents.Location = New System.Drawing.Point(0, 13)
        Me.spcDriveContents.Name = "spcDriveContents"
        '
        'spcDriveContents.Panel1
        '
        Me.spcDriveContents.Panel1.Controls.Add(Me.lblDrives)
        Me.spcDriveContents.Panel1.Controls.Add(Me.tvDrives)
        Me.spcDriveContents.Panel1MinSize = 207
        '
        'spcDriveContents.Panel2
        '
        Me.spcDriveContents.Panel2.Controls.Add(Me.grpDetails)
        Me.spcDriveContents.Size = New System.Drawing.Size(640, 300)
        Me.spcDriveContents.SplitterDistance = 216
        Me.spcDriveContents.TabIndex = 0
        '
        'lblDrives
        '
        Me.lblDrives.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDrives.Location = New System.Drawing.Point(4, 3)
        Me.lblDrives.Name = "lblDrives"
        Me.lblDrives.Size = New System.Drawing.Size(207, 20)
        Me.lblDrives.TabIndex = 1
        Me.lblDrives.Text = "Detected drives && partitions"
        Me.lblDrives.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'tvDrives
        '
        Me.tvDrives.Location = New System.Drawing.Point(5, 23)
        Me.tvDrives.Name = "tvDrives"
        Me.tvDrives.Size = New System.Drawing.Size(206, 274)
        Me.tvDrives.TabIndex = 0
        '
        'grpDetails
        '
        Me.grpDetails.Controls.Add(Me.pnlScanOn)
        Me.grpDetails.Location = New System.Drawing.Point(1, 0)
        Me.grpDetails.Name = "grpDetails"
        Me.grpDetails.Size = New System.Drawing.Size(412, 296)
        Me.grpDetails.TabIndex = 0
        Me.grpDetails.TabStop = False
        Me.grpDetails.Text = "Details / Status"
        '
        'pnlScanOn
        '
        Me.pnlScanOn.Controls.Add(Me.LoadingLabel)
        Me.pnlScanOn.Controls.Add(Me.lblInstructions)
        Me.pnlScanOn.Controls.Add(Me.cmdRecover)
        Me.pnlScanOn.Controls.Add(Me.lblRecovery)
        Me.pnlScanOn.Controls.Add(Me.prgRecovery)
        Me.pnlScanOn.Controls.Add(Me.lblFoundFiles)
        Me.pnlScanOn.Controls.Add(Me.cmdShowItems)
        Me.pnlScanOn.Controls.Add(Me.lblMessages)
        Me.pnlScanOn.Controls.Add(Me.lstMessages)
        Me.pnlScanOn.Controls.Add(Me.lblFileName)
        Me.pnlScanOn.Controls.Add(Me.lblDirName)
        Me.pnlScanOn.Controls.Add(Me.lblFileCount)
        Me.pnlScanOn.Controls.Add(Me.lblDirCount)
        Me.pnlScanOn.Controls.Add(Me.lblCurrDir)
        Me.pnlScanOn.Controls.Add(Me.lblCurrFile)
        Me.pnlScanOn.Controls.Add(Me.lblNoOfDirs)
        Me.pnlScanOn.Controls.Add(Me.lblNoOfFiles)
        Me.pnlScanOn.Controls.Add(Me.lblScanHeading)
        Me.pnlScanOn.Controls.Add(Me.prgScanning)
        Me.pnlScanOn.Controls.Add(Me.lblProgress)
        Me.pnlScanOn.Controls.Add(Me.tvFoundFiles)
        Me.pnlScanOn.Controls.Add(Me.DriveDetailsView)
        Me.pnlScanOn.Location = New System.Drawing.Point(5, 12)
        Me.pnlScanOn.Name = "pnlScanOn"
        Me.pnlScanOn.Size = New System.Drawing.Size(402, 278)
        Me.pnlScanOn.TabIndex = 2
        '
        'LoadingLabel
        '
        Me.LoadingLabel.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LoadingLabel.Location = New System.Drawing.Point(53, 66)
        Me.LoadingLabel.Name = "LoadingLabel"
        Me.LoadingLabel.Size = New System.Drawing.Size(304, 19)
        Me.LoadingLabel.TabIndex = 25
        Me.LoadingLabel.Text = "Loading data, please wait..."
        Me.LoadingLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.LoadingLabel.Visible = False
        '
        'lblInstructions
        '
        Me.lblInstructions.BackColor = System.Drawing.Color.Gainsboro
        Me.lblInstructions.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblInstructions.Location = New System.Drawing.Point(5, 242)
        Me.lblInstructions.Name = "lblInstructions"
        Me.lblInstructions.Size = New System.Drawing.Size(285, 30)
        Me.lblInstructions.TabIndex = 20
        Me.lblInstructions.Text = "Select individual files, or entire directories, using the checkboxes."
        '
        'cmdRecover
        '
        Me.cmdRecover.AutoSize = True
        Me.cmdRecover.Location = New System.Drawing.Point(296, 242)
        Me.cmdRecover.Name = "cmdRecover"
        Me.cmdRecover.Size = New System.Drawing.Size(103, 24)
        Me.cmdRecover.TabIndex = 19
        Me.cmdRecover.Text = "&Recover Selected"
        Me.cmdRecover.UseVisualStyleBackColor = True
        '
        'lblRecovery
        '
        Me.lblRecovery.Location = New System.Drawing.Point(5, 242)
        Me.lblRecovery.Name = "lblRecovery"
        Me.lblRecovery.Size = New System.Drawing.Size(388, 15)
        Me.lblRecovery.TabIndex = 22
        Me.lblRecovery.Text = "Recovery Progress"
        Me.lblRecovery.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'prgRecovery
        '
        Me.prgRecovery.Location = New System.Drawing.Point(5, 257)
        Me.prgRecovery.Name = "prgRecovery"
        Me.prgRecovery.Size = New System.Drawing.Size(393, 19)
        Me.prgRecovery.TabIndex = 21
        '
        'lblFoundFiles
        '
        Me.lblFoundFiles.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFoundFiles.Location = New System.Drawing.Point(5, 5)
        Me.lblFoundFiles.Name = "lblFoundFiles"
        Me.lblFoundFiles.Size = New System.Drawing.Size(390, 15)
        Me.lblFoundFiles.TabIndex = 18
        Me.lblFoundFiles.Text = "Files and directories detected"
        Me.lblFoundFiles.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'cmdShowItems
        '
        Me.cmdShowItems.Location = New System.Drawing.Point(291, 139)
        Me.cmdShowItems.Name = "cmdShowItems"
        Me.cmdShowItems.Size = New System.Drawing.Size(107, 26)
        Me.cmdShowItems.TabIndex = 15
        Me.cmdShowItems.Text = "Show &Items Found"
        Me.cmdShowItems.UseVisualStyleBackColor = True
        '
        'lblMessages
        '
        Me.lblMessages.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMessages.Location = New System.Drawing.Point(5, 150)
        Me.lblMessages.Name = "lblMessages"
        Me.lblMessages.Size = New System.Drawing.Size(193, 15)
        Me.lblMessages.TabIndex = 14
        Me.lblMessages.Text = "Information && error messages:"
        '
        'lstMessages
        '
        Me.lstMessages.FormattingEnabled = True
        Me.lstMessages.HorizontalScrollbar = True
        Me.lstMessages.ItemHeight = 14
        Me.lstMessages.Location = New System.Drawing.Point(4, 165)
        Me.lstMessages.Name = "lstMessages"
        Me.lstMessages.Size = New System.Drawing.Size(393, 74)
        Me.lstMessages.TabIndex = 13
        '
        'lblFileName
        '
        Me.lblFileName.Location = New System.Drawing.Point(207, 90)
        Me.lblFileName.Name = "lblFileName"
        Me.lblFileName.Size = New System.Drawing.Size(188, 15)
        Me.lblFileName.TabIndex = 12
        '
        'lblDirName
        '
        Me.lblDirName.Location = New System.Drawing.Point(207, 70)
        Me.lblDirName.Name = "lblDirName"
        Me.lblDirName.Size = New System.Drawing.Size(188, 15)
        Me.lblDirName.TabIndex = 11
        '
        'lblFileCount
        '
        Me.lblFileCount.Location = New System.Drawing.Point(207, 50)
        Me.lblFileCount.Name = "lblFileCount"
        Me.lblFileCount.Size = New System.Drawing.Size(50, 15)
        Me.lblFileCount.TabIndex = 10
        '
        'lblDirCount
        '
        Me.lblDirCount.Location = New System.Drawing.Point(207, 30)
        Me.lblDirCount.Name = "lblDirCount"
        Me.lblDirCount.Size = New System.Drawing.Size(50, 15)
        Me.lblDirCount.TabIndex = 9
        '
        'lblCurrDir
        '
        Me.lblCurrDir.Location = New System.Drawing.Point(5, 70)
        Me.lblCurrDir.Name = "lblCurrDir"
        Me.lblCurrDir.Size = New System.Drawing.Size(195, 15)
        Me.lblCurrDir.TabIndex = 8
        Me.lblCurrDir.Text = "Current directory:"
        Me.lblCurrDir.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblCurrFile
        '
        Me.lblCurrFile.Location = New System.Drawing.Point(5, 90)
        Me.lblCurrFile.Name = "lblCurrFile"
        Me.lblCurrFile.Size = New System.Drawing.Size(195, 15)
        Me.lblCurrFile.TabIndex = 7
        Me.lblCurrFile.Text = "Current file:"
        Me.lblCurrFile.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblNoOfDirs
        '
        Me.lblNoOfDirs.Location = New System.Drawing.Point(5, 30)
        Me.lblNoOfDirs.Name = "lblNoOfDirs"
        Me.lblNoOfDirs.Size = New System.Drawing.Size(196, 15)
        Me.lblNoOfDirs.TabIndex = 6
        Me.lblNoOfDirs.Text = "Number of directories found:"
        Me.lblNoOfDirs.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblNoOfFiles
        '
        Me.lblNoOfFiles.Location = New System.Drawing.Point(5, 50)
        Me.lblNoOfFiles.Name = "lblNoOfFiles"
        Me.lblNoOfFiles.Size = New System.Drawing.Size(195, 15)
        Me.lblNoOfFiles.TabIndex = 5
        Me.lblNoOfFiles.Text = "Number of files found:"
        Me.lblNoOfFiles.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblScanHeading
        '
        Me.lblScanHeading.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblScanHeading.Location = New System.Drawing.Point(5, 5)
        Me.lblScanHeading.Name = "lblScanHeading"
        Me.lblScanHeading.Size = New System.Drawing.Size(393, 15)
        Me.lblScanHeading.TabIndex = 4
        Me.lblScanHeading.Text = "Partition Scan Status"
        Me.lblScanHeading.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'prgScanning
        '
        Me.prgScanning.Location = New System.Drawing.Point(5, 257)
        Me.prgScanning.Name = "prgScanning"
        Me.prgScanning.Size = New System.Drawing.Size(393, 19)
        Me.prgScanning.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.prgScanning.TabIndex = 3
        '
        'lblProgress
        '
        Me.lblProgress.Location = New System.Drawing.Point(5, 242)
        Me.lblProgress.Name = "lblProgress"
        Me.lblProgress.Size = New System.Drawing.Size(393, 15)
        Me.lblProgress.TabIndex = 2
        Me.lblProgress.Text = "Partition Scan Progress"
        Me.lblProgress.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'tvFoundFiles
        '
        Me.tvFoundFiles.CheckBoxes = True
        Me.tvFoundFiles.Location = New System.Drawing.Point(5, 22)
        Me.tvFoundFiles.Name = "tvFoundFiles"
        Me.tvFoundFiles.Size = New System.Drawing.Size(391, 123)
        Me.tvFoundFiles.TabIndex = 17
        '
        'DriveDetailsView
        '
        Me.DriveDetailsView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ItemColumn, Me.DetailColumn})
        Me.DriveDetailsView.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.DriveDetailsView.Location = New System.Drawing.Point(5, 6)
        Me.DriveDetailsView.MultiSelect = False
        Me.DriveDetailsView.Name = "DriveDetailsView"
        Me.DriveDetailsView.Size = New System.Drawing.Size(392, 245)
        Me.DriveDetailsView.TabIndex = 23
        Me.DriveDetailsView.TabStop = False
        Me.DriveDetailsView.UseCompatibleStateImageBehavior = False
        Me.DriveDetailsView.View = System.Windows.Forms.View.Details
        '
        'ItemColumn
        '
        Me.ItemColumn.Text = "Item"
        Me.ItemColumn.Width = 106
        '
        'DetailColumn
        '
        Me.DetailColumn.Text = "Details"
        Me.DetailColumn.Width = 244
        '
        'lblScanning
        '
        Me.lblScanning.BackColor = System.Drawing.Color.Transparent
        Me.lblScanning.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblScanning.Location = New System.Drawing.Point(7, 45)
        Me.lblScanning.Name = "lblScanning"
        Me.lblScanning.Size = New System.Drawing.Size(617, 252)
        Me.lblScanning.TabIndex = 3
        Me.lblScanning.Text = "Scanning system... Please wait..."
        Me.lblScanning.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblScanning.Visible = False
        '
        'cmdBack
        '
        Me.cmdBack.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdBack.Location = New System.Drawing.Point(727, 432)
        Me.cmdBack.Name = "cmdBack"
        Me.cmdBack.Size = New System.Drawing.Size(89, 33)
        Me.cmdBack.TabIndex = 10
        Me.cmdBack.Text = "< &Back"
        Me.cmdBack.UseVisualStyleBackColor = True
        '
        'cmdStart
        '
        Me.cmdStart.Location = New System.Drawing.Point(208, 431)
        Me.cmdStart.Name = "cmdStart"
        Me.cmdStart.Size = New System.Drawing.Size(89, 33)
        Me.cmdStart.TabIndex = 8
        Me.cmdStart.Text = "&Start >"
        Me.cmdStart.UseVisualStyleBackColor = True
        '
        'lblCopyright
        '
        Me.lblCopyright.BackColor = System.Drawing.Color.Transparent
        Me.lblCopyright.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblCopyright.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCopyright.ForeColor = System.Drawing.Color.White
        Me.lblCopyright.Image = My.Resources.Resources.CopyrightBG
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
        Me.lblHint.Image = My.Resources.Resources.TopBar
        Me.lblHint.Location = New System.Drawing.Point(200, 56)
        Me.lblHint.Name = "lblHint"
        Me.lblHint.Size = New System.Drawing.Size(425, 33)
        Me.lblHint.TabIndex = 4
        Me.lblHint.Text = "Use the Wizard below to help you recover your data and access the Advanced Tools"
        '
        'lblBanner
        '
        Me.lblBanner.BackColor = System.Drawing.Color.Transparent
        Me.lblBanner.Font = New System.Drawing.Font("Microsoft Sans Serif", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBanner.Image = My.Resources.Resources.TopBar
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
        Me.pbLeftImage.Image = My.Resources.Resources.Left_Side_Bar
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
        Me.pbTopBar.BackgroundImage = My.Resources.Resources.TopBar
        Me.pbTopBar.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pbTopBar.Location = New System.Drawing.Point(180, -48)
        Me.pbTopBar.Margin = New System.Windows.Forms.Padding(0)
        Me.pbTopBar.Name = "pbTopBar"
        Me.pbTopBar.Size = New System.Drawing.Size(663, 147)
        Me.pbTopBar.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pbTopBar.TabIndex = 1
        Me.pbTopBar.TabStop = False
        '
        'cmdStop
        '
        Me.cmdStop.Enabled = False
        Me.cmdStop.Location = New System.Drawing.Point(363, 432)
        Me.cmdStop.Name = "cmdStop"
        Me.cmdStop.Size = New System.Drawing.Size(89, 33)
        Me.cmdStop.TabIndex = 11
        Me.cmdStop.Text = "S&top"
        Me.cmdStop.UseVisualStyleBackColor = True
        '
        'Recovery
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(840, 473)
        Me.Controls.Add(Me.cmdStop)
        Me.Controls.Add(Me.cmdStart)
        Me.Controls.Add(Me.cmdBack)
        Me.Controls.Add(Me.lblCopyright)
        Me.Controls.Add(Me.lblHint)
        Me.Controls.Add(Me.lblBanner)
        Me.Controls.Add(Me.grpRecover)
        Me.Controls.Add(Me.pbLeftImage)
        Me.Controls.Add(Me.pbTopBar)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "Recovery"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "TeldaRio 5"
        Me.grpRecover.ResumeLayout(False)
        Me.spcDriveContents.Panel1.ResumeLayout(False)
        Me.spcDriveContents.Panel2.ResumeLayout(False)
        Me.spcDriveContents.ResumeLayout(False)
        Me.grpDetails.ResumeLayout(False)
        Me.pnlScanOn.ResumeLayout(False)
        Me.pnlScanOn.PerformLayout()
        CType(Me.pbLeftImage, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbTopBar, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pbLeftImage As System.Windows.Forms.PictureBox
    Friend WithEvents pbTopBar As System.Windows.Forms.PictureBox
    Friend WithEvents grpRecover As System.Windows.Forms.GroupBox
    Friend WithEvents lblBanner As System.Windows.Forms.Label
    Friend WithEvents lblHint As System.Windows.Forms.Label
    Friend WithEvents lblCopyright As System.Windows.Forms.Label
    Friend WithEvents cmdBack As System.Windows.Forms.Button
    Friend WithEvents cmdStart As System.Windows.Forms.Button
    Friend WithEvents cmdStop As System.Windows.Forms.Button
    Friend WithEvents spcDriveContents As System.Windows.Forms.SplitContainer
    Friend WithEvents lblDrives As System.Windows.Forms.Label
    Friend WithEvents tvDrives As System.Windows.Forms.TreeView
    Friend WithEvents lblScanning As System.Windows.Forms.Label
    Friend WithEvents grpDetails As System.Windows.Forms.GroupBox
    Friend WithEvents pnlScanOn As System.Windows.Forms.Panel
    Friend WithEvents lblProgress As System.Windows.Forms.Label
    Friend WithEvents prgScanning As System.Windows.Forms.ProgressBar
    Friend WithEvents lblScanHeading As System.Windows.Forms.Label
    Friend WithEvents lblNoOfFiles As System.Windows.Forms.Label
    Friend WithEvents lblNoOfDirs As System.Windows.Forms.Label
    Friend WithEvents lblCurrDir As System.Windows.Forms.Label
    Friend WithEvents lblCurrFile As System.Windows.Forms.Label
    Friend WithEvents lblFileName As System.Windows.Forms.Label
    Friend WithEvents lblDirName As System.Windows.Forms.Label
    Friend WithEvents lblFileCount As System.Windows.Forms.Label
    Friend WithEvents lblDirCount As System.Windows.Forms.Label
    Friend WithEvents lstMessages As System.Windows.Forms.ListBox
    Friend WithEvents lblMessages As System.Windows.Forms.Label
    Friend WithEvents cmdShowItems As System.Windows.Forms.Button
    Friend WithEvents tmCallback As System.Windows.Forms.Timer
    Friend WithEvents dlgDestDir As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents tvFoundFiles As System.Windows.Forms.TreeView
    Friend WithEvents lblFoundFiles As System.Windows.Forms.Label
    Friend WithEvents cmdRecover As System.Windows.Forms.Button
    Friend WithEvents lblInstructions As System.Windows.Forms.Label
    Friend WithEvents prgRecovery As System.Windows.Forms.ProgressBar
    Friend WithEvents lblRecovery As System.Windows.Forms.Label
    Friend WithEvents DriveDetailsView As System.Windows.Forms.ListView
    Friend WithEvents ItemColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents DetailColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents LoadingLabel As System.Windows.Forms.Label
End Class
